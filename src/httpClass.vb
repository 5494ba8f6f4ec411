Option Strict Off
Option Explicit On

''' <summary>
''' The download layer that module code shares, one page at a time: WebDownload.Download (which the
''' project imports, so module code calls it as Download) fetches through GetURLHTTPWebResponse, and
''' the page, its header and its status stay here for the caller. The state is that of one
''' WebPageAndLinks, the class that fetches the same way for a page of its own (one per thread).
''' </summary>
Partial Public Module httpClass
    Private ReadOnly opgPage As New WebPageAndLinks

    Public Property sgHTML As String
        Get
            Return opgPage.sgHTML
        End Get
        Set(ByVal value As String)
            opgPage.sgHTML = value
        End Set
    End Property

    Public Property sgResponseHeader As String
        Get
            Return opgPage.sgResponseHeader
        End Get
        Set(ByVal value As String)
            opgPage.sgResponseHeader = value
        End Set
    End Property

    ''' <summary>
    ''' 200 OK, 303 for any redirect (the new address in sgChangedURL), 404 for a permanent error
    ''' and 505 for a temporary one, as WebPageAndLinks sets them.
    ''' </summary>
    Public Property igHttpResponseType As Integer
        Get
            Return opgPage.igHttpResponseType
        End Get
        Set(ByVal value As Integer)
            opgPage.igHttpResponseType = value
        End Set
    End Property

    Public Property sgURL As String
        Get
            Return opgPage.sgURL
        End Get
        Set(ByVal value As String)
            opgPage.sgURL = value
        End Set
    End Property

    Public Property sgChangedURL As String
        Get
            Return opgPage.sgChangedURL
        End Get
        Set(ByVal value As String)
            opgPage.sgChangedURL = value
        End Set
    End Property

    Public Property egDownloadTextEncoding As System.Text.Encoding
        Get
            Return opgPage.egDownloadTextEncoding
        End Get
        Set(ByVal value As System.Text.Encoding)
            opgPage.egDownloadTextEncoding = value
        End Set
    End Property

    ''' <summary>
    ''' True: a HEAD request first, and only text pages are then fetched.
    ''' </summary>
    Public Property bgCheckHeaderBeforeDownloading As Boolean
        Get
            Return opgPage.bgCheckHeaderBeforeDownloading
        End Get
        Set(ByVal value As Boolean)
            opgPage.bgCheckHeaderBeforeDownloading = value
        End Set
    End Property

    Public Sub GetURLHTTPWebResponse(ByVal sURL As String, Optional ByVal sMethod As String = "")
        opgPage.GetURLHTTPWebResponse(sURL, sMethod)
    End Sub

    ''' <summary>
    ''' Sends HEAD only, without following a redirect: sgChangedURL holds where it leads and
    ''' igHttpResponseType the status.
    ''' </summary>
    Public Sub GetURLHTTPWebHeaderToCheckForRedirect(ByVal sURL As String)
        opgPage.sgURL = sURL
        opgPage.GetHTTPWebResponse(sURL, "HEAD")
    End Sub
End Module
