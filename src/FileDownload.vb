' Downloads web pages and binary files, resolves redirects and short URLs, and scrapes search
' result pages into tab-separated files. Several routines read a URL list whose first tab field is
' the URL, skip blank lines and name saved files after a running line number. The module-level
' list, claim and finish arrays drive the worker threads started by
' DownloadBinaryURLsFromLongResultsFileMultiThreading. igDialogResponse records a No answer (7) to
' an error prompt, so the handlers that test it stop prompting. Results of Download are read from
' sgHTML and sgChangedURL after each call, so they must be used before the next call.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports System.IO
Imports System.Web
Imports System.Net

Partial Module FileDownload
    ''' <summary>
    ''' Save folder for the threaded download, despite its name; each file is written as this folder
    ''' plus the list index and sgFileExtension.
    ''' </summary>
    Dim sgBaseFileName As String
    Dim sgFileExtension As String
    ''' <summary>
    ''' 1-based list of URLs for the worker threads; slot 0 stays unused.
    ''' </summary>
    Dim sgURLList() As String
    ''' <summary>
    ''' Claim flags parallel to sgURLList. A worker sets its entry under a lock on this array before
    ''' fetching, so each URL is fetched by one thread only.
    ''' </summary>
    Dim bgDownloaded() As Boolean
    Dim igURLListCount As Integer
    ''' <summary>
    ''' One flag per worker, 1-based. Finishing workers set the lowest unset entry, so all are True
    ''' only when every worker has finished.
    ''' </summary>
    Dim bgThreadFinished() As Boolean
    Dim igThreadCount As Integer
    Dim fgForm As Form
    ''' <summary>
    ''' MsgBox result shared by several error handlers: 7 (No) silences their prompts for the rest
    ''' of the run, and 2 (Cancel) leads to a quit confirmation.
    ''' </summary>
    Dim igDialogResponse As Integer

    ''' <summary>
    ''' Loads the first tab field of each non-blank line into sgURLList and starts iThreads workers
    ''' on DownloadBinaryURLsInList. When bOnlyExitWhenFished_Slower is set, it pumps messages until
    ''' all workers report finished. Without that flag it returns while downloads continue, and the
    ''' shared arrays must not be reloaded by another call until the workers end.
    ''' </summary>
    Public Sub DownloadBinaryURLsFromLongResultsFileMultiThreading(ByVal sLongResultsOrURLs As String, ByVal sSaveFolder As String, ByVal iThreads As Integer, ByRef sSaveFileExtension As String, ByRef bOnlyExitWhenFished_Slower As Boolean, ByRef frmForm As System.Windows.Forms.Form)

        Dim srReader As IO.StreamReader = New IO.StreamReader(sLongResultsOrURLs)
        Dim NextLine As String
        Dim sSplitLine() As String
        Dim iLine As Integer

        ' Checked before anything is loaded, and the already-open reader is closed on the way out.
        If iThreads < 1 Then MsgBox("At least 1 thread needed!") : srReader.Close() : Exit Sub

        'Do first pass through data file to establish array size
        igURLListCount = i_CountLinesInFile(sLongResultsOrURLs, False)
        ' ReDim to the line count gives count + 1 slots, room for every non-blank line at its
        ' 1-based index with slot 0 unused.
        ReDim sgURLList(igURLListCount)
        ReDim bgDownloaded(igURLListCount)
        ' Reset so the second pass can reuse it as the running index; afterwards it holds the
        ' number of non-blank lines.
        igURLListCount = 0

        'Do second pass, this time reading in the data
        NextLine = srReader.ReadLine
        Do Until NextLine Is Nothing
            If NextLine <> "" Then
                igURLListCount = igURLListCount + 1
                sSplitLine = NextLine.Split(ControlChars.Tab)
                sgURLList(igURLListCount) = sSplitLine(0)
            End If
            NextLine = srReader.ReadLine
        Loop
        srReader.Close()

        sgBaseFileName = sSaveFolder
        sgFileExtension = sSaveFileExtension
        igDialogResponse = 0
        fgForm = frmForm

        igThreadCount = iThreads
        ReDim bgThreadFinished(igThreadCount)

        ' Index 0 is unused, matching the 1-based thread flags.
        Dim NewThread(iThreads) As Thread

        For iLine = 1 To igThreadCount
            NewThread(iLine) = New Thread(New ThreadStart(AddressOf DownloadBinaryURLsInList))
            NewThread(iLine).Start()
            Application.DoEvents()
        Next iLine

        If bOnlyExitWhenFished_Slower Then
            Do
                Application.DoEvents()
                System.Threading.Thread.Sleep(100)
                ' Exit For leaves iLine at the first unfinished worker. Only a loop that runs to
                ' completion leaves it at igThreadCount + 1, which the next test takes as all
                ' finished.
                For iLine = 1 To igThreadCount
                    If bgThreadFinished(iLine) = False Then Exit For
                Next iLine
                If iLine = igThreadCount + 1 Then
                    Exit Sub
                End If
            Loop
        End If

    End Sub

    ''' <summary>
    ''' Saves the text of sURL to sSaveFileName. Nothing is written for an empty page or on error,
    ''' so an existing file keeps its contents.
    ''' </summary>
    Public Sub DownloadTextURL2(ByRef sURL As String, ByRef sSaveFileName As String)

        ' Static, so a No to the error prompt silences this sub's prompts for the rest of the run;
        ' s_DownloadTextURL2 keeps its own separate flag.
        Static bQuestion As Boolean = True

        Dim sPage As String

        Try
            Dim WebClientObject As WebClient = New WebClient
            sPage = WebClientObject.DownloadString(sURL)
            If sPage IsNot Nothing Then
                If sPage <> "" Then
                    SaveTextToFile(sPage, sSaveFileName, False)
                End If
            End If
        Catch e As System.Exception
            If bQuestion Then
                Select Case MsgBox("Error downloading " & sURL & " and saving to " & sSaveFileName & vbCrLf & vbCrLf & e.Message & vbCrLf & vbCrLf & "Show this message again?", vbYesNo, "DownloadTextURL2")
                    Case vbNo : bQuestion = False
                End Select
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Returns the page text, or "" both for an empty page and for any error, so callers cannot
    ''' tell the two apart.
    ''' </summary>
    Public Function s_DownloadTextURL2(ByRef sURL As String) As String

        Static bQuestion As Boolean = True

        Dim sPage As String

        Try
            Dim WebClientObject As WebClient = New WebClient
            sPage = WebClientObject.DownloadString(sURL)
            If sPage IsNot Nothing Then
                If sPage <> "" Then
                    Return sPage
                End If
            End If
        Catch e As System.Exception
            If bQuestion Then
                Select Case MsgBox("Error downloading " & sURL & vbCrLf & vbCrLf & e.Message & vbCrLf & vbCrLf & "Show this message again?", vbYesNo, "DownloadTextURL2")
                    Case vbNo : bQuestion = False
                End Select
            End If
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Fetches through DownloadBinaryOrTextURL into sSaveFileName and reads the file back. The text
    ''' returned is whatever that file holds afterwards, including a copy left by an earlier call
    ''' when this download wrote nothing; with no file it returns "".
    ''' </summary>
    Public Function s_DownloadTextURL(ByRef sURL As String, ByRef sSaveFileName As String, ByVal iPauseSecs As Integer) As String

        'May produce stack overflow errors if called too often

        Dim sPage As String

        s_DownloadTextURL = ""

        DownloadBinaryOrTextURL(sURL, sSaveFileName, iPauseSecs)

        If File.Exists(sSaveFileName) Then
            Dim oStreamReader As StreamReader = New StreamReader(sSaveFileName)
            sPage = oStreamReader.ReadToEnd()
            oStreamReader.Close()
            Return sPage
        End If

    End Function

    ''' <summary>
    ''' Downloads with My.Computer.Network.DownloadFile and shares the igDialogResponse prompt logic
    ''' with the other binary download routines.
    ''' </summary>
    Public Sub DownloadBinaryOrTextURL2(ByRef sURL As String, ByRef sSaveFileName As String)

        Try
            My.Computer.Network.DownloadFile(sURL, sSaveFileName)
        Catch e As System.Exception
            If igDialogResponse <> 7 Then
                igDialogResponse = MsgBox("[DownloadBinaryOrTextURL2] Can't save file - Show this message next time?" & vbCrLf & sURL, vbYesNoCancel, e.Message)
                ' Cancel (2) asks for confirmation, and End then terminates the whole application
                ' at once.
                If igDialogResponse = 2 Then If MsgBox("Are you sure you want to stop and quit?", vbYesNo) = vbYes Then End
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Fetches sURL with by_GetURLDataBin, passing iPauseSecs as the request timeout in seconds,
    ''' and writes the bytes to sSaveFileName.
    ''' </summary>
    Public Sub DownloadBinaryOrTextURL(ByRef sURL As String, ByRef sSaveFileName As String, ByVal iPauseSecs As Integer)

        Try

            Dim sURLPath As String = sURL
            Dim binaryReader As Byte()
            Dim sUserName As String = ""
            Dim sPassword As String = ""
            Dim fs As FileStream

            binaryReader = by_GetURLDataBin(sURLPath, sUserName, sPassword, iPauseSecs)
            If Not (binaryReader Is Nothing) Then
                ' A response of 0 or 1 byte is not saved and leaves any existing file as it was;
                ' FileMode.Create overwrites an existing file otherwise.
                If binaryReader.Length > 1 Then
                    fs = New FileStream(sSaveFileName, FileMode.Create)
                    fs.Write(binaryReader, 0, binaryReader.Length)
                    fs.Close()
                End If
            End If
            binaryReader = Nothing

        Catch e As System.Exception
            If igDialogResponse <> 7 Then
                igDialogResponse = MsgBox("[DownloadBinaryOrTextURL] Can't save file to " & sSaveFileName & vbCrLf & "Show this message next time?" & vbCrLf & sURL & vbCrLf & e.Message, vbYesNoCancel, e.Message)
                If igDialogResponse = 2 Then If MsgBox("Are you sure you want to stop and quit?", vbYesNo) = vbYes Then End
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Worker body run on each thread. Every worker walks the whole list in order and downloads
    ''' only the entries it claims, so the threads share out the URLs without a queue.
    ''' </summary>
    Private Sub DownloadBinaryURLsInList()

        Dim bBinaryReader() As Byte
        Dim iLine As Integer
        Dim sUserName As String = ""
        Dim sPassword As String = ""
        Dim NextLine As String
        Dim fs As FileStream

        Dim bClaimed As Boolean
        For iLine = 1 To igURLListCount
            SyncLock bgDownloaded
                ' Reading and setting the flag inside one SyncLock makes the claim atomic; without
                ' it two threads could both see False and fetch the same URL.
                bClaimed = Not bgDownloaded(iLine)
                bgDownloaded(iLine) = True
            End SyncLock
            If bClaimed Then
                Try
                    ' SetFormCaption is needed because this runs off the form's thread.
                    SetFormCaption(fgForm, iLine & "/" & igURLListCount & " " & sgURLList(iLine))
                    Application.DoEvents()
                    NextLine = sgURLList(iLine)
                    ' Called without iPauseSecs, so the request timeout is the 30-second default.
                    bBinaryReader = by_GetURLDataBin(NextLine, sUserName, sPassword)
                    If bBinaryReader.Length > 1 Then
                        ' Files are named by list index; entry 12 with extension ".pdf" becomes
                        ' 12.pdf in the save folder.
                        fs = New FileStream(sgBaseFileName & "\" & iLine & sgFileExtension, FileMode.Create)
                        fs.Write(bBinaryReader, 0, bBinaryReader.Length)
                        fs.Close()
                    End If
                    bBinaryReader = Nothing

                Catch e As System.Exception
                    If igDialogResponse <> 7 Then
                        igDialogResponse = MsgBox("[DownloadBinaryURLsInList] Can't save file - Show this message next time?" & vbCrLf & sgURLList(iLine), vbYesNoCancel, e.Message)
                        If igDialogResponse = 2 Then If MsgBox("Are you sure you want to stop and quit?", vbYesNo) = vbYes Then End
                    End If
                End Try
            End If
        Next iLine

        ' Each finishing worker marks the lowest unset slot under the lock, so slots fill in
        ' finishing order. The worker that fills the last slot is the last to finish and reports
        ' all downloads done. With three threads, the first two finishers set slots 1 and 2 and
        ' the third sets slot 3.
        SyncLock bgThreadFinished
        For iLine = 1 To igThreadCount
            If bgThreadFinished(iLine) = False Then
                bgThreadFinished(iLine) = True
                If iLine = igThreadCount Then
                    SetFormCaption(fgForm, igURLListCount & " ALL downloads finished")
                    Application.DoEvents()
                Else
                    SetFormCaption(fgForm, Format(iLine, "#,###") & "/" & Format(igURLListCount, "#,###") & " downloads finished")
                    Application.DoEvents()
                End If
                Exit For
            End If
        Next iLine
        End SyncLock

    End Sub

    ''' <summary>
    ''' Sets a form's caption from any thread: a worker thread hands it to the form's own thread.
    ''' </summary>
    Friend Sub SetFormCaption(ByVal frmForm As Form, ByVal sCaption As String)
        If frmForm.InvokeRequired Then
            ' BeginInvoke queues the call on the form's thread and returns without waiting. The
            ' queued call re-enters this sub, where InvokeRequired is False.
            frmForm.BeginInvoke(New Action(Of Form, String)(AddressOf SetFormCaption), frmForm, sCaption)
        Else
            frmForm.Text = sCaption
        End If
    End Sub

    ''' <summary>
    ''' A request for sURL that times out after iTimeoutSecs seconds, with credentials only when a
    ''' user name is given.
    ''' </summary>
    Private Function wr_NewWebRequest(ByVal sURL As String, ByVal iTimeoutSecs As Integer, ByRef sUserName As String, ByRef sPassword As String) As HttpWebRequest
        Dim wrWebRequest As HttpWebRequest = WebRequest.Create(sURL)
        ' Timeout is in milliseconds, so the default 30 seconds becomes 30000.
        wrWebRequest.Timeout = iTimeoutSecs * 1000
        If Len(sUserName) > 0 Then wrWebRequest.Credentials = New NetworkCredential(sUserName, sPassword)
        Return wrWebRequest
    End Function

    '==============================================================================================================

    Public Function by_GetURLDataBin(ByVal sURL As String, Optional ByRef sUserName As String = "", Optional ByRef sPassword As String = "", Optional ByVal iPauseSecs As Integer = 30) As Byte()

        Dim wrWebResponse As HttpWebResponse
        Dim stStream As Stream
        Dim wrWebRequest As HttpWebRequest
        Dim sRetryAfterSecs As String

        ' The result is the whole response body, or Nothing after any exception. That includes
        ' error statuses, since GetResponse throws for those.
        by_GetURLDataBin = Nothing

        Try

            wrWebRequest = wr_NewWebRequest(sURL, iPauseSecs, sUserName, sPassword)

            wrWebResponse = wrWebRequest.GetResponse

            Try
                ' When the server sends Retry-After, the thread sleeps that many seconds and
                ' repeats the request once; a value of 5 gives a 5000 ms sleep. Val yields 0 for
                ' text not starting with a number, so the retry then follows at once.
                sRetryAfterSecs = wrWebResponse.GetResponseHeader("Retry-After")
                If sRetryAfterSecs <> "" Then
                    Threading.Thread.Sleep(Val(sRetryAfterSecs) * 1000)
                    Application.DoEvents()
                    wrWebResponse.Close()
                    wrWebRequest = wr_NewWebRequest(sURL, iPauseSecs, sUserName, sPassword)
                    wrWebResponse = wrWebRequest.GetResponse
                End If
            Catch ex As System.Exception
                ' Errors while honouring Retry-After are shown but not rethrown, and reading
                ' continues from whichever response is current.
                MsgBox("Error in by_GetURLDataBin " & ex.Message)
            End Try

            stStream = wrWebResponse.GetResponseStream
            Dim bBinReader As Byte()
            ' New Byte(4096) allocates 4097 bytes; each read uses 4096 of them.
            bBinReader = New Byte(4096) {}
            'Read each byte one buffer at a time
            Dim ms As New MemoryStream
            Dim intBytesRead As Integer
            Do
                ' Read returns 0 only at the end of the stream, which ends the loop; each chunk is
                ' appended to the MemoryStream.
                intBytesRead = stStream.Read(bBinReader, 0, 4096)
                If intBytesRead > 0 Then
                    ms.Write(bBinReader, 0, intBytesRead)
                End If
            Loop Until intBytesRead <= 0

            Return ms.ToArray

        Catch e As System.Exception
            If igDialogResponse <> 7 Then
                igDialogResponse = MsgBox("[by_GetURLDataBin] Can't download file - Show this message next time?" & vbCrLf & sURL & vbCrLf & e.Message, vbYesNoCancel, e.Message)
                If igDialogResponse = 2 Then
                    If MsgBox("Are you sure you want to stop and quit?", vbYesNo) = vbYes Then End
                End If
            End If

        Finally
            ' Finally closes the stream and response on every exit, including after the Return
            ' above.
            If Not stStream Is Nothing Then stStream.Close()
            If Not wrWebResponse Is Nothing Then wrWebResponse.Close()
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the response's Location header if present, otherwise the URI that actually answered
    ''' after the request's own redirect handling. If the inner block fails it returns the input
    ''' URL; if the request itself throws it returns Nothing after the shared prompt.
    ''' </summary>
    Function s_GetRedirectedURL_ResponseObject(ByVal sURL As String, Optional ByRef sUserName As String = "", Optional ByRef sPassword As String = "", Optional ByVal iTimeoutSecs As Integer = 30) As String

        'Use HTTP Web Request to check if a URL is redirected
        'Try up to five time and return different if found and same if not found
        'This version uses the ResponseObject.ResponseURI

        Dim wrWebReq As HttpWebRequest
        Dim wrWebResp As HttpWebResponse
        Dim sRetryAfterSecs As String
        Dim sNewURL As String
        Dim iPass As Integer

        Try

            Do
                sNewURL = sURL
                wrWebReq = wr_NewWebRequest(sURL, iTimeoutSecs, sUserName, sPassword)

                wrWebResp = wrWebReq.GetResponse
                Try
                    sRetryAfterSecs = wrWebResp.GetResponseHeader("Retry-After")
                    If sRetryAfterSecs <> "" Then
                        Threading.Thread.Sleep(Val(sRetryAfterSecs) * 1000)
                        Application.DoEvents()
                        wrWebResp.Close()
                        wrWebReq = wr_NewWebRequest(sURL, iTimeoutSecs, sUserName, sPassword)
                        wrWebResp = wrWebReq.GetResponse
                    End If

                    ' The sRetryAfterSecs variable is reused here to hold the Location header
                    ' value.
                    sRetryAfterSecs = wrWebResp.GetResponseHeader("Location")
                    If sRetryAfterSecs <> "" Then
                        wrWebResp.Close()
                        Return sRetryAfterSecs
                    End If

                    ' ResponseUri differs from sURL when HttpWebRequest followed redirects itself,
                    ' which makes it the final address.
                    If wrWebResp.ResponseUri.AbsoluteUri <> "" Then
                        sRetryAfterSecs = wrWebResp.ResponseUri.AbsoluteUri
                        wrWebResp.Close()
                        Return sRetryAfterSecs
                    End If

                Catch ex As System.Exception
                    MsgBox("Error in s_GetRedirectedURL " & ex.Message)
                End Try

            Loop Until iPass > 4 Or sURL = sNewURL

            Return sURL

        Catch e As System.Exception
            If igDialogResponse <> 7 Then
                igDialogResponse = MsgBox("[s_GetRedirectedURL] Can't send request - Show this message next time?" & vbCrLf & sURL & vbCrLf & e.Message, vbYesNoCancel, e.Message)
                If igDialogResponse = 2 Then
                    If MsgBox("Are you sure you want to stop and quit?", vbYesNo) = vbYes Then End
                End If
            End If
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Follows at most iMaxRedirects hops, reading sgChangedURL and igHttpResponseType after each
    ''' header check. With iMaxRedirects 3 and a four-hop chain it stops after the third hop and
    ''' returns that URL. When a hop reports no change and a status other than 200, the result is
    ''' the status and URL joined by a space, such as "404 " followed by the URL.
    ''' s_GetRedirectedURLs counts that form as not redirected.
    ''' </summary>
    Public Function s_GetRedirectedURL(ByVal sURL As String, ByVal iMaxRedirects As Integer, ByRef frmSearch As Search) As String

        'Uses GetURLHTTPWebHeaderToCheckForRedirect(sURL) to follow links until they don't redirect
        'but if webresponse value is not 200, returns webresponse value (redir changes don't give 200!)
        'v6.0.8728

        Dim sReturn As String
        Dim iPass As Integer

        ' Zero means no lookup at all; the URL comes back unchanged.
        If iMaxRedirects = 0 Then Return sURL

        Do
            GetURLHTTPWebHeaderToCheckForRedirect(sURL)
            If sgChangedURL <> "" Then
                sURL = sgChangedURL
                frmSearch.sbrStatusBar.Text = sURL
                iPass += 1
                System.Windows.Forms.Application.DoEvents()
                If iPass >= iMaxRedirects Then
                    Exit Do
                End If
            Else
                If igHttpResponseType <> 200 Then
                    Return igHttpResponseType & " " & sURL
                Else
                    ' The no-change note appears only when the very first request had no redirect.
                    If iPass = 0 Then frmSearch.sbrStatusBar.Text = "No chg to: " & sURL : System.Windows.Forms.Application.DoEvents()
                    Exit Do
                End If
            End If
        Loop Until iPass >= iMaxRedirects

        Return sURL

    End Function

    ''' <summary>
    ''' Asks the expandurl service for the final address of sURL through Download and parses the
    ''' JSON reply in sgHTML.
    ''' </summary>
    Public Function s_GetExpandedURL(ByVal sURL As String, ByRef frmSearch As Search, Optional ByVal iTimeoutSecs As Integer = 30) As String

        'Use .com API to find URL expansion
        'v6.0.8712

        Dim bEndOverQuota As Boolean = False
        Dim iOverQuotaDelaySecs As Integer = 60
        Dim iOverQuotaCount As Integer
        Dim dtTimeStarted As DateTime = Now

        ' Cleared first so an earlier page left in sgHTML cannot be mistaken for this response.
        bgCheckHeaderBeforeDownloading = False : sgHTML = ""

        sURL = "http://expandurl.appspot.com/expand?url=" & s_URLEncode(sURL)

        ' Repeats the request every 60 seconds while the response carries the 503 Over Quota
        ' title. There is no retry limit, so a persistently over-quota service keeps this loop
        ' running.
        Do
            Download(sURL)

            If sgHTML.IndexOf("<title>503 Over Quota</title>") < 0 Then
                bEndOverQuota = True
            End If

            iOverQuotaCount += 1
            If bEndOverQuota = False Then
                frmSearch.Text = "Pause " & iOverQuotaCount & " due to 503 over quota from " & Format(dtTimeStarted, "General Date")
                Application.DoEvents()
                Threading.Thread.Sleep(iOverQuotaDelaySecs * 1000)
            End If
        Loop Until bEndOverQuota = True

        ' An empty response leaves the return value unset and offers to end the application; a
        ' server-error page also offers to quit.
        If sgHTML <> "" Then
            s_GetExpandedURL = s_ExtractRedirectFromExpandedURLJson(sgHTML)
        Else
            If MsgBox(sgResponseHeader & vbCrLf & "Quit?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then End
        End If

        If sgHTML.IndexOf("Error: Server Error") > 0 Then
            If MsgBox("Server error at http://expandurl.appspot.com/" & vbCrLf & "Quit?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then End
        End If

        frmSearch.sbrStatusBar.Text = s_GetExpandedURL
        Application.DoEvents()

    End Function

    ''' <summary>
    ''' Same pattern as s_GetExpandedURL, using the longurl.org API with a single request. The reply
    ''' is XML, and an empty reply is reported in a message box.
    ''' </summary>
    Public Function s_GetLongURL(ByVal sURL As String, ByRef frmSearch As Search, Optional ByVal iTimeoutSecs As Integer = 30) As String

        'v6.0.8712

        bgCheckHeaderBeforeDownloading = False : sgHTML = ""

        sURL = "http://api.longurl.org/v2/expand?url=" & s_URLEncode(sURL)

        Download(sURL)

        If sgHTML <> "" Then
            s_GetLongURL = s_ExtractRedirectFromLongURLXML(sgHTML)
        Else
            MsgBox(sgResponseHeader, , "s_GetLongURL empty response")
        End If

        frmSearch.sbrStatusBar.Text = s_GetLongURL
        Application.DoEvents()

    End Function

    Public Function s_GetUnshortURL(ByVal sURL As String, ByRef frmSearch As Search, Optional ByVal iTimeoutSecs As Integer = 30) As String

        'v6.0.8742

        bgCheckHeaderBeforeDownloading = False : sgHTML = ""

        ' Unlike the other two services, the URL is appended without s_URLEncode.
        sURL = "http://api.unshort.tk/index.php?u=" & sURL

        Download(sURL)

        If sgHTML <> "" Then
            s_GetUnshortURL = s_ExtractRedirectFromUnshortURLJson(sgHTML)
        Else
            MsgBox(sgResponseHeader, , "s_GetLongURL empty response")
        End If

        frmSearch.sbrStatusBar.Text = s_GetUnshortURL
        Application.DoEvents()

    End Function

    ''' <summary>
    ''' Takes the text between the first ":" and the following "}, then turns escaped \/ back into
    ''' /. For example {"u":"a\/b"} gives a/b. Returns "" if either marker is missing.
    ''' </summary>
    Private Function s_ExtractRedirectFromUnshortURLJson(ByRef sXML As String) As String

        Dim iPos1 As Integer
        Dim iPos2 As Integer

        iPos1 = sXML.IndexOf(Chr(34) & ":" & Chr(34))
        If iPos1 < 0 Then Return ""
        iPos1 += 3
        iPos2 = sXML.IndexOf(Chr(34) & "}", iPos1)
        If iPos2 < 0 Then Return ""

        Return sXML.Substring(iPos1, iPos2 - iPos1).Replace("\/", "/")

    End Function

    Private Function s_ExtractRedirectFromLongURLXML(ByRef sXML As String) As String

        Dim iPos1 As Integer
        Dim iPos2 As Integer

        iPos1 = sXML.IndexOf("<long-url><![CDATA[")
        If iPos1 < 0 Then Return ""
        ' 19 is the length of the opening marker, so iPos1 points at the first character inside
        ' CDATA.
        iPos1 += 19
        iPos2 = sXML.IndexOf("]]></long-url>", iPos1)
        If iPos2 < 0 Then Return ""

        Return sXML.Substring(iPos1, iPos2 - iPos1)

    End Function

    Private Function s_ExtractRedirectFromExpandedURLJson(ByRef sJSON As String) As String

        Dim iPos1 As Integer
        Dim iPos2 As Integer
        Dim sEndURL As String
        Dim sInputLine As String
        Dim sLongestURL As String

        iPos1 = sJSON.IndexOf("""end_url"":")
        If iPos1 < 0 Then Return ""
        ' 10 is the length of the "end_url": key; the value is then taken between the next two
        ' quotes.
        iPos1 += 10
        iPos1 = sJSON.IndexOf("""", iPos1)
        If iPos1 < 0 Then Return ""
        iPos1 += 1
        iPos2 = sJSON.IndexOf("""", iPos1)
        If iPos2 < 0 Then Return ""

        sEndURL = sJSON.Substring(iPos1, iPos2 - iPos1).Replace("\/", "/")
        ' An end URL beginning with http is complete and returned as is.
        If sEndURL.IndexOf("http") = 0 Then Return sEndURL

        'If end_URL not successfully parsed, this may be as not detected as long URL
        'So use the longest urls entry instead
        '"InvalidURL": "",

        If sJSON.IndexOf("""InvalidURL""") < 0 Then Return sEndURL

        ' When the reply flags an invalid URL, the end URL is treated as a path. It is prefixed
        ' with the scheme and host of the second-to-last entry in the urls array. The list is cut
        ' at its last ", " separator, and the text after the remaining last separator, 4
        ' characters long, is that entry.
        iPos1 = sJSON.IndexOf("urls"": [")
        If iPos1 <= 0 Then Return sEndURL
        ' 8 is the length of urls": [ so iPos1 lands on the first entry.
        iPos1 += 8
        iPos2 = sJSON.IndexOf("""], ", iPos1)
        If iPos2 > 0 Then
            sInputLine = sJSON.Substring(iPos1, iPos2 - iPos1 - 1)
            iPos2 = sInputLine.LastIndexOf(""", """)
            If iPos2 > 0 Then
                sInputLine = sInputLine.Substring(0, iPos2)
                iPos1 = sInputLine.LastIndexOf(""", """)
                If iPos1 > 0 Then
                    sLongestURL = sInputLine.Substring(iPos1 + 4).Replace("\/", "/")
                    If sLongestURL.Length > 10 Then
                        iPos1 = sLongestURL.IndexOf("/", 9)
                        If iPos1 > 0 Then
                            sEndURL = sLongestURL.Substring(0, iPos1) & sEndURL
                        End If
                    End If
                End If
            End If
        End If

        Return sEndURL

    End Function

    ''' <summary>
    ''' True when sPartialURL2 equals or occurs inside sFullURL1, or does so once a trailing slash
    ''' is added to sFullURL1. It is also True when the part of sPartialURL2 before "/index.htm"
    ''' occurs in a sFullURL1 with no "/index.htm".
    ''' </summary>
    Public Function b_PartialURLInsideFullURL(ByRef sFullURL1 As String, ByRef sPartialURL2 As String) As Boolean

        'v6.0.8701
        'Test if partial URL2 is in full URL1
        'Assume that partial goes to end of URL1, so does not have to be exact fit inside

        Dim bOneEndsOffSemiColon As Boolean = False
        Dim bPartEndsOffSemiColon As Boolean = False
        Dim iPosition As Integer

        If sFullURL1 = sPartialURL2 Then Return True

        ' Inputs shorter than 8 and 3 characters fail at once, unless they matched exactly above.
        If sFullURL1.Length < 8 Or sPartialURL2.Length < 3 Then Return False

        If sFullURL1.EndsWith("/") Then bOneEndsOffSemiColon = True
        If sPartialURL2.EndsWith("/") Then bPartEndsOffSemiColon = True

        If sFullURL1.IndexOf(sPartialURL2) >= 0 Then
            Return True
        End If

        If bOneEndsOffSemiColon = False Then
            If bPartEndsOffSemiColon Then
                ' A full URL ending "/docs" contains the partial "docs/" only after the slash is
                ' appended.
                If (sFullURL1 & "/").IndexOf(sPartialURL2) >= 0 Then
                    Return True
                End If
            End If
        End If

        ' A partial "site/a/index.htm" then matches a full URL containing "site/a", so an index
        ' page and its folder count as the same place.
        iPosition = sPartialURL2.IndexOf("/index.htm")
        If iPosition > 0 Then
            If sFullURL1.IndexOf("/index.htm") < 0 Then
                If sFullURL1.IndexOf(sPartialURL2.Substring(0, iPosition)) >= 0 Then
                    Return True
                End If
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' True when the URLs are equal, or when the longer is the shorter plus "/", "/index.htm" or
    ''' "/index.html". If the shorter already ends in a slash, the allowed additions are "index.htm"
    ''' or "index.html". "abcdefgh/" and "abcdefgh/index.html" are equal here; "abcdefgh" and
    ''' "abcdefgx" are not.
    ''' </summary>
    Public Function b_URLsAreEqual(ByRef sURL1 As String, ByRef sURL2 As String) As Boolean

        'Tests if one maybe redirected from other but missing last / or index.htm or index.html
        'v6.0.8739 added redirects from short URL lengths, requires both >= 8 characters

        Dim bOneEndsOffSemiColon As Boolean = False
        Dim bTwoEndsOffSemiColon As Boolean = False
        Dim bOneIsBiggerThanTwo As Boolean

        If sURL1 = sURL2 Then Return True

        ' Different strings of equal length cannot differ by one of the allowed endings, so they
        ' fail early.
        If sURL1.Length = sURL2.Length Then Return False

        If sURL1.Length < 8 Or sURL2.Length < 8 Then Return False

        If sURL1.EndsWith("/") Then bOneEndsOffSemiColon = True
        If sURL2.EndsWith("/") Then bTwoEndsOffSemiColon = True
        If sURL1.Length > sURL2.Length Then
            bOneIsBiggerThanTwo = True
        Else
            bOneIsBiggerThanTwo = False
        End If

        If bOneIsBiggerThanTwo Then
            If bTwoEndsOffSemiColon Then
                If sURL1 = sURL2 & "index.htm" Then Return True
                If sURL1 = sURL2 & "index.html" Then Return True
            Else
                If sURL1 = sURL2 & "/" Then Return True
                If sURL1 = sURL2 & "/index.htm" Then Return True
                If sURL1 = sURL2 & "/index.html" Then Return True
            End If
        Else
            If bOneEndsOffSemiColon Then
                If sURL2 = sURL1 & "index.htm" Then Return True
                If sURL2 = sURL1 & "index.html" Then Return True
            Else
                If sURL2 = sURL1 & "/" Then Return True
                If sURL2 = sURL1 & "/index.htm" Then Return True
                If sURL2 = sURL1 & "/index.html" Then Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Downloads through httpClass.by_GetURLDataBin and saves only responses longer than 1 byte.
    ''' Its static prompt state is its own, so a No here does not silence other routines.
    ''' </summary>
    Public Sub SaveBinaryToFile(ByRef sFileURL As String, ByRef sSaveFile As String)

        Static iDialogResponse As Integer

        Try

            Dim sURLPath As String = sFileURL
            Dim binaryReader As Byte()
            Dim sUserName As String = ""
            Dim sPassword As String = ""
            Dim fs As FileStream

            binaryReader = httpClass.by_GetURLDataBin(sURLPath, sUserName, sPassword, False)
            If binaryReader.Length > 1 Then
                fs = New FileStream(sSaveFile, FileMode.Create)
                fs.Write(binaryReader, 0, binaryReader.Length)
                fs.Close()
            End If
            binaryReader = Nothing

        Catch e As System.Exception
            If iDialogResponse <> 7 Then
                iDialogResponse = MsgBox("Can't save file " & sFileURL & " - Show this message next time?", vbYesNoCancel, e.Message)
                If iDialogResponse = 2 Then
                    If MsgBox("Are you sure you want to stop and quit?", vbYesNo) = vbYes Then End
                End If
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Converts a short URL with the service chosen by iService. Answers are cached in static
    ''' arrays that persist for the program's lifetime, so a repeated URL returns the stored result
    ''' without delay or request.
    ''' </summary>
    Public Function s_ConvertShortURL(ByRef sShortURL As String, ByVal iMillisecondsDelay As Integer, ByVal iService As Integer, ByRef frmSearch As Search) As String

        '6.0.8742
        'iService, 0=Redirect, 1=Expand, 2=LongURL, 3=Unshort

        Static iSize As Integer = 100000
        Static iCount(iSize) As Integer
        Static iPointers(iSize) As Integer
        Static iTotal As Integer
        Static sURL(iSize) As String
        Static sResult(iSize) As String

        Dim iPos As Integer
        Dim sLongURL As String

        ' Capacity doubles when the count reaches it, for example from 100000 to 200000, and ReDim
        ' Preserve keeps existing entries.
        If iTotal = iSize Then
            iSize = iSize * 2
            ReDim Preserve sURL(iSize), sResult(iSize), iCount(iSize), iPointers(iSize)
        End If

        ' i_GetTriePositionForString gives the slot for sShortURL and may raise iTotal, which it
        ' receives by reference.
        iPos = i_GetTriePositionForString(sShortURL, sURL, iCount, iPointers, iTotal, False)
        ' A non-empty cached result is returned at once.
        If sResult(iPos) <> "" Then Return sResult(iPos)
        If iPos < iTotal Then
            Return sResult(iPos)
        End If

        ' The delay applies only to lookups that go on to a service.
        If iMillisecondsDelay > 0 Then
            Threading.Thread.Sleep(iMillisecondsDelay)
            Application.DoEvents()
        End If
        sLongURL = ""

        Select Case iService
            Case 0 : sLongURL = s_GetRedirectedURL(sShortURL, 5, frmSearch)
            Case 1 : sLongURL = s_GetExpandedURL(sShortURL, frmSearch)
            Case 2 : sLongURL = s_GetLongURL(sShortURL, frmSearch)
            Case 3 : sLongURL = s_GetUnshortURL(sShortURL, frmSearch)
        End Select

        ' Results are stored even when empty, for instance for an iService outside 0 to 3.
        sResult(iPos) = sLongURL

        Return sLongURL

    End Function

    ''' <summary>
    ''' Downloads the page for the first occurrence of each URL in column one of sLongResults into
    ''' sSaveFolder as &lt;line&gt;.htm. Each attempt is logged to a _log.txt beside the input.
    ''' Optionally it writes _frame.html, _list.html and an _index.html frameset for browsing the
    ''' results.
    ''' </summary>
    Public Sub DownloadHTMLFromLongResultsFile(ByVal sLongResults As String, ByVal iDelayMilliseconds As Integer, ByVal sSaveFolder As String, ByRef frmSearch As Search, ByVal bCreateFrameHTMLPages As Boolean)

        Dim srReader As StreamReader = New StreamReader(sLongResults)
        Dim srFileCheck As StreamReader
        Dim swWriter As StreamWriter
        Dim NextLine As String
        Dim sSplitLine() As String
        Dim sSaveFile As String
        Dim iLine As Integer
        Dim iDownloadedCount As Integer
        Dim bCarryOnDownload As Boolean
        Dim iBefSize As Integer
        Dim sBefCheckText As String
        Dim sExistingFileText As String = ""
        Dim iLineCount As Integer
        Dim dtTimeStarted As DateTime = Now
        Dim swDLLog As StreamWriter = New StreamWriter(s_ChopFileNameExtension(sLongResults) & "_log.txt")
        Dim swFramesHtml As StreamWriter
        Dim swListHTML As StreamWriter
        Dim sRedirectedURL As String
        Dim fiFileData As FileInfo

        If bCreateFrameHTMLPages Then
            swFramesHtml = New StreamWriter(s_ChopFileNameExtension(sLongResults) & "_frame.html")
            ManualSearches.WriteWebPageStart(swFramesHtml)
        End If

        If bCreateFrameHTMLPages Then
            swListHTML = New StreamWriter(s_ChopFileNameExtension(sLongResults) & "_list.html")
            ManualSearches.WriteWebPageStart(swListHTML)
        End If

        Dim sURL() As String
        Dim iCount() As Integer
        Dim iPointers() As Integer
        Dim iTotal As Integer
        Dim iTotalBefore As Integer

        If bCreateFrameHTMLPages Then ManualSearches.WriteFrameset(s_ChopFileNameExtension(sLongResults) & "_index.html", sLongResults & " download results", s_ChopFileNameExtension(sLongResults) & "_frame.html")

        'Do first pass through data file to establish array size
        iLineCount = i_CountLinesInFile(sLongResults, False)
        ' Arrays are sized from the line count so the lookup table can hold every distinct URL.
        ReDim sURL(iLineCount + 1), iCount(iLineCount + 1), iPointers(iLineCount + 1)

        NextLine = srReader.ReadLine
        Do Until NextLine Is Nothing
            If NextLine <> "" Then
                iLine += 1
                sSplitLine = NextLine.Split(ControlChars.Tab)
                iTotalBefore = iTotal
                i_GetTriePositionForString(sSplitLine(0), sURL, iCount, iPointers, iTotal, False)
                If iTotal > iTotalBefore Then
                    frmSearch.Text = iLine & "/" & iLineCount & " " & Format(iLine / iLineCount, "0.0%") & " " & Format(f_HoursLeft(dtTimeStarted, iLine, iLineCount), "0.0") & " hours left. Started " & Format(dtTimeStarted, "General Date") & " " & sSplitLine(0)
                    bCarryOnDownload = True
                    Application.DoEvents()

                    sSaveFile = sSaveFolder & "\" & iLine & ".htm"

                    'Check to see if file is already downloaded
                    If File.Exists(sSaveFile) Then
                        bCarryOnDownload = False
                        ' The thresholds are asked for once, at the first existing file. Entering
                        ' -1 keeps iBefSize non-zero, so the question is not repeated and the size
                        ' test is skipped. 0 or non-numeric input brings the question back at the
                        ' next existing file.
                        If iBefSize = 0 Then
                            iBefSize = Val(InputBox("Minimum size (B) of saved file to automatically overwrite?", "Enter -1 to ignore this condition", "2000", -1, -1))
                            sBefCheckText = InputBox("Text to trigger overwrite of file?", "", "The operation has timed-out", -1, -1)
                        End If
                        If iBefSize > 0 Then
                            fiFileData = New FileInfo(sSaveFile)
                            ' A file smaller than the threshold counts as a failed earlier
                            ' download; with the default 2000, a 1500-byte file is fetched again.
                            If fiFileData.Length < iBefSize Then
                                bCarryOnDownload = True
                            End If
                        End If

                        If bCarryOnDownload = False Then
                            If sBefCheckText <> "" Then
                                sExistingFileText = ""
                                Try
                                    srFileCheck = New StreamReader(sSaveFile)
                                    sExistingFileText = srFileCheck.ReadToEnd
                                    srFileCheck.Close()
                                Catch
                                End Try
                                If sExistingFileText <> "" Then
                                    ' Text such as a timeout message inside a large enough file
                                    ' also triggers a new download.
                                    If sExistingFileText.IndexOf(sBefCheckText) >= 0 Then
                                        bCarryOnDownload = True
                                    End If
                                End If
                            End If

                        End If

                        If bCarryOnDownload Then
                            'Delete .bak file if it already exists.
                            If File.Exists(sSaveFile & ".bak") Then
                                File.Delete(sSaveFile & ".bak")
                            End If
                            File.Move(sSaveFile, sSaveFile & ".bak")
                        End If
                    End If

                    If bCarryOnDownload Then

                        If iDelayMilliseconds > 0 Then Threading.Thread.Sleep(iDelayMilliseconds)

                        Download(sSplitLine(0))
                        ' A non-empty sgChangedURL after Download means the address redirected.
                        ' The target is then fetched and the log notes the redirect, so sgHTML
                        ' holds the redirected page.
                        If sgChangedURL <> "" Then
                            sRedirectedURL = sgChangedURL
                            Download(sRedirectedURL)
                            sRedirectedURL = "[Redirected to " & sRedirectedURL & "] "
                        Else
                            sRedirectedURL = ""
                        End If

                        If sgHTML <> "" Then
                            Try
                                swWriter = New StreamWriter(sSaveFile)
                                swWriter.Write(sgHTML)
                                swWriter.Close()
                                ' The log row holds the line number, the URL, any redirect note
                                ' and the page title with line breaks and tabs removed.
                                swDLLog.WriteLine(iLine & Chr(9) & sSplitLine(0) & Chr(9) & sRedirectedURL & s_StripLfCrTab(WebDownload.s_PageTitle(300)))
                                If bCreateFrameHTMLPages Then
                                    ' Frame links open in the frame named "results", set up by the
                                    ' frameset file.
                                    swFramesHtml.WriteLine("<a href=" & Chr(34) & iLine & ".htm" & Chr(34) & " target=" & Chr(34) & "results" & Chr(34) & ">" & iLine & "</a><br>")
                                End If
                                If bCreateFrameHTMLPages Then
                                    swListHTML.WriteLine("<a href=" & Chr(34) & iLine & ".htm" & Chr(34) & ">" & iLine & " " & sSplitLine(0) & "</a> " & s_StripLfCrTab(WebDownload.s_PageTitle(300)) & "<br>")
                                End If
                            Catch
                                If MsgBox("Can't save file - carry on anyway?", vbYesNo) = vbNo Then End
                            End Try

                        Else
                            ' An empty sgHTML saves nothing and only the log records the miss; an
                            ' existing file will already have been moved to .bak.
                            swDLLog.WriteLine(iLine & Chr(9) & sSplitLine(0) & Chr(9) & "No page found to download")
                        End If
                    End If
                End If
            End If
            NextLine = srReader.ReadLine
        Loop
        srReader.Close()
        swDLLog.Close()

        If bCreateFrameHTMLPages Then
            swFramesHtml.WriteLine("</body></html>")
            swFramesHtml.Close()
            swListHTML.WriteLine("</body></html>")
            swListHTML.Close()
        End If

    End Sub

    ''' <summary>
    ''' Returns the last IPv4 address among the local host's addresses, or an empty string when
    ''' there is none; IPv6 addresses are ignored.
    ''' </summary>
    Public Function s_GetIPv4Address() As String
        s_GetIPv4Address = String.Empty
        Dim strHostName As String = System.Net.Dns.GetHostName()
        Dim iphe As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(strHostName)

        For Each ipheal As System.Net.IPAddress In iphe.AddressList
            If ipheal.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                s_GetIPv4Address = ipheal.ToString()
            End If
        Next
    End Function

    ''' <summary>
    ''' Reads one gov.uk search URL per line and writes every extracted record to sSaveFile as
    ''' tab-separated rows under a fixed header row.
    ''' </summary>
    Public Sub GovUkExtractRecords(ByRef sGovUkURLs As String, ByVal bExtractAllPagesPerQuery As Boolean, ByRef sSaveFile As String, ByRef frmSearch As Search)

        'Extracts records from gov.uk pages downloaded using
        'http://www.gov.uk/search?q=%22coronavirus%22&new_search.x=0&new_search.y=0
        'After prompted at the top level subpages given at the bottom of each search result page get extracted and processed
        'Can easily exceed 250k records, so use file write result rather than holding in memory

        Dim srFile As StreamReader
        Dim swFile As StreamWriter
        Dim sLine As String

        srFile = New StreamReader(sGovUkURLs)
        swFile = New StreamWriter(sSaveFile)
        swFile.WriteLine("Label" & Chr(9) & "Title" & Chr(9) & "URL" & Chr(9) & "Date" & Chr(9) & "Department" & Chr(9) & "DocType" & Chr(9) & "Collection")
        sLine = srFile.ReadLine

        Do Until sLine Is Nothing
            sLine = sLine.Trim
            'http://www.gov.uk/search?q=%22coronavirus%22&page=1&_searchtimestamp=1637674467665
            If sLine.IndexOf("page=1&") > 0 Then sLine = sLine.Replace("page=1&", "")
            ' Removing "page=1&" lets the private overload append its own page parameter. The call
            ' resolves to that overload because its third argument is the open StreamWriter.
            If sLine <> "" Then GovUkExtractRecords(sLine, bExtractAllPagesPerQuery, swFile, frmSearch)
            sLine = srFile.ReadLine
        Loop
        srFile.Close()
        swFile.Close()

    End Sub

    ''' <summary>
    ''' Fetches successive pages of one search, 500 ms apart, and hands each to
    ''' i_GovUkExtractRecords. It stops on an empty page, a page with no records or no next link,
    ''' after page 1 when bExtractAllPagesPerQuery is off, or past page 1000.
    ''' </summary>
    Private Sub GovUkExtractRecords(ByRef sURL As String, ByVal bExtractAllPagesPerQuery As Boolean, ByRef swOut As StreamWriter, ByRef frmSearch As Search)

        Dim iPos As Integer
        Dim sLabel As String = "None"
        Dim iNextResultCount As Integer
        Dim iAllResultCount As Integer
        Dim sSearchURL As String
        Dim iPage As Integer

        iPos = sURL.IndexOf("=")
        ' The label is everything after the first "=", the query part of the search URL, and stays
        ' "None" without one.
        If iPos > 0 Then sLabel = sURL.Substring(iPos + 1)

        iPage = 1
        Do
            sSearchURL = sURL & "&page=" & iPage
            Download(sSearchURL)
            ResponsiveSleep(500)
            If sgHTML = "" Then Exit Sub
            iNextResultCount = i_GovUkExtractRecords(sgHTML, sLabel, swOut)
            ' The running total shown excludes the current page, which is added only when another
            ' page follows.
            frmSearch.Text = "Page " & iPage & "- records extracted so far: " & iAllResultCount & "from: " & sLabel
            Application.DoEvents()
            If iNextResultCount <> 0 And bExtractAllPagesPerQuery Then
                If sgHTML.IndexOf("<li class=" & Chr(34) & "next" & Chr(34) & ">") > 0 Then
                    iAllResultCount += iNextResultCount

                    iPage += 1
                Else
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
        Loop Until iPage > 1000

    End Sub

    ''' <summary>
    ''' Splits the results area, starting at the feed-reader heading, into records at each
    ''' document-row marker. A record runs to the next marker or to the end of the page. Returns the
    ''' number of rows written, or 0 when the heading or markers are absent.
    ''' </summary>
    Private Function i_GovUkExtractRecords(ByRef sHTML As String, ByRef sLabel As String, ByRef swOut As StreamWriter) As Integer

        Dim iStartPos As Integer
        Dim iStart As Integer
        Dim sTitle As String
        Dim sURL As String
        Dim sDate As String
        Dim sDocType As String
        Dim sDept As String
        Dim sCollection As String
        Dim iPos As Integer

        i_GovUkExtractRecords = 0
        iStart = sHTML.IndexOf("<h3>Copy and paste this URL in to your feed reader</h3>")
        If iStart < 0 Then Exit Function

        iStartPos = sHTML.IndexOf("class=" & Chr(34) & "document-row" & Chr(34) & ">", iStart + 3)
        If iStartPos < 0 Then Exit Function
        Do
            iStart = iStartPos
            iStartPos = sHTML.IndexOf("class=" & Chr(34) & "document-row" & Chr(34) & ">", iStart + 13)
            ' Using the page length as the end of the last record also ends the loop after it.
            If iStartPos < 0 Then iStartPos = sHTML.Length

            'Records are between <div class="document-row"> </div>

            'URL/Title
            sURL = s_TextInMiddle(sHTML, "<a href=" & Chr(34), Chr(34) & " ", iStart, iStartPos)
            If sURL <> "" Then sURL = "https://www.gov.uk" & sURL

            sTitle = s_TextInMiddle(sHTML, "}'>", "</a>", iStart, iStartPos)
            ' Double quotes in titles become apostrophes, so no title field in the output carries
            ' a double quote.
            If sTitle.IndexOf(Chr(34)) >= 0 Then sTitle = sTitle.Replace(Chr(34), "'")
            If sTitle = "" Then
                ' A second pattern covers links whose attribute value ends in a double quote
                ' rather than an apostrophe.
                sTitle = s_TextInMiddle(sHTML, "}" & Chr(34) & ">", "</a>", iStart, iStartPos)
                If sTitle.IndexOf(Chr(34)) >= 0 Then sTitle = sTitle.Replace(Chr(34), "'")
            End If
            If sTitle = "" Then
                MsgBox(sHTML.Substring(iStart, iStartPos - iStart), , "Empty title from this record")
            End If

            sDate = s_TextInMiddle(sHTML, "datetime=" & Chr(34), Chr(34), iStart, iStartPos)
            sDept = s_TextInMiddle(sHTML, "<abbr title=" & Chr(34), Chr(34), iStart, iStartPos)
            sDocType = s_TextInMiddle(sHTML, "<li class=" & Chr(34) & "display-type" & Chr(34) & ">", "</li>", iStart, iStartPos)
            sCollection = s_TextInMiddle(sHTML, "Part of a collection: ", "</a>", iStart, iStartPos)
            If sCollection <> "" Then
                iPos = sCollection.IndexOf(">")
                ' The collection text starts inside its link tag; keeping what follows the first
                ' ">" leaves just the name.
                If iPos > 0 Then sCollection = sCollection.Substring(iPos + 1)
            End If

            swOut.WriteLine(sLabel & Chr(9) & sTitle & Chr(9) & sURL & Chr(9) & sDate & Chr(9) & sDept & Chr(9) & sDocType & Chr(9) & sCollection)

            i_GovUkExtractRecords += 1
        Loop Until iStartPos = sHTML.Length

    End Function

    ''' <summary>
    ''' Reads sURL as text with WebClient. On an error the user chooses to retry (Yes), retry and
    ''' silence future prompts (No), or skip (Cancel). Once silenced, each later failure returns ""
    ''' at once.
    ''' </summary>
    Public Function s_GetHTML(ByRef sURL As String) As String

        'Performs basic HTML page extraction with limited error handling and some re-tries with longer waits
        'If frequent errors, examine pattern in running and, if OK, continue and ignore without showing details
        'v6.0.8754

        Static bGlobalContinue As Boolean
        Dim iAttempts As Integer
        Dim stream As System.IO.Stream
        Dim sr As System.IO.StreamReader
        Dim WebClientObject As WebClient

        WebClientObject = New System.Net.WebClient
        Do
            Try
                stream = WebClientObject.OpenRead(sURL)
                sr = New System.IO.StreamReader(stream)
                Dim html As String
                html = sr.ReadToEnd
                stream.Close()
                Return html
            Catch ex As System.Exception
                If iAttempts = 0 Then
                    If bGlobalContinue Then
                        Return ""
                    End If
                    Select Case MsgBox("Error downloading" & vbCrLf & sURL & vbCrLf & ex.Message & vbCrLf & vbCrLf & "Show this message again again?" & vbCrLf & "* Yes: Try this URL again and report each time a new URL returns an error message." & vbCrLf & "* No: try this URL again, then continue and never show this message again. Automatically try error URLs twice in future." & vbCrLf & "* Cancel: skip this URL and go to the next URL.", vbYesNoCancel)
                        Case MsgBoxResult.No : bGlobalContinue = True
                        Case MsgBoxResult.Cancel : Return ""
                    End Select
                Else
                    ResponsiveSleep(10000)
                    iAttempts += 1
                End If
            End Try
        Loop Until iAttempts = 2
        Return ""

    End Function

    ''' <summary>
    ''' Writes the response to a fixed file path instead of returning it, and every exit returns an
    ''' empty string; error handling matches s_GetHTML.
    ''' </summary>
    Public Function s_GetGzipHTML_fails(ByRef sURL As String) As String

        Static bGlobalContinue As Boolean
        Dim iAttempts As Integer
        Dim WebClientObject As WebClient

        WebClientObject = New System.Net.WebClient()
        Do
            Try
                WebClientObject.DownloadFile(sURL, "E:\delt.txt")
                Return ""
            Catch ex As System.Exception
                If iAttempts = 0 Then
                    If bGlobalContinue Then
                        Return ""
                    End If
                    Select Case MsgBox("Error downloading" & vbCrLf & sURL & vbCrLf & ex.Message & vbCrLf & vbCrLf & "Show this message again again?" & vbCrLf & "* Yes: Try this URL again and report each time a new URL returns an error message." & vbCrLf & "* No: try this URL again, then continue and never show this message again. Automatically try error URLs twice in future." & vbCrLf & "* Cancel: skip this URL and go to the next URL.", vbYesNoCancel, "s_GetGzipHTML")
                        Case MsgBoxResult.No : bGlobalContinue = True
                        Case MsgBoxResult.Cancel : Return ""
                    End Select
                Else
                    ResponsiveSleep(10000)
                    iAttempts += 1
                End If
            End Try
        Loop Until iAttempts = 2
        Return ""

    End Function

    Public Sub FindHeaderInListOfColumnHeaders(ByVal sColHeaders As String, ByVal sHeader As String, ByRef sHeaderMatch As String, ByRef sColMatch As String)

        'Matches sHeader against the end of a list of column header strings
        'Each header string is pre-followed by the col name followed by a space then the full name
        'so that sHeader must match at least one but you can check for a full header using "WebOfScience-RecordID"
        'or just check for end with "RecordID"

        Dim sSplitColHeaders() As String
        Dim sNextHeader As String
        Dim sHeaderSplit() As String

        ' Line breaks become separators, so entries may be given one per line or separated by
        ' semicolons.
        sColHeaders = sColHeaders.Replace(vbCrLf, "; ")
        sSplitColHeaders = sColHeaders.Split(";")
        ' The leading space makes sHeader match whole words only. " WebOfScience-RecordID" matches
        ' the entry "A WebOfScience-RecordID", giving sHeaderMatch "A WebOfScience-RecordID" and
        ' sColMatch "A".
        sHeader = " " & sHeader

        For Each sNextHeader In sSplitColHeaders
            If sNextHeader.IndexOf(sHeader) > 0 Then
                ' The match must end the entry, and entries without a column name before it are
                ' passed over. The outputs stay unchanged when nothing matches.
                If sNextHeader.IndexOf(sHeader) = sNextHeader.Length - sHeader.Length Then
                    sNextHeader = sNextHeader.Trim
                    sHeaderSplit = sNextHeader.Split(" ")
                    If UBound(sHeaderSplit) > 0 Then
                        sHeaderMatch = sNextHeader
                        sColMatch = sHeaderSplit(0)
                        Exit Sub
                    End If
                End If
            End If
        Next sNextHeader

    End Sub

    ''' <summary>
    ''' Resolves the URL at the start of each line with s_GetRedirectedURL and writes the result, a
    ''' tab and the original line to sResultsFileName. Returns a summary of the counts.
    ''' </summary>
    Public Function s_GetRedirectedURLs(ByRef sInputFileName As String, ByVal iMillisecsDelay As Integer, ByVal iMaxRedirects As Integer, ByRef sResultsFileName As String, ByRef frmSearch As Search) As String

        Dim iLineCount As Integer
        Dim srReader As StreamReader
        Dim swWriter As StreamWriter
        Dim sNextURL As String
        Dim iURLCount As Integer
        Dim sLookup As String
        Dim sResult As String
        Dim iRedirectedCount As Integer
        Dim iNotRedirectedCount As Integer
        Dim iPos As Integer

        iLineCount = i_CountLinesInFile(sInputFileName, False)
        Application.DoEvents()

        swWriter = New StreamWriter(sResultsFileName)
        srReader = New StreamReader(sInputFileName)

        Application.DoEvents()
        ' The lookup cache is Static, so URLs resolved in one call are reused in later calls too.
        Static iSize As Integer = 100000
        Static iCount(iSize) As Integer
        Static iPointers(iSize) As Integer
        Static iTotal As Integer
        Static sURL(iSize) As String
        Static sResult2(iSize) As String

        sNextURL = srReader.ReadLine
        If sNextURL IsNot Nothing Then
            ' A first line without "://" is taken as a header and copied after a RedirectedURL
            ' column name.
            If sNextURL.IndexOf("://") < 0 Then
                swWriter.WriteLine("RedirectedURL" & Chr(9) & sNextURL)
                sNextURL = srReader.ReadLine
            End If
        End If

        Do Until sNextURL Is Nothing
            If sNextURL <> "" Then
                iURLCount += 1
                frmSearch.Text = iURLCount & "/" & iLineCount & " lines processed, " & iRedirectedCount & " URLs converted and " & iNotRedirectedCount & " URLs not converted or lines with no URLs"
                Application.DoEvents()
                iPos = sNextURL.IndexOf(Chr(9))
                If iPos >= 0 Then
                    sLookup = sNextURL.Substring(0, iPos).Trim
                Else
                    sLookup = sNextURL.Trim
                End If
                ' Only a first field starting with http, in any case, is looked up; other lines
                ' are left out of the output.
                If sLookup.ToLower.IndexOf("http") = 0 Then
                    If iTotal = iSize Then
                        iSize = iSize * 2
                        ReDim Preserve sURL(iSize), sResult2(iSize), iCount(iSize), iPointers(iSize)
                    End If
                    iPos = i_GetTriePositionForString(sLookup, sURL, iCount, iPointers, iTotal, False)
                    ' A cached non-empty result is reused without a request.
                    If sResult2(iPos) <> "" Or iPos < iTotal Then
                        sResult = sResult2(iPos)
                    Else
                        sResult = s_GetRedirectedURL(sLookup, iMaxRedirects, frmSearch)
                        ' The pause follows only real lookups, never cached ones.
                        If iMillisecsDelay > 0 Then
                            Threading.Thread.Sleep(iMillisecsDelay)
                            Application.DoEvents()
                        End If
                        sResult2(iPos) = sResult
                    End If
                    swWriter.WriteLine(sResult & Chr(9) & sNextURL)
                    ' A result unchanged from the input, or containing a space as in the "404 URL"
                    ' form from s_GetRedirectedURL, counts as not redirected.
                    If sResult = sLookup Or sResult.IndexOf(" ") >= 0 Then
                        iNotRedirectedCount += 1
                    Else
                        iRedirectedCount += 1
                    End If
                End If
            End If
            sNextURL = srReader.ReadLine
        Loop
        srReader.Close()
        swWriter.Close()

        Return iRedirectedCount & " URLs redirected and " & iNotRedirectedCount & " not redirected"

    End Function

    ''' <summary>
    ''' Returns True only when more than 1 byte was downloaded and written. Errors prompt only when
    ''' bSilent is False, and the static response starts at 6 (Yes), so the first error does prompt.
    ''' </summary>
    Public Function b_DownloadBinaryDocument(ByRef sURL As String, ByRef sSaveFile As String, Optional ByVal bSilent As Boolean = True) As Boolean

        'v6.0.8452

        Static iDialogResponse As Integer = 6
        Dim binaryReader As Byte()
        Dim sUserName As String = ""
        Dim sPassword As String = ""
        Dim fs As FileStream

        b_DownloadBinaryDocument = False

        Try

            binaryReader = httpClass.by_GetURLDataBin(sURL, sUserName, sPassword, False)
            If binaryReader.Length > 1 Then
                fs = New FileStream(sSaveFile, FileMode.Create)
                fs.Write(binaryReader, 0, binaryReader.Length)
                fs.Close()
                b_DownloadBinaryDocument = True
            End If

        Catch e As System.Exception
            If bSilent = False Then
                If iDialogResponse <> 7 Then
                    iDialogResponse = MsgBox("[b_DownloadBinaryDocument] Can't save file - Show this message next time?" & vbCrLf & sURL, vbYesNoCancel, e.Message)
                    If iDialogResponse = 2 Then
                        If MsgBox("Are you sure you want to stop and quit?", vbYesNo) = vbYes Then End
                    End If
                End If
            End If
        End Try

        binaryReader = Nothing

    End Function

    ''' <summary>
    ''' Resumes downloads from an index written by DownloadBinaryFromLongResultsOrUrlListFile, whose
    ''' first field is the file number and second the URL. A file already present is skipped, so the
    ''' sub can be rerun after an interruption.
    ''' </summary>
    Public Sub DownloadBinaryFromLongResultsOrUrlListFileUpdate(ByVal sFileNameExtension As String, ByVal iDelayMillisecs As Integer, ByVal sSaveFolder As String, ByVal sFileURLIndex As String, ByRef frmSearch As Search)

        'Modified from DownloadHTMLFromLongResultsFile, 6.0.8734
        'PDF files are only download if the HTML record starts with a URL in the form http(s://  and checks for file alredy downloaded

        Dim iCount As Integer = i_CountLinesInFile(sFileURLIndex, False)
        Dim sNextLine As String
        Dim sSplitLine() As String
        Dim iFileIDNumber As Integer
        Dim sSaveFile As String
        Dim bBinaryReader() As Byte
        Dim srReader As StreamReader
        Dim fs As FileStream
        Dim iDialogResponse As Integer

        Application.DoEvents()

        srReader = New StreamReader(sFileURLIndex)

        If sFileNameExtension IsNot Nothing Then
            If sFileNameExtension.IndexOf(".") < 0 Then
                ' An extension given without a dot gets one, so "pdf" becomes ".pdf".
                sFileNameExtension = "." & sFileNameExtension
            End If
        End If

        sNextLine = srReader.ReadLine
        Do Until sNextLine Is Nothing

            If sNextLine <> "" Then

                sSplitLine = sNextLine.Split(Chr(9))
                ' Val reads the leading number of the first field, and the file name is that
                ' number plus the extension.
                iFileIDNumber = Val(sSplitLine(0))

                frmSearch.Text = iFileIDNumber & "/" & iCount
                Application.DoEvents()

                sSplitLine = sNextLine.Split(Chr(9))
                sSaveFile = sSaveFolder & "\" & iFileIDNumber & sFileNameExtension

                'Check to see if file is already downloaded
                If File.Exists(sSaveFile) Then
                    'Do nothing file already exists
                Else
                    Try

                        bBinaryReader = httpClass.by_GetURLDataBin(sSplitLine(1), "", "", False)
                        ' The delay follows each attempted download, successful or not.
                        ResponsiveSleep(iDelayMillisecs)
                        If bBinaryReader.Length > 1 Then
                            fs = New FileStream(sSaveFile, FileMode.Create)
                            fs.Write(bBinaryReader, 0, bBinaryReader.Length)
                            fs.Close()
                        End If
                        bBinaryReader = Nothing

                    Catch e As System.Exception
                        ' iDialogResponse is local, so a No silences prompts for this run only.
                        If iDialogResponse <> 7 Then
                            iDialogResponse = MsgBox("[DownloadPDFFromLongResultsFile] Can't save file - Show this message next time?" & vbCrLf & sSplitLine(0), vbYesNoCancel, e.Message)
                            If iDialogResponse = 2 Then If MsgBox("Are you sure you want to stop and quit?", vbYesNo) = vbYes Then End
                        End If
                    End Try
                End If
            End If
            sNextLine = srReader.ReadLine
        Loop

        srReader.Close()

    End Sub

    ''' <summary>
    ''' Downloads PDFs, and for arXiv also source archives, for each data row of a tab-separated
    ''' file. Files go to a PdfOrTex folder beside it, named from column iFileIdCol.
    ''' </summary>
    Public Sub DownloadSciPostAndArXivPages(ByRef sIDUrlFile As String, ByVal iFileIdCol As Integer, ByVal iUrlCol As Integer, ByRef frmSearch As Search)

        Dim iTotalLines As Integer = i_CountLinesInFile(sIDUrlFile, False)
        Dim sSaveFolder As String = s_FolderOfFile(sIDUrlFile) & "\PdfOrTex"
        Dim iCounter As Integer
        Dim sNextLine As String
        Dim sSplitLine() As String
        Dim srFile As StreamReader

        If Not System.IO.Directory.Exists(sSaveFolder) Then System.IO.Directory.CreateDirectory(sSaveFolder)
        sSaveFolder = sSaveFolder & "\"

        srFile = New StreamReader(sIDUrlFile)
        sNextLine = srFile.ReadLine
        If sNextLine IsNot Nothing Then
            ' The first line is read and discarded as a header.
            sNextLine = srFile.ReadLine
        End If

        Do Until sNextLine Is Nothing

            sSplitLine = sNextLine.Split(Chr(9))
            ' Rows with too few columns to reach iUrlCol are skipped.
            If UBound(sSplitLine) >= iUrlCol Then
                ' The id column holds a path: text after the last backslash is kept and the last 5
                ' characters removed, so "folder\1234.html" becomes "1234".
                sSplitLine(iFileIdCol) = sSplitLine(iFileIdCol).Substring(sSplitLine(iFileIdCol).LastIndexOf("\") + 1)
                sSplitLine(iFileIdCol) = sSplitLine(iFileIdCol).Substring(0, Len(sSplitLine(iFileIdCol)) - 5)
                DownloadSciPostOrArXivPage(sSplitLine(iFileIdCol), sSplitLine(iUrlCol), sSaveFolder)
                iCounter += 1
                LookBusyAgain("Downloading", frmSearch, iCounter, iTotalLines)
            End If
            sNextLine = srFile.ReadLine

        Loop
        srFile.Close()

    End Sub

    ''' <summary>
    ''' arXiv abstract URLs become their PDF and source addresses by replacing "/abs/", each
    ''' download followed by a 15-second pause. Any other URL is saved directly as a PDF, followed
    ''' by a 10-second pause.
    ''' </summary>
    Public Sub DownloadSciPostOrArXivPage(ByRef sFilename As String, ByRef sURL As String, ByRef sSaveFolder As String)

        Dim sURLPdf As String
        Dim sURLTex As String
        Dim sSaveFileName As String
        Dim iPause As Integer

        If sURL.IndexOf("https://arxiv.org/") = 0 Then
            sURLPdf = sURL.Replace("/abs/", "/pdf/")
            sURLTex = sURL.Replace("/abs/", "/src/")
            sSaveFileName = sSaveFolder & sFilename & ".pdf"
            DownloadOneFile(sURLPdf, sSaveFileName)
            iPause = 15000
            ResponsiveSleep(iPause)
            sSaveFileName = sSaveFolder & sFilename & ".tar.gz"
            DownloadOneFile(sURLTex, sSaveFileName)
            iPause = 15000
            ResponsiveSleep(iPause)
        Else
            sSaveFileName = sSaveFolder & sFilename & ".pdf"
            DownloadOneFile(sURL, sSaveFileName)
            iPause = 10000
            ResponsiveSleep(iPause)
        End If

    End Sub

    ''' <summary>
    ''' Moves each file in sSourcefolder matching the pattern sFilenameExtension, such as "*.pdf",
    ''' whose name without extension appears in column 0 of sIdFile. Matches go into sTargetFolder,
    ''' and the number moved is shown at the end.
    ''' </summary>
    Public Sub MoveFilesById(ByRef sSourcefolder As String, ByRef sIdFile As String, ByRef sFilenameExtension As String, ByRef sTargetFolder As String)

        Dim sFileIDs() As String
        Dim iSize As Integer
        Dim iCount() As Integer
        Dim iPointers() As Integer
        Dim iAllFiles As Integer
        Dim sFiles() As String
        Dim iFileNum As Integer
        Dim iMoved As Integer

        ReadTrieOfColumnValues(sIdFile, 0, sFileIDs, iCount, iPointers, iSize, iAllFiles)

        sFiles = Directory.GetFiles(sSourcefolder, sFilenameExtension)
        For iFileNum = 0 To UBound(sFiles)
            ' A lookup position above 0 is treated as a name found among the ids.
            If i_GetTriePositionForString(s_FileNameOfFileWithoutExtension(sFiles(iFileNum)), sFileIDs, iCount, iPointers, iSize, True) > 0 Then
                ' File.Move throws if the target folder already holds that name, and nothing here
                ' catches it.
                File.Move(sFiles(iFileNum), sTargetFolder & "\" & s_FileNameOfFile(sFiles(iFileNum)))
                iMoved += 1
            End If
        Next iFileNum

        MsgBox(iMoved)

    End Sub

    ''' <summary>
    ''' Downloads the first occurrence of each URL in the list's first column to sSaveFolder as
    ''' &lt;number&gt;&lt;extension&gt;, where the number counts non-blank lines. For each file
    ''' saved, it writes the number, a tab and the original line to sFileURLIndex. That index is
    ''' what DownloadBinaryFromLongResultsOrUrlListFileUpdate reads to resume.
    ''' </summary>
    Public Sub DownloadBinaryFromLongResultsOrUrlListFile(ByVal sLongResultsOrUrlList As String, ByVal sFileNameExtension As String, ByVal iDelayMillisecs As Integer, ByVal sSaveFolder As String, ByVal sFileURLIndex As String, ByVal frmSearch As Search)

        'Modified from DownloadHTMLFromLongResultsFile, 6.0.8734
        'PDF files are only download if the HTML record starts with a URL in the form http(s://
        'Does not yet check for files already downloaded

        Dim iCount As Integer = i_CountLinesInFile(sLongResultsOrUrlList, False)
        Dim sNextLine As String
        Dim sSplitLine() As String
        Dim iFileIDNumber As Integer
        Dim sSaveFile As String
        Dim bBinaryReader() As Byte
        Dim srReader As StreamReader
        Dim swWriter As StreamWriter
        Dim fs As FileStream
        Dim iDialogResponse As Integer
        Dim dtTimeStarted As DateTime = Now

        Dim sURL(iCount + 1) As String
        Dim iCount2(iCount + 1) As Integer
        Dim iPointers(iCount + 1) As Integer
        Dim iTotal As Integer
        Dim iTotalBefore As Integer

        Application.DoEvents()

        srReader = New StreamReader(sLongResultsOrUrlList)
        swWriter = New StreamWriter(sFileURLIndex)

        If sFileNameExtension IsNot Nothing Then
            If sFileNameExtension.IndexOf(".") < 0 Then
                sFileNameExtension = "." & sFileNameExtension
            End If
        End If

        sNextLine = srReader.ReadLine
        Do Until sNextLine Is Nothing

            If sNextLine <> "" Then

                iFileIDNumber += 1
                iTotalBefore = iTotal
                sSplitLine = sNextLine.Split(Chr(9))
                i_GetTriePositionForString(sSplitLine(0), sURL, iCount2, iPointers, iTotal, False)

                ' As in DownloadHTMLFromLongResultsFile, only the first occurrence of a URL raises
                ' iTotal, so repeats are skipped but still counted in iFileIDNumber.
                If iTotal > iTotalBefore Then

                    frmSearch.Text = iFileIDNumber & "/" & iCount & " " & Format(iFileIDNumber / iCount, "0.0%") & " " & Format(f_HoursLeft(dtTimeStarted, iFileIDNumber, iCount), "0.0") & " hours left. Started " & Format(dtTimeStarted, "General Date") & " " & sSplitLine(0)
                    Application.DoEvents()

                    sSplitLine = sNextLine.Split(Chr(9))
                    ' The pause comes before every new URL except on the first line.
                    If iFileIDNumber > 1 Then ResponsiveSleep(iDelayMillisecs)

                    If sSplitLine(0).IndexOf("://") > 0 Then
                        Try

                            bBinaryReader = httpClass.by_GetURLDataBin(sSplitLine(0), "", "", False)
                            If bBinaryReader.Length > 1 Then
                                sSaveFile = sSaveFolder & "\" & iFileIDNumber & sFileNameExtension
                                fs = New FileStream(sSaveFile, FileMode.Create)
                                fs.Write(bBinaryReader, 0, bBinaryReader.Length)
                                fs.Close()
                                ' Index rows are written only for saved files, so a failed
                                ' download leaves no row and its number is absent from the index.
                                swWriter.WriteLine(iFileIDNumber & Chr(9) & sNextLine)
                            End If
                            bBinaryReader = Nothing

                        Catch e As System.Exception
                            If iDialogResponse <> 7 Then
                                iDialogResponse = MsgBox("[DownloadPDFFromLongResultsFile] Can't save file - Show this message next time?" & vbCrLf & sSplitLine(0), vbYesNoCancel, e.Message)
                                If iDialogResponse = 2 Then If MsgBox("Are you sure you want to stop and quit?", vbYesNo) = vbYes Then End
                            End If
                        End Try

                    Else
                        If iFileIDNumber < 2 Then
                            swWriter.WriteLine("Line" & Chr(9) & sNextLine)
                        End If
                    End If

                End If
            End If
            sNextLine = srReader.ReadLine
        Loop

        srReader.Close()
        swWriter.Close()

    End Sub

    ''' <summary>
    ''' Downloads through httpClass.by_GetURLDataBin and saves responses longer than 1 byte; its
    ''' static prompt state is separate from the module-wide igDialogResponse.
    ''' </summary>
    Public Sub DownloadOneFile(ByRef sURL As String, ByRef sSaveFile As String)

        Static iDialogResponse As Integer

        Try

            Dim binaryReader As Byte()
            Dim sUserName As String = ""
            Dim sPassword As String = ""
            binaryReader = httpClass.by_GetURLDataBin(sURL, sUserName, sPassword, False)
            If binaryReader.Length > 1 Then
                Dim fs As FileStream = New FileStream(sSaveFile, FileMode.Create)
                fs.Write(binaryReader, 0, binaryReader.Length)
                fs.Close()
            End If
            binaryReader = Nothing

        Catch e As System.Exception
            If iDialogResponse <> 7 Then
                iDialogResponse = MsgBox("[DownloadOneFile] Can't save file - Show this message next time?" & vbCrLf & sURL, vbYesNoCancel, e.Message)
                If iDialogResponse = 2 Then If MsgBox("Are you sure you want to stop and quit?", vbYesNo) = vbYes Then End
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Sets sLinkUrl to the nearest href value beginning with http around iSnippetPos, or to ""
    ''' when there is none before or after.
    ''' </summary>
    Public Sub GetLinkUrlFromHtmlNearestPosition(ByRef sHtml As String, ByVal iSnippetPos As Integer, ByRef sLinkUrl As String)

        Dim iUrlPos1Before As Integer = sHtml.LastIndexOf("href=" & Chr(34) & "http", iSnippetPos)
        Dim iUrlPos2Before As Integer

        ' Adding 6 skips href=" so the value starts at http; it ends at the next quote.
        If iUrlPos1Before >= 0 Then iUrlPos1Before += 6
        If iUrlPos1Before >= 0 Then iUrlPos2Before = sHtml.IndexOf(Chr(34), iUrlPos1Before)

        Dim iUrlPos1After As Integer = sHtml.IndexOf("href=" & Chr(34) & "http", iSnippetPos)
        Dim iUrlPos2After As Integer

        If iUrlPos1After >= 0 Then iUrlPos1After += 6
        If iUrlPos1After >= 0 Then iUrlPos2After = sHtml.IndexOf(Chr(34), iUrlPos1After)


        If iUrlPos1Before < 0 And iUrlPos1After < 0 Then
            sLinkUrl = ""
        ElseIf iUrlPos1Before < 0 Then
            sLinkUrl = sHtml.Substring(iUrlPos1After, iUrlPos2After - iUrlPos1After)
        ElseIf iUrlPos1After < 0 Then
            sLinkUrl = sHtml.Substring(iUrlPos1Before, iUrlPos2Before - iUrlPos1Before)
        ElseIf iUrlPos1After - iSnippetPos < iSnippetPos - iUrlPos2Before Then
            sLinkUrl = sHtml.Substring(iUrlPos1After, iUrlPos2After - iUrlPos1After)
        Else
            sLinkUrl = sHtml.Substring(iUrlPos1Before, iUrlPos2Before - iUrlPos1Before)
        End If

    End Sub

    ''' <summary>
    ''' Returns both the nearest preceding and following http href values and sets bBeforeIsCloser
    ''' by the same distance rule as GetLinkUrlFromHtmlNearestPosition. When neither exists, both
    ''' become "" and bBeforeIsCloser is left unchanged.
    ''' </summary>
    Public Sub GetLinkUrlFromHtmlBeforeAndAfterPosition(ByRef sHtml As String, ByVal iSnippetPos As Integer, ByRef sLinkUrlBefore As String, ByRef sLinkUrlAfter As String, ByRef bBeforeIsCloser As Boolean)

        Dim iUrlPos1Before As Integer = sHtml.LastIndexOf("href=" & Chr(34) & "http", iSnippetPos)
        Dim iUrlPos2Before As Integer

        If iUrlPos1Before >= 0 Then iUrlPos1Before += 6
        If iUrlPos1Before >= 0 Then iUrlPos2Before = sHtml.IndexOf(Chr(34), iUrlPos1Before)

        Dim iUrlPos1After As Integer = sHtml.IndexOf("href=" & Chr(34) & "http", iSnippetPos)
        Dim iUrlPos2After As Integer

        If iUrlPos1After >= 0 Then iUrlPos1After += 6
        If iUrlPos1After >= 0 Then iUrlPos2After = sHtml.IndexOf(Chr(34), iUrlPos1After)


        If iUrlPos1Before < 0 And iUrlPos1After < 0 Then
            sLinkUrlBefore = ""
            sLinkUrlAfter = ""
            Exit Sub
        ElseIf iUrlPos1Before < 0 Then
            sLinkUrlAfter = sHtml.Substring(iUrlPos1After, iUrlPos2After - iUrlPos1After)
            sLinkUrlBefore = ""
            bBeforeIsCloser = False
            Exit Sub
        ElseIf iUrlPos1After < 0 Then
            sLinkUrlBefore = sHtml.Substring(iUrlPos1Before, iUrlPos2Before - iUrlPos1Before)
            sLinkUrlAfter = ""
            bBeforeIsCloser = True
            Exit Sub
        ElseIf iUrlPos1After - iSnippetPos < iSnippetPos - iUrlPos2Before Then
            bBeforeIsCloser = False
        Else
            bBeforeIsCloser = True
        End If

        sLinkUrlAfter = sHtml.Substring(iUrlPos1After, iUrlPos2After - iUrlPos1After)
        sLinkUrlBefore = sHtml.Substring(iUrlPos1Before, iUrlPos2Before - iUrlPos1Before)

    End Sub

End Module
