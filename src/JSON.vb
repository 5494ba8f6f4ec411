Option Strict Off
Option Explicit On

''' <summary>
''' Reads values from the JSON text that web APIs return, and fetches the pages of those APIs.
''' </summary>
Partial Module JSON

    '========================================================================
    ' Reading values from JSON text
    '========================================================================

    ''' <summary>
    ''' Reads the value of "sName": "value" that is found first after iStart, without its quotes.
    ''' iEnd = -1 means no end limit; otherwise the value must close before iEnd. A value written
    ''' without quotes (a number or true/false) is returned as it stands. Escapes such as \" are
    ''' left undecoded, and "" is returned when the name is not there.
    ''' </summary>
    Public Function s_GetValueForQuotedNameQuotedValuePair(ByRef sJson As String, ByVal sName As String, ByVal iStart As Integer, ByVal iEnd As Integer) As String
        Dim iPos As Integer = i_JsonValueStart(sJson, """" & sName & """", iStart, iEnd)
        If iPos < 0 Then Return ""
        If iEnd < 0 Then iEnd = sJson.Length
        Dim sValue As String = s_JsonValueAtPosition(sJson, iPos, iEnd)
        If sValue Is Nothing Then Return ""
        Return sValue
    End Function

    ''' <summary>
    ''' Reads the unquoted value (a number, true, false or null) of "sName": value found first after
    ''' iStart, up to the next comma, closing bracket or line end.
    ''' </summary>
    Public Function s_GetValueForQuotedNameUnquotedValuePair(ByRef sJson As String, ByVal sName As String, ByVal iStart As Integer) As String
        Dim iPos As Integer = i_JsonValueStart(sJson, """" & sName & """", iStart, -1)
        If iPos < 0 Then Return ""
        Dim iStop As Integer = sJson.IndexOfAny(New Char() {","c, "}"c, "]"c, ControlChars.Cr, ControlChars.Lf}, iPos)
        If iStop < 0 Then iStop = sJson.Length
        Return sJson.Substring(iPos, iStop - iPos).Trim
    End Function

    ''' <summary>
    ''' Reads the array of "sName": [ ... ] found first after iStart and returns the text between its
    ''' square brackets, e.g. "/m/02jjt", "/m/04rlf" with its quotes and line breaks.
    ''' </summary>
    Public Function s_GetValueForQuotedNameSquareBracketValuePair(ByRef sJson As String, ByVal sName As String, ByVal iStart As Integer) As String
        Dim iPos As Integer = i_JsonValueStart(sJson, """" & sName & """", iStart, -1)
        If iPos < 0 OrElse sJson.Chars(iPos) <> "["c Then Return ""
        Dim sValue As String = s_JsonValueAtPosition(sJson, iPos, sJson.Length)
        If sValue Is Nothing Then Return ""
        Return sValue
    End Function

    ''' <summary>
    ''' Splits a flat JSON object such as {"id":"x1","views_total":13} into its names and values,
    ''' stored from index 1 up to iNameValueCount (the arrays grow when needed). Quoted values lose
    ''' their quotes; objects and arrays give the text inside their brackets.
    ''' </summary>
    Public Sub ExtractAllNameValuePairs(ByRef sJson As String, ByRef sNames() As String, ByRef sValues() As String, ByRef iNameValueCount As Integer)
        Dim iPos As Integer
        Dim iNameEnd As Integer
        Dim iValue As Integer
        Dim sValue As String

        iNameValueCount = 0
        If sJson Is Nothing Then Exit Sub
        iPos = sJson.IndexOf("{")
        If iPos < 0 Then Exit Sub
        iPos = sJson.IndexOf("""", iPos + 1)
        Do While iPos >= 0
            iNameEnd = sJson.IndexOf("""", iPos + 1)
            If iNameEnd < 0 Then Exit Do
            iValue = i_JsonValueStart(sJson, sJson.Substring(iPos, iNameEnd - iPos + 1), iPos, -1)
            If iValue < 0 Then Exit Do
            sValue = s_JsonValueAtPosition(sJson, iValue, sJson.Length)
            If sValue Is Nothing Then Exit Do
            iNameValueCount += 1
            If iNameValueCount > UBound(sNames) Then ReDim Preserve sNames(iNameValueCount * 2)
            If iNameValueCount > UBound(sValues) Then ReDim Preserve sValues(iNameValueCount * 2)
            sNames(iNameValueCount) = sJson.Substring(iPos + 1, iNameEnd - iPos - 1)
            sValues(iNameValueCount) = sValue
            ' The next name starts at the first quote after the comma that ends this value.
            iPos = sJson.IndexOf(",", i_JsonValueEnd(sJson, iValue))
            If iPos < 0 Then Exit Do
            iPos = sJson.IndexOf("""", iPos)
        Loop
    End Sub

    ''' <summary>
    ''' As twitter.s_GetJsonValue, for a name written with a space before its colon: "name" : value.
    ''' </summary>
    Public Function s_GetJsonValueSpaceBeforeColon(ByRef sJson As String, ByRef sName As String, ByVal iStart As Integer, ByVal iLastPossibleEnd As Integer) As String
        Return s_GetJsonValueOfKey(sJson, """" & sName & """ :", iStart, iLastPossibleEnd, False)
    End Function

    ''' <summary>
    ''' Every value of "sName": between iStart and iLastPossibleEnd, joined with "|", e.g. all the
    ''' author names of an author array.
    ''' </summary>
    Public Function s_GetJsonValueAll(ByRef sJson As String, ByRef sName As String, ByVal iStart As Integer, ByVal iLastPossibleEnd As Integer) As String
        Dim sKey As String = """" & sName & """:"
        Dim sOut As String = ""
        Dim bFirst As Boolean = True
        If iStart < 0 Then iStart = 0
        Dim iPos As Integer = sJson.IndexOf(sKey, iStart)
        Do While iPos >= 0 AndAlso iPos < iLastPossibleEnd
            If bFirst Then bFirst = False Else sOut &= "|"
            sOut &= s_GetJsonValueOfKey(sJson, sKey, iPos, iLastPossibleEnd, False)
            iPos = sJson.IndexOf(sKey, iPos + sKey.Length)
        Loop
        Return sOut
    End Function

    ''' <summary>
    ''' Reads a value from JSON that is itself held in a JSON string, where the quotes are escaped:
    ''' \"sName\":\"value\" gives value, and \"sName\":12 gives 12.
    ''' </summary>
    Public Function s_GetJsonValueWithEscapedQuotes(ByRef sJson As String, ByRef sName As String, ByVal iStart As Integer, ByVal iLastPossibleEnd As Integer) As String
        Dim sKey As String = "\""" & sName & "\"":"
        If iStart < 0 Then iStart = 0
        Dim iPos As Integer = sJson.IndexOf(sKey, iStart)
        If iPos < 0 OrElse iPos > iLastPossibleEnd - sKey.Length Then Return ""
        iPos += sKey.Length
        Dim iStop As Integer
        If String.CompareOrdinal(sJson, iPos, "\""", 0, 2) = 0 Then
            iPos += 2
            iStop = sJson.IndexOf("\""", iPos)
        Else
            iStop = sJson.IndexOfAny(New Char() {","c, "}"c, "]"c}, iPos)
        End If
        If iStop < 0 OrElse iStop > iLastPossibleEnd Then Return ""
        Return sJson.Substring(iPos, iStop - iPos)
    End Function

    ''' <summary>
    ''' Removes the backslashes that JSON puts before slashes and quotes: http:\/\/x.com\/a becomes
    ''' http://x.com/a and \" becomes ".
    ''' </summary>
    Public Sub RemoveEscapeSlashesFromJson(ByRef sText As String)
        If sText Is Nothing OrElse sText.IndexOf("\") < 0 Then Exit Sub
        sText = sText.Replace("\/", "/").Replace("\""", """")
    End Sub

    ''' <summary>
    ''' The value after the first (or, with bLast, the last) sKey, such as "text":, between iStart
    ''' and iLastPossibleEnd; "" when there is none or the value runs past iLastPossibleEnd.
    ''' </summary>
    Public Function s_GetJsonValueOfKey(ByRef sJson As String, ByVal sKey As String, ByVal iStart As Integer, ByVal iLastPossibleEnd As Integer, ByVal bLast As Boolean) As String
        If sJson Is Nothing Then Return ""
        If iStart < 0 Then iStart = 0
        If iLastPossibleEnd > sJson.Length Then iLastPossibleEnd = sJson.Length
        If iStart >= iLastPossibleEnd Then Return ""
        Dim iPos As Integer
        If bLast Then
            iPos = sJson.LastIndexOf(sKey, iLastPossibleEnd - 1, iLastPossibleEnd - iStart)
        Else
            iPos = sJson.IndexOf(sKey, iStart)
        End If
        If iPos < 0 OrElse iPos > iLastPossibleEnd - sKey.Length Then Return ""
        iPos += sKey.Length
        Do While iPos < iLastPossibleEnd AndAlso Char.IsWhiteSpace(sJson.Chars(iPos))
            iPos += 1
        Loop
        If iPos >= iLastPossibleEnd Then Return ""
        Dim sValue As String = s_JsonValueAtPosition(sJson, iPos, iLastPossibleEnd)
        If sValue Is Nothing Then Return ""
        Return sValue
    End Function

    ''' <summary>
    ''' Finds sQuotedName after iStart (and before iEnd unless iEnd is -1), passes the colon and the
    ''' white space after it, and returns where the value starts, or -1.
    ''' </summary>
    Private Function i_JsonValueStart(ByRef sJson As String, ByVal sQuotedName As String, ByVal iStart As Integer, ByVal iEnd As Integer) As Integer
        If sJson Is Nothing Then Return -1
        If iEnd < 0 OrElse iEnd > sJson.Length Then iEnd = sJson.Length
        If iStart < 0 Then iStart = 0
        Dim iPos As Integer = iStart
        Dim iValue As Integer
        Do
            If iPos >= iEnd Then Return -1
            iPos = sJson.IndexOf(sQuotedName, iPos, iEnd - iPos)
            If iPos < 0 Then Return -1
            iPos += sQuotedName.Length
            iValue = iPos
            Do While iValue < sJson.Length AndAlso Char.IsWhiteSpace(sJson.Chars(iValue))
                iValue += 1
            Loop
            ' A quoted name with no colon after it is a value, not a name: look further on.
            If iValue < sJson.Length AndAlso sJson.Chars(iValue) = ":"c Then
                iValue += 1
                Do While iValue < sJson.Length AndAlso Char.IsWhiteSpace(sJson.Chars(iValue))
                    iValue += 1
                Loop
                If iValue < sJson.Length Then Return iValue
                Return -1
            End If
        Loop
    End Function

    ''' <summary>
    ''' The value that starts at iPos: a quoted string without its quotes, the text inside the
    ''' brackets of an object or array, or an unquoted value up to the next comma or closing
    ''' bracket. Nothing when the value does not end by iLastPossibleEnd.
    ''' </summary>
    Public Function s_JsonValueAtPosition(ByRef sJson As String, ByVal iPos As Integer, ByVal iLastPossibleEnd As Integer) As String
        Dim iStop As Integer = i_JsonValueEnd(sJson, iPos)
        If iStop < 0 OrElse iStop > iLastPossibleEnd Then Return Nothing
        Select Case sJson.Chars(iPos)
            Case """"c, "{"c, "["c
                Return sJson.Substring(iPos + 1, iStop - iPos - 1)
            Case Else
                Return sJson.Substring(iPos, iStop - iPos).TrimEnd
        End Select
    End Function

    ''' <summary>
    ''' Where the value that starts at iPos ends: its closing quote or bracket, or the comma, closing
    ''' bracket or line end after an unquoted value (else the end of the text); -1 when a quote or
    ''' bracket is never closed.
    ''' </summary>
    Private Function i_JsonValueEnd(ByRef sJson As String, ByVal iPos As Integer) As Integer
        Dim c As Char = sJson.Chars(iPos)
        Dim i As Integer
        If c = """"c Then
            i = iPos + 1
            Do While i < sJson.Length
                If sJson.Chars(i) = "\"c Then
                    i += 1
                ElseIf sJson.Chars(i) = """"c Then
                    Return i
                End If
                i += 1
            Loop
            Return -1
        ElseIf c = "{"c OrElse c = "["c Then
            Dim iDepth As Integer = 0
            Dim bInString As Boolean = False
            i = iPos
            Do While i < sJson.Length
                c = sJson.Chars(i)
                If bInString Then
                    If c = "\"c Then
                        i += 1
                    ElseIf c = """"c Then
                        bInString = False
                    End If
                ElseIf c = """"c Then
                    bInString = True
                ElseIf c = "{"c OrElse c = "["c Then
                    iDepth += 1
                ElseIf c = "}"c OrElse c = "]"c Then
                    iDepth -= 1
                    If iDepth = 0 Then Return i
                End If
                i += 1
            Loop
            Return -1
        Else
            i = sJson.IndexOfAny(New Char() {","c, "}"c, "]"c, ControlChars.Cr, ControlChars.Lf}, iPos)
            If i < 0 Then i = sJson.Length
            Return i
        End If
    End Function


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
                    ResponsiveSleep(86400001)
                Else
                    If iTries = 3 Then Return ""
                    ResponsiveSleep(10000 * iTries)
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


End Module
