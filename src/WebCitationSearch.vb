' Runs web citation searches for publication records and turns exported bibliographic tables,
' query logs, sitemap files and crawled article pages into tab-separated tables and summaries.
' Publication records are held in parallel 1-based arrays, one per field, which
' LoadPublicationInfoFromFile fills and the search routines index by record number. Each record
' gets a journal-level hit test and, when that finds hits, a longer per-article query whose
' results are appended to text files. Those result lines carry a "[n]" record marker that the
' read, write and merge routines later parse to regroup results and join them to the source rows.
' Other routine families parse author, address and correspondence columns into per-country and
' per-institution counts, and crawl journal pages into a folder tree that feeds the article and
' review extractors and their chi-square and median tables. Long loops show progress in a Search
' form's title and call DoEvents so the window keeps repainting.
Imports System.IO

Partial Module WebCitationSearch

    ''' <summary>
    ''' Fills ten parallel arrays from a tab-separated file whose first line names the columns, so
    ''' the columns may appear in any order. The arrays are sized from the file's line count, which
    ''' includes the header, and records occupy indexes 1 to iTotalRecords with index 0 left unused;
    ''' every later routine in this module loops from 1 on that basis. On an unopenable file or a
    ''' missing column it shows a message and returns early, with iTotalRecords still holding the
    ''' line count.
    ''' </summary>
    Public Sub LoadPublicationInfoFromFile(ByRef sFileName As String,
                                           ByRef sAU() As String, ByRef sTI() As String, ByRef sSO() As String, ByRef sJ9() As String, ByRef sJI() As String,
                                           ByRef iPY() As Integer, ByRef iVL() As Integer, ByRef iIS() As Integer, ByRef sBP() As String, ByRef sEP() As String,
                                           ByRef iTotalRecords As Integer)


        Dim i As Integer
        Dim sRecord As String
        Dim sTemp() As String

        ' Each pointer holds the zero-based column of its field in the header row; -1 means the
        ' header did not contain that name, which the checks after the header scan turn into an
        ' early return.
        Dim iPointerAU As Integer = -1
        Dim iPointerTI As Integer = -1
        Dim iPointerTSO As Integer = -1
        Dim iPointerJI As Integer = -1
        Dim iPointerJ9 As Integer = -1
        Dim iPointerPY As Integer = -1
        Dim iPointerV As Integer = -1
        Dim iPointerIS As Integer = -1
        Dim iPointerBP As Integer = -1
        Dim iPointerEP As Integer = -1

        Dim o_SaveFile As StreamReader
        Dim o_Ex As Exception

        ' The count is taken before the file is opened for reading and serves only to size the
        ' arrays; iTotalRecords is reset and recounted from the non-blank data lines below.
        iTotalRecords = i_CountLinesInFile(sFileName, False)

        ReDim sAU(iTotalRecords)
        ReDim sTI(iTotalRecords)
        ReDim sSO(iTotalRecords)
        ReDim sJ9(iTotalRecords)
        ReDim sJI(iTotalRecords)
        ReDim iPY(iTotalRecords)
        ReDim iVL(iTotalRecords)
        ReDim iIS(iTotalRecords)
        ReDim sBP(iTotalRecords)
        ReDim sEP(iTotalRecords)

        Try
            o_SaveFile = New StreamReader(sFileName)
        Catch o_Ex
            MsgBox("Can't open file: " & sFileName, , NameOf(LoadPublicationInfoFromFile))
            Exit Sub
        End Try
        ' The header is split on tabs and each known two-letter name records its column index; a
        ' name repeated in the header keeps the later column, and unknown names are ignored.
        sRecord = o_SaveFile.ReadLine
        sTemp = Split(sRecord, vbTab)
        For i = 0 To UBound(sTemp)

            Select Case sTemp(i)
                Case "AU" : iPointerAU = i
                Case "TI" : iPointerTI = i
                Case "SO" : iPointerTSO = i
                Case "J9" : iPointerJ9 = i
                Case "JI" : iPointerJI = i
                Case "PY" : iPointerPY = i
                Case "VL" : iPointerV = i
                Case "IS" : iPointerIS = i
                Case "BP" : iPointerBP = i
                Case "EP" : iPointerEP = i
            End Select
        Next

        If iPointerAU = -1 Then MsgBox("Can't find AU field!") : Exit Sub
        If iPointerTI = -1 Then MsgBox("Can't find TI field!") : Exit Sub
        If iPointerTSO = -1 Then MsgBox("Can't find SO field!") : Exit Sub
        If iPointerJ9 = -1 Then MsgBox("Can't find J9 field!") : Exit Sub
        If iPointerJI = -1 Then MsgBox("Can't find JI field!") : Exit Sub
        If iPointerPY = -1 Then MsgBox("Can't find PY field!") : Exit Sub
        If iPointerV = -1 Then MsgBox("Can't find VL field!") : Exit Sub
        If iPointerIS = -1 Then MsgBox("Can't find IS field!") : Exit Sub
        If iPointerBP = -1 Then MsgBox("Can't find BP field!") : Exit Sub
        If iPointerEP = -1 Then MsgBox("Can't find EP field!") : Exit Sub


        ' The first data line is read before the loop, so a file holding only a header leaves
        ' sRecord as Nothing; comparing Nothing with "" is True in Visual Basic, so the loop body
        ' skips it and ends with zero records.
        sRecord = o_SaveFile.ReadLine
        iTotalRecords = 0

        Do
            ' Blank lines are skipped without using a record number, so records count only
            ' non-blank data lines; e.g. header, row, blank line, row gives records 1 and 2.
            If Not sRecord = "" Then
                sTemp = Split(sRecord, vbTab)
                iTotalRecords = iTotalRecords + 1
                ' Text fields lose one pair of surrounding double quotes through s_StripQuotes,
                ' while PY, VL and IS go through Val, so a value such as "12a" becomes 12 and
                ' non-numeric text becomes 0.
                sAU(iTotalRecords) = s_StripQuotes(sTemp(iPointerAU))
                sTI(iTotalRecords) = s_StripQuotes(sTemp(iPointerTI))
                sSO(iTotalRecords) = s_StripQuotes(sTemp(iPointerTSO))
                sJ9(iTotalRecords) = s_StripQuotes(sTemp(iPointerJ9))
                sJI(iTotalRecords) = s_StripQuotes(sTemp(iPointerJI))
                iPY(iTotalRecords) = Val(sTemp(iPointerPY))
                iVL(iTotalRecords) = Val(sTemp(iPointerV))
                iIS(iTotalRecords) = Val(sTemp(iPointerIS))
                sBP(iTotalRecords) = sTemp(iPointerBP)
                ' An EP value of "+" leaves sEP for that record as Nothing, which comes out as an
                ' empty field when PrintPublicationInfoToFile writes it.
                If Not sTemp(iPointerEP) = "+" Then sEP(iTotalRecords) = sTemp(iPointerEP)
            End If
            sRecord = o_SaveFile.ReadLine
        Loop Until sRecord Is Nothing

        o_SaveFile.Close()

    End Sub

    ''' <summary>
    ''' Writes records 1 to iTotalRecords under the same ten column names that
    ''' LoadPublicationInfoFromFile looks for, so its output can be loaded again by that routine.
    ''' Integer fields go through Format, giving plain digits, and Nothing strings come out as empty
    ''' fields between the tabs.
    ''' </summary>
    Public Sub PrintPublicationInfoToFile(ByRef sFileName As String,
                                           ByRef sAU() As String, ByRef sTI() As String, ByRef sSO() As String, ByRef sJ9() As String, ByRef sJI() As String,
                                           ByRef iPY() As Integer, ByRef iVL() As Integer, ByRef iIS() As Integer, ByRef sBP() As String, ByRef sEP() As String,
                                           ByRef iTotalRecords As Integer)

        Dim i As Integer
        Dim o_SaveFile As StreamWriter
        Dim o_Ex As Exception

        ' A StreamWriter created from a path replaces any existing file, unlike the append-mode
        ' writers the search routines use.
        Try
            o_SaveFile = New StreamWriter(sFileName)
        Catch o_Ex
            MsgBox("Can't open file: " & sFileName, , NameOf(LoadPublicationInfoFromFile))
            Exit Sub
        End Try

        o_SaveFile.WriteLine("AU" & vbTab & "TI" & vbTab & "SO" & vbTab & "J9" & vbTab & "JI" & vbTab & "PY" & vbTab & "VL" & vbTab & "IS" & vbTab & "BP" & vbTab & "EP")

        For i = 1 To iTotalRecords
            o_SaveFile.WriteLine(sAU(i) & vbTab & sTI(i) & vbTab & sSO(i) & vbTab & sJ9(i) & vbTab & sJI(i) & vbTab &
                                 Format(iPY(i)) & vbTab & Format(iVL(i)) & vbTab & Format(iIS(i)) & vbTab & sBP(i) & vbTab & sEP(i))
        Next

        o_SaveFile.Close()
    End Sub

    ''' <summary>
    ''' Loads the publication records once and then runs the full search pass for each non-empty
    ''' entry of sBaseQueries. Every query appends to the same output files, whose name starts from
    ''' the source file name with its extension removed by s_ChopFileNameExtension, followed by
    ''' sEngineName and "results.txt". iSearchesMade and iMaxSearches are passed by reference
    ''' through every call, so the search count and the limit carry across queries.
    ''' </summary>
    Public Sub ProcessAllPublicationSearches(ByRef frmForm As Search, sSourceFileName As String, sBaseQueries() As String, sEngineName As String, iSearchEngine As Integer,
                                      ByRef sUserCode As String,
                                      ByRef iSearchesMade As Integer, ByRef iMaxSearches As Integer, ByRef iMaxChars As Integer)
        Dim i As Integer


        Dim sAU() As String
        Dim sTI() As String
        Dim sSO() As String
        Dim sJ9() As String
        Dim sJI() As String
        Dim iPY() As Integer
        Dim iVL() As Integer
        Dim iIS() As Integer
        Dim sBP() As String
        Dim sEP() As String
        Dim iTotalRecords As Integer

        LoadPublicationInfoFromFile(sSourceFileName, sAU, sTI, sSO, sJ9, sJI, iPY, iVL, iIS, sBP, sEP, iTotalRecords)


        For i = 0 To UBound(sBaseQueries)
            If Not sBaseQueries(i) = "" Then RunWebCitationSearches(sBaseQueries(i), sAU, sTI, sSO, sJ9, sJI, iPY, iVL, iIS, sBP, sEP, iTotalRecords,
                                                    iMaxChars, iSearchEngine, sUserCode,
                                                    iSearchesMade, iMaxSearches,
                                                    s_ChopFileNameExtension(sSourceFileName) & sEngineName & "results.txt", frmForm)
        Next i


    End Sub

    ''' <summary>
    ''' Runs one base query over every record, using a journal-level hit test to decide whether a
    ''' detailed per-article search is made, and appends to three files. The results file gets one
    ''' line per returned URL, and the sibling files ending " journal estimates.txt" and " article
    ''' estimates.txt" get hit counts per journal and per article query. The journal test is
    ''' repeated only when SO differs from the previous record's, so records sorted by journal need
    ''' far fewer searches.
    ''' </summary>
    Private Sub RunWebCitationSearches(ByRef sBasicQuery As String,
                                    ByRef sAU() As String, ByRef sTI() As String, ByRef sSO() As String, ByRef sJ9() As String, ByRef sJI() As String,
                                    ByRef iPY() As Integer, ByRef iVL() As Integer, ByRef iIS() As Integer, ByRef sBP() As String, ByRef sEP() As String, ByRef iTotalRecords As Integer,
                                    ByRef iMaxChars As Integer,
                                    ByRef iSearchEngine As Integer,
                                    ByRef sUserCode As String,
                                    ByRef iSearchesMade As Integer, ByRef iMaxSearches As Integer,
                                    ByRef sResultsFileName As String, ByRef frmForm As Search)

        Dim iRecord As Integer

        Dim o_ResultsFile As StreamWriter
        Dim o_EstimatesFile As StreamWriter
        Dim o_ArticleEstimates As StreamWriter

        Dim bAnySO As Boolean
        Dim bAnyJ9 As Boolean

        ' sLastSO starts as "", so the first record with a non-empty SO always triggers the
        ' journal tests.
        Dim sLastSO As String = ""
        Dim o_Ex As Exception

        ' All three writers open with append set to True, so repeated runs and several base
        ' queries add to the same files rather than replacing them.
        Try
            o_ResultsFile = New StreamWriter(sResultsFileName, True)
            o_EstimatesFile = New StreamWriter(s_ChopFileNameExtension(sResultsFileName) & " journal estimates.txt", True)
            o_ArticleEstimates = New StreamWriter(s_ChopFileNameExtension(sResultsFileName) & " article estimates.txt", True)
        Catch
            MsgBox("Sorry, can't open file for output! " & sResultsFileName)
            Exit Sub
        End Try

        For iRecord = 1 To iTotalRecords
            ' Str puts a leading space before a non-negative number, which supplies the gap
            ' between the query and the record number in the title.
            frmForm.Text = sBasicQuery & Str(iRecord) & "/" & Format(iTotalRecords) & " searches:" & Format(iSearchesMade) & "/" & Format(iMaxSearches)
            System.Windows.Forms.Application.DoEvents()


            ' The limit is checked before any search for the record. The InputBox is pre-filled
            ' with the old limit, and Val turns a blank, cancelled or non-numeric answer into 0,
            ' which ends the whole application through End rather than returning.
            If iSearchesMade > iMaxSearches Then
                iMaxSearches = Val(InputBox("Enter a new maximum number of queries (e.g. double the original) and click the OK button after a 24 hour pause from " &
                                            Format(Now, "General Date") & "! If you enter zero then the program will shut down now instead.", "You have run out of queries to submit!", CStr(iMaxSearches)))
                If iMaxSearches = 0 Then
                    End
                End If
            End If

            ' bAnySO and bAnyJ9 are recomputed only on a new SO value and otherwise carry over
            ' from the previous record, so consecutive records of one journal share one pair of
            ' tests. Before any test has run both are False.
            If Not (sSO(iRecord) = sLastSO) Then
                ' Both strings are padded with spaces so that J9 matches only as whole words
                ' inside SO; e.g. SO "NATURE" with J9 "NATURE" matches and the SO search is
                ' skipped, leaving the J9 search to cover it, while SO "JOURNAL OF BIOLOGY" with
                ' J9 "J BIOL" does not match and both are searched.
                If InStr(" " & sSO(iRecord) & " ", " " & sJ9(iRecord) & " ") > 0 Then
                    bAnySO = False
                    ' The skipped test still writes three tab-ended fields, with -1 where the
                    ' count goes, so every estimates line keeps the same column layout as a
                    ' searched one.
                    o_EstimatesFile.Write(sSO(iRecord) & vbTab & "[no search]" & vbTab & "-1" & vbTab)
                Else
                    bAnySO = b_TestForAnyMatches(sBasicQuery, sSO, iPY, iRecord, iSearchEngine, sUserCode, iSearchesMade, iMaxSearches, o_EstimatesFile)
                    ' Each journal test counts as one search here; the counter is also passed by
                    ' reference into the test, which hands it on to the search routine.
                    iSearchesMade = iSearchesMade + 1
                End If
                bAnyJ9 = b_TestForAnyMatches(sBasicQuery, sJ9, iPY, iRecord, iSearchEngine, sUserCode, iSearchesMade, iMaxSearches, o_EstimatesFile)
                iSearchesMade = iSearchesMade + 1

                sLastSO = sSO(iRecord)
                ' b_TestForAnyMatches writes its fields without a line break, so this WriteLine
                ' closes the single estimates line made for the journal.
                o_EstimatesFile.WriteLine()
            End If

            ' One record can be searched twice, once under its full source name and once under its
            ' abbreviation, and both write to the same results and article-estimate files.
            If bAnySO Then ListAllSearchMatches(sBasicQuery, sAU, sTI, sSO, iPY, sBP, iRecord, iSearchEngine, sUserCode, iSearchesMade, iMaxSearches, iMaxChars, o_ResultsFile, o_ArticleEstimates)
            If bAnyJ9 Then ListAllSearchMatches(sBasicQuery, sAU, sTI, sJ9, iPY, sBP, iRecord, iSearchEngine, sUserCode, iSearchesMade, iMaxSearches, iMaxChars, o_ResultsFile, o_ArticleEstimates)
        Next

        o_ResultsFile.Close()
        o_EstimatesFile.Close()
        o_ArticleEstimates.Close()
    End Sub

    ''' <summary>
    ''' Builds the detailed query for one record with s_MakeSearch, sends it to the selected engine
    ''' and writes the hit estimate plus one line per returned URL. Each results line holds the URL,
    ''' the title, then the query followed by "&lt;/query&gt; &lt;info&gt;", the record's title, the
    ''' quoted source name and the record number in square brackets.
    ''' ReadCitationSearchLongResultsToArrays later splits these lines on tabs and relies on the
    ''' last "[" and on "&lt;/query&gt;".
    ''' </summary>
    Private Sub ListAllSearchMatches(ByRef sBasicQuery As String,
                                    ByRef sAU() As String, ByRef sTI() As String, ByRef sAnySO() As String,
                                    ByRef iPY() As Integer, ByRef sBP() As String, ByRef iRecord As Integer,
                                    ByRef iSearchEngine As Integer, ByRef sUserCode As String,
                                    ByRef iSearchesMade As Integer, ByRef iMaxSearches As Integer, ByRef iMaxChars As Integer,
                                    ByRef swSaveFileSpecialLong As StreamWriter, ByRef swArticleEstimates As StreamWriter)
        ' Fixed-size buffers receive the engine's output; only indexes 1 to iResultURLsTotal are
        ' read back, and index 1 of the hit counts is used as the estimate.
        Dim iWebResultsPagesHitCounts(100) As Integer
        Dim sResultsURLList(1000) As String
        Dim iResultsURLListLeftPtr(1000) As Integer
        Dim iResultsURLListRightPtr(1000) As Integer
        Dim sResultsTitleList(1000) As String
        Dim sResultsDescriptionList(1000) As String

        Dim iResultURLsFound As Integer
        Dim iResultURLsTotal As Integer

        Dim iSearch As Integer

        Dim sQuery As String

        sQuery = s_MakeSearch(sBasicQuery, sAU, sTI, sAnySO, iPY, sBP, iRecord, iMaxChars)

        ' Only engine number 1 is handled; for any other value a message is shown, and the
        ' untouched buffers give an estimate of 0 and no result lines.
        Select Case iSearchEngine
            Case 1 : BingSearch.GetMatchesForAzureBingWebQuery(sQuery, iWebResultsPagesHitCounts, iResultURLsFound, iMaxSearches, sUserCode,
                                                      sResultsURLList, iResultsURLListLeftPtr, iResultsURLListRightPtr, iResultURLsTotal,
                                                      sResultsTitleList, sResultsDescriptionList, iSearchesMade)

            Case Else
                MsgBox("ListAllSearchMatches ERROR! Unknown search engine! " & iSearchEngine)

        End Select

        ' Written even when nothing was found, so the article estimates file gets one line for
        ' every call of this routine.
        swArticleEstimates.WriteLine(Format(iWebResultsPagesHitCounts(1)) & vbTab & sQuery)

        For iSearch = 1 To iResultURLsTotal
            Call swSaveFileSpecialLong.WriteLine(sResultsURLList(iSearch) & vbTab & sResultsTitleList(iSearch) & vbTab &
                                                  sQuery & "</query> " &
                                                 "<info>" & sTI(iRecord) & " """ & sAnySO(iRecord) & """ [" & Format(iRecord) & "]")
        Next
    End Sub
    ''' <summary>
    ''' Returns the hit estimate from element 1 of the hit counts. Nothing is written when swSaveFile
    ''' is Nothing.
    ''' </summary>
    Private Function i_Matches(ByRef sQuery As String, ByRef iSearchEngine As Integer, ByRef sUserCode As String,
                                 ByRef iSearchesMade As Integer, ByRef iMaxSearches As Integer, Optional ByVal swSaveFile As StreamWriter = Nothing) As Integer

        Dim iWebResultsPagesHitCounts(100) As Integer
        Dim sResultsURLList(1000) As String
        Dim iResultsURLListLeftPtr(1000) As Integer
        Dim iResultsURLListRightPtr(1000) As Integer
        Dim sResultsTitleList(1000) As String
        Dim sResultsDescriptionList(1000) As String

        Dim iResultURLsFound As Integer
        Dim iResultURLsTotal As Integer


        Select Case iSearchEngine
            Case 1 : BingSearch.GetMatchesForAzureBingWebQuery(sQuery, iWebResultsPagesHitCounts, iResultURLsFound, iMaxSearches, sUserCode,
                                                      sResultsURLList, iResultsURLListLeftPtr, iResultsURLListRightPtr, iResultURLsTotal,
                                                      sResultsTitleList, sResultsDescriptionList, iSearchesMade)


            Case Else
                MsgBox("i_Matches ERROR! Unknown search engine! " & iSearchEngine)

        End Select

        ' Passes the URLs, titles and descriptions that the search filled in, which the writer
        ' prints in that order.
        WriteLongFormatResults(sResultsURLList, sResultsTitleList, sResultsDescriptionList, iResultURLsTotal, swSaveFile)

        ' Index 1 of the hit-count buffer is returned; for an unknown engine number the buffer
        ' keeps its zero default, so the function returns 0.
        i_Matches = iWebResultsPagesHitCounts(1)
    End Function


    ''' <summary>
    ''' Writes one tab-separated line of URL, title and description per result, for indexes 1 to
    ''' iResultURLsTotal. Nothing is written when the writer is Nothing or the total is zero or
    ''' below.
    ''' </summary>
    Private Sub WriteLongFormatResults(ByRef sResultsURLList() As String, ByRef sResultsTitleList() As String, ByRef sResultsDescriptionList() As String,
                                           ByRef iResultURLsTotal As Integer, swSaveFile As System.IO.StreamWriter)
        Dim i As Integer

        ' Visual Basic's And evaluates both sides, which is harmless here because neither side can
        ' throw.
        If Not swSaveFile Is Nothing And iResultURLsTotal > 0 Then
            For i = 1 To iResultURLsTotal
                Call swSaveFile.WriteLine(sResultsURLList(i) & vbTab & sResultsTitleList(i) & vbTab & sResultsDescriptionList(i))
            Next
        End If

    End Sub


    ''' <summary>
    ''' Tests whether a journal name plus year gives any hits, writing the name, the query and the
    ''' count to swResults when one is given. The query is the base query, then the name in double
    ''' quotes, then Str of the year, which supplies its own leading space; e.g. base "cited" and
    ''' name "NATURE" give cited "NATURE" followed by the year. A count of 0 or below, including the
    ''' 0 returned for an unknown engine, gives False.
    ''' </summary>
    Private Function b_TestForAnyMatches(ByRef sBasicQuery As String, ByRef sAnySO() As String, ByRef iPY() As Integer, ByRef iRecord As Integer,
                                        ByRef iSearchEngine As Integer, ByRef sUserCode As String,
                                         ByRef iSearchesMade As Integer, ByRef iMaxSearches As Integer, Optional ByRef swResults As StreamWriter = Nothing) As Boolean

        Dim sPerformanceQuery As String
        Dim iPerformanceCount As Integer

        sPerformanceQuery = sBasicQuery & " """ & sAnySO(iRecord) & """" & Str(iPY(iRecord))
        ' Nothing is passed as the writer, so i_Matches writes no result lines for these journal
        ' tests and only the count is kept.
        iPerformanceCount = i_Matches(sPerformanceQuery, iSearchEngine, sUserCode, iSearchesMade, iMaxSearches, Nothing)
        ' The fields end in a tab with no line break, so the caller can add more fields to the
        ' same line and must close it.
        If Not swResults Is Nothing Then swResults.Write(sAnySO(iRecord) & vbTab & sPerformanceQuery & vbTab & Format(iPerformanceCount) & vbTab)
        If iPerformanceCount > 0 Then Return True
        Return False

    End Function

    ''' <summary>
    ''' Builds a query of the form base, first author, quoted source, quoted title words, remaining
    ''' authors, year, first page, adding the later parts only while the length stays below
    ''' iMaxChars minus a margin. Example: base "cited", authors "Au1, X; Au2, Y", source "NATURE",
    ''' title "Cell growth: a review", page "15" and iMaxChars 100 give cited Au1 "NATURE" "Cell
    ''' growth a review" Au2, then the year, then 15. Str supplies the space before the year.
    ''' </summary>
    Private Function s_MakeSearch(ByRef sBasicQuery As String, ByRef sAU() As String, ByRef sTI() As String, ByRef sAnySO() As String,
                                     ByRef iPY() As Integer, ByRef sBP() As String, ByRef iRecord As Integer, ByRef iMaxChars As Integer) As String

        Dim sQuery As String
        Dim sHold As String

        sQuery = sBasicQuery & " " & s_FirstAuthorName(sAU(iRecord))
        ' s_FirstAuthorName returns "" when the author field has no comma, in which case sQuery
        ' already ends with the space after the base query; this check leaves exactly one space in
        ' both cases.
        If Not Mid(sQuery, Len(sQuery), 1) = " " Then sQuery = sQuery & " "
        ' The source name is cut at a word break to at most 50 characters and wrapped in quotes,
        ' and the opening quote of the title follows it.
        sQuery = sQuery & """" & s_FirstPhraseWords(sAnySO(iRecord), 50) & """ """
        ' The title budget is whatever iMaxChars leaves after the query so far, less one for the
        ' closing quote; if the budget is shorter than the first word, s_FirstPhraseWords returns
        ' "" and the title phrase is an empty pair of quotes.
        sQuery = sQuery & s_FirstPhraseWords(s_FilterNonSearchedChars(sTI(iRecord)), iMaxChars - Len(sQuery) - 1) & """"

        ' Each optional part needs its own margin below iMaxChars before it is tried (8 for
        ' authors, 5 for the year, 10 for the page), so a query near the limit stops gaining
        ' parts.
        If Len(sQuery) < (iMaxChars - 8) Then
            sHold = s_SubsequentAuthorNames(sAU(iRecord))
            ' Results of two characters or fewer are dropped; s_SubsequentAuthorNames starts its
            ' result with a space, so an empty list or a single one-letter surname adds nothing.
            If Len(sHold) > 2 Then
                sHold = s_FirstPhraseWords(sHold, iMaxChars - Len(sQuery))
                If Len(sHold) > 2 Then sQuery = sQuery & sHold
            End If
        End If

        ' Str of a non-negative year begins with a space, which separates it from the previous
        ' part; a year of 0 from an unparsable PY value is still added as " 0".
        If Len(sQuery) < (iMaxChars - 5) Then sQuery = sQuery & Str(iPY(iRecord))

        If Len(sQuery) < (iMaxChars - 10) Then

            ' The page is added only when it is non-empty and shorter than the characters still
            ' available.
            If Not sBP(iRecord) = "" And Len(sBP(iRecord)) < (iMaxChars - Len(sQuery)) Then sQuery = sQuery & " " & sBP(iRecord)
        End If
        Return sQuery
    End Function

    ''' <summary>
    ''' Removes colons, semicolons, commas and round brackets, turns " - " into one space, then
    ''' replaces double spaces in one pass; e.g. "Cell growth: a (short) review" becomes "Cell
    ''' growth a short review". Each InStr test only avoids a Replace call when the character is
    ''' absent.
    ''' </summary>
    Private Function s_FilterNonSearchedChars(ByRef sQuery As String) As String
        If InStr(sQuery, ":") > 0 Then
            s_FilterNonSearchedChars = Replace(sQuery, ":", "")
        Else
            s_FilterNonSearchedChars = sQuery
        End If

        If InStr(s_FilterNonSearchedChars, ";") > 0 Then s_FilterNonSearchedChars = Replace(s_FilterNonSearchedChars, ";", "")
        If InStr(s_FilterNonSearchedChars, ",") > 0 Then s_FilterNonSearchedChars = Replace(s_FilterNonSearchedChars, ",", "")
        If InStr(s_FilterNonSearchedChars, " - ") > 0 Then s_FilterNonSearchedChars = Replace(s_FilterNonSearchedChars, " - ", " ")
        If InStr(s_FilterNonSearchedChars, "(") > 0 Then s_FilterNonSearchedChars = Replace(s_FilterNonSearchedChars, "(", "")
        If InStr(s_FilterNonSearchedChars, ")") > 0 Then s_FilterNonSearchedChars = Replace(s_FilterNonSearchedChars, ")", "")
        If InStr(s_FilterNonSearchedChars, "  ") > 0 Then s_FilterNonSearchedChars = Replace(s_FilterNonSearchedChars, "  ", " ")

    End Function


    ''' <summary>
    ''' Returns the phrase with double quotes removed, cut back to a word break so that it is at
    ''' most iMaxChars long. When the phrase is longer, it scans down from position iMaxChars + 1
    ''' for a space, comma, full stop, colon or semicolon and returns the text before it; e.g. "New
    ''' England journal" with limit 10 finds the space at position 4 and returns "New". It returns
    ''' "" when that range holds no break, which includes any negative limit.
    ''' </summary>
    Private Function s_FirstPhraseWords(ByRef sPhrase As String, ByVal iMaxChars As Integer) As String
        Dim i As Integer

        Dim sHold As String

        sHold = Replace(sPhrase, """", "")
        If Len(sHold) <= iMaxChars Then Return sHold

        For i = iMaxChars + 1 To 1 Step -1
            Select Case Mid(sHold, i, 1)
                Case " ", ",", ".", ":", ";" : Return Mid(sHold, 1, i - 1)
            End Select
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Returns the text before the first comma, e.g. "Au1, X; Au2, Y" gives "Au1"; with no comma it
    ''' returns "", so an author field without a comma contributes no first author.
    ''' </summary>
    Private Function s_FirstAuthorName(ByRef sAuthors As String) As String
        Dim i As Integer

        i = InStr(sAuthors, ",")
        If i > 0 Then
            Return Mid(sAuthors, 1, i - 1)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Drops the first ";"-separated author and returns the surnames of the rest, each preceded by
    ''' a space, taking the text before each author's first comma or the whole entry when it has
    ''' none. Example: "Au1, X; Au2, Y" splits into "Au1, X" and " Au2, Y"; the second gives " Au2",
    ''' adding a separator makes "  Au2", and the double-space replacement turns that into " Au2". A
    ''' single author returns "".
    ''' </summary>
    Private Function s_SubsequentAuthorNames(ByRef sAuthors As String) As String
        Dim i As Integer
        Dim j As Integer
        Dim sTemp() As String

        Dim sResult As String = ""

        sTemp = Split(sAuthors, ";")
        For j = 1 To UBound(sTemp)
            If Not sTemp(j) = "" Then
                i = InStr(sTemp(j), ",")
                If i > 0 Then
                    sResult = sResult & " " & Mid(sTemp(j), 1, i - 1)
                Else
                    sResult = sResult & " " & sTemp(j)
                End If
            End If
        Next
        If Len(sResult) > 0 Then
            If InStr(sResult, "  ") > 0 Then sResult = Replace(sResult, "  ", " ")
            ' Only a trailing space is removed; the leading space stays and separates the names
            ' from the closing quote of the title in s_MakeSearch.
            If Len(sResult) > 1 Then
                If Mid(sResult, Len(sResult), 1) = " " Then sResult = Mid(sResult, 1, Len(sResult) - 1)
            End If
        End If
        Return sResult
    End Function


    ''' <summary>
    ''' Removes a double quote from each end only when both ends have one, so a quoted value loses
    ''' its quotes, a value of just two quotes becomes empty, and a value quoted at one end only is
    ''' returned unchanged. Values shorter than two characters are returned as they are.
    ''' </summary>
    Public Function s_StripQuotes(ByVal sString As String) As String
        Dim iLen As Integer

        iLen = Len(sString)
        If iLen < 2 Then Return sString

        If Mid(sString, 1, 1) = Chr(34) Then
            If Mid(sString, Len(sString), 1) = Chr(34) Then
                Return Mid(sString, 2, Len(sString) - 2)
            End If
        End If
        Return sString

    End Function

    ''' <summary>
    ''' Appends the lines of a results file to 1-based arrays after the caller's iResultCount, so
    ''' several files can be read into the same arrays in turn. Only lines with exactly three
    ''' tab-separated fields are taken; the third becomes a sortable key made of the record number
    ''' after the last "[", padded to five digits, followed by the query text before
    ''' "&lt;/query&gt;". The caller must pass arrays already sized to iResultMax, because growth is
    ''' by ReDim Preserve from that value.
    ''' </summary>
    Public Sub ReadCitationSearchLongResultsToArrays(ByRef sCitationLongFile As String,
                                                     ByRef sURL() As String, ByRef sTitle() As String, ByRef sSearch() As String,
                                                     ByRef iResultCount As Integer, ByRef iResultMax As Integer)
        Dim strLine As String
        Dim strHolds() As String
        Dim strBracketText As String
        Dim lBracketStart As Integer
        Dim lBracketEnd As Integer

        Dim oResultsFile As New StreamReader(sCitationLongFile)
        strLine = oResultsFile.ReadLine


        Do While Not strLine Is Nothing
            If Not strLine = "" Then

                ' The check runs before the new entry is stored, so the next index always exists;
                ' e.g. with a maximum of 1000 and 1000 entries, the arrays grow to 2000 before
                ' entry 1001 is written.
                If iResultCount = iResultMax Then
                    iResultMax = iResultMax * 2
                    ReDim Preserve sURL(iResultMax)
                    ReDim Preserve sTitle(iResultMax)
                    ReDim Preserve sSearch(iResultMax)
                End If

                strHolds = strLine.Split(vbTab)
                ' Lines whose title or query contains a tab split into more than three fields and
                ' are ignored, as are lines with fewer.
                If strHolds.GetUpperBound(0) = 2 Then
                    iResultCount = iResultCount + 1
                    sURL(iResultCount) = strHolds(0)
                    sTitle(iResultCount) = strHolds(1)

                    ' InStrRev returns a 1-based position, so Substring(lBracketStart - 1) starts
                    ' at the "[" itself.
                    lBracketStart = InStrRev(strHolds(2), "[")
                    If lBracketStart > 0 Then
                        strBracketText = strHolds(2).Substring(lBracketStart - 1)
                        ' Val reads the digits after "[" and stops at "]", so "[12]" becomes 12
                        ' and the key prefix "[00012] "; the padding makes string order match
                        ' numeric order up to 99999.
                        strBracketText = "[" & Format(Val(strBracketText.Substring(1)), "00000") & "] "
                        lBracketEnd = strHolds(2).IndexOf("</query>")
                        ' When "</query>" is missing or at position 0, the query text ends two
                        ' characters before the "[", leaving out the space in front of the
                        ' bracket.
                        If lBracketEnd < 1 Then lBracketEnd = lBracketStart - 2
                        ' A line with three fields but no "[" is still counted and keeps its URL
                        ' and title, while its sSearch entry is left as it was.
                        sSearch(iResultCount) = strBracketText & strHolds(2).Substring(0, lBracketEnd)
                    End If
                End If
            End If
            strLine = oResultsFile.ReadLine

        Loop

        oResultsFile.Close()

    End Sub


    ''' <summary>
    ''' Writes the results in the order of their sSearch keys, so lines from one record come
    ''' together, and gives each line of a record the search text of the first line of that record
    ''' in sorted order. The arrays are declared ByVal but are still the caller's arrays; sSearch is
    ''' read through iPointer after the sort call.
    ''' </summary>
    Public Sub WriteCitationSearchLongResultsToArrays(ByVal sURL() As String, ByVal sTitle() As String, ByVal sSearch() As String, ByRef iResultCount As Integer, ByRef sCitationLongFile As String)
        Dim i As Integer
        Dim iPointer() As Integer
        ' iPointer starts as the identity mapping over 1 to iResultCount, with index 0 unused, and
        ' is the index handed to the sort.
        ReDim iPointer(iResultCount)


        For i = 1 To iResultCount
            iPointer(i) = i
        Next

        Dim oResultsFile As New StreamWriter(sCitationLongFile)
        Sort.QuickSortStringsViaIndex(sSearch, iPointer, 1, iResultCount)
        Dim iPtr As Integer
        Dim strBracketText As String
        Dim strLastBracket As String = ""
        Dim strLastSearch As String = ""

        For i = 1 To iResultCount
            iPtr = iPointer(i)
            ' The bracket text is everything up to and including the first "]", e.g. "[00012]";
            ' consecutive entries with the same bracket reuse strLastSearch.
            strBracketText = sSearch(iPtr).Substring(0, sSearch(iPtr).IndexOf("]") + 1)
            If strBracketText = strLastBracket Then
                oResultsFile.WriteLine(sURL(iPtr) & vbTab & sTitle(iPtr) & vbTab & strLastSearch)
            Else
                strLastSearch = sSearch(iPtr)
                strLastBracket = strBracketText
                oResultsFile.WriteLine(sURL(iPtr) & vbTab & sTitle(iPtr) & vbTab & strLastSearch)
            End If
        Next

        oResultsFile.Close()

    End Sub


    ''' <summary>
    ''' Joins an exported record file with a results file keyed by record number. Each results line
    ''' is stored under the number in its first "[...]", and each record line is written with the
    ''' results line whose number equals the record line's first field appended after a tab. The
    ''' output header is the record file's header, a tab, then the results file's header.
    ''' </summary>
    Public Sub MergeHTMLAndISIFiles(sISIFile As String, sHTMLFile As String, sCombinedFile As String)
        ' sLines is sized by the record file's line count, and only numbers from 1 to one less
        ' than that count are stored; with one header line that is one slot for each data line.
        Dim iRecords As Integer = i_CountLinesInFile(sISIFile, False)
        Dim sLines(iRecords) As String
        Dim iOrig As Integer
        Dim iStartRecord As Integer
        Dim iEndRecord As Integer

        Dim sLine As String

        Dim oRead As New StreamReader(sHTMLFile)
        Dim sHeadLine As String

        sHeadLine = oRead.ReadLine
        sLine = oRead.ReadLine

        Do Until sLine Is Nothing
            If Not sLine = "" Then

                ' The number comes from the first "[" on the line; the Substring length takes in
                ' the "]", and Val stops there, so "[00012]" yields 12.
                iStartRecord = sLine.IndexOf("[")
                If iStartRecord >= 0 Then
                    iEndRecord = sLine.IndexOf("]", iStartRecord)
                    If iEndRecord > 0 Then
                        iOrig = Val(sLine.Substring(iStartRecord + 1, iEndRecord - iStartRecord))
                        If iOrig > 0 And iOrig < iRecords Then
                            ' A second results line for the same number shows a message and then
                            ' replaces the first, so the last line for each number is kept.
                            If Not sLines(iOrig) Is Nothing Then
                                MsgBox("Record already exists:" & sLines(iOrig) & vbCrLf & sLine)
                            End If
                            sLines(iOrig) = sLine

                        Else
                            MsgBox("Error at line:" & sLine)
                        End If
                    End If
                End If
            End If
            sLine = oRead.ReadLine
        Loop

        oRead.Close()


        Dim oISIRead As New StreamReader(sISIFile)
        Dim oWrite As New StreamWriter(sCombinedFile, False)

        sLine = oISIRead.ReadLine
        oWrite.WriteLine(sLine & vbTab & sHeadLine)
        sLine = oISIRead.ReadLine
        Do Until sLine Is Nothing

            If Not sLine = "" Then

                ' The record number is the line's first field read with Val; a record with no
                ' stored results line gets an empty field appended, since its slot is Nothing.
                iEndRecord = sLine.IndexOf(vbTab)
                If iEndRecord > 0 Then
                    iOrig = Val(sLine.Substring(0, iEndRecord))
                    oWrite.WriteLine(sLine & vbTab & sLines(iOrig))
                End If
            End If
            sLine = oISIRead.ReadLine
        Loop

        oISIRead.Close()
        oWrite.Close()

    End Sub


    ''' <summary>
    ''' Counts countries and institutions over the rows of a tab-separated export in which each of
    ''' two given columns holds a "|"-separated list. Each non-empty entry goes through
    ''' i_GetTriePositionForStringAndRecordCount, which returns the entry's position in the list
    ''' arrays and maintains its frequency, and 1 divided by the number of entries in that row's
    ''' list is added to the entry's fractional total. The log file lists each country and then each
    ''' institution with both figures, each section after a line of row totals.
    ''' </summary>
    Public Sub ExtractInstitutionsCountriesFromScopus(ByRef sInputTabSeparated As String,
                                                               ByVal iInstitutionListCol As Integer,
                                                               ByVal iCountryListCol As Integer,
                                                               ByRef sOutputFile As String)
        Dim sLine As String
        Dim sHolds() As String

        Dim iMaxCountryInc As Integer = 1000
        Dim iMaxInstituteInc As Integer = 10000


        Dim sCountryList(iMaxCountryInc) As String
        Dim iCountryListLess(iMaxCountryInc) As Integer
        Dim iCountryListMore(iMaxCountryInc) As Integer
        Dim iCountryListFrequency(iMaxCountryInc) As Integer
        Dim iCountryCount As Integer
        Dim dCountryListPaperFraction(iMaxCountryInc) As Double

        Dim sInstitutionList(iMaxInstituteInc) As String
        Dim iInstitutionListLess(iMaxInstituteInc) As Integer
        Dim iInstitutionListMore(iMaxInstituteInc) As Integer
        Dim iInstitutionListFrequency(iMaxInstituteInc) As Integer
        Dim iInstitutionCount As Integer
        Dim dInstitutionListPaperFraction(iMaxInstituteInc) As Double

        Dim iInstitutionPtr As Integer
        Dim iCountryPtr As Integer
        Dim iPointer As Integer

        Dim iPaperRecordsReadFromFile As Integer
        Dim iPapersWithCountries As Integer
        Dim iPapersWithInstitutions As Integer

        Dim sCountries() As String
        Dim sInstitutes() As String
        Dim iCountryCounts As Integer
        Dim iInstitutionCounts As Integer
        Dim iCountry As Integer
        Dim iInstitution As Integer

        ' Column numbers arrive 1-based, as a spreadsheet shows them, and are converted to 0-based
        ' indexes for the split arrays.
        iInstitutionListCol = iInstitutionListCol - 1
        iCountryListCol = iCountryListCol - 1

        Dim oInFile As New StreamReader(sInputTabSeparated)
        sLine = oInFile.ReadLine
        ' The first line is skipped only when it contains a tab followed by "AffiliationNames";
        ' otherwise it is processed as data.
        If Not sLine Is Nothing AndAlso sLine.IndexOf(vbTab & "AffiliationNames") > 0 Then
            sLine = oInFile.ReadLine
        End If

        Do Until sLine Is Nothing
            If Not sLine = "" Then
                sHolds = sLine.Split(vbTab)

                ' Every non-blank line counts as a paper, whether or not either column is present.
                iPaperRecordsReadFromFile = iPaperRecordsReadFromFile + 1

                If UBound(sHolds) >= iCountryListCol AndAlso sHolds(iCountryListCol) <> "" Then
                    ' Leading and trailing bars are trimmed before splitting, so "UK|USA|" gives
                    ' two entries, each adding 0.5 to its fractional total. Empty entries between
                    ' two bars still count in the divisor but are not recorded; e.g. "UK||USA"
                    ' gives each of the two countries 1/3.
                    sHolds(iCountryListCol) = sHolds(iCountryListCol).Trim("|"c)
                    iPapersWithCountries = iPapersWithCountries + 1
                    sCountries = sHolds(iCountryListCol).Split("|"c)
                    iCountryCounts = UBound(sCountries) + 1
                    ' Capacity is checked before the row's entries are added; each entry can
                    ' create at most one new slot, so doubling when the current count plus this
                    ' row's entries reaches the maximum keeps every insert in range.
                    If iCountryCounts + iCountryCount >= iMaxCountryInc Then
                        iMaxCountryInc = iMaxCountryInc * 2
                        ReDim Preserve sCountryList(iMaxCountryInc)
                        ReDim Preserve iCountryListLess(iMaxCountryInc)
                        ReDim Preserve iCountryListMore(iMaxCountryInc)
                        ReDim Preserve iCountryListFrequency(iMaxCountryInc)
                        ReDim Preserve dCountryListPaperFraction(iMaxCountryInc)
                    End If
                    For iCountry = 0 To UBound(sCountries)
                        If Not sCountries(iCountry) = "" Then
                            ' Anything from the first double quote onward is cut from the entry
                            ' before it is counted.
                            iCountryPtr = sCountries(iCountry).IndexOf(Chr(34))
                            If iCountryPtr >= 0 Then
                                sCountries(iCountry) = sCountries(iCountry).Substring(0, iCountryPtr)
                            End If
                            iPointer = i_GetTriePositionForStringAndRecordCount(sCountries(iCountry), 1, sCountryList, iCountryListFrequency, iCountryListLess, iCountryListMore, iCountryCount)
                            dCountryListPaperFraction(iPointer) += 1 / iCountryCounts
                        End If
                    Next iCountry
                End If

                If UBound(sHolds) >= iInstitutionListCol AndAlso sHolds(iInstitutionListCol) <> "" Then
                    sHolds(iInstitutionListCol) = sHolds(iInstitutionListCol).Trim("|"c)
                    iPapersWithInstitutions = iPapersWithInstitutions + 1
                    sInstitutes = sHolds(iInstitutionListCol).Split("|"c)
                    iInstitutionCounts = UBound(sInstitutes) + 1
                    If iInstitutionCounts + iInstitutionCount >= iMaxInstituteInc Then
                        iMaxInstituteInc = iMaxInstituteInc * 2
                        ReDim Preserve sInstitutionList(iMaxInstituteInc)
                        ReDim Preserve iInstitutionListLess(iMaxInstituteInc)
                        ReDim Preserve iInstitutionListMore(iMaxInstituteInc)
                        ReDim Preserve iInstitutionListFrequency(iMaxInstituteInc)
                        ReDim Preserve dInstitutionListPaperFraction(iMaxInstituteInc)
                    End If
                    For iInstitution = 0 To UBound(sInstitutes)
                        If Not sInstitutes(iInstitution) = "" Then
                            iInstitutionPtr = sInstitutes(iInstitution).IndexOf(Chr(34))
                            If iInstitutionPtr >= 0 Then
                                sInstitutes(iInstitution) = sInstitutes(iInstitution).Substring(0, iInstitutionPtr)
                            End If
                            iPointer = i_GetTriePositionForStringAndRecordCount(sInstitutes(iInstitution), 1, sInstitutionList, iInstitutionListFrequency, iInstitutionListLess, iInstitutionListMore, iInstitutionCount)
                            dInstitutionListPaperFraction(iPointer) += 1 / iInstitutionCounts
                        End If
                    Next iInstitution
                End If

            End If
            sLine = oInFile.ReadLine

        Loop

        oInFile.Close()

        Dim oLogFile As New StreamWriter(sOutputFile)
        ' The totals line is written before each of the two sections, so it appears twice in the
        ' file.
        oLogFile.WriteLine("Lines:" & vbTab & iPaperRecordsReadFromFile & vbTab & "PapersWithCountries:" & vbTab & iPapersWithCountries & vbTab & "PapersWithInstitutions:" & vbTab & iPapersWithInstitutions)
        oLogFile.WriteLine()

        oLogFile.WriteLine("Country" & vbTab & "Papers" & vbTab & "PaperFractionalCount")
        For iPointer = 1 To iCountryCount
            oLogFile.WriteLine(sCountryList(iPointer) & vbTab & iCountryListFrequency(iPointer) & vbTab & Format(dCountryListPaperFraction(iPointer), "0.00"))
        Next


        oLogFile.WriteLine()
        oLogFile.WriteLine("Lines:" & vbTab & iPaperRecordsReadFromFile & vbTab & "PapersWithCountries:" & vbTab & iPapersWithCountries & vbTab & "PapersWithInstitutions:" & vbTab & iPapersWithInstitutions)
        oLogFile.WriteLine("Institution" & vbTab & "Papers" & vbTab & "PaperFractionalCount")
        For iPointer = 1 To iInstitutionCount
            oLogFile.WriteLine(sInstitutionList(iPointer) & vbTab & iInstitutionListFrequency(iPointer) & vbTab & Format(dInstitutionListPaperFraction(iPointer), "0.00"))
        Next

        oLogFile.Close()
    End Sub

    ''' <summary>
    ''' Writes one row per record with the corresponding author, email, the email's top-level domain
    ''' and domain, country, institution, the author list, that author's 1-based position in the
    ''' list and the citation count. Authors come from column 0 and the correspondence text from the
    ''' 1-based column iCorrespondenceCol; the citation count is read from 0-based column 10.
    ''' </summary>
    Public Sub ExtractInfoFromScopus(ByRef sInputTabSeparated As String, iCorrespondenceCol As Integer, ByRef sOutputFile As String)
        Dim sLine As String
        Dim sHolds() As String

        Dim sAuthors() As String
        Dim sCorrespondingAuthor As String
        Dim sCorrespondingEmail As String
        Dim sCorrespondingCountry As String
        Dim sInstitution As String
        Dim iCitations As Integer
        Dim bError As Boolean

        iCorrespondenceCol = iCorrespondenceCol - 1 'column number in array from zero = column number in spreadsheet minus 1

        Dim oInFile As New StreamReader(sInputTabSeparated)
        Dim oOutFile As New StreamWriter(sOutputFile)
        oOutFile.WriteLine("Corresponding Author" & vbTab & "Email" & vbTab & "Email TLD" & vbTab & "Email domain" & vbTab & "Country" & vbTab & "Institution" & vbTab & "Authors" & vbTab & "Corresponding Author" & vbTab & "Citations")

        sLine = oInFile.ReadLine
        ' The header is recognised by a tab followed by "Correspondence Address" and skipped;
        ' without it the first line is treated as data.
        If Not sLine Is Nothing AndAlso sLine.IndexOf(vbTab & "Correspondence Address") > 0 Then
            sLine = oInFile.ReadLine
        End If

        Do Until sLine Is Nothing
            If Not sLine = "" Then
                sHolds = sLine.Split(vbTab)
                ' Trim removes any number of double quotes from both ends of the authors and
                ' correspondence fields, which exported fields may be wrapped in.
                sHolds(0) = sHolds(0).Trim(Chr(34))

                ' Rows with too few columns to reach the correspondence column are skipped without
                ' output.
                If Not UBound(sHolds) < iCorrespondenceCol Then
                    sHolds(iCorrespondenceCol) = sHolds(iCorrespondenceCol).Trim(Chr(34))
                    MakeAuthorListFromScopus(sHolds(0), sAuthors)

                    ' Only the first failure is shown in a message box. The row is still written
                    ' afterwards with whatever the output variables already held, while iCitations
                    ' is reset to 0 before each attempt so it never carries over.
                    Try
                        iCitations = 0
                        ExtractInfoFromScopusCorrespondenceField(sHolds(iCorrespondenceCol), sCorrespondingAuthor, sCorrespondingEmail, sCorrespondingCountry, sInstitution)
                        If Not sHolds(10) = "" Then iCitations = Val(sHolds(10))
                    Catch ex As Exception
                        If Not bError Then MsgBox("Error extracting information from field." & vbCrLf & sHolds(iCorrespondenceCol))
                        bError = True
                    End Try


                    oOutFile.WriteLine(sCorrespondingAuthor & vbTab & sCorrespondingEmail & vbTab & s_EmailTLD(sCorrespondingEmail) & vbTab & s_EmailDomain(sCorrespondingEmail) & vbTab & sCorrespondingCountry & vbTab & sInstitution & vbTab & sHolds(0) & vbTab & i_FindCorrespondingAuthor(sCorrespondingAuthor, sAuthors) & vbTab & iCitations)

                End If
            End If
            sLine = oInFile.ReadLine

        Loop

        oInFile.Close()
        oOutFile.Close()
    End Sub

    ''' <summary>
    ''' Returns the 1-based position of the corresponding author in sAuthors, first by exact match
    ''' and otherwise by the entry with the most characters equal at the same positions, or -1 when
    ''' the name is empty or no character matches. Example: "Au1, X." against "Au1, X" and "Bb2, Y"
    ''' has no exact match; the first entry scores 6 and the second 2 (the comma and space), so 1 is
    ''' returned. Ties keep the earlier author, because only a strictly higher score replaces the
    ''' best.
    ''' </summary>
    Private Function i_FindCorrespondingAuthor(ByRef sCorrespondingAuthor As String, ByRef sAuthors() As String) As Integer
        Dim i As Integer
        Dim j As Integer
        Dim iLetterScore() As Integer
        Dim iBestScore As Integer
        Dim iBestAuthorPtr As Integer

        If sCorrespondingAuthor = "" Then Return -1


        For i = 0 To UBound(sAuthors)
            If sAuthors(i) = sCorrespondingAuthor Then Return i + 1
        Next

        ' Scores are kept at index i + 1 to line up with the 1-based result; index 0 is unused.
        ReDim iLetterScore(UBound(sAuthors) + 1)

        For i = 0 To UBound(sAuthors)
            For j = 0 To sAuthors(i).Length - 1
                If j < sCorrespondingAuthor.Length Then
                    If sAuthors(i).Substring(j, 1) = sCorrespondingAuthor.Substring(j, 1) Then iLetterScore(i + 1) += 1
                End If
            Next
            If iLetterScore(i + 1) > iBestScore Then
                iBestScore = iLetterScore(i + 1)
                iBestAuthorPtr = i
            End If
        Next


        If iBestScore > 0 Then Return iBestAuthorPtr + 1

        Return -1


    End Function

    ''' <summary>
    ''' Splits a correspondence field into author, email, country and institution, in an order that
    ''' matters because each step removes the part it used from sField. ExtractEmail takes out the
    ''' email; the author is the text before the first ";" or, without one, the text up to the
    ''' second comma; the country is the text after the last comma once two clean-up passes have
    ''' run; the remainder goes to s_GetInstitutionFromAddress.
    ''' </summary>
    Public Sub ExtractInfoFromScopusCorrespondenceField(sField As String,
                                                        ByRef sAuthor As String, ByRef sEmail As String, ByRef sCountry As String, ByRef sInstitution As String)
        Dim i As Integer

        ExtractEmail(sField, sEmail)

        'get rid of correspondence author
        i = sField.IndexOf(";")
        sAuthor = ""
        If i >= 0 Then
            ' Removing the space after each full stop packs initials together, e.g. "Au J. K."
            ' becomes "Au J.K."; Substring(i + 2) skips the ";" and the space expected after it.
            sAuthor = sField.Substring(0, i).Replace(". ", ".").Trim
            sField = sField.Substring(i + 2)
        Else
            i = sField.IndexOf(",")
            If i > 0 Then ' e.g. if there's no initials, like "Note," in the field
                ' The second comma is used because the first normally separates surname from
                ' initials; e.g. "Au, J., Dept, City" gives author "Au, J." and leaves "Dept,
                ' City". With only one comma the whole field becomes the author and nothing is
                ' left for country or institution.
                i = sField.IndexOf(",", i + 1)
                If i > 0 Then
                    sAuthor = sField.Substring(0, i)
                    sField = sField.Substring(i + 1).Trim
                Else
                    sAuthor = sField
                    sField = ""
                End If
            Else
                sAuthor = sField
                sField = ""
            End If

        End If
        ' The two clean-up passes insert separators where words were run together, so that the
        ' country can be found after the last comma.
        InsertCommaSpaceBetweenLowerCaseAndUpperCase(sField)
        FixStandardProblems(sField)

        i = sField.LastIndexOf(",")
        If i >= 0 Then
            ' Spaces and then full stops are trimmed, e.g. " UK." becomes "UK", before
            ' StandardiseCountries maps variant spellings.
            sCountry = sField.Substring(i + 1).Trim.Trim("."c)
            sField = sField.Substring(0, i)
        Else
            sCountry = ""
        End If
        StandardiseCountries(sCountry)

        sInstitution = s_GetInstitutionFromAddress(sField)


    End Sub

    Public Sub ExtractEmail(ByRef sField As String, ByRef sEmail As String)
        Dim i As Integer = sField.IndexOf("email:")
        If i >= 0 Then
            sEmail = sField.Substring(i + 6).Trim

            If sField.IndexOf("; email:") > 0 Then
                sField = sField.Substring(0, i - 2)
            ElseIf sField.IndexOf(";email:") > 0 Then
                sField = sField.Substring(0, i - 1)
            Else
                sField = sField.Substring(0, i)
            End If

        Else
            sEmail = ""
        End If
    End Sub

    ''' <summary>
    ''' Chooses the comma-separated part that looks like a university: the second part first, then
    ''' any other part in order, otherwise the second part, otherwise the first. Example: "Dept X,
    ''' University of Y, City" returns "University of Y". A field with no comma returns the whole
    ''' text trimmed.
    ''' </summary>
    Public Function s_GetInstitutionFromAddress(ByRef sAddressField As String) As String
        Dim sHolds() As String
        Dim i As Integer

        If sAddressField = "" Then Return ""

        sHolds = sAddressField.Split(",")

        If (UBound(sHolds) >= 1) AndAlso b_IsUniversity(sHolds(1)) Then
            Return sHolds(1).Trim()
        End If

        For i = 0 To UBound(sHolds)
            If Not i = 1 Then
                If b_IsUniversity(sHolds(i)) Then
                    Return sHolds(i).Trim()
                End If
            End If
        Next

        If UBound(sHolds) >= 1 Then Return sHolds(1).Trim()

        Return sHolds(0).Trim()

    End Function

    ''' <summary>
    ''' Treats text as a university when "nivers" appears after its first character, when "Univ"
    ''' appears anywhere, or when "Pol", "tec" and "nic" all appear. Requiring "nivers" at index 1
    ''' or later lets the letter before it be either case, as in " University" or "university".
    ''' </summary>
    Public Function b_IsUniversity(ByRef sText As String) As Boolean
        If sText.IndexOf("nivers") >= 1 Then Return True

        'three universities missing the university text from the address field
        If sText.IndexOf("Univ") >= 0 Then Return True
        If sText.IndexOf("Pol") >= 0 AndAlso sText.IndexOf("tec") >= 0 AndAlso sText.IndexOf("nic") >= 0 Then Return True

        Return False

    End Function

    Public Function s_EmailDomain(ByRef sEmailAddress As String) As String
        Dim i As Integer

        If sEmailAddress Is Nothing Then Return ""
        i = sEmailAddress.IndexOf("@")
        If i > 0 Then Return sEmailAddress.Substring(i + 1)
        Return ""

    End Function

    Public Function s_EmailTLD(ByRef sEmailAddress As String) As String
        Dim i As Integer

        If sEmailAddress Is Nothing Then Return ""
        i = sEmailAddress.LastIndexOf(".")
        If i > 0 Then Return sEmailAddress.Substring(i + 1)
        Return ""

    End Function

    ''' <summary>
    ''' Splits a comma-separated author field and rewrites each name's spaces as ", ", so "Au1 X.,
    ''' Au2 Y." becomes "Au1, X." and "Au2, Y.". An empty or Nothing field sets the list to Nothing.
    ''' </summary>
    Public Sub MakeAuthorListFromScopus(ByRef sAuthorsField As String, ByRef sAuthors() As String)
        Dim i As Integer

        If sAuthorsField Is Nothing OrElse sAuthorsField = "" Then
            sAuthors = Nothing
        Else
            sAuthors = sAuthorsField.Split(","c)
            For i = 0 To UBound(sAuthors)
                sAuthors(i) = sAuthors(i).Trim
                sAuthors(i) = sAuthors(i).Replace(" ", ", ")
            Next
        End If
    End Sub


    ''' <summary>
    ''' Inserts ", " where an uppercase letter directly follows a lowercase one, so run-together
    ''' parts such as "CityUK" become "City, UK". After " of" only a space is inserted, turning
    ''' "ofSouth" into "of South", and a "gN" pair is left alone when the text contains "Korea".
    ''' </summary>
    Public Sub InsertCommaSpaceBetweenLowerCaseAndUpperCase(ByRef sText As String)
        Dim i As Integer
        Dim iLast As Integer = sText.Length - 1
        Dim bLowerCase As Boolean

        For i = 0 To iLast
            Select Case sText.Substring(i, 1)
                Case "a" To "z" : bLowerCase = True
                Case "A" To "Z"
                    If bLowerCase Then
                        If sText.Substring(i - 1, 2) = "gN" AndAlso sText.IndexOf("Korea") > 0 Then
                            'Ignore new southern korean institutions ending in gN e.g. "Pai SungGwan University"
                        ElseIf i > 5 AndAlso sText.Substring(i - 3, 3) = " of" Then
                            'Only insert a space after "of", e.g. "University of SouthEast Korea"
                            sText = sText.Substring(0, i) & " " & sText.Substring(i)
                        Else

                            ' After the insertion, index i holds the new comma and the uppercase
                            ' letter moves two places on; with bLowerCase cleared below, the same
                            ' pair is not split again.
                            sText = sText.Substring(0, i) & ", " & sText.Substring(i)
                        End If
                    End If
                    bLowerCase = False
                Case Else : bLowerCase = False
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Applies the first repair that matches and returns: three fixed run-together tokens get ", "
    ''' inserted at a set length into the match (8, 5 and 5 characters), otherwise the first ")" not
    ''' followed by a space or comma gets ", " after it, otherwise a later ")" not followed by a
    ''' space does. A ")" at the very end makes Substring(i + 1, 1) throw, and the exception is
    ''' swallowed with the text left as it was.
    ''' </summary>
    Public Sub FixStandardProblems(ByRef sText As String)
        Dim i As Integer
        Dim ex As Exception

        Try
            i = sText.IndexOf("PETRONASMalaysia")
            If i > 0 Then
                sText = sText.Substring(0, i + 8) & ", " & sText.Substring(i + 8)
                Exit Sub
            End If

            i = sText.IndexOf("HKUSTHong Kong")
            If i > 0 Then
                sText = sText.Substring(0, i + 5) & ", " & sText.Substring(i + 5)
                Exit Sub
            End If

            i = sText.IndexOf("LIMOSFrance")
            If i > 0 Then
                sText = sText.Substring(0, i + 5) & ", " & sText.Substring(i + 5)
                Exit Sub
            End If

            i = sText.IndexOf(")")
            If i > 0 Then
                If Not sText.Substring(i + 1, 1) = " " AndAlso Not sText.Substring(i + 1, 1) = "," Then
                    sText = sText.Substring(0, i + 1) & ", " & sText.Substring(i + 1)
                    Exit Sub
                End If
            End If

            'if a bracketed institution occurs again, (e.g. "(Sydney) Univ(Case)"), then separate it too
            If i > 0 Then
                ' The second search starts three characters past the first ")".
                i = sText.IndexOf(")", i + 3)
                If i > 0 Then
                    If Not sText.Substring(i + 1, 1) = " " Then
                        sText = sText.Substring(0, i + 1) & ", " & sText.Substring(i + 1)
                        Exit Sub
                    End If

                End If
            End If

        Catch ex
            'ignore errors, these are cases which are too hard to solve automatically!
        End Try

    End Sub

    ''' <summary>
    ''' Maps variant country names to one spelling, testing in order and stopping at the first hit;
    ''' the first four tests and the "United States of America" test match substrings, the rest
    ''' whole values. Names not listed pass through unchanged.
    ''' </summary>
    Public Sub StandardiseCountries(ByRef sCountry As String)
        If Not sCountry.IndexOf("Espan&") < 0 Then
            sCountry = "Spain"
        ElseIf Not sCountry.IndexOf("Beiru") < 0 Then
            sCountry = "Lebanon"
        ElseIf Not sCountry.IndexOf("Beijin") < 0 Then
            sCountry = "China"
        ElseIf Not sCountry.IndexOf("California") < 0 Then
            sCountry = "USA"

        ElseIf sCountry = "United States" Then
            sCountry = "USA"
        ElseIf Not sCountry.IndexOf("United States of America") < 0 Then
            sCountry = "USA"
        ElseIf sCountry = "U.S." Then
            sCountry = "USA"
        ElseIf sCountry = "U.S.A." Then
            sCountry = "USA"

        ElseIf sCountry = "England" Then
            sCountry = "United Kingdom"
        ElseIf sCountry = "Scotland" Then
            sCountry = "United Kingdom"
        ElseIf sCountry = "Wales" Then
            sCountry = "United Kingdom"
        ElseIf sCountry = "Northern Ireland" Then
            sCountry = "United Kingdom"
        ElseIf sCountry = "UK" Then
            sCountry = "United Kingdom"
        ElseIf sCountry = "U.K." Then
            sCountry = "United Kingdom"
        End If
    End Sub

    ''' <summary>
    ''' Builds a country list from the address column of a tab-separated export, counting each
    ''' country once per record. With iMaxCountriesToAdd below 1 or above the number found, every
    ''' country is returned in stored order; otherwise the list is cut to that many after a
    ''' frequency sort. sCountryList becomes a 0-based array, or Nothing when no country was found.
    ''' </summary>
    Public Sub MakeCountryListFromWoSAuthors(ByRef sInputTabSeparated As String, ByVal iAddressCol As Integer,
                                             ByRef sCountryList() As String, ByVal iMaxCountriesToAdd As Integer)
        Const iMaxCountries As Integer = 10000
        Dim sCountries(iMaxCountries) As String
        Dim sLine As String
        Dim sHolds() As String

        Dim iCountryListLess(iMaxCountries) As Integer
        Dim iCountryListMore(iMaxCountries) As Integer
        Dim iCountryListFrequency(iMaxCountries) As Integer

        Dim iCountryCount As Integer
        Dim iCountry As Integer

        Dim oInFile As New StreamReader(sInputTabSeparated)
        sLine = oInFile.ReadLine
        ' The first line is always treated as a header and skipped.
        If Not sLine Is Nothing Then sLine = oInFile.ReadLine

        Do Until sLine Is Nothing
            If Not sLine = "" Then
                sHolds = sLine.Split(vbTab)

                ' iAddressCol is used directly as a 0-based index; ExtractAuthorInfoFromWoS
                ' converts its 1-based argument before passing it on.
                If Not UBound(sHolds) < iAddressCol Then
                    ExtractCountriesFromWoSAddressField(sHolds(iAddressCol), sCountries, iCountryListLess, iCountryListMore, iCountryListFrequency, iCountryCount)
                End If

            End If
            sLine = oInFile.ReadLine

        Loop

        oInFile.Close()

        If iMaxCountriesToAdd < 1 OrElse iMaxCountriesToAdd > iCountryCount Then iMaxCountriesToAdd = iCountryCount

        If iMaxCountriesToAdd < 1 Then
            sCountryList = Nothing
            Exit Sub
        End If

        ReDim sCountryList(iMaxCountriesToAdd - 1)

        ' Stored positions in sCountries start at 1, so entry iCountry + 1 fills output index
        ' iCountry.
        If iMaxCountriesToAdd = iCountryCount Then
            'Get all countries
            For iCountry = 0 To iMaxCountriesToAdd - 1
                sCountryList(iCountry) = sCountries(iCountry + 1)
            Next iCountry
        Else
            'Sort by popularity
            Dim iPointer(iCountryCount) As Integer
            For iCountry = 1 To iCountryCount
                iPointer(iCountry) = iCountry
            Next iCountry

            ' The loop below reads iPointer from its last entry backwards; e.g. with 5 countries
            ' and a limit of 2 it takes iPointer(5) and iPointer(4), the two the frequency sort
            ' placed last.
            Sort.QuickSortNumbersViaIndex(iCountryListFrequency, iPointer, 1, iCountryCount)
            'Get most popular


            For iCountry = 0 To iMaxCountriesToAdd - 1
                sCountryList(iCountry) = sCountries(iPointer(iCountryCount - iCountry))
            Next iCountry
        End If
    End Sub


    ''' <summary>
    ''' Adds columns to each row of a tab-separated export with author counts, distinct department,
    ''' institution and country counts and lists, and, for every country in sCountryList, whether it
    ''' appears, its share of authors and whether the first author has it. Column arguments are
    ''' 1-based. With iMaxCountriesToAdd above 0 the country list is built from the file first;
    ''' otherwise the caller's sCountryList is used as given, and Nothing there stops with a
    ''' message.
    ''' </summary>
    Public Sub ExtractAuthorInfoFromWoS(ByRef sInputTabSeparated As String,
                                        ByVal iAuthorCol As Integer, ByVal iAddressCol As Integer, ByVal iReprintCol As Integer,
                                        ByRef sCountryList() As String, ByVal iMaxCountriesToAdd As Integer,
                                        ByRef sOutputFile As String)
        Dim i As Integer
        Dim sLine As String

        Dim sHolds() As String
        Dim iAuthorCount As Integer
        Dim sDepartmentList() As String
        Dim iDepartmentCount As Integer
        Dim sInstitutionList() As String
        Dim iInstitutionCount As Integer
        Dim sCountries() As String
        Dim iCountryCount As Integer
        Dim bCountryIncluded() As Boolean
        Dim bCountryFirstAuthor() As Boolean
        Dim fCountryAuthorshipProportion() As Single
        Dim iAuthorsFound As Integer
        Dim bError As Boolean
        Dim bErrorShown As Boolean
        Dim bMultipleInstitutionsForAnAuthor As Boolean
        Dim sReprintCountry As String

        iAuthorCol = iAuthorCol - 1 'first col = 0
        iAddressCol = iAddressCol - 1 'first col = 0
        iReprintCol = iReprintCol - 1 'first col = 0

        If iMaxCountriesToAdd > 0 Then MakeCountryListFromWoSAuthors(sInputTabSeparated, iAddressCol, sCountryList, iMaxCountriesToAdd)

        If sCountryList Is Nothing Then
            MsgBox("No countries found in file!")
        Else

            ' Only indexes 0 to sCountryList.Length - 1 of these arrays are written and read.
            ReDim bCountryIncluded(UBound(sCountryList) + 2)
            ReDim bCountryFirstAuthor(UBound(sCountryList) + 2)
            ReDim fCountryAuthorshipProportion(UBound(sCountryList) + 2)

            Dim oInFile As New StreamReader(sInputTabSeparated)
            Dim oOutFile As New StreamWriter(sOutputFile)


            sLine = oInFile.ReadLine
            If Not sLine Is Nothing Then
                ' Country names lose their spaces in the column names, e.g. "United Kingdom"
                ' becomes "UnitedKingdomIncluded", and the three column groups follow the same
                ' country order as the data written below.
                oOutFile.Write(sLine & vbTab & vbTab & "AuthorCount" & vbTab &
                                "DepartmentCountFirstOnly" & vbTab & "InstitutionCountFirstOnly" & vbTab & "CountryCountFirstOnly" & vbTab)

                For i = 0 To sCountryList.Length - 1
                    oOutFile.Write(sCountryList(i).Replace(" ", "") & "Included" & vbTab)
                Next

                For i = 0 To sCountryList.Length - 1
                    oOutFile.Write(sCountryList(i).Replace(" ", "") & "AuthorshipProportion" & vbTab)
                Next

                For i = 0 To sCountryList.Length - 1
                    oOutFile.Write(sCountryList(i).Replace(" ", "") & "FirstAuthor" & vbTab)
                Next

                oOutFile.WriteLine("ProcessingError" & vbTab & "AuthorsWithAddresses" & vbTab & "AuthorMismatch" & vbTab &
                                    "MultipleAffiliationsForAnAuthor" & vbTab &
                                    "DepartmentListFirstOnly" & vbTab & "InstitutionListFirstOnly" & vbTab & "CountryListFirstOnly")

                sLine = oInFile.ReadLine
            End If


            Do Until sLine Is Nothing
                If Not sLine = "" Then
                    sHolds = sLine.Split(vbTab)
                    sHolds(0) = sHolds(0).Trim(Chr(34))


                    If Not UBound(sHolds) < iAuthorCol Then
                        sHolds(iAuthorCol) = sHolds(iAuthorCol).Trim(Chr(34))
                        Try
                            ' The author count is one more than the number of semicolons, e.g. "A;
                            ' B; C" gives 3; "nonymous" found after the first character turns it
                            ' into -1, which always sets the mismatch flag below.
                            iAuthorCount = i_CountMatchingCharsInString(sHolds(iAuthorCol), ";") + 1
                            If sHolds(iAuthorCol).IndexOf("nonymous") > 0 Then iAuthorCount = -1
                            ' If this or the reprint lookup throws, only the first error is shown,
                            ' and the row is still written with whatever values the outputs hold
                            ' at that point.
                            ExtractAddressInfoFromWoSAddressFieldExtended(sHolds(iAddressCol), sCountryList, bCountryIncluded, bCountryFirstAuthor, fCountryAuthorshipProportion, sDepartmentList, iDepartmentCount, sInstitutionList, iInstitutionCount, sCountries, iCountryCount, iAuthorsFound, bError, bMultipleInstitutionsForAnAuthor)
                            sReprintCountry = s_GetReprintAuthorAddress(sHolds(iReprintCol))

                        Catch ex As Exception
                            If bErrorShown = False Then
                                MsgBox("Error extracting information from author or address field, please tell Sam!" & vbCrLf &
                                    sHolds(iAuthorCol) & vbCrLf & sHolds(iAddressCol) & vbCrLf & ex.Message)
                                bErrorShown = True
                            End If
                        End Try

                        Dim bUS As Boolean = False
                        Dim bUK As Boolean = False
                        Dim bUSfirst As Boolean = False
                        Dim bUKfirst As Boolean = False
                        Dim bUSreprint As Boolean = False
                        Dim bUKreprint As Boolean = False

                        For i = 0 To iCountryCount - 1
                            CheckCountryForUKorUSA(sCountries(i), bUS, bUK)
                        Next

                        If iCountryCount > 0 Then CheckCountryForUKorUSA(sCountries(0), bUSfirst, bUKfirst)

                        If Not sReprintCountry = "" Then CheckCountryForUKorUSA(sReprintCountry, bUSreprint, bUKreprint)

                        Dim bAuthorMismatchFound As Boolean

                        ' The mismatch flag is clear only when the authors found in the address
                        ' field equal the authors counted in the author column and that count is
                        ' not zero.
                        If iAuthorsFound = iAuthorCount AndAlso iAuthorCount <> 0 Then
                            bAuthorMismatchFound = False
                        Else
                            bAuthorMismatchFound = True
                        End If

                        oOutFile.Write(sLine & vbTab & iAuthorCount & vbTab &
                                        iDepartmentCount & vbTab & iInstitutionCount & vbTab & iCountryCount & vbTab)

                        For i = 0 To sCountryList.Length - 1
                            oOutFile.Write(i_Bool(bCountryIncluded(i)) & vbTab)
                        Next i


                        For i = 0 To sCountryList.Length - 1
                            oOutFile.Write(Format(fCountryAuthorshipProportion(i), "0.00") & vbTab)
                        Next i


                        For i = 0 To sCountryList.Length - 1
                            oOutFile.Write(i_Bool(bCountryFirstAuthor(i)) & vbTab)
                        Next i


                        oOutFile.WriteLine(i_Bool(bError) & vbTab &
                                            iAuthorsFound & vbTab & i_Bool(bAuthorMismatchFound) & vbTab &
                                            i_Bool(bMultipleInstitutionsForAnAuthor) & vbTab &
                                            s_ConvertArrayToList(sDepartmentList, 0, iDepartmentCount - 1, ", ") & vbTab &
                                            s_ConvertArrayToList(sInstitutionList, 0, iInstitutionCount - 1, ", ") & vbTab &
                                            s_ConvertArrayToList(sCountries, 0, iCountryCount - 1, ", "))
                    End If
                End If
                sLine = oInFile.ReadLine

            Loop

            oInFile.Close()
            oOutFile.Close()
        End If
    End Sub


    ''' <summary>
    ''' Works like ExtractAuthorInfoFromWoS, but in place of one column group per listed country it
    ''' adds fixed columns showing whether any author's country, the first author's country and the
    ''' reprint address country are the USA or the UK.
    ''' </summary>
    Public Sub ExtractAuthorInfoFromWoS_US_UK_Only(ByRef sInputTabSeparated As String,
                                                 ByVal iAuthorCol As Integer, ByVal iAddressCol As Integer, ByVal iReprintCol As Integer,
                                                 ByRef sOutputFile As String)
        Dim i As Integer
        Dim sLine As String

        Dim sHolds() As String
        Dim iAuthorCount As Integer
        Dim sDepartmentList() As String
        Dim iDepartmentCount As Integer
        Dim sInstitutionList() As String
        Dim iInstitutionCount As Integer
        Dim sCountries() As String
        Dim iCountryCount As Integer
        Dim iAuthorsFound As Integer
        Dim bError As Boolean
        Dim bErrorShown As Boolean
        Dim bMultipleInstitutionsForAnAuthor As Boolean
        Dim sReprintCountry As String

        iAuthorCol = iAuthorCol - 1 'first col = 0
        iAddressCol = iAddressCol - 1 'first col = 0
        iReprintCol = iReprintCol - 1 'first col = 0

        Dim oInFile As New StreamReader(sInputTabSeparated)
        Dim oOutFile As New StreamWriter(sOutputFile)


        sLine = oInFile.ReadLine
        If Not sLine Is Nothing Then
            oOutFile.WriteLine(sLine & vbTab & vbTab & "AuthorCount" & vbTab &
                                                    "DepartmentCount [1st only]" & vbTab & "InstitutionCount [1st only]" & vbTab & "CountryCount [1st only]" & vbTab &
                                                    "USAincluded [1st only]" & vbTab & "UKincluded [1st only]" & vbTab &
                                                    "USAFirstAuthor" & vbTab & "UKFirstAuthor" & vbTab &
                                                    "USAReprintAuthor" & vbTab & "UKReprintAuthor" & vbTab &
                                                    "ProcessingError" & vbTab & "AuthorsWithAddresses" & vbTab & "AuthorMismatch" & vbTab &
                                                    "MultipleAffiliationsForAnAuthor" & vbTab &
                                                    "Departments [1st only]" & vbTab & "Institutions [1st only]" & vbTab & "Countries [1st only]")
            sLine = oInFile.ReadLine
        End If


        Do Until sLine Is Nothing
            If Not sLine = "" Then
                sHolds = sLine.Split(vbTab)
                sHolds(0) = sHolds(0).Trim(Chr(34))


                If Not UBound(sHolds) < iAuthorCol Then
                    sHolds(iAuthorCol) = sHolds(iAuthorCol).Trim(Chr(34))
                    Try
                        iAuthorCount = i_CountMatchingCharsInString(sHolds(iAuthorCol), ";") + 1
                        If sHolds(iAuthorCol).IndexOf("nonymous") > 0 Then iAuthorCount = -1
                        ExtractAddressInfoFromWoSAddressField(sHolds(iAddressCol), sDepartmentList, iDepartmentCount, sInstitutionList, iInstitutionCount, sCountries, iCountryCount, iAuthorsFound, bError, bMultipleInstitutionsForAnAuthor)
                        sReprintCountry = s_GetReprintAuthorAddress(sHolds(iReprintCol))

                    Catch ex As Exception
                        If bErrorShown = False Then
                            MsgBox("Error extracting information from author or address field, please tell Sam!" & vbCrLf &
                                sHolds(iAuthorCol) & vbCrLf & sHolds(iAddressCol) & vbCrLf & ex.Message)
                            bErrorShown = True
                        End If
                    End Try

                    ' Declarations with initialisers inside the loop run again for each row, so
                    ' all six flags restart as False; CheckCountryForUKorUSA only ever sets them
                    ' to True.
                    Dim bUS As Boolean = False
                    Dim bUK As Boolean = False
                    Dim bUSfirst As Boolean = False
                    Dim bUKfirst As Boolean = False
                    Dim bUSreprint As Boolean = False
                    Dim bUKreprint As Boolean = False

                    ' Any author's country can set bUS or bUK; sCountries(0) holds the first
                    ' distinct country, taken from the first author who has one.
                    For i = 0 To iCountryCount - 1
                        CheckCountryForUKorUSA(sCountries(i), bUS, bUK)
                    Next

                    If iCountryCount > 0 Then CheckCountryForUKorUSA(sCountries(0), bUSfirst, bUKfirst)

                    If Not sReprintCountry = "" Then CheckCountryForUKorUSA(sReprintCountry, bUSreprint, bUKreprint)

                    Dim bAuthorMismatchFound As Boolean

                    If iAuthorsFound = iAuthorCount AndAlso iAuthorCount <> 0 Then
                        bAuthorMismatchFound = False
                    Else
                        bAuthorMismatchFound = True
                    End If


                    oOutFile.WriteLine(sLine & vbTab & iAuthorCount & vbTab & iDepartmentCount & vbTab & iInstitutionCount & vbTab & iCountryCount & vbTab &
                                        i_Bool(bUS) & vbTab & i_Bool(bUK) & vbTab &
                                        i_Bool(bUSfirst) & vbTab & i_Bool(bUKfirst) & vbTab &
                                        i_Bool(bUSreprint) & vbTab & i_Bool(bUKreprint) & vbTab &
                                        i_Bool(bError) & vbTab & iAuthorsFound & vbTab & i_Bool(bAuthorMismatchFound) & vbTab &
                                        i_Bool(bMultipleInstitutionsForAnAuthor) & vbTab &
                                        s_ConvertArrayToList(sDepartmentList, 0, iDepartmentCount - 1, ", ") & vbTab &
                                        s_ConvertArrayToList(sInstitutionList, 0, iInstitutionCount - 1, ", ") & vbTab &
                                        s_ConvertArrayToList(sCountries, 0, iCountryCount - 1, ", "))
                End If
            End If
            sLine = oInFile.ReadLine

        Loop

        oInFile.Close()
        oOutFile.Close()

    End Sub

    ''' <summary>
    ''' Sets bIsUSA for the exact value "USA" and bIsUK for the listed UK names; any other value,
    ''' including a different letter case, changes neither flag.
    ''' </summary>
    Private Sub CheckCountryForUKorUSA(ByRef sCountry As String, ByRef bIsUSA As Boolean, ByRef bIsUK As Boolean)

        Select Case sCountry
            Case "USA" : bIsUSA = True
            Case "UK", "GB", "Great Britain", "England", "Scotland", "Wales", "Northern Ireland" : bIsUK = True
        End Select

    End Sub

    ''' <summary>
    ''' Returns the part after the last comma with full stops and then spaces trimmed, reduced to
    ''' "USA" when it contains " USA"; e.g. a last part " XY 123 USA." gives "USA". An empty field
    ''' or one without a comma gives "".
    ''' </summary>
    Private Function s_GetReprintAuthorAddress(ByRef sReprintAddress As String) As String
        If sReprintAddress Is Nothing OrElse sReprintAddress = "" Then Return ""

        Dim i As Integer
        Dim sCountry As String

        i = sReprintAddress.LastIndexOf(",")

        If i < 0 Then Return ""

        sCountry = sReprintAddress.Substring(i + 1).Trim("."c).Trim()

        If Not sCountry.IndexOf(" USA") < 0 Then Return "USA"
        Return sCountry
    End Function

    ''' <summary>
    ''' Strips bracketed author lists from the address field, splits the rest into ";"-separated
    ''' department addresses, and collects the distinct countries and institutions found in them.
    ''' Each department entry is then cut down to its second comma part. bError is set when any
    ''' department address has fewer than three comma parts.
    ''' </summary>
    Private Sub ExtractAddressInfoFromWoSAddressField_old(ByVal sAddressField As String, ByRef sDepartments() As String, ByRef iDepartments As Integer,
                                                                                      ByRef sInstitutions() As String, ByRef iInstitutions As Integer,
                                                                                      ByRef sCountries() As String, ByRef iCountries As Integer,
                                                                                      ByRef bIncludesUSA As Boolean, ByRef bIncludesUK As Boolean,
                                                                                      ByRef iAuthorsFound As Integer,
                                                                                      ByRef bError As Boolean)

        Dim i As Integer
        Dim iDepartment As Integer
        Dim iCountry As Integer
        Dim iInstitution As Integer

        Dim sCurrentInstitution As String
        Dim sCurrentCountry As String

        Dim iCommaPosition As Integer

        'blank or null addresses
        iInstitutions = 0
        iCountries = 0
        iDepartments = 0
        iAuthorsFound = 0
        bIncludesUK = False
        bIncludesUSA = False
        bError = False

        If sAddressField Is Nothing OrElse sAddressField = "" Then Exit Sub

        Dim bContainsInstitutionLevelDivision As Boolean

        'make institution list and primary (institutional address) country list
        i = i_CountMatchingCharsInString(sAddressField, "]") + 1
        ' Capacity is one more than the number of "]" characters.
        ReDim sCountries(i)
        ReDim sInstitutions(i)
        bContainsInstitutionLevelDivision = False

        iAuthorsFound = i_CountAuthorsInAddressField(sAddressField)

        sAddressField = s_StripOutBracketedTextAndChopAtCharBetweenBrackets(sAddressField, "[", "]", ";").Trim(";"c)

        sDepartments = Split(sAddressField, ";")
        iDepartments = UBound(sDepartments) + 1
        For iDepartment = 0 To iDepartments - 1
            Call ExtractInstitutionAndCountryFromDepartmentAddress(sDepartments(iDepartment), sCurrentCountry, sCurrentInstitution, bContainsInstitutionLevelDivision)
            If bContainsInstitutionLevelDivision Then bError = True

            For iCountry = 0 To iCountries - 1
                If sCountries(iCountry) = sCurrentCountry Then Exit For
            Next iCountry

            ' The search loop ends with iCountry equal to iCountries only when no stored entry
            ' matched, which marks the country as new.
            If iCountry = iCountries Then
                sCountries(iCountries) = sCurrentCountry
                iCountries = iCountries + 1
            End If

            For iInstitution = 0 To iInstitutions - 1
                If sInstitutions(iInstitution) = sCurrentInstitution Then Exit For
            Next iInstitution

            If iInstitution = iInstitutions Then
                sInstitutions(iInstitutions) = sCurrentInstitution
                iInstitutions = iInstitutions + 1
            End If

            iCommaPosition = sDepartments(iDepartment).IndexOf(",")
            If iCommaPosition > 0 Then sDepartments(iDepartment) = sDepartments(iDepartment).Substring(iCommaPosition + 1).Trim

            iCommaPosition = sDepartments(iDepartment).IndexOf(",")
            If iCommaPosition > 0 Then sDepartments(iDepartment) = sDepartments(iDepartment).Substring(0, iCommaPosition)

        Next iDepartment

    End Sub

    ''' <summary>
    ''' Counts the countries of one record's address field into the shared trie arrays, once per
    ''' distinct country. Example: authors with countries "UK", "USA" and "UK" add one to UK and one
    ''' to USA. An empty or Nothing field adds nothing.
    ''' </summary>
    Private Sub ExtractCountriesFromWoSAddressField(ByVal sAddressField As String,
                                        ByRef sCountryList() As String,
                                        ByRef iCountryListLessPtr() As Integer,
                                        ByRef iCountryListMorePtr() As Integer,
                                        ByRef iCountryListFrequency() As Integer,
                                        ByRef iNewCountryListCount As Integer)

        Dim i As Integer
        Dim iCountry As Integer
        Dim iAuthor As Integer
        Dim iAuthors As Integer

        'blank or null addresses
        If sAddressField Is Nothing OrElse sAddressField = "" Then Exit Sub


        Dim sCountries() As String
        Dim sInstitutionList() As String
        Dim sDepartmentList() As String

        'make institution list and primary (institutional address) country list
        i = i_CountMatchingCharsInString(sAddressField, "]") + 1
        ReDim sCountries(i)
        ReDim sInstitutionList(i)
        ReDim sDepartmentList(i)

        Dim bMultipleInstitutions As Boolean
        Dim sAuthors() As String
        Dim sDepartments() As String
        Dim sInstitutions() As String

        ' sCountries is replaced by the 1-based per-author array that
        ' ExtractAuthorsAndMainAffiliationsFromWoSAddressField allocates.
        ExtractAuthorsAndMainAffiliationsFromWoSAddressField(sAddressField, sAuthors, sDepartments, sInstitutions, sCountries, iAuthors, bMultipleInstitutions)

        For iAuthor = 1 To iAuthors

            'avoid duplicate countries
            For iCountry = 1 To iAuthor - 1
                ' The loop leaves iCountry equal to iAuthor only when no earlier author had this
                ' country, so only its first occurrence is counted.
                If sCountries(iCountry) = sCountries(iAuthor) Then Exit For
            Next iCountry

            If iCountry = iAuthor Then
                Call i_GetTriePositionForStringAndRecordCount(sCountries(iAuthor), 1, sCountryList, iCountryListFrequency, iCountryListLessPtr, iCountryListMorePtr, iNewCountryListCount)
            End If
        Next iAuthor
    End Sub


    ''' <summary>
    ''' Like ExtractAddressInfoFromWoSAddressField, but also scores every country of sCountryList
    ''' for one record: whether any author has it, whether the first author has it, and its share of
    ''' authors. Example: four authors with countries UK, UK, USA and empty give UK 0.5 and USA
    ''' 0.25, and the author without a country still counts in the divisor.
    ''' </summary>
    Private Sub ExtractAddressInfoFromWoSAddressFieldExtended(ByVal sAddressField As String,
                                                              ByRef sCountryList() As String,
                                                              ByRef bCountryIncluded() As Boolean, ByRef bCountryFirstAuthor() As Boolean,
                                                              ByRef fCountryAuthorshipProportion() As Single,
                                                              ByRef sDepartments() As String, ByRef iDepartments As Integer,
                                                              ByRef sInstitutions() As String, ByRef iInstitutions As Integer,
                                                              ByRef sCountries() As String, ByRef iCountries As Integer,
                                                              ByRef iAuthorsFound As Integer,
                                                              ByRef bError As Boolean,
                                                              ByRef bTooManyInstitutions As Boolean)

        Dim i As Integer
        Dim iDepartment As Integer
        Dim iCountry As Integer
        Dim iInstitution As Integer
        Dim iAuthor As Integer

        'blank or null addresses
        iInstitutions = 0
        iCountries = 0
        iDepartments = 0
        iAuthorsFound = 0

        bError = False
        bTooManyInstitutions = False

        ' The per-country outputs are reset before the empty-field exit, so a row without
        ' addresses writes zeros rather than the previous row's values.
        For i = 0 To sCountryList.Length - 1
            bCountryIncluded(i) = False
            bCountryFirstAuthor(i) = False
            fCountryAuthorshipProportion(i) = 0.0F
        Next

        If sAddressField Is Nothing OrElse sAddressField = "" Then Exit Sub

        'make institution list and primary (institutional address) country list
        i = i_CountMatchingCharsInString(sAddressField, "]") + 1
        ReDim sCountries(i)
        ReDim sDepartments(i)
        ReDim sInstitutions(i)

        Dim sAuthors() As String
        Dim sDepartmentsByAuthor() As String
        Dim sInstitutionsByAuthor() As String
        Dim sCountriesByAuthor() As String

        ExtractAuthorsAndMainAffiliationsFromWoSAddressField(sAddressField, sAuthors, sDepartmentsByAuthor, sInstitutionsByAuthor, sCountriesByAuthor, iAuthorsFound, bTooManyInstitutions)


        For i = 0 To sCountryList.Length - 1
            ' Index 1 is the first author, because the per-author arrays are 1-based.
            If sCountryList(i) = sCountriesByAuthor(1) Then
                bCountryFirstAuthor(i) = True
                Exit For
            End If
        Next

        For iAuthor = 1 To iAuthorsFound

            For iDepartment = 0 To iDepartments - 1
                If sDepartments(iDepartment) = sDepartmentsByAuthor(iAuthor) Then Exit For
            Next
            ' An empty department, institution or country is never added to the distinct lists.
            If iDepartment = iDepartments AndAlso Not sDepartmentsByAuthor(iAuthor) = "" Then
                sDepartments(iDepartments) = sDepartmentsByAuthor(iAuthor)
                iDepartments = iDepartments + 1
            End If

            For iInstitution = 0 To iInstitutions - 1
                If sInstitutions(iInstitution) = sInstitutionsByAuthor(iAuthor) Then Exit For
            Next
            If iInstitution = iInstitutions AndAlso Not sInstitutionsByAuthor(iAuthor) = "" Then
                sInstitutions(iInstitutions) = sInstitutionsByAuthor(iAuthor)
                iInstitutions = iInstitutions + 1
            End If

            For iCountry = 0 To iCountries - 1
                If sCountries(iCountry) = sCountriesByAuthor(iAuthor) Then Exit For
            Next
            If iCountry = iCountries AndAlso Not sCountriesByAuthor(iAuthor) = "" Then
                sCountries(iCountries) = sCountriesByAuthor(iAuthor)
                iCountries = iCountries + 1
            End If

            For iCountry = 0 To sCountryList.Length - 1
                If sCountryList(iCountry) = sCountriesByAuthor(iAuthor) Then
                    bCountryIncluded(iCountry) = True
                    fCountryAuthorshipProportion(iCountry) += 1.0 / iAuthorsFound
                    Exit For
                End If
            Next

        Next
    End Sub


    ''' <summary>
    ''' Fills distinct, non-empty department, institution and country lists for one record, in order
    ''' of first appearance among the authors, together with the number of authors found and the
    ''' multiple-affiliation flag.
    ''' </summary>
    Private Sub ExtractAddressInfoFromWoSAddressField(ByVal sAddressField As String,
                                                      ByRef sDepartments() As String, ByRef iDepartments As Integer,
                                                      ByRef sInstitutions() As String, ByRef iInstitutions As Integer,
                                                      ByRef sCountries() As String, ByRef iCountries As Integer,
                                                      ByRef iAuthorsFound As Integer,
                                                      ByRef bError As Boolean,
                                                      ByRef bTooManyInstitutions As Boolean)

        Dim i As Integer
        Dim iDepartment As Integer
        Dim iCountry As Integer
        Dim iInstitution As Integer
        Dim iAuthor As Integer

        'blank or null addresses
        iInstitutions = 0
        iCountries = 0
        iDepartments = 0
        iAuthorsFound = 0

        bError = False
        bTooManyInstitutions = False

        If sAddressField Is Nothing OrElse sAddressField = "" Then Exit Sub

        'make institution list and primary (institutional address) country list
        i = i_CountMatchingCharsInString(sAddressField, "]") + 1
        ' Every author of one bracketed group shares one affiliation, so the distinct entries
        ' cannot outnumber the groups, which this size covers.
        ReDim sCountries(i)
        ReDim sDepartments(i)
        ReDim sInstitutions(i)

        Dim sAuthors() As String
        Dim sDepartmentsByAuthor() As String
        Dim sInstitutionsByAuthor() As String
        Dim sCountriesByAuthor() As String

        ExtractAuthorsAndMainAffiliationsFromWoSAddressField(sAddressField, sAuthors, sDepartmentsByAuthor, sInstitutionsByAuthor, sCountriesByAuthor, iAuthorsFound, bTooManyInstitutions)

        For iAuthor = 1 To iAuthorsFound

            For iDepartment = 0 To iDepartments - 1
                If sDepartments(iDepartment) = sDepartmentsByAuthor(iAuthor) Then Exit For
            Next
            If iDepartment = iDepartments AndAlso Not sDepartmentsByAuthor(iAuthor) = "" Then
                sDepartments(iDepartments) = sDepartmentsByAuthor(iAuthor)
                iDepartments = iDepartments + 1
            End If

            For iInstitution = 0 To iInstitutions - 1
                If sInstitutions(iInstitution) = sInstitutionsByAuthor(iAuthor) Then Exit For
            Next
            If iInstitution = iInstitutions AndAlso Not sInstitutionsByAuthor(iAuthor) = "" Then
                sInstitutions(iInstitutions) = sInstitutionsByAuthor(iAuthor)
                iInstitutions = iInstitutions + 1
            End If

            For iCountry = 0 To iCountries - 1
                If sCountries(iCountry) = sCountriesByAuthor(iAuthor) Then Exit For
            Next
            If iCountry = iCountries AndAlso Not sCountriesByAuthor(iAuthor) = "" Then
                sCountries(iCountries) = sCountriesByAuthor(iAuthor)
                iCountries = iCountries + 1
            End If

        Next
    End Sub

    ''' <summary>
    ''' Parses an address field of groups like "[Au1; Au2] Inst, Dept, City, Country" into 1-based
    ''' per-author arrays, giving every new author of a group the institution, department and
    ''' country of the group's first address. The institution is the first comma part, the country
    ''' the last, and the department the second part joined to the institution with "@" when there
    ''' are at least three parts. bAdditionalInstitutions is set when an author repeats in a later
    ''' group or a group lists more than one ";"-separated address.
    ''' </summary>
    Private Sub ExtractAuthorsAndMainAffiliationsFromWoSAddressField(ByVal sAddressField As String,
                                                                     ByRef sAuthor() As String, ByRef sDepartment() As String, ByRef sInstitution() As String, ByRef sCountry() As String,
                                                                     ByRef iAuthors As Integer,
                                                                     ByRef bAdditionalInstitutions As Boolean)

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer

        bAdditionalInstitutions = False
        iAuthors = 0

        If sAddressField = "" Then Exit Sub

        Dim iIndex As Integer
        Dim iBracketsAfterAuthor As Integer

        Dim sSegments() As String
        Dim sAffiliation As String
        Dim sInstitutionAddress() As String

        ' Capacity is one more than the count of ";" and "]" together, which bounds the author
        ' names, since each group needs a "]" and each further name in a group a ";".
        iIndex = 1 + i_CountMatchingCharsInString(sAddressField, ";") + i_CountMatchingCharsInString(sAddressField, "]")

        ReDim sAuthor(iIndex)
        ReDim sDepartment(iIndex)
        ReDim sInstitution(iIndex)
        ReDim sCountry(iIndex)


        ' Splitting on "[" leaves any text before the first group in segment 0, which normally has
        ' no "]" and is skipped.
        sSegments = sAddressField.Split("["c)

        For i = 0 To UBound(sSegments)
            iBracketsAfterAuthor = sSegments(i).IndexOf("]")

            If iBracketsAfterAuthor > 0 Then
                Dim sAuthorList() As String

                sAuthorList = sSegments(i).Substring(0, iBracketsAfterAuthor).Split(";"c)

                ' j is the index the group's first new author will take; if every name in the
                ' group is already known, j ends above iAuthors and the group's address is not
                ' stored.
                j = iAuthors + 1
                For k = 0 To UBound(sAuthorList)
                    sAuthorList(k) = sAuthorList(k).Trim
                    If Not sAuthorList(k) = "" Then
                        For iIndex = 1 To iAuthors
                            If sAuthor(iIndex) = sAuthorList(k) Then
                                'repeated author meaning multiple affiliations
                                bAdditionalInstitutions = True
                                Exit For
                            End If
                        Next iIndex
                        ' The search loop leaves iIndex at iAuthors + 1 only when the name was not
                        ' found.
                        If iIndex = iAuthors + 1 Then
                            'new author
                            iAuthors = iAuthors + 1
                            sAuthor(iAuthors) = sAuthorList(k)
                        End If
                    End If
                Next k

                'get the address field of the first author and replicate it for other authors
                sAffiliation = sSegments(i).Substring(iBracketsAfterAuthor + 1).Trim.Trim(";"c)

                ' Only the first ";"-separated address after the bracket is used.
                iBracketsAfterAuthor = sAffiliation.IndexOf(";")
                If iBracketsAfterAuthor > 0 Then
                    sAffiliation = sAffiliation.Substring(0, iBracketsAfterAuthor).Trim(";"c)
                    bAdditionalInstitutions = True
                End If

                If Not sAffiliation = "" AndAlso j <= iAuthors Then
                    ' Example: "Inst A, Dept B, City, England" gives institution "Inst A",
                    ' department "Dept B@Inst A" and country "UK"; "Inst A, USA" gives no
                    ' department, and an address without a comma gives empty values.
                    sInstitutionAddress = sAffiliation.Split(","c)

                    If UBound(sInstitutionAddress) > 0 Then
                        sInstitution(j) = sInstitutionAddress(0).Trim
                        sCountry(j) = sInstitutionAddress(UBound(sInstitutionAddress)).Trim
                        ' Any country part containing " USA", such as a state code and number
                        ' before USA, becomes "USA".
                        If Not sCountry(j).IndexOf(" USA") < 0 Then sCountry(j) = "USA"
                        Select Case sCountry(j)
                            Case "England", "Scotland", "Wales", "Northern Ireland"
                                sCountry(j) = "UK"
                        End Select

                        If UBound(sInstitutionAddress) > 1 Then
                            sDepartment(j) = sInstitutionAddress(1).Trim & "@" & sInstitution(j)
                        Else
                            sDepartment(j) = ""
                        End If
                    Else
                        sInstitution(j) = ""
                        sDepartment(j) = ""
                        sCountry(j) = ""
                    End If
                End If

                ' Authors j + 1 to iAuthors are the others added from this group, so they take the
                ' same address.
                For k = j + 1 To iAuthors
                    sInstitution(k) = sInstitution(j)
                    sDepartment(k) = sDepartment(j)
                    sCountry(k) = sCountry(j)
                Next k
            End If
        Next i

        'control code or error in address, set defaults anyway:
        i = 0


        ' With no "[" the split yields one segment, and when it also lacks "]" the whole field is
        ' taken as one address for a single author. Values are set at index 0 and then copied to
        ' index 1, where callers read the first author.
        If UBound(sSegments) = 0 AndAlso sSegments(i).IndexOf("]") < 0 Then 'there is no ] in the address, so it is a rare error (control character, corrupted field, etc.)

            j = 0
            iAuthors = 1


            sAffiliation = sSegments(i).Trim.Trim(";"c)

            iBracketsAfterAuthor = sAffiliation.IndexOf(";")
            If iBracketsAfterAuthor > 0 Then
                sAffiliation = sAffiliation.Substring(0, iBracketsAfterAuthor).Trim(";"c)
                bAdditionalInstitutions = True
            End If

            If Not sAffiliation = "" AndAlso j <= iAuthors Then

                sInstitutionAddress = sAffiliation.Split(","c)

                If UBound(sInstitutionAddress) > 0 Then
                    sInstitution(j) = sInstitutionAddress(0).Trim
                    sCountry(j) = sInstitutionAddress(UBound(sInstitutionAddress)).Trim
                    If Not sCountry(j).IndexOf(" USA") < 0 Then sCountry(j) = "USA"
                    Select Case sCountry(j)
                        Case "England", "Scotland", "Wales", "Northern Ireland"
                            sCountry(j) = "UK"
                    End Select

                    If UBound(sInstitutionAddress) > 1 Then
                        sDepartment(j) = sInstitutionAddress(1).Trim & "@" & sInstitution(j)
                    Else
                        sDepartment(j) = ""
                    End If
                Else
                    sInstitution(j) = ""
                    sDepartment(j) = ""
                    sCountry(j) = ""
                End If
            End If


            For k = j + 1 To iAuthors
                sInstitution(k) = sInstitution(j)
                sDepartment(k) = sDepartment(j)
                sCountry(k) = sCountry(j)
            Next k

        End If
    End Sub

    ''' <summary>
    ''' Counts 1 plus the semicolons of each non-empty author list, using the text before "]" in
    ''' segments that have one and the whole segment otherwise; e.g. a field with no brackets, "x,
    ''' y; z", counts 2.
    ''' </summary>
    Private Function i_CountAuthorsInAddressField(ByRef sAddressField As String) As Integer
        'count the authors listed in the bracketed author sections of the address field
        'e.g. [a;b] c;d   gives 2

        Dim sSegments() As String
        Dim iBracketsAfterAuthor As Integer

        If sAddressField Is Nothing OrElse sAddressField.Length = 0 Then Return 0

        sSegments = sAddressField.Split("["c)
        Dim i As Integer

        For i = 0 To UBound(sSegments)

            iBracketsAfterAuthor = sSegments(i).IndexOf("]")
            If iBracketsAfterAuthor >= 0 Then
                sSegments(i) = sSegments(i).Substring(0, iBracketsAfterAuthor).Trim().Trim(";"c)
            End If
            If sSegments(i).Length > 0 Then
                i_CountAuthorsInAddressField += 1 + i_CountMatchingCharsInString(sSegments(i), ";")
            End If
        Next
    End Function


    ''' <summary>
    ''' Takes the country from the last comma part and the institution from the first, removing
    ''' semicolons from the country and reducing anything containing " USA" to "USA". Fewer than
    ''' three comma parts sets bError and leaves the country empty while the institution is still
    ''' taken; input shorter than two characters leaves both empty.
    ''' </summary>
    Private Sub ExtractInstitutionAndCountryFromDepartmentAddress(ByRef sDepartmentAddress As String, ByRef sCountry As String, ByRef sInstitution As String, ByRef bError As Boolean)
        Dim sAddressList() As String
        sCountry = ""
        sInstitution = ""
        bError = False
        If sDepartmentAddress.Length < 2 Then Exit Sub

        Dim i As Integer
        i = sDepartmentAddress.LastIndexOf(",")
        sAddressList = sDepartmentAddress.Split(","c)
        If UBound(sAddressList) > 1 Then
            sCountry = sAddressList(UBound(sAddressList)).Replace(";", "").Trim()
            If Not sCountry.IndexOf(" USA") < 0 Then sCountry = "USA"

        Else
            bError = True
        End If
        sInstitution = sAddressList(0).Trim()

    End Sub


    ''' <summary>
    ''' Returns a fixed two-line warning about how exact the year and source-title matches are.
    ''' </summary>
    Public Function s_ScopusAPIMatchesWarning() As String
        Return "Warning! Scopus year matches are not exact. Use Tab-sep| Split menu option to filter out incorrect years." & vbCrLf &
            " Scopus SRCTITLE('') queries may match additional journals. Use Tab-sep|Split menu option to filter out incorrect journal names after identifying them (e.g., overlapping names)."
    End Function
    ''' <summary>
    ''' Summarises a tab-separated query log into one row per run of consecutive lines with the same
    ''' query: the last results total and maximum seen, and the number of pages with zero and with
    ''' non-zero results. The query is the text between the first "=" and the following
    ''' "&amp;apikey", shown with "%20" as spaces. sMessage returns the number of query rows, the
    ''' sum of their results totals and a warning naming a query with no results.
    ''' </summary>
    Public Sub SummariseScopusLogFile(ByRef sLogFileFile As String, ByRef sSummaryFile As String, ByRef sMessage As String)
        Dim sLine As String
        Dim sHolds() As String
        Dim sQueryText As String
        Dim sPreviousQuery As String
        Dim sWarning As String
        Dim iQueryPtr As Integer
        Dim iSearchResultPointer As Integer
        Dim iZeroPages As Integer
        Dim iNonZeroPages As Integer
        Dim iLastTotalResultsGot As Integer
        Dim iLastMaxSearchResultsInScopus As Integer
        Dim iQueries As Integer
        Dim iTotalResultsGot As Integer


        sMessage = ""

        Dim oLogFile As New StreamReader(sLogFileFile)
        Dim oSummaryFile As New StreamWriter(sSummaryFile)

        oSummaryFile.WriteLine("TotalResultsGot" & vbTab & "MaxResultsInScopus" & vbTab & "ZeroPages" & vbTab & "NonZeroPages" & vbTab & "Query")

        sLine = oLogFile.ReadLine
        ' The first line is skipped as a header.
        If Not sLine Is Nothing Then sLine = oLogFile.ReadLine

        Do Until sLine Is Nothing
            iQueryPtr = sLine.IndexOf("=")
            If iQueryPtr > 0 Then
                iSearchResultPointer = sLine.IndexOf("&apikey", iQueryPtr)
                If iSearchResultPointer > 0 Then
                    sHolds = sLine.Split(vbTab)
                    If UBound(sHolds) >= 4 Then
                        sQueryText = sLine.Substring(iQueryPtr + 1, iSearchResultPointer - iQueryPtr - 1)


                        ' A run ends when the query text changes, so a query that appears again
                        ' after another starts a new row rather than merging with its earlier one.
                        If Not sQueryText = sPreviousQuery Then 'output query totals
                            If Not sPreviousQuery Is Nothing Then 'that is if it's not the first query
                                oSummaryFile.WriteLine(iLastTotalResultsGot.ToString & vbTab & iLastMaxSearchResultsInScopus & vbTab & iZeroPages & vbTab & iNonZeroPages & vbTab & sPreviousQuery.Replace("%20", " "))
                                iQueries = iQueries + 1
                                iTotalResultsGot = iTotalResultsGot + iLastTotalResultsGot
                                If iLastTotalResultsGot = 0 Then sWarning = "Warning! No results for some of the queries, e.g., " & sPreviousQuery
                            End If

                            'Start next query
                            iLastTotalResultsGot = 0
                            iLastMaxSearchResultsInScopus = 0
                            iZeroPages = 0
                            iNonZeroPages = 0
                            sPreviousQuery = sQueryText

                        End If
                        Try
                            'add page of results to totals
                            If Val(sHolds(1)) > 0 Then 'if not a zero-results page
                                iNonZeroPages = iNonZeroPages + 1
                            Else
                                iZeroPages = iZeroPages + 1
                            End If
                            iLastTotalResultsGot = Val(sHolds(2))
                            iLastMaxSearchResultsInScopus = Val(sHolds(3))
                        Catch ex As Exception
                            'Could continue here if there are no results for a page, skipping rest of page
                        End Try

                    End If
                End If
            End If
            sLine = oLogFile.ReadLine

        Loop

        'Output last query
        If Not sPreviousQuery Is Nothing Then
            ' The final run has no later change to close it, so its row is written after the loop.
            oSummaryFile.WriteLine(iLastTotalResultsGot.ToString & vbTab & iLastMaxSearchResultsInScopus & vbTab & iZeroPages & vbTab & iNonZeroPages & vbTab & sPreviousQuery.Replace("%20", " "))
            iQueries = iQueries + 1
            iTotalResultsGot = iTotalResultsGot + iLastTotalResultsGot
            If iLastTotalResultsGot = 0 Then sWarning = "No results for some of the queries, e.g., " & sPreviousQuery
        End If
        oLogFile.Close()
        oSummaryFile.Close()
        sMessage = iQueries & " queries found with a total of " & iTotalResultsGot & " records." & sWarning
    End Sub


    ''' <summary>
    ''' Writes every &lt;loc&gt; value of each sitemap file in a folder to one results file, one per
    ''' line. Files come from the first pattern that finds any: *.xml, then *.txt, then all files.
    ''' Returns a status message, or an error message when the folder holds no files.
    ''' </summary>
    Public Function s_ExtractURLsFromSiteMapXML(ByRef sFolder As String, ByRef sResultsFile As String, ByRef frmSearch As Search) As String


        Dim sFiles() As String = System.IO.Directory.GetFiles(sFolder, "*.xml")

        If UBound(sFiles) < 0 Then sFiles = System.IO.Directory.GetFiles(sFolder, "*.txt")
        If UBound(sFiles) < 0 Then sFiles = System.IO.Directory.GetFiles(sFolder, "*.*")
        If UBound(sFiles) < 0 Then Return "Can't find any files to process in folder " & sFolder

        Dim oFile As New StreamWriter(sResultsFile)
        Dim i As Integer
        Dim iFiles As Integer = UBound(sFiles) + 1

        ' The form's title shows progress after each file, and DoEvents lets the window repaint
        ' between files.
        For i = 0 To iFiles - 1
            ExtractURLsFromSiteMapXMLFile(sFiles(i), oFile)
            frmSearch.Text = Format(i + 1) & "/" & Format(iFiles) & " " & sFiles(i)
            System.Windows.Forms.Application.DoEvents()
        Next i

        oFile.Close()

        Return Format(iFiles) & " sitemap files processed from folder " & sFolder & ". Results saved to " & sResultsFile


    End Function
    ''' <summary>
    ''' Writes headers for two review data files and passes each .htm or .html file in a folder to
    ''' ExtractMdpiReviewInfoFromArticleHtml, which writes the rows. Both headers have six fixed
    ''' columns and then, for each of five rounds and six reviewers, two columns in the article file
    ''' and four in the stats file, whose name is the article file's without extension plus
    ''' "stats.txt".
    ''' </summary>
    Public Function s_ExtractMdpiArticleReviewInfoFromHtml(ByRef sFolder As String, ByRef sArticleInfoFile As String, ByRef frmSearch As Search) As String


        Dim sFiles() As String = System.IO.Directory.GetFiles(sFolder, "*.htm")
        If UBound(sFiles) < 0 Then sFiles = System.IO.Directory.GetFiles(sFolder, "*.html")
        If UBound(sFiles) < 0 Then Return "Can't find any files to process in folder " & sFolder

        Dim oArticleInfoFile As New StreamWriter(sArticleInfoFile)
        Dim oStatsFile As New StreamWriter(s_ChopFileNameExtension(sArticleInfoFile) & "stats.txt")

        Dim iMaxReplyRounds As Integer = 5
        Dim iMaxReviewers As Integer = 6

        oArticleInfoFile.Write("File" & vbTab & "URL" & vbTab & "Doi" & vbTab & "Journal" & vbTab & "Year" & vbTab & "ReviewerNames")
        oStatsFile.Write("File" & vbTab & "URL" & vbTab & "Doi" & vbTab & "Journal" & vbTab & "Year" & vbTab & "ReviewerNames")

        Dim i As Integer
        Dim iFiles As Integer

        Dim iRound As Integer
        Dim iReviewer As Integer

        ' Rounds form the outer loop, so in the stats header reviewer v of round r starts at
        ' 0-based column 6 + 24 × (r - 1) + 4 × (v - 1); MdpiSummariseReviewDecision reads rows by
        ' these positions.
        For iRound = 1 To iMaxReplyRounds
            For iReviewer = 1 To iMaxReviewers
                oArticleInfoFile.Write(vbTab & "Round " & iRound & ", reviewer " & iReviewer & vbTab & "Reply " & iRound & " to reviewer " & iReviewer)
                oStatsFile.Write(vbTab & "Round " & iRound & ", reviewer " & iReviewer & vbTab & "DocOrPdfInReview" & vbTab & "Reply " & iRound & " to reviewer " & iReviewer & vbTab & "DocOrPdfInReply")
            Next iReviewer
        Next iRound

        oArticleInfoFile.WriteLine()
        oStatsFile.WriteLine()

        iFiles = UBound(sFiles) + 1

        For i = 0 To iFiles - 1
            ExtractMdpiReviewInfoFromArticleHtml(sFiles(i), oArticleInfoFile, oStatsFile)
            frmSearch.Text = Format(i + 1) & "/" & Format(iFiles) & " " & sFiles(i)
            System.Windows.Forms.Application.DoEvents()
        Next i

        oArticleInfoFile.Close()
        oStatsFile.Close()

        Return Format(iFiles) & " MDPI reviews processed from folder " & sFolder & ". Results saved to " & sArticleInfoFile


    End Function

    ''' <summary>
    ''' Extracts article details from saved pages in a folder and in each of its immediate
    ''' subfolders into one tab-separated file, and lists the review report addresses of articles
    ''' that have one in a second file named from the first plus "ReviewURLs.txt". GetDirectories
    ''' with only a pattern returns the top level, so deeper folders are not visited.
    ''' </summary>
    Public Function s_ExtractMdpiArticleInfoFromHtmlFilesInFolderAndSubfolders(ByRef sFolder As String, ByRef sArticleInfoFile As String, ByRef frmSearch As Search) As String


        Dim sFolders() As String = System.IO.Directory.GetDirectories(sFolder, "*.*")
        Dim oArticleInfoFile As New StreamWriter(sArticleInfoFile)
        Dim oReviewfiles As New StreamWriter(s_ChopFileNameExtension(sArticleInfoFile) & "ReviewURLs.txt")

        oArticleInfoFile.WriteLine("File" & vbTab & "URL" & vbTab & "Doi" & vbTab & "Year" & vbTab &
                                   "Received" & vbTab & "Revised" & vbTab & "Accepted" & vbTab & "Published" & vbTab &
                                   "OnlineDate" & vbTab & "Type" & vbTab & "Dc.Type" & vbTab & "Prism.Section" & vbTab &
                                   "Journal" & vbTab & "CollectionType" & vbTab & "CollectionName" & vbTab & "CollectionLink" & vbTab &
                                   "Title" & vbTab & "Authors" & vbTab & "OpenReview" & vbTab & "Abstract")

        ' The top folder is processed first, then each subfolder in the order GetDirectories
        ' returns.
        s_ExtractMdpiArticleInfoFromHtmlFilesInFolder(sFolder, oArticleInfoFile, oReviewfiles, frmSearch)

        Dim i As Integer
        For i = 0 To UBound(sFolders)
            s_ExtractMdpiArticleInfoFromHtmlFilesInFolder(sFolders(i), oArticleInfoFile, oReviewfiles, frmSearch)
        Next

        oArticleInfoFile.Close()
        oReviewfiles.Close()


        Return "MDPI pages processed from folder " & sFolder & " and subfolders. Results saved to review urls file and " & sArticleInfoFile

    End Function

    ''' <summary>
    ''' The .html pattern is tried only when no .htm file was found; the returned message is not
    ''' used by its caller.
    ''' </summary>
    Private Function s_ExtractMdpiArticleInfoFromHtmlFilesInFolder(ByRef sFolder As String, ByRef swOut As StreamWriter, ByRef swReviewFiles As StreamWriter, ByRef frmSearch As Search) As String

        Dim sFiles() As String = System.IO.Directory.GetFiles(sFolder, "*.htm")
        If UBound(sFiles) < 0 Then sFiles = System.IO.Directory.GetFiles(sFolder, "*.html")

        Dim i As Integer
        Dim iFiles As Integer = UBound(sFiles) + 1

        For i = 0 To iFiles - 1
            ExtractMdpiArticleInfoFromHtml(sFiles(i), swOut, swReviewFiles)
            frmSearch.Text = Format(i + 1) & "/" & Format(iFiles) & " " & sFiles(i)
            System.Windows.Forms.Application.DoEvents()

        Next

        Return Format(iFiles) & " MDPI pages processed from folder " & sFolder

    End Function

    ''' <summary>
    ''' Writes one row of article metadata read from meta tags and page sections of a saved page,
    ''' and lists the review report address when the page links to one. Files whose names contain
    ''' "home" or "Vol" are skipped; the crawler saves journal, volume and issue pages under such
    ''' names (home.htm, Volume&lt;n&gt;.htm, Vol&lt;v&gt;Issue&lt;i&gt;.htm), while articles are
    ''' saved as &lt;v&gt;.&lt;i&gt;.&lt;n&gt;.htm.
    ''' </summary>
    Private Sub ExtractMdpiArticleInfoFromHtml(ByRef sFile As String, ByRef swOut As StreamWriter, ByRef swReviewFiles As StreamWriter)
        Dim sArticleCode As String

        Dim sHTML As String

        sArticleCode = s_ChopFileNameExtension(s_FileNameOfFile(sFile))
        If sArticleCode.IndexOf("home") >= 0 OrElse Not sArticleCode.IndexOf("Vol") < 0 Then Exit Sub

        sHTML = s_ReadFile(sFile)
        ' Pages shorter than 100 characters are skipped without a row.
        If sHTML.Length < 100 Then Exit Sub

        Dim sType As String = "N"

        Dim sJournal As String = s_TextInMiddle(sHTML, "<meta name=""citation_journal_title"" content=""", """>")
        Dim sDcType As String = s_TextInMiddle(sHTML, "<meta property=""og:type"" content=""", """ />")
        Dim sTitle As String = s_TextInMiddle(sHTML, "<meta property=""og:title"" content=""", """ />")
        Dim sAbstract As String = s_TextInMiddle(sHTML, "<meta property=""og:description"" content=""", """ />")
        Dim sYear As String = s_TextInMiddle(sHTML, "<meta name=""citation_publication_date"" content=""", """>")
        Dim sOnlineDate As String = s_TextInMiddle(sHTML, "<meta name=""citation_online_date"" content=""", """>")
        Dim sDoi As String = s_TextInMiddle(sHTML, "<meta name=""citation_doi"" content=""", """>")
        Dim sURL As String = s_TextInMiddle(sHTML, "<meta name=""citation_abstract_html_url"" content=""", """>")
        Dim sDcTypeByBrand As String = s_TextInMiddle(sHTML, "<meta name=""dc.type"" content=""", """>")
        Dim sPrismSection As String = s_TextInMiddle(sHTML, "<meta name=""prism.section"" content=""", """>")

        Dim sCollection As String = s_TextInMiddle(sHTML, "belongsTo", "</div>")
        Dim sJournalCollectionType As String
        Dim sJournalCollectionName As String
        Dim sJournalCollectionLink As String
        Dim iPositionInBelongsToText As Integer


        ' The collection note is parsed only when a "belongsTo" section is found; otherwise the
        ' three collection fields stay Nothing and are written as empty.
        If Not sCollection = "" Then
            sJournalCollectionType = s_TextInMiddle(sCollection, "This article belongs to the ", " <a href=").Trim
            iPositionInBelongsToText = sCollection.IndexOf("<a href=")
            If iPositionInBelongsToText > 0 Then
                ' The name search starts 7 characters after "<a href=", so the quote-and-bracket
                ' it finds is the one closing that link.
                sJournalCollectionName = s_TextInMiddle(sCollection, """>", "</a>", iPositionInBelongsToText + 7).Trim
            End If
            sJournalCollectionLink = s_TextInMiddle(sCollection, "<a href=""", """>").Trim
        End If


        Dim sPublicationHistory As String = s_TextInMiddle(sHTML, "<div class=""pubhistory""", "</div>")
        Dim sReceived As String = s_TextInMiddle(sPublicationHistory, "Received: ", " /")
        Dim sRevised As String = s_TextInMiddle(sPublicationHistory, "Revised: ", " /")
        Dim sAccepted As String = s_TextInMiddle(sPublicationHistory, "Accepted: ", " /")
        ' The published date is the last item of the history block, so it ends at a line feed
        ' rather than " /", and is trimmed.
        Dim sPublished As String = s_TextInMiddle(sPublicationHistory, "Published: ", vbLf).Trim

        Dim sAuthors As String = s_TextInMiddleAll(sHTML, "<meta name=""citation_author"" content=""", """>", "|")

        ' Type "Y" marks a page linking to a review report, whose address is the article address
        ' with "/review_report" appended.
        If sHTML.IndexOf("review_report"">Review") > 0 Then
            sType = "Y"
            swReviewFiles.WriteLine(sURL & "/review_report")

        End If
        swOut.WriteLine(sArticleCode & vbTab & sURL & vbTab & sDoi & vbTab & sYear & vbTab &
                        sReceived & vbTab & sRevised & vbTab & sAccepted & vbTab & sPublished & vbTab &
                        sOnlineDate & vbTab & sDcType & vbTab & sDcTypeByBrand & vbTab & sPrismSection & vbTab &
                        sJournal & vbTab & sJournalCollectionType & vbTab & sJournalCollectionName & vbTab & sJournalCollectionLink & vbTab &
                        sTitle & vbTab & sAuthors & vbTab & sType & vbTab & sAbstract)
    End Sub
    ''' <summary>
    ''' Same as s_ExtractURLsFromSiteMapXML, but keeps only the locations that
    ''' ExtractURLsFromMdpiSiteMapXMLFile accepts as article pages.
    ''' </summary>
    Public Function s_ExtractArticleURLsFromMdpiSiteMapXML(ByRef sFolder As String, ByRef sArticleFile As String, ByRef frmSearch As Search) As String


        Dim sFiles() As String = System.IO.Directory.GetFiles(sFolder, "*.xml")

        If UBound(sFiles) < 0 Then sFiles = System.IO.Directory.GetFiles(sFolder, "*.txt")
        If UBound(sFiles) < 0 Then sFiles = System.IO.Directory.GetFiles(sFolder, "*.*")
        If UBound(sFiles) < 0 Then Return "Can't find any files to process in folder " & sFolder

        Dim oFile As New StreamWriter(sArticleFile)
        Dim i As Integer
        Dim iFiles As Integer = UBound(sFiles) + 1

        For i = 0 To iFiles - 1
            ExtractURLsFromMdpiSiteMapXMLFile(sFiles(i), oFile)
            frmSearch.Text = Format(i + 1) & "/" & Format(iFiles) & " " & sFiles(i)
            System.Windows.Forms.Application.DoEvents()
        Next i

        oFile.Close()

        Return Format(iFiles) & " sitemap files processed from folder " & sFolder & ". Results saved to " & sArticleFile


    End Function

    Private Sub ExtractURLsFromMdpiSiteMapXMLFile(ByRef sXMLFile As String, ByRef swOut As StreamWriter)
        'KEY LOGIC: Extract each entry from the sitemap, e.g. <loc>http://www.mdpi.com/2076-2607/5/2/21/htm</loc>
        '           and keep it only if it has at least 7 parts and the journal code part (e.g. 2076-2607) contains a hyphen.
        '           This excludes locs which are things like journals or volumes rather than articles.

        Dim iPointer As Integer
        Dim iEndPointer As Integer
        Dim sLine As String
        Dim sField As String
        Dim iLength As Integer

        Dim oFile As New StreamReader(sXMLFile)

        sLine = oFile.ReadLine
        Do Until sLine Is Nothing
            ' Several <loc> entries on one line are handled by searching again from just past each
            ' "</loc>".
            iPointer = sLine.IndexOf("<loc>")
            iLength = sLine.Length

            ' The inner loop stops once fewer than 22 characters remain after the "<loc>", and the
            ' closing tag is searched from 13 characters in, so very short entries are not read.
            Do Until iPointer < 0 OrElse iLength - iPointer < 22
                iEndPointer = sLine.IndexOf("</loc>", iPointer + 13)
                If iEndPointer < 0 Then
                    Exit Do
                End If

                sField = sLine.Substring(iPointer + 5, iEndPointer - iPointer - 5)
                Dim sHolds() As String = sField.Split("/"c)
                If UBound(sHolds) >= 6 Then
                    If sHolds(3).IndexOf("-") > 0 Then swOut.WriteLine(sField)
                End If
                ' A closing tag within 18 characters of the line end leaves no room for another
                ' entry, so the line is finished.
                If iEndPointer > sLine.Length - 18 Then Exit Do

                iPointer = sLine.IndexOf("<loc>", iEndPointer + 5)
            Loop
            sLine = oFile.ReadLine
        Loop

        oFile.Close()

    End Sub
    ''' <summary>
    ''' Writes the text of every &lt;loc&gt; element in a file, one per line, with the same scanning
    ''' rules as ExtractURLsFromMdpiSiteMapXMLFile but without filtering.
    ''' </summary>
    Private Sub ExtractURLsFromSiteMapXMLFile(ByRef sXMLFile As String, ByRef swOut As StreamWriter)
        'KEY LOGIC: Extract each entry from the sitemap, e.g. <loc>http://www.mdpi.com/2076-2607/5/2/21/htm</loc>

        Dim iPointer As Integer
        Dim iEndPointer As Integer
        Dim sLine As String
        Dim sField As String
        Dim iLength As Integer

        Dim oFile As New StreamReader(sXMLFile)

        sLine = oFile.ReadLine
        Do Until sLine Is Nothing
            iPointer = sLine.IndexOf("<loc>")
            iLength = sLine.Length

            Do Until iPointer < 0 OrElse iLength - iPointer < 22
                iEndPointer = sLine.IndexOf("</loc>", iPointer + 13)
                If iEndPointer < 0 Then
                    Exit Do
                End If

                ' The value starts 5 characters after "<loc>", the tag's length, and ends before
                ' "</loc>"; surrounding spaces are kept.
                sField = sLine.Substring(iPointer + 5, iEndPointer - iPointer - 5)

                swOut.WriteLine(sField)
                If iEndPointer > sLine.Length - 18 Then Exit Do

                iPointer = sLine.IndexOf("<loc>", iEndPointer + 5)
            Loop
            sLine = oFile.ReadLine
        Loop

        oFile.Close()

    End Sub

    ''' <summary>
    ''' Reads a round-1 review summary file, sorted in place by MdpiReadReviewDecisionsFile, into
    ''' 1-based arrays and writes six analyses to one report: anonymity by year, decision by year,
    ''' three 2×2 tables, rates by journal, and review lengths by year and by journal. A file of
    ''' fewer than two lines, a header and one row, produces no report.
    ''' </summary>
    Public Sub MdpiAnalyseReviewDecisions(ByRef sRound1ReviewsFile As String, ByRef sSaveReviewAnalysisFile As String, ByRef frmSearch As Search)
        Dim iRecords As Integer = i_CountLinesInFile(sRound1ReviewsFile, False)

        If iRecords < 2 Then Exit Sub

        ' The arrays are sized by the line count, which includes the header, so every data row has
        ' a slot.
        Dim sDoi(iRecords) As String
        Dim sJournal(iRecords) As String
        Dim iPubYear(iRecords) As Integer
        Dim iReviewChars(iRecords) As Integer
        Dim iReviewDays(iRecords) As Integer
        Dim iMajor(iRecords) As Integer
        Dim iAnon(iRecords) As Integer
        Dim iLinksToPdf(iRecords) As Integer


        Dim iReviewCount As Integer


        MdpiReadReviewDecisionsFile(sRound1ReviewsFile, sDoi, sJournal, iPubYear, iMajor, iReviewChars, iReviewDays, iAnon, iLinksToPdf, iReviewCount)
        System.Windows.Forms.Application.DoEvents()

        Dim swOut As New StreamWriter(sSaveReviewAnalysisFile)

        swOut.WriteLine(sRound1ReviewsFile & vbCrLf)
        MdpiAnalyseReviewerAnonymityByYear(sDoi, sJournal, iPubYear, iMajor, iReviewChars, iReviewDays, iAnon, iLinksToPdf, iReviewCount, swOut)

        MdpiAnalyseReviewDecisionByYear(sDoi, sJournal, iPubYear, iMajor, iReviewChars, iReviewDays, iAnon, iLinksToPdf, iReviewCount, swOut)


        MdpiAnalyseReviewerAnonymityAttachmentsDecisions(sDoi, sJournal, iPubYear, iMajor, iReviewChars, iReviewDays, iAnon, iLinksToPdf, iReviewCount, swOut)

        MdpiAnalyseReviewTypesByJournal(sDoi, sJournal, iPubYear, iMajor, iReviewChars, iReviewDays, iAnon, iLinksToPdf, iReviewCount, swOut)

        MdpiAnalyseReviewLengthByYear(sDoi, sJournal, iPubYear, iMajor, iReviewChars, iReviewDays, iAnon, iLinksToPdf, iReviewCount, swOut)

        MdpiAnalyseReviewLengthByJournal(sDoi, sJournal, iPubYear, iMajor, iReviewChars, iReviewDays, iAnon, iLinksToPdf, iReviewCount, swOut)

        swOut.Close()

    End Sub

    ''' <summary>
    ''' Counts reviews by year offset from iFirstYear and by anonymity flag, prints one row per year
    ''' with reviews, then a chi-square for the table. Rows exist for offsets 0 to 20 and columns
    ''' for flags 0 and 1, so years must fall in that range and iAnon must be 0 or 1. Years without
    ''' reviews are left out of the printed table.
    ''' </summary>
    Private Sub MdpiAnalyseReviewerAnonymityByYear(ByRef sDoi() As String, sJournal() As String, ByRef iPubYear() As Integer,
                                ByRef iMajor() As Integer, ByRef iReviewChars() As Integer, iReviewDays() As Integer,
                                ByRef iAnon() As Integer, ByRef iLinksToPdf() As Integer, ByRef iReviewCount As Integer,
                                ByRef swOut As StreamWriter)
        Dim i As Integer

        Const iFirstYear As Integer = 2015
        Dim iLastYear As Integer
        Dim iYear As Integer

        Dim aiTable(20, 1) As Integer
        Dim iTotal As Integer
        Dim dChiSquare As Double

        For i = 1 To iReviewCount
            aiTable(iPubYear(i) - iFirstYear, iAnon(i)) += 1
            If iPubYear(i) > iLastYear Then iLastYear = iPubYear(i)
        Next i

        swOut.WriteLine()
        swOut.WriteLine("Year" & vbTab & "Anon" & vbTab & "Signed" & vbTab & "%Anon" & vbTab & "Total")

        For iYear = iFirstYear To iLastYear
            iTotal = aiTable(iYear - iFirstYear, 1) + aiTable(iYear - iFirstYear, 0)
            If iTotal > 0 Then swOut.WriteLine(iYear & vbTab & aiTable(iYear - iFirstYear, 1) & vbTab & aiTable(iYear - iFirstYear, 0) _
                                               & vbTab & Format(aiTable(iYear - iFirstYear, 1) / iTotal, "0.00%") & vbTab & iTotal)
        Next iYear

        ' The rows passed start at 1, leaving out the iFirstYear row as the printed label states;
        ' iLastYear - iFirstYear is both the last row for f_ChiSqNxM and the first argument of
        ' f_ChiSquarePApprox, e.g. 4 when the latest year is four after the first.
        dChiSquare = f_ChiSqNxM(aiTable, 1, iLastYear - iFirstYear, 0, 1)
        swOut.WriteLine()
        swOut.WriteLine("Yates corrected Chisquare excluding 2015: " & Format(dChiSquare, "0.0") & ", p=" & Format(f_ChiSquarePApprox(iLastYear - iFirstYear, dChiSquare), "0.0000"))
        swOut.WriteLine()

    End Sub

    ''' <summary>
    ''' Same layout as the anonymity table but split by iMajor, which must therefore be 0 or 1.
    ''' </summary>
    Private Sub MdpiAnalyseReviewDecisionByYear(ByRef sDoi() As String, sJournal() As String, ByRef iPubYear() As Integer,
                                ByRef iMajor() As Integer, ByRef iReviewChars() As Integer, iReviewDays() As Integer,
                                ByRef iAnon() As Integer, ByRef iLinksToPdf() As Integer, ByRef iReviewCount As Integer,
                                ByRef swOut As StreamWriter)
        Dim i As Integer

        Const iFirstYear As Integer = 2015
        Dim iLastYear As Integer
        Dim iYear As Integer

        Dim aiTable(20, 1) As Integer
        Dim iTotal As Integer
        Dim dChiSquare As Double

        For i = 1 To iReviewCount
            aiTable(iPubYear(i) - iFirstYear, iMajor(i)) += 1
            If iPubYear(i) > iLastYear Then iLastYear = iPubYear(i)
        Next i

        swOut.WriteLine()
        swOut.WriteLine("Year" & vbTab & "Major" & vbTab & "Minor" & vbTab & "%Major" & vbTab & "Total")

        For iYear = iFirstYear To iLastYear
            iTotal = aiTable(iYear - iFirstYear, 1) + aiTable(iYear - iFirstYear, 0)
            If iTotal > 0 Then swOut.WriteLine(iYear & vbTab & aiTable(iYear - iFirstYear, 1) & vbTab & aiTable(iYear - iFirstYear, 0) _
                                               & vbTab & Format(aiTable(iYear - iFirstYear, 1) / iTotal, "0.00%") & vbTab & iTotal)
        Next iYear

        swOut.WriteLine()
        dChiSquare = f_ChiSqNxM(aiTable, 1, iLastYear - iFirstYear, 0, 1)
        swOut.WriteLine("Yates corrected Chisquare excluding 2015: " & Format(dChiSquare, "0.0") & ", p=" & Format(f_ChiSquarePApprox(iLastYear - iFirstYear, dChiSquare), "0.0000"))
        swOut.WriteLine()

    End Sub

    ''' <summary>
    ''' Prints three 2×2 tables, each followed by a chi-square: anonymity against attachments,
    ''' anonymity against major decisions, and decision against attachments. Row 0 is signed or
    ''' minor and row 1 anonymous or major, following the 0 and 1 flag values, and the percentage is
    ''' column 1 over the row total.
    ''' </summary>
    Private Sub MdpiAnalyseReviewerAnonymityAttachmentsDecisions(ByRef sDoi() As String, sJournal() As String, ByRef iPubYear() As Integer,
                               ByRef iMajor() As Integer, ByRef iReviewChars() As Integer, iReviewDays() As Integer,
                               ByRef iAnon() As Integer, ByRef iLinksToPdf() As Integer, ByRef iReviewCount As Integer,
                               ByRef swOut As StreamWriter)
        Dim i As Integer
        Dim iTotal As Integer
        Dim dChiSquare As Double
        Dim aiTable(1, 1) As Integer

        For i = 1 To iReviewCount
            aiTable(iAnon(i), iLinksToPdf(i)) += 1
        Next i

        swOut.WriteLine(vbTab & "NoAttach" & vbTab & "Attach" & vbTab & "%Attach" & vbTab & "Total")
        iTotal = aiTable(0, 0) + aiTable(0, 1)
        swOut.WriteLine("Signed" & vbTab & aiTable(0, 0) & vbTab & aiTable(0, 1) & vbTab & Format(aiTable(0, 1) / iTotal, "0.000%") & vbTab & iTotal)
        iTotal = aiTable(1, 0) + aiTable(1, 1)
        swOut.WriteLine("Anonymous" & vbTab & aiTable(1, 0) & vbTab & aiTable(1, 1) & vbTab & Format(aiTable(1, 1) / iTotal, "0.000%") & vbTab & iTotal)

        swOut.WriteLine()
        dChiSquare = f_ChiSq2x2(aiTable(0, 0), aiTable(0, 1), aiTable(1, 0), aiTable(1, 1))
        ' The 2×2 statistic goes to f_ChiSquarePApprox with 1 as its first argument.
        swOut.WriteLine("2x2 chisquare " & Format(dChiSquare, "0.0") & ", p=" & Format(f_ChiSquarePApprox(1, dChiSquare), "0.0000"))
        swOut.WriteLine()

        Dim aiResubmissionsTable(1, 1) As Integer


        For i = 1 To iReviewCount
            aiResubmissionsTable(iAnon(i), iMajor(i)) += 1
        Next i

        swOut.WriteLine(vbTab & "Minor" & vbTab & "Major" & vbTab & "%Major" & vbTab & "Total")
        iTotal = aiResubmissionsTable(0, 0) + aiResubmissionsTable(0, 1)
        swOut.WriteLine("Signed" & vbTab & aiResubmissionsTable(0, 0) & vbTab & aiResubmissionsTable(0, 1) & vbTab & Format(aiResubmissionsTable(0, 1) / iTotal, "0.000%") & vbTab & iTotal)

        iTotal = aiResubmissionsTable(1, 0) + aiResubmissionsTable(1, 1)
        swOut.WriteLine("Anonymous" & vbTab & aiResubmissionsTable(1, 0) & vbTab & aiResubmissionsTable(1, 1) & vbTab & Format(aiResubmissionsTable(1, 1) / iTotal, "0.000%") & vbTab & iTotal)

        swOut.WriteLine()
        dChiSquare = f_ChiSq2x2(aiResubmissionsTable(0, 0), aiResubmissionsTable(0, 1), aiResubmissionsTable(1, 0), aiResubmissionsTable(1, 1))
        swOut.WriteLine("2x2 chisquare " & Format(dChiSquare, "0.0") & ", p=" & Format(f_ChiSquarePApprox(1, dChiSquare), "0.0000"))
        swOut.WriteLine()


        Dim aiResubmissionAttachTable(1, 1) As Integer


        For i = 1 To iReviewCount
            aiResubmissionAttachTable(iMajor(i), iLinksToPdf(i)) += 1
        Next i

        swOut.WriteLine(vbTab & "NoAttach" & vbTab & "Attach" & vbTab & "%Attach" & vbTab & "Total")
        iTotal = aiResubmissionAttachTable(0, 0) + aiResubmissionAttachTable(0, 1)
        swOut.WriteLine("Minor" & vbTab & aiResubmissionAttachTable(0, 0) & vbTab & aiResubmissionAttachTable(0, 1) & vbTab & Format(aiResubmissionAttachTable(0, 1) / iTotal, "0.000%") & vbTab & iTotal)

        iTotal = aiResubmissionAttachTable(1, 0) + aiResubmissionAttachTable(1, 1)
        swOut.WriteLine("Major" & vbTab & aiResubmissionAttachTable(1, 0) & vbTab & aiResubmissionAttachTable(1, 1) & vbTab & Format(aiResubmissionAttachTable(1, 1) / iTotal, "0.000%") & vbTab & iTotal)

        swOut.WriteLine()
        dChiSquare = f_ChiSq2x2(aiResubmissionAttachTable(0, 0), aiResubmissionAttachTable(0, 1), aiResubmissionAttachTable(1, 0), aiResubmissionAttachTable(1, 1))
        swOut.WriteLine("2x2 chisquare " & Format(dChiSquare, "0.0") & ", p=" & Format(f_ChiSquarePApprox(1, dChiSquare), "0.0000"))
        swOut.WriteLine()

    End Sub

    ''' <summary>
    ''' Prints per-journal totals of signed reviews, attachments and major decisions with their
    ''' proportions, closing a journal's row when the next row's journal differs. Rows must arrive
    ''' grouped by journal, which the sort in MdpiReadReviewDecisionsFile provides; a journal
    ''' appearing in two separate runs gets two rows.
    ''' </summary>
    Private Sub MdpiAnalyseReviewTypesByJournal(ByRef sDoi() As String, sJournal() As String, ByRef iPubYear() As Integer,
                               ByRef iMajor() As Integer, ByRef iReviewChars() As Integer, iReviewDays() As Integer,
                               ByRef iAnon() As Integer, ByRef iLinksToPdf() As Integer, ByRef iReviewCount As Integer,
                               ByRef swOut As StreamWriter)
        Dim i As Integer
        Dim iSigned As Integer
        Dim iAttachment As Integer
        Dim iMajorDecisions As Integer
        Dim iReviews As Integer

        swOut.WriteLine()
        swOut.WriteLine("Journal" & vbTab & "Signed" & vbTab & "Attachments" & vbTab & "Major" & vbTab & "Total" & vbTab & "SignedP" & vbTab & "AttachmentsP" & vbTab & "MajorP")

        For i = 1 To iReviewCount
            If i > 1 AndAlso Not sJournal(i) = sJournal(i - 1) Then
                swOut.WriteLine(sJournal(i - 1) & vbTab & iSigned & vbTab & iAttachment & vbTab & iMajorDecisions & vbTab & iReviews & vbTab & Format(iSigned / iReviews, "0.000") & vbTab & Format(iAttachment / iReviews, "0.000") & vbTab & Format(iMajorDecisions / iReviews, "0.000"))
                iSigned = 0
                iAttachment = 0
                iMajorDecisions = 0
                iReviews = 0
            End If
            iReviews += 1
            ' Signed reviews are counted as 1 minus the anonymity flag, so a flag of 0 adds one.
            iSigned += 1 - iAnon(i)
            iAttachment += iLinksToPdf(i)
            iMajorDecisions += iMajor(i)
        Next

        ' The last journal has no following change to close it, so its row is written after the
        ' loop.
        swOut.WriteLine(sJournal(iReviewCount) & vbTab & iSigned & vbTab & iAttachment & vbTab & iMajorDecisions & vbTab & iReviews & vbTab & Format(iSigned / iReviews, "0.000") & vbTab & Format(iAttachment / iReviews, "0.000") & vbTab & Format(iMajorDecisions / iReviews, "0.000"))

    End Sub

    ''' <summary>
    ''' Regroups the review rows by year and passes them to MdpiAnalyseReviewLengthByKey with the
    ''' year as key. Only years from iFirstYear to the latest year found are copied, so reviews from
    ''' earlier years are left out.
    ''' </summary>
    Public Sub MdpiAnalyseReviewLengthByYear(ByRef sDoi() As String, sJournal() As String, ByRef iPubYear() As Integer,
                                ByRef iMajor() As Integer, ByRef iReviewChars() As Integer, iReviewDays() As Integer,
                                ByRef iAnon() As Integer, ByRef iLinksToPdf() As Integer, ByRef iReviewCount As Integer,
                                ByRef swOut As StreamWriter)

        Const iFirstYear As Integer = 2015
        Dim iLastYear As Integer
        Dim iYear As Integer
        Dim i As Integer
        Dim iRow As Integer
        Dim sYear(iReviewCount) As String
        Dim iYearMajor(iReviewCount) As Integer
        Dim iYearReviewChars(iReviewCount) As Integer
        Dim iYearAnon(iReviewCount) As Integer
        Dim iYearLinksToPdf(iReviewCount) As Integer

        For i = 1 To iReviewCount
            If iPubYear(i) > iLastYear Then iLastYear = iPubYear(i)
        Next i

        ' The rows are sorted by journal, not year, so they are copied year by year and the copies
        ' give the table a row for each year.
        For iYear = iFirstYear To iLastYear
            For i = 1 To iReviewCount
                If iPubYear(i) = iYear Then
                    iRow += 1
                    sYear(iRow) = CStr(iYear)
                    iYearMajor(iRow) = iMajor(i)
                    iYearReviewChars(iRow) = iReviewChars(i)
                    iYearAnon(iRow) = iAnon(i)
                    iYearLinksToPdf(iRow) = iLinksToPdf(i)
                End If
            Next i
        Next iYear
        ' iRow, the number of rows copied, is the count the length table iterates over.
        MdpiAnalyseReviewLengthByKey("Year", sYear, iYearMajor, iYearReviewChars, iYearAnon, iYearLinksToPdf, iRow, swOut)

    End Sub

    ''' <summary>
    ''' The journal array is used as the key directly, which relies on the rows of each journal
    ''' being adjacent.
    ''' </summary>
    Private Sub MdpiAnalyseReviewLengthByJournal(ByRef sDoi() As String, sJournal() As String, ByRef iPubYear() As Integer,
                                ByRef iMajor() As Integer, ByRef iReviewChars() As Integer, iReviewDays() As Integer,
                                ByRef iAnon() As Integer, ByRef iLinksToPdf() As Integer, ByRef iReviewCount As Integer,
                                ByRef swOut As StreamWriter)

        MdpiAnalyseReviewLengthByKey("Journal", sJournal, iMajor, iReviewChars, iAnon, iLinksToPdf, iReviewCount, swOut)

    End Sub

    ''' <summary>
    ''' Writes a table of review lengths, ignoring reviews with attachments, with a row for each run of rows
    ''' (1 to iReviewCount) that share a key; sKeyName names the key in the header.
    ''' </summary>
    Private Sub MdpiAnalyseReviewLengthByKey(ByVal sKeyName As String, sKey() As String,
                                ByRef iMajor() As Integer, ByRef iReviewChars() As Integer,
                                ByRef iAnon() As Integer, ByRef iLinksToPdf() As Integer, ByRef iReviewCount As Integer,
                                ByRef swOut As StreamWriter)

        swOut.WriteLine()
        swOut.Write(sKeyName & "IgnoringReviewsWithAttachments" & vbTab & "AllMedianLength" & vbTab & "AnonMedianLength" & vbTab & "SignedMedianLength" & vbTab & "MajorMedianLength" & vbTab & "MinorMedianLength" _
                    & vbTab & "AllReviews" & vbTab & "AnonReviews" & vbTab & "SignedReviews" & vbTab & "MajorReviews" & vbTab & "MinorReviews")
        swOut.Write(vbTab & "AllGeomean" & vbTab & "AllLower95Bar" & vbTab & "AllUpper95Bar")
        swOut.Write(vbTab & "MajorGeomean" & vbTab & "MajorLower95Bar" & vbTab & "MajorUpper95Bar")
        swOut.Write(vbTab & "MinorGeomean" & vbTab & "MinorLower95Bar" & vbTab & "MinorUpper95Bar")
        swOut.Write(vbTab & "AnonGeomean" & vbTab & "AnonLower95Bar" & vbTab & "AnonUpper95Bar")
        swOut.WriteLine(vbTab & "SignedGeomean" & vbTab & "SignedLower95Bar" & vbTab & "SignedUpper95Bar")


        Dim i As Integer
        Dim iAll As Integer
        Dim iMajorCount As Integer
        Dim iMinorCount As Integer
        Dim iSigned As Integer
        Dim iAnonymous As Integer

        Dim iAllSampleLengths(iReviewCount) As Integer
        Dim iAnonymousSampleLengths(iReviewCount) As Integer
        Dim iSignedSampleLengths(iReviewCount) As Integer
        Dim iMajorDecisionSampleLengths(iReviewCount) As Integer
        Dim iMinorDecisionSampleLengths(iReviewCount) As Integer

        Dim dGeoMean As Double
        Dim dLowerCutoff As Double
        Dim dUpperCutoff As Double
        Dim dCharacterMedian As Double

        ' Rows are read in order and a group's line is written when the key changes; the final
        ' group is written after the loop.
        For i = 1 To iReviewCount
            If i > 1 AndAlso Not sKey(i) = sKey(i - 1) Then
                If iAll > 0 Then
                    swOut.Write(sKey(i - 1) & vbTab & Format(f_Median(iAllSampleLengths, iAll), "0.0") & vbTab & Format(f_Median(iAnonymousSampleLengths, iAnonymous), "0.0") & vbTab &
                                Format(f_Median(iSignedSampleLengths, iSigned), "0.0") & vbTab & Format(f_Median(iMajorDecisionSampleLengths, iMajorCount), "0.0") & vbTab & Format(f_Median(iMinorDecisionSampleLengths, iMinorCount), "0.0") & vbTab &
                       iAll & vbTab & iAnonymous & vbTab & iSigned & vbTab & iMajorCount & vbTab & iMinorCount)
                    ' The same output variables are reused for all five groups, and each set is
                    ' written before the next call overwrites it.
                    Call ConfidenceIntervalGeometricErrorBars(iAllSampleLengths, iAll, dGeoMean, dCharacterMedian, dLowerCutoff, dUpperCutoff)
                    swOut.Write(vbTab & Format(dGeoMean, "0.0") & vbTab & Format(dLowerCutoff, "0.0") & vbTab & Format(dUpperCutoff, "0.0"))
                    Call ConfidenceIntervalGeometricErrorBars(iMajorDecisionSampleLengths, iMajorCount, dGeoMean, dCharacterMedian, dLowerCutoff, dUpperCutoff)
                    swOut.Write(vbTab & Format(dGeoMean, "0.0") & vbTab & Format(dLowerCutoff, "0.0") & vbTab & Format(dUpperCutoff, "0.0"))
                    Call ConfidenceIntervalGeometricErrorBars(iMinorDecisionSampleLengths, iMinorCount, dGeoMean, dCharacterMedian, dLowerCutoff, dUpperCutoff)
                    swOut.Write(vbTab & Format(dGeoMean, "0.0") & vbTab & Format(dLowerCutoff, "0.0") & vbTab & Format(dUpperCutoff, "0.0"))
                    Call ConfidenceIntervalGeometricErrorBars(iAnonymousSampleLengths, iAnonymous, dGeoMean, dCharacterMedian, dLowerCutoff, dUpperCutoff)
                    swOut.Write(vbTab & Format(dGeoMean, "0.0") & vbTab & Format(dLowerCutoff, "0.0") & vbTab & Format(dUpperCutoff, "0.0"))
                    Call ConfidenceIntervalGeometricErrorBars(iSignedSampleLengths, iSigned, dGeoMean, dCharacterMedian, dLowerCutoff, dUpperCutoff)
                    swOut.WriteLine(vbTab & Format(dGeoMean, "0.0") & vbTab & Format(dLowerCutoff, "0.0") & vbTab & Format(dUpperCutoff, "0.0"))

                End If

                ' Counts are reset per key, but the sample arrays are not cleared. Only
                ' entries 1 up to each count belong to the current key.
                iAll = 0
                iMajorCount = 0
                iMinorCount = 0
                iAnonymous = 0
                iSigned = 0

            End If

            ' Only reviews with no attachment enter the length samples, as the header states. A
            ' key whose reviews all have attachments gets no output line.
            If iLinksToPdf(i) = 0 Then
                iAll += 1
                iAllSampleLengths(iAll) = iReviewChars(i)


                If iAnon(i) = 1 Then
                    iAnonymous += 1
                    iAnonymousSampleLengths(iAnonymous) = iReviewChars(i)
                End If

                If iAnon(i) = 0 Then
                    iSigned += 1
                    iSignedSampleLengths(iSigned) = iReviewChars(i)
                End If

                If iMajor(i) = 1 Then
                    iMajorCount += 1
                    iMajorDecisionSampleLengths(iMajorCount) = iReviewChars(i)
                End If
                If iMajor(i) = 0 Then
                    iMinorCount += 1
                    iMinorDecisionSampleLengths(iMinorCount) = iReviewChars(i)
                End If
            End If

        Next


        ' No later key change triggers the final group's line, so it is written here under
        ' sKey(iReviewCount), the key of the last row.
        If iAll > 0 Then
            swOut.Write(sKey(iReviewCount) & vbTab & Format(f_Median(iAllSampleLengths, iAll), "0.0") & vbTab & Format(f_Median(iAnonymousSampleLengths, iAnonymous), "0.0") & vbTab &
                                Format(f_Median(iSignedSampleLengths, iSigned), "0.0") & vbTab & Format(f_Median(iMajorDecisionSampleLengths, iMajorCount), "0.0") & vbTab & Format(f_Median(iMinorDecisionSampleLengths, iMinorCount), "0.0") & vbTab &
                       iAll & vbTab & iAnonymous & vbTab & iSigned & vbTab & iMajorCount & vbTab & iMinorCount)
            Call ConfidenceIntervalGeometricErrorBars(iAllSampleLengths, iAll, dGeoMean, dCharacterMedian, dLowerCutoff, dUpperCutoff)
            swOut.Write(vbTab & Format(dGeoMean, "0.0") & vbTab & Format(dLowerCutoff, "0.0") & vbTab & Format(dUpperCutoff, "0.0"))
            Call ConfidenceIntervalGeometricErrorBars(iMajorDecisionSampleLengths, iMajorCount, dGeoMean, dCharacterMedian, dLowerCutoff, dUpperCutoff)
            swOut.Write(vbTab & Format(dGeoMean, "0.0") & vbTab & Format(dLowerCutoff, "0.0") & vbTab & Format(dUpperCutoff, "0.0"))
            Call ConfidenceIntervalGeometricErrorBars(iMinorDecisionSampleLengths, iMinorCount, dGeoMean, dCharacterMedian, dLowerCutoff, dUpperCutoff)
            swOut.Write(vbTab & Format(dGeoMean, "0.0") & vbTab & Format(dLowerCutoff, "0.0") & vbTab & Format(dUpperCutoff, "0.0"))
            Call ConfidenceIntervalGeometricErrorBars(iAnonymousSampleLengths, iAnonymous, dGeoMean, dCharacterMedian, dLowerCutoff, dUpperCutoff)
            swOut.Write(vbTab & Format(dGeoMean, "0.0") & vbTab & Format(dLowerCutoff, "0.0") & vbTab & Format(dUpperCutoff, "0.0"))
            Call ConfidenceIntervalGeometricErrorBars(iSignedSampleLengths, iSigned, dGeoMean, dCharacterMedian, dLowerCutoff, dUpperCutoff)
            swOut.WriteLine(vbTab & Format(dGeoMean, "0.0") & vbTab & Format(dLowerCutoff, "0.0") & vbTab & Format(dUpperCutoff, "0.0"))

        End If

    End Sub

    ''' <summary>
    ''' Sorts the review file in place and reads its rows into 1-based arrays. The file is moved to
    ''' a name with "_unsorted.txt" added and sorted back to the original name by
    ''' Sort.SortFileOnColumnsTextInteger on columns 2 and 3; if either step throws, the error is
    ''' ignored and whatever file is at the original name is read as it stands.
    ''' </summary>
    Public Sub MdpiReadReviewDecisionsFile(ByRef sReviewArticleFilename As String, ByRef sDoi() As String, ByVal sJournal() As String, ByRef iPubYear() As Integer,
                               ByRef iMajor() As Integer, ByRef iReviewChars() As Integer, iReviewDays() As Integer,
                               ByRef iAnon() As Integer, ByRef iLinksToPdf() As Integer, ByRef iReviewCount As Integer)

        Try
            File.Move(sReviewArticleFilename, sReviewArticleFilename & "_unsorted.txt")
            Sort.SortFileOnColumnsTextInteger(sReviewArticleFilename & "_unsorted.txt", 2, 3, True, True, sReviewArticleFilename)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception

        End Try

        Dim oFile As New StreamReader(sReviewArticleFilename)
        Dim sLine As String
        Dim sHolds() As String

        iReviewCount = 0


        sLine = oFile.ReadLine
        If Not sLine Is Nothing Then sLine = oFile.ReadLine

        Do Until sLine Is Nothing
            sHolds = sLine.Split(vbTab)
            ' Rows need at least four fields to be counted; the columns read are doi, journal,
            ' year, decision, review days, anonymity flag, review characters and attachment flag,
            ' in the order of the header that MdpiSummariseReviewDecisions writes.
            If Not UBound(sHolds) < 3 Then
                iReviewCount += 1

                sDoi(iReviewCount) = sHolds(0)
                ' sJournal is declared ByVal, but as an array it still refers to the caller's
                ' array, so these writes reach the caller.
                sJournal(iReviewCount) = sHolds(1)
                iPubYear(iReviewCount) = Val(sHolds(2))
                ' Only the exact text "Major" gives 1; anything else counts as a minor decision.
                If sHolds(3) = "Major" Then iMajor(iReviewCount) = 1 Else iMajor(iReviewCount) = 0
                iReviewChars(iReviewCount) = sHolds(6)
                iReviewDays(iReviewCount) = sHolds(4)
                iAnon(iReviewCount) = Val(sHolds(5))
                iLinksToPdf(iReviewCount) = Val(sHolds(7))
            End If
            sLine = oFile.ReadLine
        Loop

        oFile.Close()

    End Sub
    ''' <summary>
    ''' Turns each row of a review stats file into one line per listed reviewer under an
    ''' eight-column header; the input's first line is skipped as a header.
    ''' </summary>
    Public Sub MdpiSummariseReviewDecisions(ByRef sReviewArticleFilename As String, ByRef sSaveRound1ReviewsFile As String, ByRef frmSearch As Search)

        Dim swOut As New StreamWriter(sSaveRound1ReviewsFile)

        Dim oFile As New StreamReader(sReviewArticleFilename)
        Dim sLine As String

        swOut.WriteLine("Doi" & vbTab & "Journal" & vbTab & "PubYear" & vbTab & "Decision" & vbTab & "ReviewDays" & vbTab & "Anon" & vbTab & "ReviewChars" & vbTab & "LinksToPdf")

        sLine = oFile.ReadLine
        If Not sLine Is Nothing Then sLine = oFile.ReadLine

        Do Until sLine Is Nothing

            MdpiSummariseReviewDecision(sLine, swOut)

            sLine = oFile.ReadLine

        Loop

        swOut.Close()
        oFile.Close()

    End Sub

    ''' <summary>
    ''' Reads one stats row by fixed field positions and writes a line for each reviewer whose
    ''' round-1 field is not "0". For reviewer v it uses field 2 + 4v (the round-1 value), 3 + 4v
    ''' (the field after it) and 26 + 4v (the same reviewer's field in round 2, since a round spans
    ''' six reviewers of four fields each); e.g. reviewer 2 uses fields 10, 11 and 34. A round-2
    ''' value of "0" gives "Minor", anything else "Major".
    ''' </summary>
    Private Sub MdpiSummariseReviewDecision(ByRef sLine As String, ByRef swOut As StreamWriter)
        If sLine = "" Then Exit Sub

        Dim iPubDateField As Integer = 4
        Dim iReviewersField As Integer = 5
        Dim iReviewChar As Integer = 128
        Dim iDoiField As Integer = iReviewChar + 1
        Dim iJournalCodeField As Integer = iDoiField + 9
        Dim iFieldsPerReviewer As Integer = 4
        ' An offset of 6 - 4 puts reviewer 1 on field 6, the first reviewer column after the six
        ' fixed columns.
        Dim iReviewerNameOfs As Integer = 6 - iFieldsPerReviewer
        Dim iMajorMinorDecisionOfs As Integer = 6
        Dim iMaxRounds As Integer = iMajorMinorDecisionOfs
        Dim iSubmittedDateOfs As Integer = iReviewChar + 2
        Dim iReceivedDateOfs As Integer = iReviewChar + 3
        Dim iAcceptedDateOfs As Integer = iReviewChar + 4
        Dim iPublishedDateOfs As Integer = iReviewChar + 5

        Dim iReviewerAnonFieldOfs As Integer = 1

        Dim sHolds() As String

        Dim iLifeCycleDays As Integer

        Dim iReviewer As Integer
        Dim iReviewerDecision As Integer
        Dim iAnonymous As Integer
        Dim sDecision As String

        Dim sReviewers() As String

        Dim dteSubmitted As DateTime
        Dim dteAccepted As DateTime

        sHolds = sLine.Split(vbTab)

        ' Rows too short to reach field iPublishedDateOfs (133) are skipped, which also ensures
        ' every reviewer field used below exists.
        If UBound(sHolds) < iPublishedDateOfs Then Exit Sub


        sReviewers = sHolds(iReviewersField).Split("|"c)

        ' At most six reviewers are read, and never more than the number of "|"-separated names in
        ' field 5, so each reviewer has a name to test for "Anonymous".
        If iMaxRounds > UBound(sReviewers) + 1 Then iMaxRounds = UBound(sReviewers) + 1

        ' DateTime.Parse follows the current culture; the result is whole days from the submitted
        ' date to the accepted date and is repeated on every reviewer line of the row.
        dteSubmitted = DateTime.Parse(sHolds(iSubmittedDateOfs))
        dteAccepted = DateTime.Parse(sHolds(iAcceptedDateOfs))

        iLifeCycleDays = dteAccepted.Subtract(dteSubmitted).Days

        For iReviewer = 1 To iMaxRounds
            If Not sHolds(iReviewerNameOfs + iReviewer * iFieldsPerReviewer) = "0" Then

                If sHolds(iReviewerNameOfs + iReviewer * iFieldsPerReviewer + iReviewerAnonFieldOfs) = "0" Then
                    iReviewerDecision = 0
                Else
                    iReviewerDecision = 1
                End If

                If sReviewers(iReviewer - 1) = "Anonymous" Then
                    iAnonymous = 1
                Else
                    iAnonymous = 0
                End If


                If sHolds(iReviewerNameOfs + iReviewer * iFieldsPerReviewer + iMajorMinorDecisionOfs * iFieldsPerReviewer) = "0" Then
                    sDecision = "Minor"
                Else
                    sDecision = "Major"
                End If

                swOut.WriteLine(sHolds(iReviewChar) & vbTab & sHolds(iJournalCodeField) & vbTab & sHolds(iPubDateField) & vbTab & sDecision & vbTab & iLifeCycleDays _
                                & vbTab & iAnonymous & vbTab & sHolds(iReviewerNameOfs + iReviewer * iFieldsPerReviewer) & vbTab & iReviewerDecision)
            End If
        Next iReviewer
    End Sub

    ''' <summary>
    ''' Reads a list of addresses and crawls each line containing the journal home prefix into its
    ''' own folder under sSaveFolderRoot, named after the address's last path segment. An existing
    ''' folder brings a warning and is then reused; a folder that cannot be checked or created is
    ''' skipped.
    ''' </summary>
    Public Sub MdpiCrawlJournalWebsites(ByRef sJournalHomepageUrlsFile As String, ByRef sSaveFolderRoot As String, ByRef frmSearch As Search)

        Dim oFile As New StreamReader(sJournalHomepageUrlsFile)
        Dim sLine As String

        sLine = oFile.ReadLine

        Dim sSaveFolder As String

        Do Until sLine Is Nothing
            If Not sLine.IndexOf("https://www.mdpi.com/journal/") < 0 Then
                sLine = sLine.Trim
                ' The line is trimmed before the folder name is taken, so trailing spaces do not
                ' end up in the name.
                sSaveFolder = sSaveFolderRoot & "\" & sLine.Substring(sLine.LastIndexOf("/") + 1)
                frmSearch.sbrStatusBar.Text = sSaveFolder
                Try
                    If System.IO.Directory.Exists(sSaveFolder) Then
                        MsgBox("Warning! About to overwrite " & sSaveFolder)
                    Else
                        System.IO.Directory.CreateDirectory(sSaveFolder)
                    End If
                Catch ex As Exception
                    MsgBox("Error! Cant't make or create folder, skipping it instead: " & sSaveFolder)
                    sSaveFolder = ""
                End Try

                If Not sSaveFolder = "" Then
                    MdpiCrawlJournalWebsite(sLine.Trim, sSaveFolder, frmSearch)
                End If
            End If


            sLine = oFile.ReadLine
        Loop

        oFile.Close()

    End Sub
    ''' <summary>
    ''' Downloads a journal's home page as home.htm, finds its volume links and downloads each
    ''' volume with its issues and articles; each download is followed by a call to
    ''' ResponsiveSleep(1000).
    ''' </summary>
    Private Sub MdpiCrawlJournalWebsite(ByRef sJournalHomepageUrl As String, ByRef sSaveFolder As String, ByRef frmSearch As Search)
        Dim sHTML As String
        Dim sFile As String
        Dim iPointer As Integer

        sFile = sSaveFolder & "\home.htm"

        If Not FileDownload.b_DownloadBinaryDocument(sJournalHomepageUrl, sFile, True) Then Exit Sub


        sHTML = s_ReadFile(sFile)
        frmSearch.Text = sJournalHomepageUrl
        ResponsiveSleep(1000)

        ' Volume addresses are stored at the index of their volume number, so volumes are
        ' processed in numeric order and missing numbers stay empty and are skipped.
        Dim iMaxJournalVolumes As Integer = 2050
        Dim sJournalVolumesURLs(iMaxJournalVolumes) As String
        Dim iJournalVolumes As Integer

        MdpiListVolumesInJournalWebpage(sHTML, sJournalVolumesURLs, iJournalVolumes, iMaxJournalVolumes)

        For iPointer = 1 To iJournalVolumes
            If Not sJournalVolumesURLs(iPointer) Is Nothing AndAlso Not sJournalVolumesURLs(iPointer) = "" Then
                MdpiDownloadJournalVolumeIssuesAndPages(sJournalVolumesURLs(iPointer), iPointer, sSaveFolder, frmSearch)
            End If
        Next iPointer

    End Sub

    ''' <summary>
    ''' Finds the volume list section of a journal home page and stores each volume link at the
    ''' index of its number, raising iJournalVolumesCount to the highest number seen. The section
    ''' starts at a div with class "journal-browser-volumes", tried in two capitalisations, and ends
    ''' at the next "&lt;/div&gt;".
    ''' </summary>
    Public Sub MdpiListVolumesInJournalWebpage(ByRef sJournalHomePageHtml As String, ByRef sJournalVolumesURLs() As String, ByRef iJournalVolumesCount As Integer, ByRef iJournalVolumesMax As Integer)
        Dim iUrlPosition As Integer
        Dim iVolumeListPtr As Integer
        Dim iVolumeListEnd As Integer

        Dim sVolume As String
        Dim iVolume As Integer

        iVolumeListPtr = sJournalHomePageHtml.IndexOf("<div class=""journal-browser-volumes")
        If iVolumeListPtr < 0 Then
            iVolumeListPtr = sJournalHomePageHtml.IndexOf("<div Class=""journal-browser-volumes")
            If iVolumeListPtr < 0 Then Exit Sub
        End If

        iVolumeListEnd = sJournalHomePageHtml.IndexOf("</div>", iVolumeListPtr)
        If iVolumeListEnd < 0 Then Exit Sub

        ' Each pass moves the pointer to the link just found and the next search begins 4
        ' characters later; the loop stops once no link lies before the section's end.
        Do Until iVolumeListPtr <= 0 OrElse iVolumeListPtr >= iVolumeListEnd
            iUrlPosition = sJournalHomePageHtml.IndexOf("<a href = ", iVolumeListPtr + 4)
            If iUrlPosition < 0 OrElse iUrlPosition > iVolumeListEnd Then
                iUrlPosition = sJournalHomePageHtml.IndexOf("<a href=", iVolumeListPtr + 4)
                If iUrlPosition < 0 OrElse iUrlPosition > iVolumeListEnd Then Exit Sub
            End If

            iVolumeListPtr = iUrlPosition
            ' The path is the text between the first quote-slash and the next quote after the link
            ' start, and the volume number is its last segment; e.g. a path ending in "/9" fills
            ' slot 9, while a segment Val reads as 0 fills slot 0, which the caller never reads.
            sVolume = s_TextInMiddle(sJournalHomePageHtml, """/", """", iUrlPosition)
            If Not sVolume = "" Then
                iVolume = Val(sVolume.Substring(sVolume.LastIndexOf("/") + 1))
                If iVolume > iJournalVolumesCount Then

                    iJournalVolumesCount = iVolume
                    ' When a new highest number reaches the array's size, the array is doubled
                    ' with ReDim Preserve before the store below, and the new size is returned
                    ' through iJournalVolumesMax.
                    If iJournalVolumesCount >= iJournalVolumesMax Then

                        iJournalVolumesMax = iJournalVolumesMax * 2
                        ReDim Preserve sJournalVolumesURLs(iJournalVolumesMax)
                    End If
                End If
                sJournalVolumesURLs(iVolume) = "https://www.mdpi.com/" & sVolume
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Downloads a volume page as "Volume&lt;n&gt;.htm"; if the page shows issue covers, each issue
    ''' goes through MdpiDownloadJournalIssuePages and the routine ends, otherwise the article list
    ''' on the volume page is used instead. The second case is recognised by iIssue still being 0
    ''' after the cover loop.
    ''' </summary>
    Public Sub MdpiDownloadJournalVolumeIssuesAndPages(ByRef sJournalVolumeUrl As String, iVolume As Integer, ByRef sSaveFolder As String, ByRef frmSearch As Search)

        'https://www.mdpi.com/2072-666X/9
        'C:\WebCrawls\mdpiJournals\Micromachines/Volume9.html

        Dim sHTML As String

        Dim sVolumePageFile As String
        Dim sArticleUrl As String
        Dim sCoverPointer As String
        Dim iCoverStartPtr As Integer
        Dim iNextCoverStartPtr As Integer
        Dim iIssue As Integer

        sVolumePageFile = sSaveFolder & "\Volume" & iVolume & ".htm"
        If Not FileDownload.b_DownloadBinaryDocument(sJournalVolumeUrl, sVolumePageFile, True) Then Exit Sub


        sHTML = s_ReadFile(sVolumePageFile)
        frmSearch.Text = sJournalVolumeUrl
        ResponsiveSleep(1000)

        'Check if there are separate  issues, and if so extract their urls and call this subroutine on them (and don't do any of the following code)
        ' <div Class="sections-view columns-2" data-id="56314">
        '<div class="issue-cover">
        '            <a href="/2072-666X/9/2">

        iCoverStartPtr = sHTML.IndexOf("lass=""issue-cover"">")
        Do Until iCoverStartPtr <= 0
            sCoverPointer = "<a href="
            sArticleUrl = s_TextInMiddle(sHTML, sCoverPointer, " style=", iCoverStartPtr)
            ' A link with a style attribute ends at " style="; when that gives fewer than 5
            ' characters or text containing a space, the link is read up to ">" instead.
            If sArticleUrl.Length < 5 OrElse Not sArticleUrl.IndexOf(" ") < 0 Then sArticleUrl = s_TextInMiddle(sHTML, sCoverPointer, ">", iCoverStartPtr)
            iIssue = Val(sArticleUrl.Substring(sArticleUrl.LastIndexOf("/") + 1))
            If iIssue = 0 Then
                ' Rnd with a positive argument returns a value from 0 up to but not including 1,
                ' so the rounded fallback issue number is 100 or 101.
                iIssue = Math.Round(Rnd(100000)) + 100
            End If

            If sArticleUrl.Length > 5 Then
                sArticleUrl = "https://www.mdpi.com" & sArticleUrl
                MdpiDownloadJournalIssuePages(sArticleUrl, iIssue, iVolume, sSaveFolder, frmSearch)
            End If
            ' The next cover is searched from 15 characters past the current match.
            iCoverStartPtr = sHTML.IndexOf("lass=""issue-cover"">", iCoverStartPtr + 15)
        Loop
        If iIssue > 0 Then
            Exit Sub
        End If
        '<h1>Volume 9, Issue 2</h1>
        '            <li> <a href = "/2072-666X/9/2/20/htm"

        iCoverStartPtr = sHTML.IndexOf("<h1>")
        ' Article list items are searched after the first "<h1>", first with spaces around "=" and
        ' then without.
        iNextCoverStartPtr = sHTML.IndexOf("<li> <a href = """, iCoverStartPtr + 1)
        If iNextCoverStartPtr < 0 Then iNextCoverStartPtr = sHTML.IndexOf("<li><a href=""", iCoverStartPtr + 1)
        iCoverStartPtr = iNextCoverStartPtr

        Do Until iCoverStartPtr <= 0
            sCoverPointer = "<a href = """
            sArticleUrl = s_TextInMiddle(sHTML, sCoverPointer, """", iCoverStartPtr)
            If sArticleUrl.Length < 5 OrElse Not sArticleUrl.IndexOf(" ") < 0 Then sArticleUrl = s_TextInMiddle(sHTML, "<a href=""", """", iCoverStartPtr)
            If sArticleUrl.Length < 5 OrElse Not sArticleUrl.IndexOf(" ") < 0 Then sArticleUrl = s_TextInMiddle(sHTML, "<a href=", ">", iCoverStartPtr)
            ' The number taken here is the last path segment of the link; when it is not numeric
            ' the 100-or-101 fallback is used, and it becomes part of the saved issue file name.
            iIssue = Val(sArticleUrl.Substring(sArticleUrl.LastIndexOf("/") + 1))
            If iIssue = 0 Then
                iIssue = Math.Round(Rnd(100000)) + 100
            End If

            If sArticleUrl.Length > 4 Then
                sArticleUrl = "https://www.mdpi.com" & sArticleUrl
                MdpiDownloadJournalIssuePages(sArticleUrl, iIssue, iVolume, sSaveFolder, frmSearch)
            End If

            iNextCoverStartPtr = sHTML.IndexOf("<li> <a href = """, iCoverStartPtr + 3)
            If iNextCoverStartPtr < 0 Then iNextCoverStartPtr = sHTML.IndexOf("<li><a href=""", iCoverStartPtr + 1)
            iCoverStartPtr = iNextCoverStartPtr
        Loop


    End Sub

    ''' <summary>
    ''' Downloads an issue page as "Vol&lt;v&gt;Issue&lt;i&gt;.htm" and then every article linked
    ''' after an "Article" type label, saving each as "&lt;v&gt;.&lt;i&gt;.&lt;n&gt;.htm" with n
    ''' counting from 1 in page order. A failed issue download ends the routine, while failed
    ''' article downloads are ignored.
    ''' </summary>
    Private Sub MdpiDownloadJournalIssuePages(ByRef sJournalIssueUrl As String, iIssue As Integer, iVolume As Integer, ByRef sSaveFolder As String, ByRef frmSearch As Search)
        'https://www.mdpi.com/2072-666X/9
        'C:\WebCrawls\mdpiJournals\Micromachines/Volume9.html
        Dim sHTML As String

        Dim sUVolumePageFile As String
        Dim iArticlesFound As Integer
        Dim sArticleUrl As String
        Dim sCoverPointer As String
        Dim iCoverScanPtr As Integer

        Dim sNewArticleSaveFile As String

        sUVolumePageFile = sSaveFolder & "\Vol" & iVolume & "Issue" & iIssue & ".htm"
        If Not FileDownload.b_DownloadBinaryDocument(sJournalIssueUrl, sUVolumePageFile, True) Then Exit Sub


        sHTML = s_ReadFile(sUVolumePageFile)
        frmSearch.Text = sUVolumePageFile
        ResponsiveSleep(1000)

        'Issue is now read. Find the articles and download these one by one to save files within folder.
        '<span class="label articletype">Article</span>
        '<a href = "/2072-666X/9/2/20/htm"

        iCoverScanPtr = sHTML.IndexOf("lass=""label articletype"">Article</span>")
        iArticlesFound = 0
        Do Until iCoverScanPtr <= 0
            iArticlesFound = iArticlesFound + 1
            sCoverPointer = "<a class=""title-link"" href="""
            sArticleUrl = "https://www.mdpi.com" & s_TextInMiddle(sHTML, sCoverPointer, """", iCoverScanPtr)
            sNewArticleSaveFile = sSaveFolder & "\" & iVolume & "." & iIssue & "." & iArticlesFound & ".htm"
            ' The site prefix alone is 20 characters, so a link is downloaded only when at least
            ' three characters of path follow it; n still advances for links that are skipped.
            If sArticleUrl.Length > 22 Then
                Call FileDownload.b_DownloadBinaryDocument(sArticleUrl, sNewArticleSaveFile, True)
                frmSearch.Text = sArticleUrl
                ResponsiveSleep(1000)
            End If
            ' The next label is searched from 35 characters on, which lies inside the label just
            ' matched and so skips it.
            iCoverScanPtr = sHTML.IndexOf("lass=""label articletype"">Article</span>", iCoverScanPtr + 35)
        Loop

    End Sub

End Module
