' Looks up book data from WorldCat for a file of ISBNs, one per line, and appends tab-separated
' results plus a raw-response log named after the results file. b_CheckWorldCatKey resolves the
' key the user enters and sets the module's production flag. WorldCatBookInfoFromISBN reads that
' flag to decide whether it must pause, and passes each XML reply to WriteWorldCatBookInfoFromISBN
' to become one row. WorldCatBookHoldingsFromISBN pages through library holdings for each ISBN,
' and s_GetOclcPageWaitAndTryAgainIfCantGet fetches each page with retries.
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Xml

Module WorldCat

    ''' <summary>
    ''' Production key for WorldCat.
    ''' </summary>
    ''' <remarks></remarks>
    Dim sgWorldCatKeyRenvevikProduction As String = "YOUR_WORLDCAT_PRODUCTION_WSKEY"

    ''' <summary>
    ''' Set only by b_CheckWorldCatKey; when it is False, WorldCatBookInfoFromISBN pauses once its
    ''' per-run counter passes 995.
    ''' </summary>
    Dim bgWorldCatKeyIsProductionKey As Boolean = False

    ''' <summary>
    ''' Returns the resolved key through the ByRef argument, so the caller receives the real key
    ''' even when a shortcut word was typed.
    ''' </summary>
    Function b_CheckWorldCatKey(ByRef sKeyOrName As String) As Boolean
        ' Reset first so a production state from an earlier call does not carry over to a
        ' different key.
        bgWorldCatKeyIsProductionKey = False
        ' Prompts again only while the entry is exactly the bare shortcut word, which needs a
        ' suffix to pick a key.
        Do
            sKeyOrName = InputBox("Enter WsKey for WorldCat. Visit the OCLC API section and register with them to get one." & vbCrLf & _
 "Please note this WorldCat limitation '(iv) use of bots, spiders, or other automated information-gathering devices or programming routines to ""mine"" or harvest material amounts of Data.'")
            If sKeyOrName.ToLower = "alex" Then
                MsgBox("Specify sandbox s or production p key and try again")
            Else
                Exit Do
            End If
        Loop

        If sKeyOrName.ToLower = "alexp" Then sKeyOrName = sgWorldCatKeyRenvevikProduction : bgWorldCatKeyIsProductionKey = True
        If sKeyOrName.ToLower = "alexs" Then sKeyOrName = "YOUR_WORLDCAT_SANDBOX_WSKEY"

        If sKeyOrName.ToLower = "robin" Then sKeyOrName = "YOUR_WORLDCAT_WSKEY"
        ' Rejects an empty entry (including a cancelled InputBox), any text with "://" after its
        ' first character, and anything under 50 characters, so short typos never reach the web
        ' service.
        If (sKeyOrName = "" OrElse sKeyOrName.IndexOf("://") > 0) OrElse sKeyOrName.Length < 50 Then MsgBox("A valid WorldCat key is needed.") : Return False
        ' Also marks the production key when it was pasted directly rather than reached through a
        ' shortcut.
        If sKeyOrName = sgWorldCatKeyRenvevikProduction Then bgWorldCatKeyIsProductionKey = True
        Return True
    End Function

    Sub WorldCatBookInfoFromISBN(ByRef sISBNFile As String, ByVal bHeaderLine As Boolean, ByRef sUsername As String, ByRef sResultFile As String, ByRef frmSearch As Search)
        Dim sLine, sURL, sXML As String, iISBNs As Integer

        Dim srISBNs As New StreamReader(sISBNFile)
        Dim swResults As New StreamWriter(sResultFile, True, System.Text.Encoding.UTF8)
        Dim swLog As New StreamWriter(modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sResultFile) & "_log.txt", True, System.Text.Encoding.UTF8)
        swResults.WriteLine("InputISBN" & vbTab & "oclcnum [editions and publishers]" & vbTab & "lccn" & vbTab & "Form" & vbTab & "Year" & vbTab & "lang" & vbTab & "ed" & vbTab & "title" & vbTab & "author" & vbTab & "publisher" & vbTab & "city" & vbTab & "url" & vbTab & "isbn")

        sLine = srISBNs.ReadLine
        ' The header is skipped only when the file has a first line, so an empty file simply ends
        ' the loop.
        If bHeaderLine And sLine IsNot Nothing Then sLine = srISBNs.ReadLine
        Do Until sLine Is Nothing
            If sLine <> "" Then
                iISBNs += 1
                ' On the 996th non-empty line the pause runs and the counter resets to 0, so the
                ' next line counts as 1; that 996th line is still fetched below.
                If iISBNs > 995 And bgWorldCatKeyIsProductionKey = False Then
                    frmSearch.Text = "Pausing 24 hours to avoid overshooting daily WorldCat limit of 1000 books per day" : System.Windows.Forms.Application.DoEvents() : ResponsiveSleep(86400000) : iISBNs = 0
                Else
                    ' One-second gap between requests.
                    frmSearch.Text = iISBNs & ": " & sLine : System.Windows.Forms.Application.DoEvents() : System.Threading.Thread.Sleep(1000)
                End If

                ' The trimmed line is used as the ISBN and the caller's user name goes in the id
                ' parameter.
                sURL = "http://xisbn.worldcat.org/webservices/xid/isbn/" & sLine.Trim & "?method=getMetadata&format=xml&fl=*&id=" & sUsername
                sXML = JSON.s_GetPageWaitAndTryAgainIfCantGetSimple(sURL, Nothing)

                If sXML <> "" Then
                    swLog.WriteLine(sXML)
                    swLog.WriteLine()
                    WriteWorldCatBookInfoFromISBN(sXML, sLine, swResults)
                Else
                    ' A failed lookup still gets a row holding only the input, so the output keeps
                    ' one row per ISBN.
                    swResults.WriteLine(sLine)
                End If
            End If
            sLine = srISBNs.ReadLine
        Loop
        srISBNs.Close()
        swResults.Close()
        swLog.Close()
    End Sub

    Sub WorldCatBookHoldingsFromISBN(ByRef sISBNFile As String, ByRef sWsKey As String, ByVal sResultFile As String, ByRef frmSearch As Search)
        ' Total line count, used only for the progress percentage.
        Dim i_ISBNs As Integer = i_CountLinesInFile(sISBNFile, False) : System.Windows.Forms.Application.DoEvents()
        ' Static, so the query time and call count persist across calls to this sub.
        Static dtQueryTime As Date = Now
        Static iOclcCallCount As Integer

        Dim sLogFile As String = modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sResultFile) & "_log.txt"
        Dim srISBNs As New StreamReader(sISBNFile)
        Dim swResults As New StreamWriter(sResultFile, True, Encoding.UTF8)
        Dim swLog As New StreamWriter(sLogFile, True, Encoding.UTF8)
        Dim sLine, sISBN, sURL, sHTML As String
        Dim iISBNs, iStartLibrary As Integer
        swResults.WriteLine("InputISBN" & Chr(9) & "Holdings")

        sLine = srISBNs.ReadLine
        Do Until sLine Is Nothing
            If sLine <> "" Then
                ' Spaces and hyphens are removed, e.g. "978-0 12" becomes "978012".
                sISBN = sLine.Trim.Replace(" ", "").Replace("-", "")
                iISBNs += 1
                ' At the 99th, 199th, ... ISBN both writers are closed and reopened in append
                ' mode, so results written so far reach the disk.
                If iISBNs Mod 100 = 99 Then
                    swResults.Close()
                    swLog.Close()
                    System.Windows.Forms.Application.DoEvents()
                    ResponsiveSleep(100)
                    swResults = New StreamWriter(sResultFile, True, Encoding.UTF8)
                    swLog = New StreamWriter(sLogFile, True, Encoding.UTF8)
                End If

                iStartLibrary = 1 : Dim iTotalNumberOfLines As Integer = 0
                Dim sURLStart As String = "http://www.worldcat.org/webservices/catalog/content/libraries/isbn/" & sISBN & _
 "?ip=203.0.113.31&servicelevel=full&maximumLibraries=100&wskey=" & sWsKey
                Dim iLibrariesReturnedFromThisPage As Integer
                ' Pages hold at most 100 libraries; 250 holdings give pages of 100, 100 and 50, so
                ' three calls totalling 250.
                Do 'repeat until returns fewer than the max hundred so we dont get next page 
                    ' Every 50,000th call across all runs passes the 24-hour value.
                    iOclcCallCount += 1 : ResponsiveSleep(dtQueryTime, 0, Nothing) : If iOclcCallCount Mod 50000 = 0 Then ResponsiveSleep(dtQueryTime, 86400, Nothing)
                    If iStartLibrary = 1 Then
                        sHTML = s_GetOclcPageWaitAndTryAgainIfCantGet(sURLStart, swResults, swLog, sResultFile, sLogFile, frmSearch)
                    Else
                        sHTML = s_GetOclcPageWaitAndTryAgainIfCantGet(sURLStart & "&startLibrary=" & iStartLibrary, swResults, swLog, sResultFile, sLogFile, frmSearch)
                    End If

                    If sHTML <> "" Then
                        iLibrariesReturnedFromThisPage = i_CountMatchingStringsInString(sHTML, "<holding>")
                        swLog.WriteLine(sISBN)
                        swLog.WriteLine(sURLStart)
                        swLog.WriteLine(sHTML)
                        swLog.WriteLine()
                    Else
                        ' An empty reply counts as zero holdings, which also ends the paging loop.
                        iLibrariesReturnedFromThisPage = 0

                        ' Logs the untrimmed-of-hyphens input line, unlike the success branch,
                        ' which logs the cleaned ISBN.
                        swLog.WriteLine(sLine.Trim) : swLog.WriteLine(sURLStart.Trim) : swLog.WriteLine()

                    End If
                    ' The next page starts 100 libraries further on.
                    iTotalNumberOfLines += iLibrariesReturnedFromThisPage : iStartLibrary += 100
                Loop Until iLibrariesReturnedFromThisPage < 100

                swResults.WriteLine(sISBN & vbTab & iTotalNumberOfLines)
                ' Shows progress, e.g. 25 of 200 gives "12.5%".
                frmSearch.Text = iISBNs & "/" & i_ISBNs & ": " & Format(iISBNs / i_ISBNs, "0.0%") & " got " & iTotalNumberOfLines & " for " & sISBN : System.Windows.Forms.Application.DoEvents()

            End If
            sLine = srISBNs.ReadLine
        Loop
        srISBNs.Close() : swResults.Close() : swLog.Close()
    End Sub

    Function s_GetOclcPageWaitAndTryAgainIfCantGet(ByVal sURL As String, ByRef swOut As StreamWriter, ByVal swLog As StreamWriter, ByRef sResultFile As String, ByRef sLogFile As String, ByRef frmSearch As Search) As String
        Dim sText As String
        ' Up to three attempts; after the third failure the function returns "".
        For iTries As Integer = 1 To 3
            Try
                Dim myWebRequest As WebRequest = WebRequest.Create(sURL)
                Using myWebResponse As WebResponse = myWebRequest.GetResponse
                    Using srH As StreamReader = New StreamReader(myWebResponse.GetResponseStream)
                        sText = srH.ReadToEnd
                    End Using
                End Using
            Catch ex As Exception
                frmSearch.sbrStatusBar.Text = ex.Message
                ' Status codes are found by searching the exception message; 400, 404 and 414
                ' return "" at once with no retry.
                If ex.Message.IndexOf("404") >= 0 OrElse ex.Message.IndexOf("414") >= 0 OrElse ex.Message.IndexOf("400") >= 0 Then sText = "" : Return sText
                ' If the user declines to give up, the 407 case falls through to the general wait
                ' below.
                If ex.Message.IndexOf("407") >= 0 Then If MsgBox("Proxy authentication required. Give up?" & vbCrLf & ex.Message, vbYesNo) = vbYes Then sText = "" : Return sText
                ' A 403 waits 24 hours before retrying; other errors wait 10, 20, then 30 seconds
                ' as iTries grows.
                If ex.Message.IndexOf("403") >= 0 Then frmSearch.Text = "Run out of Oclc API requests. Pausing 24 hours from " & Format(Now, "General date") & ". Number of pauses for this query: " & iTries.ToString & "@" & sURL : ResponsiveSleep(86400001) Else frmSearch.Text = "s_GetOclcPageWaitAndTryAgainIfCantGet " & iTries.ToString & "@" & sURL & " " & ex.Message : ResponsiveSleep(1000 * iTries * 10)
                System.Windows.Forms.Application.DoEvents()
                Continue For
            End Try
            Return sText
        Next
        sText = ""
        Return sText
    End Function

    ''' <summary>
    ''' Writes one row in the column order of the header in WorldCatBookInfoFromISBN, starting with
    ''' the raw input line.
    ''' </summary>
    Private Sub WriteWorldCatBookInfoFromISBN(ByRef sXML As String, ByRef sLine As String, ByRef swOut As StreamWriter)
        Dim sOclcCitationNumber, sLibOfCongCitationNumber, sForm, sYear, sLang, sEdition As String
        Dim sTitle As String, sAuthor As String, sPublisher As String, sCity As String, sURL As String
        Dim sISBN As String

        ' Each field is taken between its attribute name with the opening quote and the next
        ' quote; a missing attribute leaves that column as whatever the helper returns.
        sOclcCitationNumber = WoSandScopus.s_ExtractTextBetweenTwoStrings(sXML, "oclcnum=""", """")
        sLibOfCongCitationNumber = WoSandScopus.s_ExtractTextBetweenTwoStrings(sXML, "lccn=""", """")
        sForm = WoSandScopus.s_ExtractTextBetweenTwoStrings(sXML, "form=""", """") ' form="JT"
        sYear = WoSandScopus.s_ExtractTextBetweenTwoStrings(sXML, "year=""", """")
        sLang = WoSandScopus.s_ExtractTextBetweenTwoStrings(sXML, "lang=""", """")
        sEdition = WoSandScopus.s_ExtractTextBetweenTwoStrings(sXML, "ed=""", """")
        sTitle = WoSandScopus.s_ExtractTextBetweenTwoStrings(sXML, "title=""", """")
        If sTitle.IndexOf("&#39;") >= 0 Then sTitle = sTitle.Replace("&#39;", "'")
        ' Encoded double quotes become apostrophes too, so the title adds no double quote to the
        ' tab-separated row.
        If sTitle.IndexOf("&#34;") >= 0 Then sTitle = sTitle.Replace("&#34;", "'")
        sAuthor = WoSandScopus.s_ExtractTextBetweenTwoStrings(sXML, "author=""", """")
        sPublisher = WoSandScopus.s_ExtractTextBetweenTwoStrings(sXML, "publisher=""", """")
        sCity = WoSandScopus.s_ExtractTextBetweenTwoStrings(sXML, "city=""", """")
        sURL = WoSandScopus.s_ExtractTextBetweenTwoStrings(sXML, "url=""", """")
        ' The ISBN is read from the text between the tag close after "url=" and the closing isbn
        ' tag.
        sISBN = WoSandScopus.s_ExtractTextAfterStarterTextBetweenTwoStrings(sXML, "url=", """>", "</isbn>")
        swOut.WriteLine(sLine & vbTab & sOclcCitationNumber & vbTab & sLibOfCongCitationNumber & vbTab & sForm & vbTab & sYear & vbTab & sLang & vbTab & _
                        sEdition & vbTab & sTitle & vbTab & sAuthor & vbTab & sPublisher & vbTab & sCity & vbTab & sURL & vbTab & sISBN)
    End Sub
End Module
