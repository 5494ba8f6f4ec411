Option Strict Off
Option Explicit On
''' <summary>
''' The zPARSEURL members that hand on to helpers of modSiteNameExtractionAndSiteADMs and
''' modBasicFileOperations, which do the same work under other names.
''' </summary>
Partial Module zPARSEURL

    ''' <summary>
    ''' Removes the protocol: "http://www.a.com/x" gives "www.a.com/x" (see s_StripHTTPIfExists).
    ''' </summary>
    Public Function s_PartialURL(ByVal sURL As String) As String
        Return s_StripHTTPIfExists(sURL)
    End Function

    ''' <summary>
    ''' Makes a partial URL full: "www.a.com/x" gives "http://www.a.com/x" (see
    ''' s_GetFullURLFromShortURL).
    ''' </summary>
    Public Function s_GetFullURL(ByVal sURL As String) As String
        Return s_GetFullURLFromShortURL(sURL)
    End Function

#Region "Text between tags"
    ''' <summary>
    ''' The text between the first sStart at or after iStartPos and the next sEnd, which must
    ''' start by iEndPos; otherwise "" (see s_TextInMiddle).
    ''' </summary>
    Public Function s_TagMiddle(ByRef sText As String, ByVal sStart As String, ByVal sEnd As String, ByVal iStartPos As Integer, ByVal iEndPos As Integer) As String
        Return s_TextInMiddle(sText, sStart, sEnd, iStartPos, iEndPos)
    End Function

    ''' <summary>
    ''' Every text between an sStart at or after iStartPos and the next sEnd starting by iEndPos,
    ''' in order, joined by sSeparator. For example, "&lt;kwd&gt;a&lt;/kwd&gt;&lt;kwd&gt;b&lt;/kwd&gt;"
    ''' with "|" gives "a|b".
    ''' </summary>
    Public Function s_TagMiddleAll(ByRef sText As String, ByVal sStart As String, ByVal sEnd As String, ByVal iStartPos As Integer, ByVal iEndPos As Integer, ByVal sSeparator As String) As String
        Dim sAll As New List(Of String)
        Dim iStart, iEnd As Integer
        iStart = sText.IndexOf(sStart, iStartPos)
        Do While iStart >= 0
            iStart += sStart.Length
            iEnd = sText.IndexOf(sEnd, iStart)
            If iEnd < 0 OrElse iEnd > iEndPos Then Exit Do
            sAll.Add(sText.Substring(iStart, iEnd - iStart))
            iStart = sText.IndexOf(sStart, iEnd)
        Loop
        Return String.Join(sSeparator, sAll.ToArray)
    End Function

    ''' <summary>
    ''' The text between sInnerStart and sInnerEnd inside the first sOuterStart ... sOuterEnd
    ''' section found between iStartPos and iEndPos, e.g. the year inside a publication date.
    ''' </summary>
    Public Function s_TagMiddleMiddle(ByRef sText As String, ByVal sOuterStart As String, ByVal sOuterEnd As String, ByVal sInnerStart As String, ByVal sInnerEnd As String, ByVal iStartPos As Integer, ByVal iEndPos As Integer) As String
        Return s_TextInMiddle(s_TagMiddle(sText, sOuterStart, sOuterEnd, iStartPos, iEndPos), sInnerStart, sInnerEnd)
    End Function

    ''' <summary>
    ''' For each sOuterStart ... sOuterEnd section between iStartPos and iEndPos, the text between
    ''' sInnerStart and sInnerEnd inside it ("" when it has none, so that lists made from the
    ''' same sections stay aligned), joined by sSeparator. For example, the given names of each
    ''' author of an article.
    ''' </summary>
    Public Function s_TagMiddleMiddleAll(ByRef sText As String, ByVal sOuterStart As String, ByVal sOuterEnd As String, ByVal sInnerStart As String, ByVal sInnerEnd As String, ByVal iStartPos As Integer, ByVal iEndPos As Integer, ByVal sSeparator As String) As String
        Dim sSection As String
        Dim sAll As New List(Of String)
        Dim iStart, iEnd As Integer
        iStart = sText.IndexOf(sOuterStart, iStartPos)
        Do While iStart >= 0
            iStart += sOuterStart.Length
            iEnd = sText.IndexOf(sOuterEnd, iStart)
            If iEnd < 0 OrElse iEnd > iEndPos Then Exit Do
            sSection = sText.Substring(iStart, iEnd - iStart)
            sAll.Add(s_TextInMiddle(sSection, sInnerStart, sInnerEnd))
            iStart = sText.IndexOf(sOuterStart, iEnd)
        Loop
        Return String.Join(sSeparator, sAll.ToArray)
    End Function
#End Region

End Module
