Option Strict Off
Option Explicit On

''' <summary>
''' Twitter: reading the values of tweets from the API's JSON, cleaning their texts, the searches,
''' timelines and samples of the API, and the statistics of their comparisons.
''' </summary>
Partial Module twitter

    '========================================================================
    ' Reading and cleaning tweet texts and their JSON values
    '========================================================================

    ''' <summary>
    ''' Returns the value of the first "sName": after iStart that ends by iLastPossibleEnd: a quoted
    ''' value without its quotes, the text inside the brackets of an object or array, or an unquoted
    ''' number, true, false or null. "" when the name is missing or its value runs past
    ''' iLastPossibleEnd. Escapes such as \" and \n are left undecoded.
    ''' </summary>
    Public Function s_GetJsonValue(ByRef sJson As String, ByRef sName As String, ByVal iStart As Integer, ByVal iLastPossibleEnd As Integer) As String
        Return JSON.s_GetJsonValueOfKey(sJson, """" & sName & """:", iStart, iLastPossibleEnd, False)
    End Function

    ''' <summary>
    ''' As s_GetJsonValue, but for the last "sName": between iStart and iLastPossibleEnd.
    ''' </summary>
    Public Function s_GetJsonValueLast(ByRef sJson As String, ByRef sName As String, ByVal iStart As Integer, ByVal iLastPossibleEnd As Integer) As String
        Return JSON.s_GetJsonValueOfKey(sJson, """" & sName & """:", iStart, iLastPossibleEnd, True)
    End Function

    ''' <summary>
    ''' Returns the text with each tab, carriage return and line feed turned into a space, so that it
    ''' fits in one cell of a tab-separated line.
    ''' </summary>
    Public Function s_CleanTextFromTabCrLf(ByVal sText As String) As String
        CleanShortTextFromTabCrLf(sText)
        Return sText
    End Function

    ''' <summary>
    ''' Turns each tab, carriage return and line feed of a short text into a space, in place.
    ''' </summary>
    Public Sub CleanShortTextFromTabCrLf(ByRef sText As String)
        If sText Is Nothing Then sText = "" : Exit Sub
        sText = sText.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ")
    End Sub

    ''' <summary>
    ''' Removes every sStartTag ... sEndTag, the tags and all between them, e.g. a formula held in
    ''' &lt;inline-formula&gt; tags. A start tag with no end tag after it is left alone.
    ''' </summary>
    Public Sub RemoveTagContentsAndTagsIfPresent(ByRef sText As String, ByVal sStartTag As String, ByVal sEndTag As String)
        If sText Is Nothing Then Exit Sub
        Dim iStart As Integer = sText.IndexOf(sStartTag)
        Dim iEnd As Integer
        Do While iStart >= 0
            iEnd = sText.IndexOf(sEndTag, iStart + sStartTag.Length)
            If iEnd < 0 Then Exit Sub
            sText = sText.Remove(iStart, iEnd + sEndTag.Length - iStart)
            iStart = sText.IndexOf(sStartTag, iStart)
        Loop
    End Sub


    '========================================================================
    ' Twitter API searches, timelines and samples
    '========================================================================


    '========================================================================
    ' Statistics
    '========================================================================


End Module
