Option Strict Off
Option Explicit On

Partial Module FileDownload
    ''' <summary>
    ''' The page that s_FindAnyLinkURLInPageSingleThread fetches and keeps between calls.
    ''' </summary>
    Dim ogSingleThreadPage As New WebPageAndLinks

    ''' <summary>
    ''' As s_FindAnyLinkURLInPageThreadSafe with links checked, on one page kept by this module.
    ''' </summary>
    Public Function s_FindAnyLinkURLInPageSingleThread(ByVal sURL As String, ByRef sPartialURL(,) As String, ByRef sPartialURL2(,) As String, ByVal iQueryNumber As Integer, ByVal iPartialURLCount As Integer, ByVal iPartialURL2Count As Integer) As String
        Return s_FindAnyLinkURLInPageThreadSafe(ogSingleThreadPage, sURL, sPartialURL, sPartialURL2, iQueryNumber, iPartialURLCount, iPartialURL2Count, True)
    End Function

    ''' <summary>
    ''' Fetches sURL into oPage and lists its links; an empty sURL checks the page that oPage already
    ''' holds. The targets are sPartialURL(iQueryNumber, 1..iPartialURLCount), then
    ''' sPartialURL2(iQueryNumber, 1..iPartialURL2Count), lower case URLs without their scheme.
    ''' Returns the first link of the page that contains a target, or with
    ''' bCheckLinksRatherThanSearchingFullText False the first target that the page's text
    ''' contains; "" when none does.
    ''' </summary>
    Public Function s_FindAnyLinkURLInPageThreadSafe(ByRef oPage As WebPageAndLinks, ByVal sURL As String, ByRef sPartialURL(,) As String, ByRef sPartialURL2(,) As String, ByVal iQueryNumber As Integer, ByVal iPartialURLCount As Integer, ByVal iPartialURL2Count As Integer, ByVal bCheckLinksRatherThanSearchingFullText As Boolean) As String
        If sURL <> "" Then
            oPage.Download(sURL)
            oPage.ListLinks()
        End If
        Dim sTargets As New List(Of String)
        For i As Integer = 1 To iPartialURLCount
            sTargets.Add(sPartialURL(iQueryNumber, i))
        Next
        For i As Integer = 1 To iPartialURL2Count
            sTargets.Add(sPartialURL2(iQueryNumber, i))
        Next
        Dim sPage As String = LCase(oPage.sgHTML)
        For Each sTarget As String In sTargets
            If sTarget = "" Then Continue For
            If bCheckLinksRatherThanSearchingFullText Then
                For i As Integer = 1 To oPage.igLinkCount
                    If oPage.sgLink(i).ToLower.IndexOf(sTarget) >= 0 Then Return oPage.sgLink(i)
                Next
            ElseIf sPage.IndexOf(sTarget) >= 0 Then
                Return sTarget
            End If
        Next
        Return ""
    End Function
End Module
