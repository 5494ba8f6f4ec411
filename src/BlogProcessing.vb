Option Strict Off
Option Explicit On
''' <summary>
''' Text of blog and social media pages.
''' </summary>
Module BlogProcessing

    ''' <summary>
    ''' The readable text of a page or part of a page: the text outside tags and scripts (see
    ''' WebDownload.s_HTMLWithoutTags) with character references such as "&amp;amp;" decoded.
    ''' </summary>
    Public Function s_GetTextOfWebPage(ByRef sHTML As String) As String
        Return System.Net.WebUtility.HtmlDecode(WebDownload.s_HTMLWithoutTags(sHTML))
    End Function

End Module
