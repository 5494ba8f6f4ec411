Option Strict Off
Option Explicit On

''' <summary>
''' Reads values from the JSON text that web APIs return, and fetches the pages of those APIs.
''' </summary>
Partial Module JSON

    '========================================================================
    ' Reading values from JSON text
    '========================================================================


    '========================================================================
    ' Fetching the pages of web APIs
    '========================================================================

    ''' <summary>
    ''' One request; the page's text (read as UTF-8), or "" when it can't be had. The error goes to
    ''' frmSearch's status bar when a form is given.
    ''' </summary>
    Public Function s_GetWebPage(ByVal sURL As String, ByRef frmSearch As Search) As String
        Try
            Return s_DownloadPageText(sURL)
        Catch ex As Exception
            If frmSearch IsNot Nothing Then frmSearch.sbrStatusBar.Text = ex.Message & " " & sURL
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Up to 3 tries, waiting 10 then 20 seconds after a failure; 400, 404 and 414 give up at once.
    ''' Returns "" when every try fails. sFormText (the caller's window title) heads the log line.
    ''' </summary>
    Public Function s_GetPageWaitAndTryAgainIfCantGetSimple(ByVal sURL As String, ByVal sFormText As String) As String
        Return s_GetPageWaitAndTryAgain(sURL, sFormText, False)
    End Function

    ''' <summary>
    ''' As s_GetPageWaitAndTryAgainIfCantGetSimple, but a 403 (a used-up daily quota) waits 24 hours
    ''' and tries again, however often it comes.
    ''' </summary>
    Public Function s_GetPageWaitAndPause24On403(ByVal sURL As String, ByVal sFormText As String) As String
        Return s_GetPageWaitAndTryAgain(sURL, sFormText, True)
    End Function

    Private Function s_GetPageWaitAndTryAgain(ByVal sURL As String, ByVal sFormText As String, ByVal bPause24On403 As Boolean) As String
        Dim iTries As Integer = 1
        Do
            Try
                Return s_DownloadPageText(sURL)
            Catch ex As Exception
                Debug.WriteLine(sFormText & vbTab & iTries & vbTab & sURL & vbTab & ex.Message)
                If ex.Message.IndexOf("(400)") >= 0 OrElse ex.Message.IndexOf("(404)") >= 0 OrElse ex.Message.IndexOf("(414)") >= 0 Then Return ""
                If bPause24On403 AndAlso ex.Message.IndexOf("(403)") >= 0 Then
                    PauseWithoutFreezing(86400001)
                Else
                    If iTries = 3 Then Return ""
                    PauseWithoutFreezing(10000 * iTries)
                    iTries += 1
                End If
            End Try
        Loop
    End Function

    Private Function s_DownloadPageText(ByVal sURL As String) As String
        Dim wcClient As New System.Net.WebClient
        wcClient.Encoding = System.Text.Encoding.UTF8
        Try
            Return wcClient.DownloadString(sURL)
        Finally
            wcClient.Dispose()
        End Try
    End Function

    Private Sub PauseWithoutFreezing(ByVal iMilliSeconds As Integer)
        Dim dEnd As Date = Now.AddMilliseconds(iMilliSeconds)
        Do While Now < dEnd
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(100)
        Loop
    End Sub


End Module
