Imports System.IO
Partial Public Class MonitorStatsInPages

    ''' <summary>
    ''' Monitors one YouTube channel: its ID in the first "before" field, the statistic to record
    ''' (a channels statistics name such as subscriberCount, the default, or viewCount) in the second.
    ''' </summary>
    Private Sub MonitorOneYouTubeChannel(ByVal iPage As Int32)
        Dim sStat As String = sgPageHTMLBeforeStat(iPage, 2)
        If sStat = "" Then sStat = "subscriberCount"
        Dim sJson As String = JSON.s_GetPageWaitAndTryAgainIfCantGetSimple("https://www.googleapis.com/youtube/v3/channels?part=statistics&id=" & zPARSEURL.s_URLEncode(sgPageHTMLBeforeStat(iPage, 1)) & "&key=" & sgYouTubeV3BrowserKey, Nothing)
        igMonitorValue(iPage, igCurrentMonitorPoint) = Val(JSON.s_GetValueForQuotedNameQuotedValuePair(sJson, sStat, 0, -1))
        If igMonitorValue(iPage, igCurrentMonitorPoint) = 0 Then lstErrorList.Items.Add(sgPageName(iPage) & " 0 " & sStat)
        dgMonitorDate(iPage, igCurrentMonitorPoint) = dgCurrentMonitorDate
        Try
            Dim sw As New StreamWriter(sgPageListDataFolder & "\" & sgPageName(iPage) & ".txt", True)
            sw.WriteLine(igCurrentMonitorPoint & vbTab & dgCurrentMonitorDate & vbTab & igMonitorValue(iPage, igCurrentMonitorPoint))
            sw.Close()
        Catch ex As Exception
            lstErrorList.Items.Add(sgPageName(iPage) & " " & ex.Message)
        End Try
    End Sub

End Class
