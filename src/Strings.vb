Option Strict Off
Option Explicit On

Imports System.Globalization
Imports System.Text

''' <summary>
''' Small text helpers: finding digits and years, quoting, repeating and cleaning texts.
''' </summary>
Partial Module Strings

    ''' <summary>
    ''' Position of the first digit at or after iStart, or -1 if there is none.
    ''' </summary>
    Public Function i_FindDigitInString(ByRef sText As String, ByVal iStart As Integer) As Integer
        If iStart < 0 Then iStart = 0
        For i As Integer = iStart To sText.Length - 1
            If Char.IsDigit(sText.Chars(i)) Then Return i
        Next i
        Return -1
    End Function

    ''' <summary>
    ''' Position of the first character at or after iStart that is not a digit, or -1 if there is
    ''' none.
    ''' </summary>
    Public Function i_FindNonDigitInString(ByRef sText As String, ByVal iStart As Integer) As Integer
        If iStart < 0 Then iStart = 0
        For i As Integer = iStart To sText.Length - 1
            If Not Char.IsDigit(sText.Chars(i)) Then Return i
        Next i
        Return -1
    End Function

    Public Function b_DigitInString(ByRef sText As String) As Boolean
        Return i_FindDigitInString(sText, 0) >= 0
    End Function

    ''' <summary>
    ''' True for four digits that make a year of the 20th or 21st century, such as "2015".
    ''' </summary>
    Public Function b_IsYear(ByRef sText As String) As Boolean
        If sText Is Nothing OrElse sText.Length <> 4 Then Return False
        If i_FindNonDigitInString(sText, 0) >= 0 Then Return False
        Return sText.StartsWith("19") OrElse sText.StartsWith("20")
    End Function

    ''' <summary>
    ''' The date and time of an ISO 8601 text such as 2015-11-08T23:09:23.000Z, in universal time;
    ''' Nothing (the minimum date) when the text is not such a date.
    ''' </summary>
    Public Function d_GetISO8601Date(ByVal sDate As String) As Date
        Dim dDate As Date
        If Date.TryParse(sDate, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, dDate) Then Return dDate
        Return Nothing
    End Function

    ''' <summary>
    ''' Puts double quotes round a text that holds a space, so that it is searched as a phrase.
    ''' </summary>
    Public Function s_AddQuotesIfTextHasSpace(ByVal sText As String) As String
        If sText.IndexOf(" ") >= 0 Then Return """" & sText & """"
        Return sText
    End Function

    ''' <summary>
    ''' A text of as many tabs as sLine holds: an empty row with the same columns.
    ''' </summary>
    Public Function s_MakeTextWithSameNumberOfTabs(ByRef sLine As String) As String
        If sLine Is Nothing Then Return ""
        Return New String(ControlChars.Tab, sLine.Length - sLine.Replace(vbTab, "").Length)
    End Function

    Public Function s_MakeTextWithNCopiesOfString(ByVal sText As String, ByVal iCopies As Integer) As String
        Dim sb As New StringBuilder
        For i As Integer = 1 To iCopies
            sb.Append(sText)
        Next i
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Escapes a text for HTML, inside an attribute's quotes as well as in the page: &amp;, &lt;,
    ''' &gt; and double quotes become entities.
    ''' </summary>
    Public Function s_CleanTextToGoInHTMLQuotes(ByVal sText As String) As String
        If sText Is Nothing Then Return ""
        Return sText.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;")
    End Function

    ''' <summary>
    ''' Keeps the first iWords words of the text, cutting at the space after the last one.
    ''' </summary>
    Public Sub TruncateToNWords(ByRef sText As String, ByVal iWords As Integer)
        If sText Is Nothing OrElse iWords < 1 Then Exit Sub
        Dim iWordCount As Integer = 0
        Dim bInWord As Boolean = False
        For i As Integer = 0 To sText.Length - 1
            If sText.Chars(i) = " "c Then
                If bInWord AndAlso iWordCount = iWords Then
                    sText = sText.Substring(0, i)
                    Exit Sub
                End If
                bInWord = False
            ElseIf Not bInWord Then
                bInWord = True
                iWordCount += 1
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Drops everything before the first capital letter, e.g. "2015-12Nature" becomes "Nature". A
    ''' text with no capital letter is left as it is.
    ''' </summary>
    Public Sub StringStartAtFirstCapitalLetter(ByRef sText As String)
        If sText Is Nothing Then Exit Sub
        For i As Integer = 0 To sText.Length - 1
            If Char.IsUpper(sText.Chars(i)) Then
                If i > 0 Then sText = sText.Substring(i)
                Exit Sub
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Adds a space after each full stop that runs straight into a letter ("end.Next" becomes "end.
    ''' Next"), but not in numbers such as 2.5 or inside a URL or web address.
    ''' </summary>
    Public Sub AddSpaceAfterFullStopUnlessNumberOrURL(ByRef sText As String)
        If sText Is Nothing OrElse sText.IndexOf(".") < 0 Then Exit Sub
        Dim sb As New StringBuilder(sText.Length + 16)
        Dim iWordStart As Integer = 0
        Dim iWordEnd As Integer
        Dim sWord As String
        For i As Integer = 0 To sText.Length - 1
            Dim c As Char = sText.Chars(i)
            sb.Append(c)
            If Char.IsWhiteSpace(c) Then
                iWordStart = i + 1
            ElseIf c = "."c AndAlso i + 1 < sText.Length AndAlso Char.IsLetter(sText.Chars(i + 1)) Then
                iWordEnd = sText.IndexOf(" ", i)
                If iWordEnd < 0 Then iWordEnd = sText.Length
                sWord = sText.Substring(iWordStart, iWordEnd - iWordStart).ToLower
                If sWord.IndexOf("://") < 0 AndAlso sWord.IndexOf("www.") < 0 Then sb.Append(" "c)
            End If
        Next i
        sText = sb.ToString
    End Sub

    ''' <summary>
    ''' Cleans a line of text taken from a PeerRead paper: printed ligatures become their letters,
    ''' soft hyphens and unreadable characters go, control characters and tabs become spaces, and
    ''' runs of spaces become one.
    ''' </summary>
    Public Sub CleanTextOfUnwantedCharactersPeerRead(ByRef sText As String)
        If sText Is Nothing Then Exit Sub
        Dim sb As New StringBuilder(sText.Length)
        For Each c As Char In sText
            Select Case c
                Case ChrW(&HFB00) : sb.Append("ff")
                Case ChrW(&HFB01) : sb.Append("fi")
                Case ChrW(&HFB02) : sb.Append("fl")
                Case ChrW(&HFB03) : sb.Append("ffi")
                Case ChrW(&HFB04) : sb.Append("ffl")
                Case ChrW(&HAD), ChrW(&HFFFD)
                Case Else
                    If Char.IsControl(c) Then sb.Append(" "c) Else sb.Append(c)
            End Select
        Next
        sText = sb.ToString
        Do While sText.IndexOf("  ") >= 0
            sText = sText.Replace("  ", " ")
        Loop
        sText = sText.Trim
    End Sub

    ''' <summary>
    ''' Deletes the tabs, carriage returns and line feeds of a text, e.g. of a URL broken over lines.
    ''' </summary>
    Public Sub RemoveTabAndLFCr(ByRef sText As String)
        If sText Is Nothing Then Exit Sub
        sText = sText.Replace(vbTab, "").Replace(vbCr, "").Replace(vbLf, "")
    End Sub

End Module
