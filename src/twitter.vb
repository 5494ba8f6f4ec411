Option Strict Off
Option Explicit On

Imports System.IO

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
    ' Statistics
    '========================================================================

    ''' <summary>
    ''' Pearson's chi-square of the 2x2 table (a b / c d), such as term in the group, rest of the
    ''' group / term outside the group, neither: n(ad - bc)² / ((a + b)(c + d)(a + c)(b + d)).
    ''' A table with an empty row or column shows no association and gives 0.
    ''' </summary>
    Public Function f_ChiSq2By2(ByVal iA As Integer, ByVal iB As Integer, ByVal iC As Integer, ByVal iD As Integer) As Double
        Dim fDenominator As Double = CDbl(iA + iB) * (iC + iD) * (iA + iC) * (iB + iD)
        If fDenominator = 0 Then Return 0
        Return CDbl(iA + iB + iC + iD) * (CDbl(iA) * iD - CDbl(iB) * iC) ^ 2 / fDenominator
    End Function

End Module
