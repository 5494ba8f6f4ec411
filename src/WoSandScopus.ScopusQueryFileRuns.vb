' Runs a batch of Scopus Search API queries read from a text file and saves the raw JSON
' responses, a tab-separated results table and a request log, then writes a summary of the log.
' i_RunScopusQueriesAndSaveResults reads the file one line at a time and works out which of three
' line forms it has. It hands each query to a cursor runner or to the page-number runner, passing
' down the same three writers so every query adds to the same output files. The page-number runner
' builds the request URL, pages through results 25 at a time, and waits or skips pages when a
' request fails. Separately, a routine totals citation counts per journal, volume, issue and year
' from saved tab-separated files.
Option Strict Off
Option Explicit On

Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Convert
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.Security.Cryptography

Partial Module WoSandScopus


    ''' <summary>
    ''' Sums citations per source, volume, issue and year from every saved .txt file in a folder
    ''' into parallel arrays that are passed ByRef. The arrays grow in place, and
    ''' iJournalVolIssYearCount is updated through the trie call, so callers keep both the arrays
    ''' and the counters between runs.
    ''' </summary>
    Private Sub PopulateJournalVolumeIssueYearFromSavedData_delete(ByRef sSavedWholeIssuesFolder As String, _
                                          ByVal iSourceCol As Integer, ByVal iVolCol As Integer, ByVal iIssueCol As Integer, ByVal iDateCol As Integer, ByRef iCitedCol As Integer, _
                                          ByRef sJournalVolIssYear() As String, ByRef iJournalVolIssYearItems() As Integer, ByRef iJournalVolIssYearCitations() As Integer, ByRef sJournalVolIssYearCitations() As String, ByRef iJournalVolIssYearLessPtr() As Integer, ByRef iJournalVolIssYearMorePtr() As Integer, _
                                          ByRef iJournalVolIssYearCount As Integer, ByRef iJournalVolIssYearMax As Integer)

        Dim sFiles() As String = Directory.GetFiles(sSavedWholeIssuesFolder, "*.txt")
        For Each sFile As String In sFiles
            Dim swReadJson As New StreamReader(sFile)
            Dim sLine As String = swReadJson.ReadLine
            ' The first line of each file is read and dropped as a header, so data starts on the
            ' second line. An empty file returns Nothing and the loop is skipped.
            If sLine IsNot Nothing Then sLine = swReadJson.ReadLine
            While sLine IsNot Nothing
                If sLine <> "" Then

                    ' Capacity doubles before the key is looked up, so the arrays have room past
                    ' the current count. ReDim Preserve to index N gives N+1 elements; for
                    ' example, a max of 1000 becomes 2000, with indices 0 to 2000.
                    If iJournalVolIssYearCount = iJournalVolIssYearMax Then
                        iJournalVolIssYearMax *= 2
                        ReDim Preserve sJournalVolIssYear(iJournalVolIssYearMax)
                        ReDim Preserve iJournalVolIssYearItems(iJournalVolIssYearMax)
                        ReDim Preserve iJournalVolIssYearCitations(iJournalVolIssYearMax)
                        ReDim Preserve sJournalVolIssYearCitations(iJournalVolIssYearMax)
                        ReDim Preserve iJournalVolIssYearLessPtr(iJournalVolIssYearMax)
                        ReDim Preserve iJournalVolIssYearMorePtr(iJournalVolIssYearMax)
                    End If
                    Dim sParts() As String = sLine.Split(vbTab)
                    ' Only the citation column's index is checked, and shorter rows are skipped
                    ' without notice.
                    If UBound(sParts) >= iCitedCol Then
                        ' The year is the text before the first hyphen of the date column and must
                        ' be four characters long. "2015-03-01" gives "2015". "03-2015" gives
                        ' "03", so that row is skipped, as is a date with no hyphen or one that
                        ' starts with a hyphen.
                        Dim j As Integer = sParts(iDateCol).IndexOf("-")
                        Dim sYear As String = ""
                        If j > 0 Then sYear = sParts(iDateCol).Substring(0, j)
                        If j > 0 And sYear.Length = 4 Then
                            ' The key joins source, volume, issue and year with "%". The returned
                            ' position indexes every parallel array, and the code adds to whatever
                            ' is already stored there.
                            Dim sTryKey As String = sParts(iSourceCol) & "%" & sParts(iVolCol) & "%" & sParts(iIssueCol) & "%" & sYear
                            Dim iJournalsPos As Integer = Trie.i_GetTriePositionForStringAndRecordCount(sTryKey, 1, sJournalVolIssYear, iJournalVolIssYearItems, iJournalVolIssYearLessPtr, iJournalVolIssYearMorePtr, iJournalVolIssYearCount)
                            Try
                                ' Val reads leading digits and gives 0 for empty or non-numeric
                                ' text, while the raw text goes into a comma list. For example,
                                ' rows citing 4 and then 7 give a total of 11 and the list "4,7".
                                ' Any exception here is ignored.
                                iJournalVolIssYearCitations(iJournalsPos) += Val(sParts(iCitedCol))
                                If sJournalVolIssYearCitations(iJournalsPos) Is Nothing OrElse sJournalVolIssYearCitations(iJournalsPos) = "" Then
                                    sJournalVolIssYearCitations(iJournalsPos) = sParts(iCitedCol)
                                Else : sJournalVolIssYearCitations(iJournalsPos) &= "," & sParts(iCitedCol)
                                End If

                            Catch ex As Exception

                            End Try
                        End If
                    End If

                End If
                sLine = swReadJson.ReadLine
            End While
            swReadJson.Close()
            ' Letting the form process events after each file keeps it responsive during long
            ' folder scans.
            Application.DoEvents()
        Next

    End Sub


    ''' <summary>
    ''' Each non-empty line is one query: a full URL, bare query text, or tab-separated columns.
    ''' With bUseCursors the cursor runner is used. Otherwise the page-number runner is used, always
    ''' with its two-sort-order option switched on.
    ''' </summary>
    Public Function i_RunScopusQueriesAndSaveResults(ByRef sQueryFile As String, ByRef sAPI As String, _
                                                     ByVal bForgetResultsForDifferentQueries As Boolean, _
                                                     ByVal bOnePageOfResultsPerQuery As Boolean, ByRef sOutputJsonFile As String, ByRef sOutputResultsFile As String, bFileContainsHeaderLine As Boolean, _
                                                     ByVal bUseCursors As Boolean, ByRef frmSearch As Search, ByRef sMessage As String) As Integer
        ' The line count is used only in the "n/total" progress caption.
        Dim iQueries As Integer = i_CountLinesInFile(sQueryFile, False)
        Dim sOutputLogFile As String = s_ChopFileNameExtension(sOutputResultsFile) & ".log"
        Application.DoEvents()
        ' All three outputs are overwritten rather than appended, and every query in the batch
        ' shares them.
        Dim swJson As New StreamWriter(sOutputJsonFile, False, Encoding.UTF8)
        Dim swTable As New StreamWriter(sOutputResultsFile, False, Encoding.UTF8)
        Dim swLog As New StreamWriter(sOutputLogFile, False, Encoding.UTF8)
        Dim swQueries As New StreamReader(sQueryFile)
        Dim sLine As String = swQueries.ReadLine
        Dim iQueryNum As Integer = 0
        Dim iResultsThisQueryCount As Integer = 0
        Dim sPrevLine As String
        Dim sURL As String
        Dim sParts() As String
        Call WriteScopusApiTableHeader(swTable, "")
        ' Successful page-number requests fill the count columns after the URL. Failures write a
        ' fail count, a timestamp and the exception message instead.
        swLog.WriteLine("URL" & vbTab & "ResultsGotThisTime" & vbTab & "ResultsGotSoFar" & vbTab & "TotalResultsThisTime" & vbTab & "TotalResultsToGet" & vbTab & "DateTime")
        If bFileContainsHeaderLine AndAlso sLine IsNot Nothing Then sLine = swQueries.ReadLine
        While sLine IsNot Nothing
            If sLine <> "" Then
                iQueryNum += 1
                ' When forgetting is on, the previously-got store is cleared unless this line
                ' matches the previous one everywhere except the last tab column. The first query
                ' always clears it, because sPrevLine starts as Nothing.
                If bForgetResultsForDifferentQueries AndAlso Not b_QueriesIdenticalApartFromYear(sLine, sPrevLine) Then
                    Call b_ScopusRecordPreviouslyGot("ForgetAllArrays")
                End If

                ' "://" anywhere in the line marks a complete request URL, which is passed through
                ' as the runner's base URL.
                If sLine.IndexOf("://") >= 0 Then  'A full URL is included in the search file
                    frmSearch.Text = iQueryNum & "/" & iQueries & " URL "
                    If bUseCursors Then
                        iResultsThisQueryCount += i_ScopusRunQueryAndSaveResults(sLine, sAPI, "", "", "", "", "", bOnePageOfResultsPerQuery, swJson, swTable, swLog, frmSearch)
                    Else
                        iResultsThisQueryCount += i_ScopusRunQueryAndSaveResults_PageByNumbers(sLine, sAPI, "", "", "", "", "", True, bOnePageOfResultsPerQuery, swJson, swTable, swLog, frmSearch)
                    End If
                ElseIf sLine.IndexOf(vbTab) < 0 Then 'A query term  is included in the search file
                    frmSearch.Text = iQueryNum & "/" & iQueries & " " & sLine & " "
                    If bUseCursors Then
                        iResultsThisQueryCount += i_ScopusRunQueryAndSaveResults("", sAPI, sLine, "", "", "", "", bOnePageOfResultsPerQuery, swJson, swTable, swLog, frmSearch)
                    Else
                        iResultsThisQueryCount += i_ScopusRunQueryAndSaveResults_PageByNumbers("", sAPI, sLine, "", "", "", "", True, bOnePageOfResultsPerQuery, swJson, swTable, swLog, frmSearch)
                    End If
                Else 'Tabs in query so select URL or however many terms are included
                    frmSearch.Text = iQueryNum & "/" & iQueries & " " & sLine.Replace(vbTab, "|") & " "
                    sParts = sLine.Split(vbTab)
                    ' "heart<tab>Smith<tab>MEDI<tab>2010-2012" splits into four parts (UBound 3),
                    ' and a fifth part adds a field list. Any other count, such as
                    ' "heart<tab>2010", uses only the first column, and the rest is dropped.
                    If UBound(sParts) = 3 Then 'assume query/author/area/date
                        If bUseCursors Then
                            iResultsThisQueryCount += i_ScopusRunQueryAndSaveResults("", sAPI, sParts(0), sParts(1), sParts(2), sParts(3), "", bOnePageOfResultsPerQuery, swJson, swTable, swLog, frmSearch)
                        Else
                            iResultsThisQueryCount += i_ScopusRunQueryAndSaveResults_PageByNumbers("", sAPI, sParts(0), sParts(1), sParts(2), sParts(3), "", True, bOnePageOfResultsPerQuery, swJson, swTable, swLog, frmSearch)
                        End If
                    ElseIf UBound(sParts) = 4 Then 'Assume query/author/area/date/fields
                        If bUseCursors Then
                            iResultsThisQueryCount += i_ScopusRunQueryAndSaveResults("", sAPI, sParts(0), sParts(1), sParts(2), sParts(3), sParts(4), bOnePageOfResultsPerQuery, swJson, swTable, swLog, frmSearch)
                        Else
                            iResultsThisQueryCount += i_ScopusRunQueryAndSaveResults_PageByNumbers("", sAPI, sParts(0), sParts(1), sParts(2), sParts(3), sParts(4), True, bOnePageOfResultsPerQuery, swJson, swTable, swLog, frmSearch)
                        End If
                    Else
                        If sParts(0) <> "" Then
                            If bUseCursors Then
                                iResultsThisQueryCount += i_ScopusRunQueryAndSaveResults("", sAPI, sParts(0), "", "", "", "", bOnePageOfResultsPerQuery, swJson, swTable, swLog, frmSearch)
                            Else
                                iResultsThisQueryCount += i_ScopusRunQueryAndSaveResults_PageByNumbers("", sAPI, sParts(0), "", "", "", "", True, bOnePageOfResultsPerQuery, swJson, swTable, swLog, frmSearch)
                            End If
                        Else
                            ' The skipped line still advanced iQueryNum, so caption numbering
                            ' counts it.
                            MsgBox("Line has too few columns and will be ignored:" & sLine)
                        End If
                    End If
                End If
            End If
            ' sPrevLine is also set for blank lines, so a blank line between two queries makes the
            ' next one count as different and clears the store.
            sPrevLine = sLine
            sLine = swQueries.ReadLine
        End While
        ' The writers are closed before summarising so that SummariseScopusLogFile reads a flushed
        ' log.
        swLog.Close()
        Application.DoEvents()
        swJson.Close()
        swTable.Close()
        swQueries.Close()
        Application.DoEvents()
        ' A failure while summarising is ignored, and the files already written stay in place.
        Try
            Dim sLogSummaryFile As String = s_ChopFileNameExtension(sOutputLogFile) & "LogSummary.txt"
            WebCitationSearch.SummariseScopusLogFile(sOutputLogFile, sLogSummaryFile, sMessage)
        Catch ex As Exception

        End Try
        ' This is a sum of what each runner returns. The page-number runner returns its request
        ' count, so this is not a record count.
        Return iResultsThisQueryCount
    End Function
    ''' <summary>
    ''' The lines match when they are equal, or when both have their last tab at the same index and
    ''' the text before it is the same. For example, "heart&lt;tab&gt;&lt;tab&gt;&lt;tab&gt;2010"
    ''' matches "heart&lt;tab&gt;&lt;tab&gt;&lt;tab&gt;2011". Nothing, or lines without tabs that
    ''' are not equal, give False.
    ''' </summary>
    Private Function b_QueriesIdenticalApartFromYear(ByRef sLine1 As String, ByRef sLine2 As String) As Boolean
        If sLine1 Is Nothing OrElse sLine2 Is Nothing Then Return False
        If sLine1 = sLine2 Then Return True
        Dim i1 As Integer = sLine1.LastIndexOf(vbTab)
        Dim i2 As Integer = sLine2.LastIndexOf(vbTab)
        If i1 <> i2 Then Return False
        If i1 < 0 Or i2 < 0 Then Return False
        If sLine1.Substring(0, i1) <> sLine2.Substring(0, i2) Then Return False

        Return True
    End Function
    ''' <summary>
    ''' Runs one query by paging with start offsets, 25 records per request. With
    ''' bGetDoubleResultsUsingSearchOrder it may make a second pass in the opposite cover-date
    ''' order. It returns the number of requests sent. The early exits before the first request
    ''' return 0.
    ''' </summary>
    Public Function i_ScopusRunQueryAndSaveResults_PageByNumbers(ByRef sCompleteURLUptoStart As String, ByRef sAPI As String, _
                                                    ByRef sFullQuery As String, ByRef sAuthLastName As String, ByRef sSubjArea As String, ByRef sDateRange As String, ByRef sFieldsToReturn As String, _
                                                    ByVal bGetDoubleResultsUsingSearchOrder As Boolean, _
                                                    ByVal bOnePageOfResultsPerQuery As Boolean, _
                                                    ByRef swJson As StreamWriter, ByRef swTable As StreamWriter, ByRef swLog As StreamWriter, ByRef frmSearch As Search) As Integer

        Dim sBaseURL As String = "https://api.elsevier.com/content/search/scopus?query="
        Dim sURLUptoStart As String
        Dim iWaitMins As Integer = 1, sQuery As String = ""

        ' A complete URL is paged by replacing "&start=" inside it, so it needs to contain that
        ' text.
        If sCompleteURLUptoStart <> "" Then
            sURLUptoStart = sCompleteURLUptoStart
        Else
            If sFullQuery <> "" Then
                ' "&#34;" must be replaced before "&" becomes "%26", or it would end up as
                ' "%26%2334;". Author and subject area are ignored when a full query is given.
                sQuery = sFullQuery.Trim.Replace("&#34;", "'").Replace("&", "%26").Replace("#", "%23").Replace(" ", "%20")
            Else
                ' Without a full query, the author and subject terms are joined with an encoded
                ' AND, and only the subject area is upper-cased. For example, "smith" and "medi"
                ' give "AUTHLASTNAME(smith)%20AND%20SUBJAREA(MEDI)".
                If sAuthLastName <> "" Then sQuery = "AUTHLASTNAME(" & sAuthLastName.Trim & ")"
                If sSubjArea <> "" Then
                    If sQuery <> "" Then sQuery &= "%20AND%20"
                    sQuery &= "SUBJAREA(" & sSubjArea.Trim.ToUpper & ")"
                End If
            End If
            Dim sAdditionalFields As String = ""
            If sFieldsToReturn <> "" Then sAdditionalFields = "&field=" & sFieldsToReturn.Trim
            If sDateRange <> "" Then sAdditionalFields &= "&date=" & sDateRange.Trim
            ' The field and date parameters become part of sQuery itself, so the query text passed
            ' to ExtractScopusRecords carries them too.
            sQuery &= sAdditionalFields
            ' count=25 matches the 25-record step used to advance iStartResultNum.
            sURLUptoStart = sBaseURL & sQuery & "&apikey=" & sAPI & "&httpAccept=application/json&view=COMPLETE&count=25&start="
        End If

        If swJson Is Nothing Then
            MsgBox("No write stream so not submtting " & sURLUptoStart)
            Exit Function
        End If

        ' The caller's caption is saved once, so each progress message is prefixed with it instead
        ' of growing.
        Dim status_now As String = frmSearch.Text

        Dim sResponse As String, sGotURL As String, iGotRecords As Integer, iTotalResultsPages As Integer, iTotalBlockResultsThisQuery As Integer, iResultsThisQueryCount As Integer, iSortedBy As Integer
        Dim iQueriesWithThisBaseURL As Integer, iExtractCount As Integer, sExtractInfo As String


        iSortedBy = 0
        Do
            ' The offset and error count restart on each pass. Results got and the total carry
            ' over, so pass 2 keeps counting toward the same target.
            Dim iStartResultNum As Integer = 0
            Dim iErrorCount As Integer = 0

            iSortedBy += 1
            If bGetDoubleResultsUsingSearchOrder Then
                If iSortedBy = 1 Then
                    ' Exit Function skips only this query, returning 0, so the rest of the batch
                    ' still runs.
                    If sURLUptoStart.IndexOf("coverDate") > 0 Then
                        MsgBox("Can't process query using get double results option - has coverDate in URL " & sURLUptoStart)
                        Exit Function
                    End If
                    ' Pass 1 asks for the newest cover dates first, and pass 2 flips the sign to
                    ' oldest first. This reaches records at the far end of a result set too large
                    ' to page through from one side.
                    sURLUptoStart &= "&sort=-coverDate"
                Else
                    sURLUptoStart = sURLUptoStart.Replace("&sort=-coverDate", "&sort=+coverDate")
                End If
            End If
            Do 'request page-sized block of results
                If sURLUptoStart.IndexOf(" ") > 0 Then sURLUptoStart = sURLUptoStart.Replace(" ", "%20") 'Line added 17 December 2014
                swJson.WriteLine(sURLUptoStart & iStartResultNum)
                Try 'Process successful retrieval
                    frmSearch.Text = status_now & " Requesting results from " & iStartResultNum & ". Got " & iResultsThisQueryCount & " results out of max: " & iTotalBlockResultsThisQuery & " [pages]"
                    Application.DoEvents()
                    ' The offset is put in by replacing "&start=" in the base URL, so anything
                    ' after it, such as the sort parameter, is kept.
                    sGotURL = sURLUptoStart.Replace("&start=", "&start=" & iStartResultNum)
                    swLog.Write(sGotURL)
                    iQueriesWithThisBaseURL += 1
                    ' The request count is assigned before the request, so an exit from inside the
                    ' Catch also returns the number tried so far.
                    i_ScopusRunQueryAndSaveResults_PageByNumbers = iQueriesWithThisBaseURL
                    Using WebReq As New WebClient()
                        Using response As Stream = WebReq.OpenRead(sGotURL)
                            Dim swResponse As New StreamReader(response)
                            sResponse = swResponse.ReadToEnd()
                            response.Close()
                        End Using
                    End Using
                    swJson.WriteLine(sResponse)
                    ' ExtractScopusRecords writes the table rows. The code then reads the page's
                    ' record count from iGotRecords and the reported total from
                    ' iTotalResultsPages.
                    ExtractScopusRecords(sResponse, swTable, iGotRecords, iTotalResultsPages, iExtractCount, sQuery, Nothing, 0, sExtractInfo)
                    iResultsThisQueryCount += iGotRecords
                    swLog.WriteLine(vbTab & iGotRecords & vbTab & iResultsThisQueryCount & vbTab & iTotalResultsPages & vbTab & iTotalBlockResultsThisQuery)
                    ' The Catch block marks errors in yellow. A later success turns the label
                    ' orange, showing that an earlier error was followed by a recovery.
                    If frmSearch.lblInfo.BackColor = Color.Yellow Then frmSearch.lblInfo.BackColor = Color.Orange
                    ' The first nonzero total reported becomes this query's fixed target for both
                    ' passes.
                    If iTotalBlockResultsThisQuery = 0 Then iTotalBlockResultsThisQuery = iTotalResultsPages
                    ' Exit Function leaves both sort passes and returns the request count, which
                    ' is assigned after each request. The second pass is reached only when the
                    ' inner loop ends through its Until conditions.
                    If iResultsThisQueryCount >= iTotalBlockResultsThisQuery Then Exit Function
                    ' The offset advances only after a positive total is known.
                    If iTotalBlockResultsThisQuery > 0 Then iStartResultNum += 25
                    ' With a total of 50, after the page at 25 the start becomes 50, which is at
                    ' least 50, so the query ends. A total of 0 has already ended it on the
                    ' previous check.
                    If iStartResultNum >= iTotalBlockResultsThisQuery Then Exit Function
                    ' A page with zero records counts as an error toward the Until limits, and any
                    ' page with records resets the count.
                    If iGotRecords = 0 Then  'End this series of results
                        iErrorCount += 1
                    Else
                        iErrorCount = 0
                    End If
                    If bOnePageOfResultsPerQuery Then Exit Function
                    ' A successful request resets the wait, so the later 429 and 503 back-offs
                    ' start again from one minute.
                    iWaitMins = 1
                Catch ex As Exception
                    swJson.WriteLine(ex.Message)
                    frmSearch.lblInfo.Text = ex.Message & vbNewLine & sGotURL
                    frmSearch.lblInfo.BackColor = Color.Yellow
                    swLog.WriteLine(vbTab & iErrorCount & " fails. " & vbTab & Format(Now, "General date") & vbTab & ex.Message)
                    Application.DoEvents()
                    ' Status codes are found by searching the exception text. On 403 the query is
                    ' abandoned and the batch moves on.
                    If ex.Message.IndexOf("403") >= 0 Then
                        swJson.WriteLine()
                        i_ScopusRunQueryAndSaveResults_PageByNumbers = iQueriesWithThisBaseURL
                        Exit Function
                    ElseIf ex.Message.IndexOf("429") >= 0 Then
                        ' Each 429 adds an hour to the wait, giving 61, 121 and so on, capped at
                        ' 780 minutes. The offset does not change, so the same page is retried.
                        iWaitMins += 60
                        If iWaitMins > 13 * 60 Then iWaitMins = 13 * 60 '780
                        frmSearch.sbrStatusBar.Text = "StartResult:" & iStartResultNum & " ResultsGotSoFar:" & iResultsThisQueryCount & " TotalResultsToGet: " & iTotalBlockResultsThisQuery & " BigLoop:" & iSortedBy
                        Application.DoEvents()
                        frmSearch.Text = status_now & " pausing " & iWaitMins & " mins from " & Format(Now, "General date")
                        Application.DoEvents()
                        ResponsiveSleep(iWaitMins * 60000, 3000)
                        iErrorCount = 0
                    ElseIf ex.Message.IndexOf("503") >= 0 Then 'Too busy
                        ' 503 doubles the shared wait up to 30 minutes: 1, 2, 4, 8, 16, 30. After
                        ' a 429 has raised it, the next 503 drops straight to 30.
                        iWaitMins = iWaitMins * 2
                        If iWaitMins > 30 Then iWaitMins = 30
                        frmSearch.Text = status_now & " pausing " & iWaitMins & " mins from " & Format(Now, "General date")
                        Application.DoEvents()
                        ResponsiveSleep(iWaitMins * 60000, 3000)
                    ElseIf ex.Message.IndexOf("500") >= 0 Then 'Skip to next page
                        ' On the first 500 the code waits one minute and retries the same page. A
                        ' second 500 in a row skips that page without waiting.
                        If iErrorCount > 0 Then
                            iStartResultNum += 25
                            iErrorCount = 0
                        Else
                            iErrorCount += 1
                            frmSearch.Text = status_now & " pausing " & iWaitMins & " mins from " & Format(Now, "General date")
                            Application.DoEvents()
                            ResponsiveSleep(60000, 3000)
                        End If
                    Else
                        ' For any other error the code waits five minutes. From the second failure
                        ' in a row onward, the page is also skipped each time.
                        If iErrorCount > 0 Then iStartResultNum += 25
                        iErrorCount += 1
                        frmSearch.Text = status_now & " unknown error - pausing 5 mins from " & Format(Now, "General date")
                        Application.DoEvents()
                        ResponsiveSleep(300000, 3000)
                    End If
                End Try
                ' A blank line separates each request block in the JSON file.
                swJson.WriteLine()
                frmSearch.sbrStatusBar.Text = iQueriesWithThisBaseURL & " queries with base URL " & sGotURL
                ' The pass ends at offset 5000 (200 requests); after more than 2 failures in a row
                ' in pass 2, or more than 100 in pass 1; when the offset passes the total; or when
                ' results reach a positive total. In that last test, And binds tighter than Or.
                Application.DoEvents()
            Loop Until iStartResultNum >= 5000 Or (iErrorCount > 2 And iSortedBy = 2) _
                    Or (iErrorCount > 100 And iSortedBy = 1) _
                    Or (iStartResultNum > iTotalBlockResultsThisQuery) _
                    Or iResultsThisQueryCount >= iTotalBlockResultsThisQuery And iTotalBlockResultsThisQuery > 0
            ' A second pass runs only when the option is on, the total is over 5000, and the last
            ' page held fewer than the total minus 10. For example, a total of 12000 stops pass 1
            ' at offset 5000 and then restarts from the oldest end.
            If iSortedBy = 2 Or bGetDoubleResultsUsingSearchOrder = False Or iGotRecords >= iTotalBlockResultsThisQuery - 10 Or iTotalBlockResultsThisQuery <= 5000 Then Exit Do
        Loop
        ' This is reached after the passes end through their Until conditions, and it gives the
        ' same request count as the exits inside the loop.
        Return iQueriesWithThisBaseURL
    End Function

    ''' <summary>
    ''' Builds a cursor-paged request URL with the same query rules as the page-number runner. The
    ''' sort string goes before httpAccept, and the URL ends in "&amp;cursor=" so the caller can
    ''' append the cursor value. The query text is returned to the caller through sQuery.
    ''' </summary>
    Private Function s_MakeScopusBaseQueryURLWithCursor(ByRef sBaseURL As String, ByRef sAPI As String, _
                                                        ByRef sCompleteURLUptoStart As String, _
                                           ByRef sFullQuery As String, ByRef sAuthLastName As String, ByRef sSubjArea As String, ByRef sDateRange As String, ByRef sFieldsToReturn As String, _
                                                        ByRef sQuery As String, ByRef sSortString As String) As String
        If sCompleteURLUptoStart <> "" Then
            ' A complete URL is returned unchanged, with no sort string added and sQuery left as
            ' it was.
            Return sCompleteURLUptoStart
        Else
            If sFullQuery <> "" Then
                ' Here the full query also replaces any author or subject-area terms.
                sQuery = sFullQuery.Trim.Replace("&#34;", "'").Replace("&", "%26").Replace("#", "%23").Replace(" ", "%20")
            Else
                If sAuthLastName <> "" Then sQuery = "AUTHLASTNAME(" & sAuthLastName.Trim & ")"
                If sSubjArea <> "" Then
                    If sQuery <> "" Then sQuery &= "%20AND%20"
                    sQuery &= "SUBJAREA(" & sSubjArea.Trim.ToUpper & ")"
                End If
            End If
            Dim sAdditionalFields As String = ""
            If sFieldsToReturn <> "" Then sAdditionalFields = "&field=" & sFieldsToReturn.Trim
            If sDateRange <> "" Then sAdditionalFields &= "&date=" & sDateRange.Trim
            sQuery &= sAdditionalFields
            ' The date and field parameters are already in sQuery, so they come before the API key
            ' in the URL.
            Return sBaseURL & sQuery & "&apikey=" & sAPI & sSortString & "&httpAccept=application/json&view=COMPLETE&count=25&cursor="
        End If
    End Function


End Module
