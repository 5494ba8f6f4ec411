' Fetches bibliographic records from the Dimensions API page by page and per-DOI data from the
' Crossref works API, and maps journal names in tab-delimited publication files to subject classes
' taken from a classification table. The Dimensions path posts each query with limit and skip
' clauses under a JWT token, saves every raw reply, and passes the saved file to a converter that
' appends rows to a writer shared across queries. The classification path first loads lowercased
' journal names into a lookup held in parallel arrays through ReadJournalClassifications. It then
' either inserts a class column with WriteInsertArray or splits rows into one file per class,
' retrying failed lookups with name variants and expanded abbreviations. The Crossref path reads
' one DOI per line, writes the parsed reply ahead of the original line, and paces requests from a
' rate-limit response header.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.FileIO
Imports System.Math

Partial Module WoSandScopus
    ''' <summary>
    ''' Module-level counters that keep their values between calls: the total of Dimensions
    ''' requests, a step counter and the last rate limit for Crossref, and the header index used as
    ''' the loop variable in CrossrefGetDoiInfoSave.
    ''' </summary>
    Dim iDimensionsRequestCount, iCrossrefReplySteps, iCrossrefRateLimit, iCrossrefHeader As Integer

    ''' <summary>
    ''' Pages through one Dimensions DSL query until all available hits are read, an exit rule
    ''' fires, or the user stops. iHitsGot and iHitsAvailable are returned by reference, and sToken
    ''' is updated in place when a re-login happens, so the caller can reuse the new token for later
    ''' queries.
    ''' </summary>
    Private Sub DimensionsRunQuery(ByRef sBaseURL As String, ByRef sQuery As String, ByRef sUsername As String, ByRef sPassword As String, ByRef sToken As String, bOneResultPerQuery As Boolean, ByRef sBaseSaveFile As String, ByRef swOut As System.IO.StreamWriter, ByRef iHitsGot As Integer, ByRef iHitsAvailable As Integer, ByRef frmSearch As Search)
        ' The caption is captured once, before the loop, so each progress message is built from
        ' the same starting text.
        Dim sTextToShow As String = frmSearch.Text
        Dim sURL As String = sBaseURL & "api/dsl.json"
        iHitsGot = 0 : iHitsAvailable = 0
        ' Pages use "limit 49" with skip values in multiples of 49: page 0 has no skip, page 1
        ' skips 49, page 2 skips 98.
        Dim iPageSize As Integer = 49
        Dim iMaxErrorCount As Integer = 10
        Dim wClient As New System.Net.WebClient
        wClient.Headers.Add(System.Net.HttpRequestHeader.Authorization, "JWT " & sToken)
        ' iConsecutiveErrorCount and iLoginErrorCount are both reset after every page that
        ' succeeds without ending the loop, so the error limits count only errors in a row.
        Dim iPageIndex, iTestsDone, iConsecutiveErrorCount, iLoginErrorCount As Integer
        Dim sQueryToRun As String
        Do
            Dim sNameValues As New System.Collections.Specialized.NameValueCollection
            Try
                Dim sPercentageDone As String
                If iHitsAvailable > 0 And iPageIndex > 0 Then
                    ' Example: on the third pass iPageIndex is 2, so with 490 hits available this
                    ' shows 2*49/490 = 20.0%.
                    sPercentageDone = " " & Format(iPageIndex * iPageSize / iHitsAvailable, "0.0%")
                Else
                    sPercentageDone = ""
                End If
                LookBusyAgain(sTextToShow & " " & iPageIndex * iPageSize & "/" & iHitsAvailable & sPercentageDone & " hits from query " & sQuery, frmSearch, 0, 0)
                iDimensionsRequestCount += 1
                ' iDimensionsRequestCount is module-level and never reset, so every request except the first since the
                ' program started waits about 2 s. This includes the first page of later queries.
                If iDimensionsRequestCount > 1 Then ResponsiveSleep(2001)
                ' The limit clause is added to every request, so the caller's query must not
                ' already contain limit or skip.
                sQueryToRun = sQuery & " limit " & iPageSize
                If iPageIndex > 0 Then
                    sQueryToRun &= " skip " & (iPageIndex * iPageSize)
                End If
                ' The page index is advanced before the request is sent, so the exit test below
                ' compares against the end of the page that was just fetched.
                iPageIndex += 1
                wClient.Headers.Add(System.Net.HttpRequestHeader.ContentType, "application/json")
                Dim sResult As String = wClient.UploadString(sURL, "POST", sQueryToRun)

                Dim sSaveFile As String
                ' The raw reply is saved to the next free numbered file first, and the converter
                ' then parses that saved file, whose name comes back in sSaveFile.
                SaveTextToNextFreeNumberedFilenameWithHeader(sQueryToRun, sResult, sBaseSaveFile, sSaveFile)
                Application.DoEvents()
                ' iHitsAvailable is passed by reference to the converter, and the two exit tests
                ' below read it after this call.
                Dim iHitsThisPage As Integer = i_DimensionsConvertJsonToTabDelimited(sSaveFile, sQuery, swOut, bOneResultPerQuery, iHitsAvailable, Nothing)
                iHitsGot += iHitsThisPage
                ' Stops once the pages requested cover every available hit. Example: with 120
                ' hits, after the third page 3*49 = 147 > 120, so no fourth request is made.
                If iHitsAvailable < iPageIndex * iPageSize Then Exit Do
                If iHitsGot >= iHitsAvailable Then Exit Do
                iConsecutiveErrorCount = 0
                iLoginErrorCount = 0
            Catch ex As Exception
                frmSearch.sbrStatusBar.Text = ex.Message
                iConsecutiveErrorCount += 1
                ' More than iMaxErrorCount errors in a row, which means 11, ends the query with
                ' whatever has been written so far.
                If iConsecutiveErrorCount > iMaxErrorCount Then Exit Do
                ' In one-result mode any error ends the query immediately, with no retry.
                If bOneResultPerQuery Then Exit Do
                ' The tests use IndexOf > 0, so the status code must appear after the first
                ' character. This holds for WebException messages such as "The remote server
                ' returned an error: (502) ...".
                If (ex.Message.IndexOf("502") > 0) Then
                    'gateway error : simple retry
                    ResponsiveSleep(60000)
                ElseIf (ex.Message.IndexOf("400") > 0) Then
                    ' A 400 reply points to a bad query, and retrying would not change it, so the
                    ' query is ended.
                    Exit Do
                ElseIf (ex.Message.IndexOf("timed out") > 0 OrElse ex.Message.IndexOf("was closed by the server") > 0) Then
                    ResponsiveSleep(60000) '1 minute
                ElseIf (ex.Message.IndexOf("403") > 0) Then
                    'probably need new token
                    If iLoginErrorCount = 0 Then
                        ' The first 403 after a successful page triggers a silent re-login, and
                        ' the header is replaced rather than added so that only one Authorization
                        ' value is sent.
                        sToken = s_DimensionsLoginToken(sBaseURL, sUsername, sPassword)
                        wClient.Headers(System.Net.HttpRequestHeader.Authorization) = "JWT " & sToken
                        ' If the re-login fails, OK continues the loop with the empty token, and
                        ' Cancel ends the whole program through End.
                        If sToken = "" Then
                            If MsgBox("Could not revalidate user name " & sUsername & " and password (length " & sPassword.Length & "chars) with base URL " & sBaseURL & ". Try again?" & vbCrLf & vbCrLf & "Click cancel to end", MsgBoxStyle.OkCancel) = vbCancel Then
                                End
                            End If
                        End If
                        ' Blocks further silent re-logins until a page succeeds. A second 403 in a
                        ' row goes to the user prompt instead.
                        iLoginErrorCount += 1
                    Else
                        ' The user is asked only while fewer than 500 hits are in hand and more
                        ' than 50 remain. Example: 300 of 1000 prompts, but 600 of 1000, or 300 of
                        ' 320, just ends the query and keeps what was written.
                        If iHitsGot < 500 AndAlso iHitsGot < iHitsAvailable - 50 Then
                            Select Case MsgBox("Possible need to revalidate username and password when querying Dimensions URL " & sURL & " with query " & sQueryToRun & " page " & iPageIndex & vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & "Try query again (with new token)?" & vbCrLf & " Yes: try query again" & vbCrLf & " No: skip to next query (recommended if 1000+ pages)" & vbCrLf & " Cancel: give up", MsgBoxStyle.YesNoCancel)
                                Case MsgBoxResult.Yes
                                    ' Keeps trying to log in until a non-empty token is returned
                                    ' or the user cancels, which ends the program.
                                    Do
                                        sToken = s_DimensionsLoginToken(sBaseURL, sUsername, sPassword)
                                        If sToken = "" Then
                                            If MsgBox("Could not revalidate user name " & sUsername & " and password (length " & sPassword.Length & "chars) with base URL " & sBaseURL & ". Try again?" & vbCrLf & vbCrLf & "Click cancel to end", MsgBoxStyle.OkCancel) = vbCancel Then
                                                End
                                            End If
                                        End If
                                    Loop Until sToken <> ""
                                    wClient.Headers(System.Net.HttpRequestHeader.Authorization) = "JWT " & sToken
                                ' No leaves the whole procedure at once, which has the same effect
                                ' as Exit Do here, since nothing follows the loop.
                                Case MsgBoxResult.No : Exit Sub
                                Case MsgBoxResult.Cancel : End
                            End Select
                        Else
                            Exit Do
                        End If
                    End If
                Else
                    ' For any other error, Yes falls through to the next pass of the loop, No ends
                    ' this query, and Cancel ends the program.
                    Select Case MsgBox("Error querying Dimensions URL " & sURL & " with query " & sQueryToRun & " page " & iPageIndex & vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & "Try query again?" & vbCrLf & " Yes: try query again" & vbCrLf & " No: skip to next query" & vbCrLf & " Cancel: give up", MsgBoxStyle.YesNoCancel)
                        Case MsgBoxResult.Yes
                        Case MsgBoxResult.No : Exit Sub
                        Case MsgBoxResult.Cancel : End
                    End Select
                End If
            End Try
        Loop Until bOneResultPerQuery
    End Sub

    ''' <summary>
    ''' Posts the username and password as JSON to the auth endpoint and returns the token field
    ''' from the reply. On any failure it shows a message and returns an empty string, which callers
    ''' test for.
    ''' </summary>
    Private Function s_DimensionsLoginToken(ByRef sBaseURL As String, ByRef sUsername As String, ByRef sPassword As String) As String
        Dim sURL As String = sBaseURL & "api/auth.json"
        ' The JSON is built by hand, so both values go through s_JsonEscape to keep quotes and
        ' backslashes in them from breaking the string literal.
        Dim sPostData As String = "{""username"": """ & s_JsonEscape(sUsername) & """,""password"": """ & s_JsonEscape(sPassword) & """}"
        Dim wClient As New System.Net.WebClient
        Dim sResult As String
        Try
            wClient.Headers.Add(System.Net.HttpRequestHeader.ContentType, "application/json")
            sResult = wClient.UploadString(sURL, "POST", sPostData)
        Catch ex As Exception
            MsgBox("Error logging into Dimensions URL " & sURL & " with user name " & sUsername & vbCrLf & ex.Message)
            Return ""
        End Try
        ' Searches the whole reply, from 0 to its length, for the "token" value.
        Dim sToken As String = twitter.s_GetJsonValue(sResult, "token", 0, sResult.Length)
        If sToken = "" Then
            MsgBox("Error getting token from Dimensions response: " & vbCrLf & sResult & vbCrLf & vbCrLf & "URL " & sURL & " with user name " & sUsername)
            Return ""
        End If
        Return sToken
    End Function

    Private Function s_JsonEscape(ByVal sText As String) As String
        ' Backslashes are doubled before quotes are escaped, so the backslashes added for quotes
        ' are not doubled again. Example: a"b\ becomes a\"b\\.
        Return sText.Replace("\", "\\").Replace("""", "\""")
    End Function

    ''' <summary>
    ''' Writes one tab-delimited row with sInsertVal placed after column iInsertAfterCol. Example:
    ''' columns a, b, c with iInsertAfterCol = 1 give a, b, X, c. If the index is past the last
    ''' column or negative, nothing is inserted.
    ''' </summary>
    Sub WriteInsertArray(ByRef sData() As String, iInsertAfterCol As Integer, ByRef sInsertVal As String, ByRef swOut As System.IO.StreamWriter)
        swOut.Write(sData(0))
        If iInsertAfterCol = 0 Then swOut.Write(vbTab & sInsertVal)
        For iCol As Integer = 1 To UBound(sData)
            If iCol = iInsertAfterCol Then
                swOut.Write(vbTab & sData(iCol) & vbTab & sInsertVal)
            Else
                swOut.Write(vbTab & sData(iCol))
            End If
        Next
        swOut.WriteLine()
    End Sub

    ''' <summary>
    ''' Copies a tab-delimited data file, adding a column after the journal column that holds the
    ''' journal's class from the SM table, or "NA" if the journal is not found.
    ''' </summary>
    Sub ScienceMetrixAddColumn(ByRef sDataFile As String, iJournalCol As Integer, ByRef sSMJournalClassificationFile As String, iSMJournalCol As Integer, iSMClassificationCol As Integer, ByRef sSaveFile As String)
        ' Buffers get one slot per line of the classification file plus one. The file cannot yield
        ' more journals or classes than it has lines.
        Dim iBufferSize As Integer = i_CountLinesInFile(sSMJournalClassificationFile, False) + 1
        Dim sJournalName(iBufferSize) As String
        Dim iJournalNameLessPtr(iBufferSize), iJournalNameMorePtr(iBufferSize), iJournalClass(iBufferSize) As Integer
        Dim iJournalCount, iClassificationCount As Integer
        Dim sClassification(iBufferSize) As String
        ReadJournalClassifications(sSMJournalClassificationFile, iSMJournalCol, iSMClassificationCol, sJournalName, iJournalNameLessPtr, iJournalNameMorePtr, iJournalCount, iJournalClass, sClassification, iClassificationCount)

        Dim iIndex, iJournalNamePtr As Integer
        Dim swIn As New System.IO.StreamReader(sDataFile)
        Dim swOut As New System.IO.StreamWriter(sSaveFile)
        Try

        Dim sLine As String = swIn.ReadLine
        ' An empty input leaves the procedure here. The Finally block still closes both streams,
        ' so an empty output file is left behind.
        If sLine Is Nothing Then Exit Sub
        Dim sData() As String = sLine.Split(vbTab)
        ' The header row gets "SM" as the name of the inserted column.
        WriteInsertArray(sData, iJournalCol, "SM", swOut)
        If sLine IsNot Nothing Then sLine = swIn.ReadLine
        While sLine IsNot Nothing
            If sLine <> "" Then
                sData = sLine.Split(vbTab)
                ' Rows with too few columns to reach the journal column, and blank rows, are left
                ' out of the output entirely.
                If UBound(sData) >= iJournalCol Then
                    Dim sJournalNameLC As String = sData(iJournalCol).ToLower
                    ' The name is lowercased because the lookup keys were lowercased when they
                    ' were loaded. A returned position above zero counts as found.
                    iJournalNamePtr = i_GetTriePositionForString(sJournalNameLC, sJournalName, iJournalNameLessPtr, iJournalNameMorePtr, iJournalCount, True)
                    If iJournalNamePtr > 0 Then
                        iIndex = iJournalClass(iJournalNamePtr)
                        WriteInsertArray(sData, iJournalCol, sClassification(iIndex), swOut)
                    Else
                        WriteInsertArray(sData, iJournalCol, "NA", swOut)
                    End If
                End If
            End If
            sLine = swIn.ReadLine
        End While
        Finally
            swIn.Close()
            swOut.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Splits publication files into one file per journal class inside sNewClassFolder, each file
    ''' named after the class text and starting with the header row. Rows whose journal cannot be
    ''' matched go to unclassified.log.
    ''' </summary>
    Sub SplitBibliometricDataByJournal(ByRef sJournalClassificationFile As String, iJournalCol As Integer, iClassificationCol As Integer, ByRef sFilesToSplit() As String, iPubJournalCol As Integer, ByRef sNewClassFolder As String, ByRef frmSearch As Search)
        Dim iBufferSize As Integer = i_CountLinesInFile(sJournalClassificationFile, False) + 1
        Dim sJournalName(iBufferSize) As String
        Dim iJournalNameLessPtr(iBufferSize), iJournalNameMorePtr(iBufferSize), iJournalClass(iBufferSize) As Integer
        Dim iJournalCount, iClassificationCount As Integer
        Dim sClassification(iBufferSize) As String
        frmSearch.Text = "Reading class file " & sJournalClassificationFile
        Application.DoEvents()
        ReadJournalClassifications(sJournalClassificationFile, iJournalCol, iClassificationCol, sJournalName, iJournalNameLessPtr, iJournalNameMorePtr, iJournalCount, iJournalClass, sClassification, iClassificationCount)

        Dim iIndex As Integer

        Dim swOutUnclassified, swOutClassified() As System.IO.StreamWriter
        Dim pFilter() As Boolean
        ' Class indices from ReadJournalClassifications start at 1, so slot 0 of both arrays stays
        ' unused. pFilter marks which class writers have been opened.
        ReDim swOutClassified(iClassificationCount), pFilter(iClassificationCount)
        Dim swIn As System.IO.StreamReader
        System.IO.Directory.CreateDirectory(sNewClassFolder)
        swOutUnclassified = New System.IO.StreamWriter(sNewClassFolder & "\unclassified.log")
        For f As Integer = 0 To UBound(sFilesToSplit)
            swIn = New System.IO.StreamReader(sFilesToSplit(f))
            frmSearch.Text = "Processing " & (f + 1) & "/" & UBound(sFilesToSplit) + 1 & ": " & sFilesToSplit(f)
            Application.DoEvents()
            Dim sLine As String = swIn.ReadLine
            Dim sJournalTextWoS, sHeaderLine As String
            ' Only the first file's header is kept. A VB block-local without an initializer keeps
            ' its value between loop passes, so sHeaderLine from file 0 is still set when later
            ' files open new class writers.
            If f = 0 Then
                sHeaderLine = sLine
                swOutUnclassified.WriteLine(sHeaderLine)
            End If

            ' Skips the header row of every input file, including the first one after it has been
            ' saved.
            If sLine IsNot Nothing Then sLine = swIn.ReadLine
            Dim sData() As String, iASJCPtr, iIndex0 As Integer
            Dim bNameChanged As Boolean
            Dim sJournalTextWoSTemp As String
            While sLine IsNot Nothing
                If sLine <> "" Then
                    sData = sLine.Split(vbTab)
                    If UBound(sData) >= iPubJournalCol Then
                        sJournalTextWoS = sData(iPubJournalCol).ToLower
                        iASJCPtr = i_GetTriePositionForString(sJournalTextWoS, sJournalName, iJournalNameLessPtr, iJournalNameMorePtr, iJournalCount, True)
                        ' Fallback lookups run only for names longer than 4 characters. They try
                        ' toggling a leading "the ", then cutting a subtitle at ":" or "(", then
                        ' expanding abbreviations.
                        If iASJCPtr < 1 AndAlso sJournalTextWoS.Length > 4 Then
                            If sJournalTextWoS.IndexOf("the ") = 0 Then
                                'try journal name without the
                                sJournalTextWoSTemp = sJournalTextWoS.Substring(4)
                                iASJCPtr = i_GetTriePositionForString(sJournalTextWoSTemp, sJournalName, iJournalNameLessPtr, iJournalNameMorePtr, iJournalCount, True)
                            Else
                                'try journal name with the
                                sJournalTextWoSTemp = "the " & sJournalTextWoS
                                iASJCPtr = i_GetTriePositionForString(sJournalTextWoSTemp, sJournalName, iJournalNameLessPtr, iJournalNameMorePtr, iJournalCount, True)
                            End If
                            ' A subtitle is cut only if the colon is past position 9. Example:
                            ' "journal of physics: conference series" has its colon at 18, giving
                            ' "journal of physics", while a colon at position 6 is left alone.
                            If iASJCPtr < 1 AndAlso sJournalTextWoS.IndexOf(":") > 9 Then
                                'remove subtitle
                                iIndex0 = sJournalTextWoS.IndexOf(":")
                                sJournalTextWoSTemp = sJournalTextWoS.Substring(0, iIndex0).Trim
                                iASJCPtr = i_GetTriePositionForString(sJournalTextWoSTemp, sJournalName, iJournalNameLessPtr, iJournalNameMorePtr, iJournalCount, True)
                            End If
                            If iASJCPtr < 1 AndAlso sJournalTextWoS.IndexOf("(") > 9 Then
                                'remove subtitle
                                iIndex0 = sJournalTextWoS.IndexOf("(")
                                ' The substring ends just before '('; Trim removes the space
                                ' usually there.
                                sJournalTextWoSTemp = sJournalTextWoS.Substring(0, iIndex0).Trim
                                iASJCPtr = i_GetTriePositionForString(sJournalTextWoSTemp, sJournalName, iJournalNameLessPtr, iJournalNameMorePtr, iJournalCount, True)
                            End If
                            bNameChanged = False
                            ' The abbreviation pass rewrites sJournalTextWoS itself, but the row
                            ' written out is still the unchanged sLine.
                            ReplaceAbbreviationsInJournalName(sJournalTextWoS, bNameChanged)
                            If bNameChanged Then
                                'try journal name without the
                                If sJournalTextWoS.IndexOf("the ") = 0 Then
                                    ' Here the name without a leading "the " is tried first, and
                                    ' with "the " added second, which reverses the order used for
                                    ' the unexpanded name above.
                                    sJournalTextWoSTemp = sJournalTextWoS.Substring(4)
                                Else
                                    sJournalTextWoSTemp = sJournalTextWoS
                                End If
                                iASJCPtr = i_GetTriePositionForString(sJournalTextWoSTemp, sJournalName, iJournalNameLessPtr, iJournalNameMorePtr, iJournalCount, True)
                                If iASJCPtr < 1 Then
                                    'try journal name with the
                                    sJournalTextWoSTemp = "the " & sJournalTextWoS
                                    iASJCPtr = i_GetTriePositionForString(sJournalTextWoSTemp, sJournalName, iJournalNameLessPtr, iJournalNameMorePtr, iJournalCount, True)
                                End If
                            End If
                        End If
                        If iASJCPtr > 0 Then
                            iIndex = iJournalClass(iASJCPtr)
                            If Not pFilter(iIndex) Then
                                ' Each class file is created the first time one of its rows
                                ' appears, and receives the saved header before its first row.
                                swOutClassified(iIndex) = New System.IO.StreamWriter(sNewClassFolder & "\" & sClassification(iIndex) & ".txt")
                                swOutClassified(iIndex).WriteLine(sHeaderLine)
                                pFilter(iIndex) = True
                            End If
                            swOutClassified(iIndex).WriteLine(sLine)
                        Else
                            swOutUnclassified.WriteLine(sLine)
                        End If
                    End If
                End If
                sLine = swIn.ReadLine
            End While
            swIn.Close()
        Next
        swOutUnclassified.Close()
        ' Only writers marked in pFilter were created, so the others are skipped when closing.
        For i As Integer = 1 To iClassificationCount
            If pFilter(i) Then
                swOutClassified(i).Close()
            End If
        Next
    End Sub
    ''' <summary>
    ''' Expands common abbreviations in a lowercased journal name in place and sets bNameChanged if
    ''' any expansion was made. Names shorter than 4 characters are left as they are, and any
    ''' exception is ignored.
    ''' </summary>
    Sub ReplaceAbbreviationsInJournalName(ByRef sJournalNameToFindLC As String, ByRef bNameChanged As Boolean)
        bNameChanged = False
        Try
            If sJournalNameToFindLC.Length < 4 Then Exit Sub 'j n is shortest watch out for word 'The' anyway
            If sJournalNameToFindLC.IndexOf("j ") = 0 Then
                ' Substring(1) keeps the space after "j", so "j neurosci" becomes "journal of
                ' neurosci".
                sJournalNameToFindLC = "journal of" & sJournalNameToFindLC.Substring(1)
                bNameChanged = True
            End If
            If sJournalNameToFindLC.IndexOf(" j ") > 0 Then
                sJournalNameToFindLC = sJournalNameToFindLC.Replace(" j ", " journal of ")
                bNameChanged = True
            End If
            ' A trailing " j" becomes " journal". The position check ensures " j" is the last two
            ' characters.
            Dim iJPtr As Integer = sJournalNameToFindLC.LastIndexOf(" j")
            If iJPtr = sJournalNameToFindLC.Length - 2 Then
                sJournalNameToFindLC = sJournalNameToFindLC.Substring(0, sJournalNameToFindLC.Length - 2) & " journal"
                bNameChanged = True
            End If
            ' Replacements are applied in this order, each to the result of the one before.
            ' Example: "appl phys" becomes "applied phys" through the start rule, then "applied
            ' physics" through the end rule.
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "adv", "advances in", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "am", "american", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "appl", "applied", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "behav", "behavior", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "biol", "biology", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "biomech", "biomechanics", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "brit", "british", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "bull", "bulletin", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "can", "canadian", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "chem", "chemical", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "clin", "clinical", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "comp", "computational", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "ecol", "ecology", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "emerg", "emergency", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "essent", "essential", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "eur", "european", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "gen", "general", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "geol", "geology", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "hum", "human", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "infect", "infectious", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "lett", "letters", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "mater", "materials", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "med", "medical", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "mol", "molecular", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "neurol", "neurology", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "org", "organic", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "phys", "physics", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "proc", "proceedings", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "psych", "psychology", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "psychol", "psychology", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "reprod", "reproductive", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "sci", "science", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "soc", "society", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "res", "research", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "sens", "sensors", bNameChanged)
            ReplaceAbbreviationAtStartMiddleOrEnd(sJournalNameToFindLC, "virol", "virology", bNameChanged)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Replaces sMatchText as a whole word at the start, in the middle or at the end of the name.
    ''' Each of the three checks runs on the result of the previous one.
    ''' </summary>
    Sub ReplaceAbbreviationAtStartMiddleOrEnd(ByRef sJournalNameToFindLC As String, ByRef sMatchText As String, ByRef sReplaceText As String, ByRef bNameChanged As Boolean)
        If sJournalNameToFindLC.IndexOf(sMatchText & " ") = 0 Then
            sJournalNameToFindLC = sReplaceText & sJournalNameToFindLC.Substring(sMatchText.Length)
            bNameChanged = True
        End If
        ' IndexOf > 0 together with the surrounding spaces limits this to whole words inside the
        ' name, which the start rule above cannot reach.
        If sJournalNameToFindLC.IndexOf(" " & sMatchText & " ") > 0 Then
            sJournalNameToFindLC = sJournalNameToFindLC.Replace(" " & sMatchText & " ", " " & sReplaceText & " ")
            bNameChanged = True
        End If
        Dim iJPtr As Integer = sJournalNameToFindLC.LastIndexOf(" " & sMatchText)
        ' The match counts only when " " & sMatchText ends the string. Example: in "brain sci"
        ' (length 9), " sci" is at 5 = 9 - 3 - 1.
        If iJPtr >= 0 AndAlso iJPtr = sJournalNameToFindLC.Length - sMatchText.Length - 1 Then
            sJournalNameToFindLC = sJournalNameToFindLC.Substring(0, sJournalNameToFindLC.Length - sMatchText.Length - 1) & " " & sReplaceText
            bNameChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Loads the classification table, skipping its header. Each lowercased journal name is
    ''' inserted into the lookup arrays, and its position is mapped to a class index.
    ''' </summary>
    Sub ReadJournalClassifications(ByRef sJournalClassificationFile As String, iJournalCol As Integer, iClassificationCol As Integer, ByRef sJournalName() As String, ByRef iJournalNameLessPtr() As Integer, ByRef iJournalNameMorePtr() As Integer, ByRef iJournalCount As Integer, ByRef iJournalClass() As Integer, ByRef sClassification() As String, ByRef iClassificationCount As Integer)
        ' Rows must reach both columns, otherwise they are skipped.
        Dim iMaxCol As Integer = Max(iJournalCol, iClassificationCol)
        Dim swIn As New System.IO.StreamReader(sJournalClassificationFile)
        Dim sLine As String = swIn.ReadLine
        If sLine IsNot Nothing Then sLine = swIn.ReadLine
        Dim iJournalNamePtr As Integer
        While sLine IsNot Nothing
            If sLine <> "" Then
                Dim sData() As String = sLine.Split(vbTab)
                If UBound(sData) >= iMaxCol Then
                    Dim sJournalNameLC As String = sData(iJournalCol).ToLower
                    ' The final False, unlike the True used by the callers' lookups, is passed
                    ' while building the table. The position returned indexes iJournalClass.
                    iJournalNamePtr = i_GetTriePositionForString(sJournalNameLC, sJournalName, iJournalNameLessPtr, iJournalNameMorePtr, iJournalCount, False)
                    ' A new class index starts only when the class differs from the previous row's
                    ' class, so rows of one class must be adjacent. Example: classes A, A, B, A
                    ' get indices 1, 1, 2, 3.
                    If sData(iClassificationCol) <> sClassification(iClassificationCount) Then
                        iClassificationCount += 1
                        sClassification(iClassificationCount) = sData(iClassificationCol)
                    End If
                    ' A journal listed twice keeps the class of its last row.
                    iJournalClass(iJournalNamePtr) = iClassificationCount
                End If
            End If
            sLine = swIn.ReadLine
        End While
        swIn.Close()
    End Sub

    ''' <summary>
    ''' Copies a DOI list, putting the data fetched from Crossref in front of each line. Lines with
    ''' a tab are split and read at iDoiCol, while lines without a tab are taken whole as the DOI.
    ''' </summary>
    Sub CrossrefGetDoiInfo(ByRef sDOIFile As String, iDoiCol As Integer, ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim swIn As New System.IO.StreamReader(sDOIFile)
        Dim swOut As New System.IO.StreamWriter(sSaveFile)
        Dim sLine, sDOI As String
        Dim sData() As String
        Dim iRecord As Integer
        sLine = swIn.ReadLine
        If sLine IsNot Nothing Then
            ' The new header names two leading columns, OnlineDate and PrintDate, in front of the
            ' original header.
            swOut.WriteLine("OnlineDate" & vbTab & "PrintDate" & vbTab & sLine)
            sLine = swIn.ReadLine
        End If

        While sLine IsNot Nothing
            If sLine.IndexOf(vbTab) >= 0 Then
                sData = sLine.Split(vbTab)
                If UBound(sData) >= iDoiCol Then sDOI = sData(iDoiCol).Trim Else sDOI = ""
            Else
                sDOI = sLine.Trim
            End If
            ' Lines with no DOI are left out of the output.
            If sDOI <> "" Then
                CrossrefGetDoiInfoSave(sDOI, swOut)
                ' CrossrefGetDoiInfoSave writes the leading fields without ending the line, and
                ' this call completes the row with a tab and the original line.
                swOut.WriteLine(vbTab & sLine)
                iRecord += 1
                frmSearch.Text = iRecord & ": " & sDOI
                Application.DoEvents()
            End If
            sLine = swIn.ReadLine
        End While
        swIn.Close()
        swOut.Close()
    End Sub

    ''' <summary>
    ''' Fetches one DOI record from the Crossref works API, passes the reply to CrossrefParseDoiInfo
    ''' for writing, then pauses according to the rate-limit header. Any failure writes a single tab
    ''' instead.
    ''' </summary>
    Private Sub CrossrefGetDoiInfoSave(ByRef sDOI As String, ByRef swOut As System.IO.StreamWriter)
        Dim sBaseURL As String = "https://api.crossref.org/works/"
        ' The DOI is percent-encoded but its slashes are restored so they stay path separators.
        ' Example: "10.1000/a b" becomes "10.1000/a%20b".
        Dim sURL As String = sBaseURL & Uri.EscapeDataString(sDOI).Replace("%2F", "/")
        Dim wClient As New System.Net.WebClient
        wClient.Headers.Add("User-Agent", "PelneRel (http://calralors.example/;mailto:contact@calralors.example)")
        Try
            Dim sReply As String
            Dim wstm As System.IO.Stream = wClient.OpenRead(sURL)
            iCrossrefReplySteps += 1
            Dim ostreamreader As New System.IO.StreamReader(wstm)
            sReply = ostreamreader.ReadToEnd
            ' Response headers are read from the client after the reply stream has been fully
            ' consumed.
            Dim sResultHeaders As System.Net.WebHeaderCollection = wClient.ResponseHeaders
            wstm.Close()
            iCrossrefReplySteps += 1

            ' The headers are checked only after a successful parse. If the parse throws, no pause
            ' happens and only the tab is written.
            CrossrefParseDoiInfo(sReply, swOut)

            Dim theHeaders As String() = sResultHeaders.AllKeys
            Dim count As Integer = theHeaders.Length
            For iCrossrefHeader = 0 To count - 1
                If theHeaders(iCrossrefHeader) = "X-Rate-Limit-Limit" Then
                    Dim values As String() = sResultHeaders.GetValues(iCrossrefHeader)
                    ' Val returns 0 for text that is not a number, and then no pause is taken.
                    iCrossrefRateLimit = CInt(Val(values(0)))
                    If iCrossrefRateLimit > 0 Then
                        ' Waits 60000 / limit ms after each request. Example: a limit of 50 gives
                        ' a pause of 1200 ms.
                        ResponsiveSleep(CInt(60000 / iCrossrefRateLimit))
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            ' Keeps the row going when the request fails. The caller still appends a tab and the
            ' original line.
            swOut.Write(vbTab)
        End Try
    End Sub

End Module
