Option Strict Off
Option Explicit On

''' <summary>
''' httpClass's binary download, which is FileDownload's.
''' </summary>
Partial Public Module httpClass
    ''' <summary>
    ''' The whole body as bytes (FileDownload.by_GetURLDataBin, with its 30 second timeout), or
    ''' Nothing. No proxy is configured, as in WebPageAndLinks.ConfigureSocket: bUseProxy is False.
    ''' </summary>
    Public Function by_GetURLDataBin(ByVal sURL As String, ByRef sUserName As String, ByRef sPassword As String, ByVal bUseProxy As Boolean) As Byte()
        Return FileDownload.by_GetURLDataBin(sURL, sUserName, sPassword)
    End Function
End Module
