' Runs Scopus searches against the Elsevier search API and turns each returned JSON page into
' tab-separated rows. i_ScopusRunQueryAndSaveResults builds a URL prefix, appends the encoded
' cursor, downloads each page with WebClient, writes the raw page to the JSON stream and passes it
' to ExtractScopusRecords. ExtractScopusRecords parses the records with twitter.s_GetJsonValue,
' writes rows only for IDs that b_ScopusRecordPreviouslyGot reports as new, and hands back the
' next cursor. HTTP failures are sorted by the status code found in the exception message, which
' decides whether to wait, restart under another sort order, or stop. The Scopus header writer
' emits the same 25 columns in the same order as those rows, and the key and parameter prompts
' gather the API key and a duplicate-handling choice before any query runs.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Module WoSandScopus

   ''' <summary>
   ''' Runs one query to completion with Scopus cursor paging. Each pass sends the current cursor,
   ''' saves the raw JSON and the extracted rows, and takes the next cursor from
   ''' ExtractScopusRecords. The return value counts HTTP requests attempted, failed ones included,
   ''' because iResultsReturned is incremented before the download. When bOnePageOfResultsPerQuery
   ''' is True the function stops after the first page that downloads without an exception.
   ''' </summary>
   Public Function i_ScopusRunQueryAndSaveResults(ByRef sCompleteURLUptoStart As String, ByRef sAPI As String, ByRef sFullQuery As String, ByRef sAuthLastName As String, _
                                       ByRef sSubjArea As String, ByRef sDateRange As String, ByRef sFieldsToReturn As String, ByVal bOnePageOfResultsPerQuery As Boolean, ByRef swJson As System.IO.StreamWriter, ByRef swTable As System.IO.StreamWriter, ByRef swLog As System.IO.StreamWriter, ByRef frmSearch As Search) As Integer
      'Description: Returns the number of queries submitted to Scopus.

      Dim sSearch As String, iResultsExtracted As Integer, iTotalAvailableResults As Integer, sQuery As String
      Dim iResultsThisTime As Integer, iTotalResults As Integer, iCitationsGotThisTime As Integer
      Dim sPage As String

      Dim sBase As String
      Dim sHTTP As String

      Dim iConsecErrors As Integer = 0
      ' The wait is in minutes and is multiplied by 60000 for ResponsiveSleep. It goes back to 1
      ' after each page that downloads without an exception and does not end the query.
      Dim iTimeToWaitIfError As Integer = 1

      ' The cursor starts as "*", which requests the first page of a cursor search.
      ' ExtractScopusRecords replaces it with the page's @next value, or with an empty string when
      ' the page has no cursor key.
      Dim sCursor As String
      ' This flag is True only after an exception. That keeps the empty-cursor exit at the bottom
      ' of the loop from firing on a failed request.
      Dim bProcessing25 As Boolean
      Dim sURL As String
      Dim iResultsReturned As Integer
      ' Counts the alternative sort orders tried after repeated 500 errors, from 0 up to 3.
      Dim iBackPass As Integer

      sBase = "https://api.elsevier.com/content/search/scopus?query="
      sQuery = ""
      ' The form's starting title is kept so that each status update replaces the previous one
      ' instead of piling onto it.
      sSearch = frmSearch.Text

      ' sHTTP is used as a prefix with the encoded cursor appended, so the built URL must end
      ' exactly where the cursor value belongs. The first pass sorts by cover date, newest first.
      sHTTP = s_MakeScopusBaseQueryURLWithCursor(sBase, sAPI, sCompleteURLUptoStart, sFullQuery, sAuthLastName, sSubjArea, sDateRange, sFieldsToReturn, sQuery, "&sort=-coverDate")

      ' Without a JSON stream no request is sent and 0 is returned.
      If swJson Is Nothing Then
         MsgBox("No write stream so not submtting " & sHTTP)
         Return 0
      End If

      sCursor = "*"
      bProcessing25 = False
      If sHTTP.IndexOf(" ") > 0 Then
         sHTTP = sHTTP.Replace(" ", "%20")
      End If

      Do
         ' The URL prefix and cursor are written before each request, so the JSON file shows which
         ' request produced the page or error text that follows.
         swJson.WriteLine(sHTTP & sCursor)
         Try
            frmSearch.Text = sSearch & " Requesting more results. Got " & iResultsExtracted & " results out of max: " & iTotalAvailableResults & " [cursors]"
            Application.DoEvents()

            ' The cursor is encoded because it is placed in the query string.
            sURL = sHTTP & zPARSEURL.s_URLEncode(sCursor)
            swLog.Write(sURL)

            iResultsReturned += 1

            bProcessing25 = False
            Dim streamIn As IO.Stream, stream As IO.StreamReader
            Dim wcDownload As System.Net.WebClient = New System.Net.WebClient

            ' An HTTP error status is raised as an exception from OpenRead. The Catch block
            ' searches that exception's message for the status code.
            streamIn = wcDownload.OpenRead(sURL)
            stream = New IO.StreamReader(streamIn)
            sPage = stream.ReadToEnd
            streamIn.Close()

            'Save the original results code from Scopus (json)
            swJson.WriteLine(sPage)
            ' Sets iResultsThisTime to the number of rows written, with duplicates excluded. Sets
            ' iTotalResults from opensearch:totalResults and replaces sCursor with the next
            ' cursor.
            ExtractScopusRecords(sPage, swTable, iResultsThisTime, iTotalResults, iCitationsGotThisTime, sQuery, Nothing, 0, sCursor)
            iResultsExtracted += iResultsThisTime
            swLog.WriteLine(vbTab & iResultsThisTime & vbTab & iResultsExtracted & vbTab & iTotalResults & vbTab & iTotalAvailableResults & vbTab & Format(Now, "General Date"))

            ' Yellow marks an error shown in lblInfo. After a successful page it turns orange, so
            ' the earlier message stays visible but in a different colour.
            If frmSearch.lblInfo.BackColor = Color.Yellow Then
               frmSearch.lblInfo.BackColor = Color.Orange
            End If

            ' Only the first page's total becomes the target; later totals are ignored. If that
            ' first total is 0, or -1 after a parse failure, the next check returns at once
            ' because 0 >= 0 and 0 >= -1.
            If iTotalAvailableResults = 0 Then
               iTotalAvailableResults = iTotalResults
            End If
            ' Duplicates are not counted in iResultsExtracted, so this check may never be met. In
            ' that case paging goes on until the cursor runs out or another stop applies.
            If iResultsExtracted >= iTotalAvailableResults Then Return iResultsReturned

            ' An empty cursor after a successful page means there is no next page.
            If sCursor = "" Then
               Return iResultsReturned
            End If

            ' A page with no new rows counts as an error and triggers a pause of the current wait.
            ' While no back pass has been made, the third such page in a row ends the query: the
            ' count goes 1, then 2, and on the third page 2 > 1 returns.
            If iResultsThisTime = 0 Then
               If iConsecErrors > 1 AndAlso iBackPass = 0 Then
                  Return iResultsReturned   'Retry option has not been turned on if get back 0 results
               End If
               iConsecErrors += 1
               modBasicFileOperations.ResponsiveSleep(iTimeToWaitIfError * 60000, 3000)
            Else
               iConsecErrors = 0
            End If
            If bOnePageOfResultsPerQuery = True Then
               Return iResultsReturned
            End If

            ' A clean page cancels any wait that 429 or 503 errors built up.
            iTimeToWaitIfError = 1

         Catch ex As Exception
            'Failed this time so retry?
            bProcessing25 = True
            ' The error text goes into the JSON file after the request URL, in place of a page.
            swJson.WriteLine(ex.Message)
            swLog.WriteLine(vbTab & "0" & vbTab & iResultsExtracted & vbTab & vbTab & iTotalAvailableResults & vbTab & Format(Now, "General Date") & vbTab & ex.Message)
            frmSearch.lblInfo.Text = ex.Message & vbCrLf & sURL
            frmSearch.lblInfo.BackColor = Color.Yellow
            swLog.WriteLine(vbTab & iConsecErrors & " fails. " & vbTab & Format(Now, "General date") & vbTab & ex.Message)
            Application.DoEvents()

            ' A 403 ends this query at once, after a blank separator line in the JSON file.
            If ex.Message.IndexOf("403") >= 0 Then '403 errors might mean need to rearrange search due to timeouts?
               swJson.WriteLine()
               Return iResultsReturned

            ElseIf ex.Message.IndexOf("429") >= 0 Then    'too many requests
               ' Each 429 adds 60 minutes to the wait, capped at 780 minutes (12 * 65). Starting
               ' from 1, the waits run 61, 121, 181 and so on. The consecutive-error count is
               ' cleared, so throttling alone never triggers the more-than-five-errors exit.
               iTimeToWaitIfError += 60
               If iTimeToWaitIfError > 12 * 65 Then iTimeToWaitIfError = 12 * 65
               frmSearch.sbrStatusBar.Text = "ResultsGotSoFar:" & iResultsExtracted & " TotalResultsToGet: " & iTotalAvailableResults
               Application.DoEvents()
               frmSearch.Text = sSearch & " pausing " & iTimeToWaitIfError & " mins from " & Format(Now, "General date")
               Application.DoEvents()
               modBasicFileOperations.ResponsiveSleep(iTimeToWaitIfError * 60000, 3000)
               iConsecErrors = 0
            ElseIf ex.Message.IndexOf("503") >= 0 Then
               ' A 503 doubles the wait and caps it at 30 minutes, giving 2, 4, 8, 16, then 30
               ' from a start of 1. A wait already raised by 429 drops to 30. The
               ' consecutive-error count is left unchanged.
               iTimeToWaitIfError = iTimeToWaitIfError * 2
               If iTimeToWaitIfError > 30 Then iTimeToWaitIfError = 30     '30 mins
               frmSearch.Text = sSearch & " pausing " & iTimeToWaitIfError & " mins from " & Format(Now, "General date")
               Application.DoEvents()
               modBasicFileOperations.ResponsiveSleep(iTimeToWaitIfError * 60000, 3000)

            ElseIf ex.Message.IndexOf("400") >= 0 Then
               ' A 400 on the first page always returns, because the "*" cursor has length 1.
               If sCursor.Length <> 40 Then      'assume a result-seeking search if 40 chars
                  Return iResultsReturned
               End If

               ' Yes changes nothing, so the same cursor is retried on the next pass. No ends this
               ' query. Cancel closes the JSON and log streams and stops the whole program with
               ' End.
               Select Case MsgBox("Bad query!" & vbCrLf & "Cursor: " & sCursor & vbCrLf & "URL:" & sURL & vbCrLf & "Try this query again? No to skip to the next query and Cancel to shut down up.", MsgBoxStyle.YesNoCancel)
                  Case MsgBoxResult.Yes
                  Case MsgBoxResult.No
                     swJson.WriteLine()
                     Return iResultsReturned
                  Case MsgBoxResult.Cancel
                     swJson.WriteLine()
                     swJson.Close()
                     swLog.Close()
                     End
               End Select
            ElseIf ex.Message.IndexOf("500") >= 0 Then
               ' Each 500 adds one to the consecutive-error count and pauses one minute. At every
               ' second consecutive 500, the query restarts from cursor "*" under the next sort
               ' order: cover date ascending, then publication name descending, then ascending.
               ' After three restarts no case matches, so the count climbs to 4 and the next 500
               ' returns.
               If iConsecErrors > 3 Then
                  'No wait if 500 Internal server error after 3 goes=get on with results
                  Return iResultsReturned
               Else
                  iConsecErrors += 1
                  frmSearch.Text = sSearch & " pausing 1 min from " & Format(Now, "General date")
                  Application.DoEvents()
                  modBasicFileOperations.ResponsiveSleep(60000, 3000)
                  If iConsecErrors = 2 Then
                     Select Case iBackPass
                        Case 0
                           ' %2B is the encoded plus sign, so the ascending-sort marker is not
                           ' read as a space. iResultsExtracted and the fixed target carry over
                           ' into the restarted pass.
                           sHTTP = s_MakeScopusBaseQueryURLWithCursor(sBase, sAPI, sCompleteURLUptoStart, sFullQuery, sAuthLastName, sSubjArea, sDateRange, sFieldsToReturn, sQuery, "&sort=%2BcoverDate")
                           sCursor = "*"  'Reset the start point
                           iBackPass += 1
                           iConsecErrors = 0
                        Case 1
                           sHTTP = s_MakeScopusBaseQueryURLWithCursor(sBase, sAPI, sCompleteURLUptoStart, sFullQuery, sAuthLastName, sSubjArea, sDateRange, sFieldsToReturn, sQuery, "&sort=-publicationName")
                           sCursor = "*"  'Reset the start point
                           iBackPass += 1
                           iConsecErrors = 0
                        Case 2
                           sHTTP = s_MakeScopusBaseQueryURLWithCursor(sBase, sAPI, sCompleteURLUptoStart, sFullQuery, sAuthLastName, sSubjArea, sDateRange, sFieldsToReturn, sQuery, "&sort=%2BpublicationName")
                           sCursor = "*"  'Reset the start point
                           iBackPass += 1
                           iConsecErrors = 0
                     End Select
                  End If
               End If
            Else
               ' Any other error counts toward the more-than-five-errors exit and pauses five
               ' minutes (300000 ms).
               iConsecErrors += 1
               frmSearch.Text = sSearch & " unknown error - pausing 5 mins from " & Format(Now, "General date")
               Application.DoEvents()
               modBasicFileOperations.ResponsiveSleep(300000, 3000)
            End If
         End Try
         ' A blank line closes each request's block in the JSON file.
         swJson.WriteLine()
         frmSearch.sbrStatusBar.Text = iResultsReturned & " queries with base URL " & sURL
         Application.DoEvents()

         ' The loop stops when any of these holds: more than five errors in a row; the cursor is
         ' exhausted after a successful page; the target is reached; or, once a total is known, a
         ' short page arrives within 25 of the target. For example, with a total of 1000, 980
         ' extracted and a page of 12, it stops.
         If iConsecErrors > 5 Then
            Exit Do
         ElseIf sCursor = "" And bProcessing25 = False Then
            Exit Do
         ElseIf iResultsExtracted >= iTotalAvailableResults AndAlso iTotalAvailableResults > 0 Then
            Exit Do
         ElseIf iResultsExtracted >= iTotalAvailableResults - 25 AndAlso iResultsThisTime < 25 AndAlso iTotalAvailableResults > 0 Then
            Exit Do
         End If
      Loop
      ' Reached only through Exit Do. Every other way out returns from inside the Try or Catch
      ' block.
      Return iResultsReturned
   End Function


   ''' <summary>
   ''' Offset-based paging instead of a cursor. It puts an increasing start value into the
   ''' &amp;start= placeholder, asks for 25 records per request, and adds to the ByRef totals and
   ''' citation counts.
   ''' </summary>
   Public Function i_SciverseRunQuery_unused(ByRef sCompleteURLUptoStart As String, ByRef sAPI As String, ByRef sFullQuery As String, ByRef sAuthLastName As String, _
                                       ByRef sSubjArea As String, ByRef sDateRange As String, ByRef sFieldsToReturn As String, _
                                       ByRef swTable As IO.StreamWriter, ByRef iTotalResults As Integer, ByRef iTotalCitations As Integer, ByRef sIssueCitations As String, ByRef frmSearch As Search) As Integer
      'Description: Returns the number of queries submitted to Scopus.

      Dim sPage As String, iResultsExtracted As Integer, iTotalAvailableResults As Integer
      Dim iResultsThisTime As Integer, iTotalFound As Integer
      Dim iStart As Integer
      Dim iTimeToWaitIfError As Integer = 10
      Dim iTimeSinceLastError As Integer
      Dim sSearch As String, sHTTP As String
      Dim iCitationsExtracted As Integer
      Dim iRound As Integer
      Dim bReturnPreviousValue As Boolean
      Dim iResultsReturned As Integer
      Dim sOneUp As String = ""
      Dim sURL As String
      Dim sCursor As String

      sSearch = frmSearch.Text
      bReturnPreviousValue = False
      ' The ByRef outputs are cleared on entry, so the totals cover only this call.
      iTotalResults = 0
      iTotalCitations = 0
      sIssueCitations = ""

      Dim sBaseQ As String = "https://api.elsevier.com/content/search/scopus?query="
      Dim sFullQ As String = ""

      ' A complete URL up to start= takes priority and is used as it stands. Otherwise the query
      ' comes from sFullQuery, or from author last name and subject area joined by an encoded AND.
      If Not sCompleteURLUptoStart = "" Then
         sHTTP = sCompleteURLUptoStart
      Else
         If Not sFullQuery = "" Then
            sFullQ = sFullQuery.Trim
         Else
            If Not sAuthLastName = "" Then
               sFullQ = "AUTHLASTNAME(" & sAuthLastName.Trim & ")"
            End If
            If Not sSubjArea = "" Then
               If Not sFullQ = "" Then sFullQ &= "%20AND%20"
               sFullQ &= "SUBJAREA(" & sSubjArea.Trim.ToUpper & ")"
            End If
         End If

         Dim sExtras As String = ""
         If Not sFieldsToReturn = "" Then sExtras = "&field=" & sFieldsToReturn.Trim
         If Not sDateRange = "" Then sExtras = "&date=" & sDateRange.Trim

         ' The extras become part of sFullQ, which is also written as the Query column. When a
         ' complete URL was given, sFullQ stays empty and so does that column.
         sFullQ &= sExtras

         'The basic URL for queries - just need to add the start number onto the end.
         'Chose the most complete view for the basic query
         sHTTP = sBaseQ & sFullQ & "&apikey=" & sAPI & "&httpAccept=application/json&view=COMPLETE&count=25&start="
      End If

      iRound = 0

      Do
         iStart = 0
         iTimeSinceLastError = 0
         iRound += 1     'if round=2 then get from date of last record retrieved

         ' This runs only when bReturnPreviousValue is True. Round 1 appends a newest-first
         ' cover-date sort and refuses URLs that already mention coverDate. Round 2 switches the
         ' sort to ascending, so the second round reads from the other end.
         If bReturnPreviousValue = True Then
            If iRound = 1 Then
               If sHTTP.IndexOf("coverDate") > 0 Then
                  MsgBox("Can't process query using get double results option - has coverDate in URL " & sHTTP)
                  End
               End If
               sHTTP = sHTTP & "&sort=-coverDate"
            Else
               sHTTP = sHTTP.Replace("&sort=-coverDate", "&sort=+coverDate")
            End If
         End If

         If sHTTP.IndexOf(" ") > 0 Then
            sHTTP = sHTTP.Replace(" ", "%20")
         End If
         Do
            iTimeSinceLastError = 0
            Try
               frmSearch.Text = sSearch & " Requesting results from " & iStart & ". Got " & iResultsExtracted & " results out of max: " & iTotalAvailableResults
               Application.DoEvents()

               ' The template keeps the bare placeholder, and each request fills it in: an iStart
               ' of 50 gives &start=50.
               sURL = sHTTP.Replace("&start=", "&start=" & iStart)

               'Start the query going, and add 1 to the count of queries carried out
               iResultsReturned += 1

               Dim streamIn As IO.Stream, stream As IO.StreamReader
               Dim wcDownload As System.Net.WebClient = New System.Net.WebClient

               streamIn = wcDownload.OpenRead(sURL)
               stream = New IO.StreamReader(streamIn)
               sPage = stream.ReadToEnd
               streamIn.Close()

               ExtractScopusRecords(sPage, swTable, iResultsThisTime, iTotalFound, iCitationsExtracted, sFullQ, Nothing, 0, sCursor)
               iTotalResults += iResultsThisTime
               iTotalCitations += iCitationsExtracted
               iResultsExtracted += iResultsThisTime

               ' The first page's total becomes the target.
               If iTotalAvailableResults = 0 Then iTotalAvailableResults = iTotalFound
               If iResultsExtracted >= iTotalAvailableResults Then
                  Exit Function
               End If

               ' The offset advances only once a positive total is known. With 100 available,
               ' pages are read at 0, 25, 50 and 75, and the function exits when iStart reaches
               ' 100, since 100 >= 99.
               If iTotalAvailableResults > 0 Then iStart += 25
               If iStart >= iTotalAvailableResults - 1 Then
                  Exit Function
               End If
               If iResultsThisTime = 0 Then
                  iTimeSinceLastError += 1
               Else
                  iTimeSinceLastError = 0
               End If
            Catch ex As Exception

               If ResultsFilesProcessing.bgVerbose Then
                  MsgBox("Error extracting Sciverse infromation:" & vbCrLf & sURL & vbCrLf & ex.Message, , "i_SciverseRunQuery")
               End If
               frmSearch.lblInfo.Text = ex.Message & vbCrLf & sURL
               frmSearch.lblInfo.BackColor = Color.Yellow
               ' A 403 ends the run immediately.
               If ex.Message.IndexOf("403") >= 0 Then
                  Return iResultsReturned
               End If
               If ex.Message.IndexOf("429") >= 0 Then    'too many requests
                  ' A 429 doubles the wait from its starting 10 minutes (20, 40, 80 and so on,
                  ' capped at 780) and retries the same offset.
                  iTimeToWaitIfError = iTimeToWaitIfError * 2
                  If iTimeToWaitIfError > 12 * 65 Then iTimeToWaitIfError = 12 * 65
                  sOneUp = "Pausing " & iTimeToWaitIfError & " mins from " & Format(Now, "General date")
                  frmSearch.Text = sSearch & " " & sOneUp
                  frmSearch.sbrStatusBar.Text = sOneUp
                  Application.DoEvents()
                  modBasicFileOperations.ResponsiveSleep(iTimeToWaitIfError * 60000, 30000)
               Else
                  ' Any other error skips this 25-record page by advancing the offset, so those
                  ' records are not fetched.
                  iStart = iStart + 25
                  iTimeSinceLastError += 1
               End If
            End Try
            frmSearch.sbrStatusBar.Text = iResultsReturned & " queries with base URL " & sURL
            ' The inner loop next ends when the offset passes the total or reaches 5000, when the
            ' target is met, or at the round's error limit. The outer loop runs a second round
            ' only if bReturnPreviousValue is True, at least 5000 are available, and the last page
            ' held fewer records than the total.
            Application.DoEvents()
         Loop Until (iTimeSinceLastError > 2 And iRound = 2) OrElse (iTimeSinceLastError > 100 And iRound = 1) OrElse iStart > iTotalAvailableResults OrElse iStart >= 5000 OrElse (iResultsExtracted >= iTotalAvailableResults AndAlso iTotalAvailableResults > 0)

      Loop Until iRound = 2 OrElse bReturnPreviousValue = False OrElse iResultsThisTime >= iTotalAvailableResults OrElse iTotalAvailableResults < 5000

      Return iResultsReturned
   End Function

   ''' <summary>
   ''' Writes the 25 column names in the same order as the fields ExtractScopusRecords writes for
   ''' each row. sExtra is appended straight after Orcids, so it must begin with its own tab to form
   ''' extra columns.
   ''' </summary>
   Public Sub WriteScopusApiTableHeader(ByRef swOut As IO.StreamWriter, ByRef sExtra As String)
      swOut.WriteLine("ScopusId" & vbTab & "Title" & vbTab & "Publication" & vbTab & "ISSN" & vbTab & "Vol" & vbTab & _
                   "Issue" & vbTab & "PageRange" & vbTab & "Type" & vbTab & "SubType" & vbTab & "Doi" & vbTab & "Date" & vbTab & _
                   "Description" & vbTab & _
                   "Keywords" & vbTab & "CitedBy" & vbTab & "AuthorNames" & vbTab & _
                   "AuthorFirstNames" & vbTab & "AuthorIDs" & vbTab & "AuthorAffilIDs" & vbTab & _
                   "AffiliationIDs" & vbTab & "AffiliationNames" & vbTab & "AffiliationCountries" & vbTab & "Query" & vbTab & "OA" & vbTab & "Funding" & vbTab & "Orcids" & sExtra)
   End Sub

   ''' <summary>
   ''' The first 21 columns match the Scopus header apart from the ID name. PubMed ID and four date
   ''' columns then replace Query, OA, Funding and Orcids.
   ''' </summary>
   Public Sub WritePmcTableHeader(ByRef swOut As IO.StreamWriter, ByRef sExtra As String)
      swOut.WriteLine("PmcId" & vbTab & "Title" & vbTab & "Publication" & vbTab & "ISSN" & vbTab & "Vol" & vbTab & _
                   "Issue" & vbTab & "PageRange" & vbTab & "Type" & vbTab & "SubType" & vbTab & "Doi" & vbTab & "Date" & vbTab & _
                   "Description" & vbTab & _
                   "Keywords" & vbTab & "CitedBy" & vbTab & "AuthorNames" & vbTab & _
                   "AuthorFirstNames" & vbTab & "AuthorIDs" & vbTab & "AuthorAffilIDs" & vbTab & _
                   "AffiliationIDs" & vbTab & "AffiliationNames" & vbTab & "AffiliationCountries" & vbTab & _
                   "PubMedId" & vbTab & "DateReceived" & vbTab & "DateRevised" & vbTab & "DateAccepted" & vbTab & "DatePubMed" & sExtra)
   End Sub

   ''' <summary>
   ''' Prompts for the API key. The dialog title and default text are chosen by matching this
   ''' machine's IPv4 address string against fixed address fragments, and later matches override
   ''' earlier ones. A few shortcut words typed into the box are replaced by stored keys. Any other
   ''' entry shorter than 32 characters is rejected with a message and False. The one exception is
   ''' an empty entry, which is accepted when bWarnIfBlank is False.
   ''' </summary>
   Public Function b_SciVerseAPIKeyGet(ByRef sAPIKey As String, Optional bWarnIfBlank As Boolean = True) As Boolean
      Dim sIP As String, sHostName As String
      Dim sDefaultKey As String = ""
      Dim sTitle As String

      Try
         sHostName = System.Net.Dns.GetHostName()
         sIP = System.Net.Dns.GetHostEntry(sHostName).AddressList(0).ToString
         sIP = FileDownload.s_GetIPv4Address()
      Catch ex As Exception
         ' With this text in sIP, none of the address fragments match, so the generic title and an
         ' empty default are used.
         sIP = "[Connection error or no internet connection?]"
      End Try

      sTitle = "Request an API key from Scopus"
      If sIP.IndexOf("203.0.113") >= 0 Then sTitle = "D nata; P new sml serv"
      If sIP.IndexOf("203.0.113.25") >= 0 Then
         sTitle = "P this one multi-disk 2019"
         sDefaultKey = "Priya"
      End If
      If sIP.IndexOf("203.0.113.42") >= 0 Then
         sTitle = "D external HDD"
         sDefaultKey = "Dan"
      End If
      If sIP.IndexOf("203.0.113.127") >= 0 Then
         sTitle = "M v old work, this one"
         sDefaultKey = "Mark"
      End If
      If sIP.IndexOf("172.16.105.51") >= 0 Then
         sTitle = "Partner key"
         sDefaultKey = "Partner"
      End If

      sAPIKey = InputBox("Enter your SciVerse API Key", sTitle, sDefaultKey)
      Select Case sAPIKey
         Case "Mark"
            sAPIKey = "YOUR_SCOPUS_API_KEY_1"
         Case "Dan"
            sAPIKey = "YOUR_SCOPUS_API_KEY_2"
         Case "Priya"
            sAPIKey = "YOUR_SCOPUS_API_KEY_3"
         Case "Partner"
            sAPIKey = "YOUR_SCOPUS_API_KEY_4"
         Case Else
            If sAPIKey.Length < 32 AndAlso (bWarnIfBlank OrElse sAPIKey <> "") Then
               MsgBox("Your API key seems to be too short to be valid, sorry.")
               Return False
            End If
      End Select
      Return True
   End Function

   ''' <summary>
   ''' Gets the key first and returns False without asking anything else if that fails. The flag
   ''' defaults to True, and only a No answer sets it to False; the two prompts differ only in
   ''' mentioning multiple files.
   ''' </summary>
   Public Function b_ScopusParametersGet(ByRef sAPIKey As String, ByRef bForgetResultsForDifferentQueries As Boolean, ByVal bUsingMultipleFiles As Boolean) As Boolean
      If b_SciVerseAPIKeyGet(sAPIKey) = False Then
         Return False
      End If
      bForgetResultsForDifferentQueries = True
      If bUsingMultipleFiles = True Then
         If MsgBox("Do you want save the same results again for different queries (whether or not if they are in different files) if they match?" & vbCrLf & "This is ignored for results from multiple consecutive queries with different years." & vbCrLf & "YES unless you have multiple overlapping queries with the goal of a single common result set", MsgBoxStyle.YesNo) = MsgBoxResult.No Then bForgetResultsForDifferentQueries = False
      Else
         If MsgBox("Do you want save the same results again for different queries if they match?" & vbCrLf & "This is ignored for results from multiple consecutive queries with different years." & vbCrLf & "YES unless you have multiple overlapping queries with the goal of a single common result set", MsgBoxStyle.YesNo) = MsgBoxResult.No Then bForgetResultsForDifferentQueries = False
      End If

      Return True
   End Function

   ''' <summary>
   ''' Parses a saved JSON page from disk the same way as a live page. The Query column is empty,
   ''' issues are not tracked, and the returned cursor is discarded.
   ''' </summary>
   Public Sub ExtractScopusRecordsFromJsonFile(ByRef sJsonFile As String, ByRef swOut As IO.StreamWriter,
                                               ByRef iResultsExtracted As Integer, ByRef iTotalResults As Integer)
      Dim swPage As New IO.StreamReader(sJsonFile)
      Dim sPage As String, iFirstCitation As Integer, sCursor As String
      sPage = swPage.ReadToEnd
      swPage.Close()

      ExtractScopusRecords(sPage, swOut, iResultsExtracted, iTotalResults, iFirstCitation, "", Nothing, 0, sCursor)
   End Sub


   ''' <summary>
   ''' iResultsExtracted counts only the rows written. iCitationsGotThisTime sums citedby-count over
   ''' every record, including duplicates that are skipped.
   ''' </summary>
   Public Sub ExtractScopusRecords(ByRef sJson As String, ByRef swOut As IO.StreamWriter,
                                    ByRef iResultsExtracted As Integer, ByRef iTotalResults As Integer,
                                    ByRef iCitationsGotThisTime As Integer, ByRef sQuery As String, ByRef jIssues As JournalIssues,
                                    ByRef iIssueID As Integer, ByRef sCursor As String)
      'Takes a page of Scopus search results (json), extracts the individual records
      'and writes each one as a tab-separated line to swOut

      Dim iHeadPos As Integer
      Dim sCurrentRecord As String
      Dim iStart As Integer
      Dim iStartPos As Integer
      Dim sOpenAccess As String
      Dim sPubMonth As String
      Dim sTitle As String, sDocType As String, sPubType As String
      Dim sPublisher As String, sIssn As String, sVolume As String, IssueNum As String, sPageNum As String
      Dim sAut As String
      Dim sFirstNames As String
      Dim sAuthorIds As String
      Dim sAuthAffils As String
      Dim sAffilIds As String
      Dim sAffilNames As String
      Dim sAffilCountries As String
      Dim sCitedByCount As String
      Dim sScopusId As String
      Dim sDoi As String
      Dim sAbstract As String
      Dim sKeyWds As String
      Dim sFundAcr As String
      Dim sFundNo As String
      Dim sFundSponsor As String
      Dim sFunding As String, sOrcid As String
      iResultsExtracted = 0
      iCitationsGotThisTime = 0


      Try
         ' A failed parse sets the total to -1.
         iTotalResults = Val(twitter.s_GetJsonValue(sJson, "opensearch:totalResults", 1, sJson.Length))
      Catch ex As Exception
         iTotalResults = -1
      End Try

      ' Pages under 50 characters return before sCursor is touched, so the caller keeps its
      ' previous cursor.
      If sJson.Length < 50 Then Return

      sCursor = ""
      ' The next cursor is read only when a "cursor" key is present. Otherwise sCursor stays
      ' empty, which the caller treats as the end of results.
      iStart = sJson.IndexOf("""cursor"":")
      If iStart > 0 Then
         sCursor = twitter.s_GetJsonValue(sJson, "@next", 0, sJson.Length)
      End If

      ' Records are split at successive "dc:identifier" keys. Each slice runs from one key to the
      ' next, or to the last character for the final record.
      iHeadPos = sJson.IndexOf("""dc:identifier""")

      Do
         iStartPos = iHeadPos
         If iStartPos < 0 Then Return
         iHeadPos = sJson.IndexOf("""dc:identifier""", iStartPos + 1)
         ' Setting the end to the last index also marks the final record, and the loop condition
         ' uses that to stop.
         If iHeadPos < 0 Then
            iHeadPos = sJson.Length - 1
         End If
         ' The slice starts one character before the key's opening quote, and its length is the
         ' next position minus the current one. For keys at 100 and 900 it covers characters 99
         ' through 898.
         sCurrentRecord = sJson.Substring(iStartPos - 1, iHeadPos - iStartPos)
         sScopusId = ""
         sTitle = ""
         sPublisher = ""
         sIssn = ""
         sVolume = ""
         IssueNum = ""
         sPageNum = ""
         sDocType = ""
         sPubType = ""
         sDoi = ""
         sPubMonth = ""
         sAbstract = ""
         sKeyWds = ""
         sCitedByCount = ""
         sAut = ""
         sFirstNames = ""
         sAuthorIds = ""
         sOrcid = ""
         sAuthAffils = ""
         sAuthorIds = ""
         sAffilIds = ""
         sAffilNames = ""
         sAffilCountries = ""

         'Extract fields
         sScopusId = twitter.s_GetJsonValue(sCurrentRecord, "dc:identifier", 0, sCurrentRecord.Length)
         sTitle = twitter.s_GetJsonValue(sCurrentRecord, "dc:title", 0, sCurrentRecord.Length)

         sPublisher = twitter.s_GetJsonValue(sCurrentRecord, "prism:publicationName", 0, sCurrentRecord.Length)
         sIssn = twitter.s_GetJsonValue(sCurrentRecord, "prism:issn", 0, sCurrentRecord.Length)
         sVolume = twitter.s_GetJsonValue(sCurrentRecord, "prism:volume", 0, sCurrentRecord.Length)
         IssueNum = twitter.s_GetJsonValue(sCurrentRecord, "prism:issueIdentifier", 0, sCurrentRecord.Length)
         sPageNum = twitter.s_GetJsonValue(sCurrentRecord, "prism:pageRange", 0, sCurrentRecord.Length)
         sDoi = twitter.s_GetJsonValue(sCurrentRecord, "prism:doi", 0, sCurrentRecord.Length)
         sAbstract = twitter.s_GetJsonValue(sCurrentRecord, "dc:description", 0, sCurrentRecord.Length)

         sPubMonth = twitter.s_GetJsonValue(sCurrentRecord, "prism:coverDate", 0, sCurrentRecord.Length)
         sCitedByCount = twitter.s_GetJsonValue(sCurrentRecord, "citedby-count", 0, sCurrentRecord.Length)
         sKeyWds = twitter.s_GetJsonValue(sCurrentRecord, "authkeywords", 0, sCurrentRecord.Length)
         sDocType = twitter.s_GetJsonValue(sCurrentRecord, "prism:aggregationType", 0, sCurrentRecord.Length)
         sPubType = twitter.s_GetJsonValue(sCurrentRecord, "subtypeDescription", 0, sCurrentRecord.Length)
         sOpenAccess = twitter.s_GetJsonValue(sCurrentRecord, "openaccess", 0, sCurrentRecord.Length)

         sFundAcr = twitter.s_GetJsonValue(sCurrentRecord, "fund-acr", 0, sCurrentRecord.Length)
         sFundNo = twitter.s_GetJsonValue(sCurrentRecord, "fund-no", 0, sCurrentRecord.Length)
         ' A fund-no of "undefined" is treated as empty.
         If sFundNo = "undefined" Then sFundNo = ""
         sFundSponsor = twitter.s_GetJsonValue(sCurrentRecord, "fund-sponsor", 0, sCurrentRecord.Length)
         ' Funding is sponsor|acronym|number, or empty when all three are empty. A sponsor X with
         ' no acronym or number gives "X||".
         If sFundSponsor = "" AndAlso sFundAcr = "" AndAlso sFundNo = "" Then
            sFunding = ""
         Else
            sFunding = sFundSponsor & "|" & sFundAcr & "|" & sFundNo
         End If
         ' This record's slice is passed with the author and affiliation variables, and the row
         ' writes those variables as they stand after the call.
         GetAuthorInformationForRecord(sCurrentRecord, sAffilIds, sAffilNames, sAffilCountries, sAut, sAuthorIds, sOrcid, sAuthAffils, sFirstNames)
         If sCitedByCount <> "" Then
            Try
               iCitationsGotThisTime += Val(sCitedByCount)
            Catch ex As Exception
            End Try
         End If

         ' Only records for which b_ScopusRecordPreviouslyGot returns False are written, counted
         ' and added to jIssues. Citations were already summed before this check.
         If b_ScopusRecordPreviouslyGot(sScopusId) = False Then
            swOut.WriteLine(sScopusId _
                     & vbTab & sTitle _
                     & vbTab & sPublisher _
                     & vbTab & sIssn _
                     & vbTab & sVolume _
                     & vbTab & IssueNum _
                     & vbTab & sPageNum _
                     & vbTab & sDocType _
                     & vbTab & sPubType _
                     & vbTab & sDoi _
                     & vbTab & sPubMonth _
                     & vbTab & sAbstract _
                     & vbTab & sKeyWds _
                     & vbTab & sCitedByCount _
                     & vbTab & sAut _
                     & vbTab & sFirstNames _
                     & vbTab & sAuthorIds _
                     & vbTab & sAuthAffils _
                     & vbTab & sAffilIds _
                     & vbTab & sAffilNames _
                     & vbTab & sAffilCountries _
                     & vbTab & sQuery _
                     & vbTab & sOpenAccess _
                     & vbTab & sFunding _
                     & vbTab & sOrcid)
            iResultsExtracted = iResultsExtracted + 1

            ' Every call in this file passes Nothing here, so this branch does not run for those
            ' calls.
            If jIssues IsNot Nothing Then
               iIssueID = jIssues.i_AddArticle(sPublisher, sVolume, IssueNum, sPubMonth, sTitle, sAut, Val(sCitedByCount), sScopusId, Nothing)
            End If
         End If
      Loop Until iHeadPos = sJson.Length - 1

   End Sub


End Module
