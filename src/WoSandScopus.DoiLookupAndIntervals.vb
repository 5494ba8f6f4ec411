Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO

Partial Module WoSandScopus

    ''' <summary>
    ''' Works out the size of a results table by skipping lines until the header row, whose column
    ''' count is its tab count plus one. It then counts data lines until the first line with no tab.
    ''' For example, a header "Name&lt;tab&gt;Arithmetic mean of raw data&lt;tab&gt;X" has two tabs,
    ''' which gives three columns.
    ''' </summary>
    Private Sub CountRowsAndColumnsInResultsTable(ByRef sResultsTableFile As String, ByVal bIgnoreWorldRows As Boolean, ByRef iColCount As Integer, ByRef iRowCount As Integer)
        Dim sLine As String
        Dim bFirstRow As Boolean = True
        Dim srIn As StreamReader
        Dim sLineArray() As String ' Declare array variable.
        iColCount = 0
        iRowCount = 0

        srIn = New StreamReader(sResultsTableFile)
        sLine = srIn.ReadLine
        Do While Not (sLine Is Nothing)
            If bFirstRow Then
                ' The marker includes its surrounding tabs, so it must sit between two columns.
                ' Requiring a position above 0 means at least one character has to come before the
                ' first tab.
                If sLine.IndexOf(vbTab & "Arithmetic mean of raw data" & vbTab) > 0 Then
                    iColCount = i_CountMatchingStringsInString(sLine, vbTab) + 1
                    bFirstRow = False
                End If
            Else
                ' A blank line also has no tab, so it ends the table as well.
                If sLine.IndexOf(vbTab) < 0 Then ' this is the first line after the data rows
                    Exit Do
                End If
                If bIgnoreWorldRows Then
                    sLineArray = sLine.Split(vbTab)
                    ' The line holds at least one tab, so Split returns at least two fields and
                    ' index 1 is always present. The "World" test is case-sensitive.
                    If (sLineArray(1).IndexOf("World") < 0) Then
                        iRowCount += 1
                    End If
                Else
                    iRowCount += 1
                End If

            End If
            sLine = srIn.ReadLine
        Loop
        srIn.Close()

    End Sub

    ''' <summary>
    ''' Reads the query file produced by s_MakeDoiLookupSearches and writes the search results file
    ''' that DoiFilterIncorrectMatches reads. Each non-blank row is sent as one query, and the
    ''' form's title bar shows progress. The total in that display is one less than the line count
    ''' returned for the file, which matches the header row skipped below.
    ''' </summary>
    Public Sub DoiLookup(ByRef sQueryFile As String, ByRef sSearchResults As String, ByRef frmSearch As Search)
        Dim iCurrentRow As Integer
        Dim iLastRow As Integer = i_CountLinesInFile(sQueryFile, False) - 1
        Dim swOut As StreamWriter
        Dim srIn As StreamReader
        Dim sLine As String
        Dim sLineArray() As String

        srIn = New StreamReader(sQueryFile)
        swOut = New StreamWriter(sSearchResults)
        sLine = srIn.ReadLine

        If Not sLine Is Nothing Then
            ' These six headings match, in order, the six fields that DoiLookupQuery writes for
            ' each match. Every original column therefore moves six places to the right in the
            ' output.
            swOut.WriteLine("DOI" & vbTab & "Year" & vbTab & "Title" & vbTab & "Citation" & vbTab & "Similarity" & vbTab & "Similarity (rel)" & vbTab & sLine)
            sLine = srIn.ReadLine
        End If

        Do While Not (sLine Is Nothing)
            If sLine <> "" Then
                sLineArray = sLine.Split(vbTab)
                Call DoiLookupQuery(sLineArray(0), sLine, swOut)
                ' The query has already been sent at this point, so shortening it only affects the
                ' progress text. A 150-character query is shown as its first 119 characters
                ' followed by "...".
                If sLineArray(0).Length > 120 Then sLineArray(0) = sLineArray(0).Substring(0, 119) & "..."
                iCurrentRow += 1
                ' For example, on the 25th of 100 rows the title bar reads "25/100 25.00%"
                ' followed by the query.
                frmSearch.Text = iCurrentRow & "/" & iLastRow & " " & (VB.Format(iCurrentRow / iLastRow, "0.00%") & " " & sLineArray(0))
                ' DoEvents lets the form repaint while the loop runs. The 100 ms pause adds a
                ' fixed gap between requests, so no more than about ten queries are sent per
                ' second, plus the time each request takes.
                Application.DoEvents()
                System.Threading.Thread.Sleep(100)
            End If
            sLine = srIn.ReadLine
        Loop
        srIn.Close()
        swOut.Close()
    End Sub


    ''' <summary>
    ''' Sends one URL-encoded query to the search service, asking for the first page of at most
    ''' three results. It then splits the reply text into segments that each start at a "doi" key,
    ''' and treats each segment as one result. Six fields are taken from each segment, and one line
    ''' is written per result with the original row appended. When the reply is empty or has no
    ''' "doi" key, a single line of six empty fields plus the row is written, so every query row
    ''' still appears in the output.
    ''' </summary>
    Private Sub DoiLookupQuery(ByRef sQuery As String, ByRef sLine As String, ByRef swOut As StreamWriter)

        ' Static locals are set up once and kept between calls, so every query uses the same base
        ' and page parameters.
        Static sURL As String = "http://search.labs.crossref.org/dois?q="
        Static sEndTag As String = "&page=1&rows=3"
        Dim sFullURL As String
        Dim iResultNo As Integer
        Dim sJson As String
        Dim iStartPos As Integer
        Dim iNextStartPos As Integer
        Dim bReachedEndOfFile As Boolean
        Dim sDOI As String
        Dim sYear As String
        Dim sTitle As String
        Dim sCitation As String
        Dim sScore As String
        Dim sNormalizedScore As String

        sFullURL = sURL & zPARSEURL.s_URLEncode(sQuery) & sEndTag
        bReachedEndOfFile = False
        sJson = JSON.s_GetPageWaitAndTryAgainIfCantGetSimple(sFullURL, Nothing)

        If sJson <> "" Then
            iStartPos = sJson.IndexOf("""doi"": """)
            Do While iStartPos >= 0 And Not bReachedEndOfFile
                ' Starting the search five characters past the current key skips that key, so the
                ' next match found is the following result. When no further key exists, IndexOf
                ' returns -1, the segment runs to the end of the text, and the loop stops after
                ' this result.
                iNextStartPos = sJson.IndexOf("""doi"": """, iStartPos + 5)
                If Not (iNextStartPos > iStartPos) Then
                    iNextStartPos = sJson.Length
                    bReachedEndOfFile = True
                End If
                ' Each field is looked up from the start of the segment. s_GetJsonTag1 returns ""
                ' when the field's key first appears at or beyond the next result, so a missing
                ' field is not taken from a later result.
                sDOI = s_GetJsonTag1(sJson, iStartPos, iNextStartPos, """doi"": """, """")
                sYear = s_GetJsonTag1(sJson, iStartPos, iNextStartPos, """year"": """, """")
                ' The score values are unquoted numbers, so each one ends at the next comma rather
                ' than at a quote.
                sScore = s_GetJsonTag1(sJson, iStartPos, iNextStartPos, """score"": ", ",")
                sNormalizedScore = s_GetJsonTag1(sJson, iStartPos, iNextStartPos, """normalizedScore"": ", ",")
                sTitle = s_GetJsonTag1(sJson, iStartPos, iNextStartPos, """title"": """, """")
                sCitation = s_GetJsonTag1(sJson, iStartPos, iNextStartPos, """fullCitation"": """, """")
                ' The field order here must stay in step with the header that DoiLookup writes.
                swOut.WriteLine(sDOI & vbTab & sYear & vbTab & sTitle & vbTab & sCitation & vbTab & sScore & vbTab & sNormalizedScore & vbTab & sLine)
                iResultNo += 1
                iStartPos = iNextStartPos

            Loop
        End If
        ' Six tabs keep the original row in the same columns as it occupies on the rows that have
        ' matches.
        If iResultNo = 0 Then
            swOut.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & sLine)
        End If
    End Sub

    ''' <summary>
    ''' Returns the text between sStartString and the next sEndString. Only the start of the value
    ''' is bounded by the segment; the search for the end is not limited. For example, given
    ''' `"score": 3.2,` with the key `"score": ` and an end of ",", the start moves past the key,
    ''' the comma is found, and "3.2" is returned. It returns "" if the key is absent, if the value
    ''' would start at or beyond iLatestFinish - 1, or if no end string follows.
    ''' </summary>
    Private Function s_GetJsonTag1(ByRef sJson As String, ByVal iEarliestStart As Integer, ByVal iLatestFinish As Integer, ByRef sStartString As String, ByRef sEndString As String) As String
        'Called by DoiLookupQuery
        'starts looking for the tag at iEarliestStart
        'but has to finish the tag by iLatestFinish
        Dim iStartTagLength As Integer
        Dim iStartPos As Integer
        Dim iEndPos As Integer
        iStartTagLength = sStartString.Length
        iStartPos = sJson.IndexOf(sStartString, iEarliestStart)
        ' A key found at position 0 is treated the same as not found.
        If iStartPos > 0 Then
            iStartPos += iStartTagLength
            If iStartPos + 1 < iLatestFinish Then
                iEndPos = sJson.IndexOf(sEndString, iStartPos + 1)
                If iEndPos > 0 Then
                    Return sJson.Substring(iStartPos, iEndPos - iStartPos) 'I think you are OK, as you have reached the end of the tag so there must not
                    'be any quotes in the data
                End If
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Builds one search query per publication from rows that list one author each. Consecutive
    ''' rows with the same title, year and source (when a source column is given) form a group. The
    ''' query is made of the group's authors, the first iMaxTitleTerms title words in quotes, the
    ''' year, and the quoted source. Each query is written with the group's first original row, to
    ''' the target file and to a companion file with all quotes removed. The return value is a
    ''' summary such as "12 queries made from 40".
    ''' </summary>
    Public Function s_MakeDoiLookupSearches(ByRef sSourceFile As String, iAuthorCol As Integer, ByVal iTitleCol As Integer, iSourceCol As Integer, iPubYearCol As Integer, iMaxTitleTerms As Integer, ByRef sTargetFile As String) As String
        Dim sSearch As String = ""
        Dim srIn As StreamReader
        Dim swOut As StreamWriter
        Dim swOutNoQuotes As StreamWriter
        Dim sLine As String
        Dim sLineArray() As String ' Declare array variable.
        Dim iRowCount As Integer
        Dim iQueryCount As Integer
        Dim iTitleWordCount As Integer
        Dim sTitleWords() As String
        Dim iTitleWord As Integer
        Dim bFirstWordQuoted As Boolean
        Dim sCurrentYear As String = ""
        Dim sCurrentSource As String = ""
        Dim sCurrentTitle As String = ""
        Dim iCurrentRowInGroup As Integer
        Dim sPreviousOriginalRow As String = ""
        Dim iMaxCol As Integer

        srIn = New StreamReader(sSourceFile)
        swOut = New StreamWriter(sTargetFile)
        ' The companion file takes its name from the target file name with its extension removed.
        swOutNoQuotes = New StreamWriter(s_ChopFileNameExtension(sTargetFile) & "_noQuotes Ignore this file.txt")

        ' This converts the 1-based column numbers to 0-based indices; for example, column 3
        ' becomes index 2. A source column of 0 becomes -1, which means no source is used for
        ' grouping or in the query.
        iAuthorCol -= 1
        iTitleCol -= 1
        iSourceCol -= 1
        iPubYearCol -= 1
        ' iMaxCol is the highest index that any row needs. Rows with fewer fields are skipped
        ' entirely, but they are not counted out of iRowCount.
        iMaxCol = Math.Max(iAuthorCol, iTitleCol)
        iMaxCol = Math.Max(iMaxCol, iSourceCol)
        iMaxCol = Math.Max(iMaxCol, iPubYearCol)

        sLine = srIn.ReadLine
        If Not sLine Is Nothing Then
            swOut.WriteLine("Query" & vbTab & sLine & "")
            swOutNoQuotes.WriteLine("Query" & vbTab & sLine & "")
            sLine = srIn.ReadLine

        End If
        Do While Not (sLine Is Nothing)
            If sLine <> "" Then
                iRowCount += 1
                bFirstWordQuoted = False
                sLineArray = sLine.Split(vbTab)
                If iMaxCol <= UBound(sLineArray) Then
                    ' Grouping only compares each row with the current group, so rows for the same
                    ' publication must be adjacent. The same title appearing again after other
                    ' rows starts a new query.
                    If sCurrentTitle = sLineArray(iTitleCol) AndAlso sCurrentYear = sLineArray(iPubYearCol) AndAlso (iSourceCol < 0 OrElse sCurrentSource = sLineArray(iSourceCol)) Then 'add to the group
                        ' Extra authors are added only while the in-group counter is below 4,
                        ' which limits how long a query can grow for a publication with many
                        ' authors.
                        If iCurrentRowInGroup < 4 Then
                            If sLineArray(iAuthorCol).IndexOf("""") >= 0 Then
                                sLineArray(iAuthorCol) = sLineArray(iAuthorCol).Replace("""", "") ' remove quotes from author name
                            End If
                            If sLineArray(iAuthorCol).IndexOf("-") > 0 Then
                                ' Text from the first hyphen onward is dropped, so "Smith-Jones"
                                ' becomes "Smith". A hyphen at position 0 is left in place.
                                sLineArray(iAuthorCol) = sLineArray(iAuthorCol).Substring(0, sLineArray(iAuthorCol).IndexOf("-")) ' remove second name
                            End If
                            ' Extra authors are put in front of the query, so they come before the
                            ' first author and the quoted title.
                            sSearch = sLineArray(iAuthorCol).Trim & " " & sSearch
                            iCurrentRowInGroup += 1
                        End If
                    Else
                        'Set up query for previous grouped DOIs
                        If sSearch <> "" Then
                            ' sPreviousOriginalRow holds the first row of the group, so each query
                            ' carries that row's columns.
                            swOut.WriteLine((sSearch.Trim & vbTab & sPreviousOriginalRow))
                            swOutNoQuotes.WriteLine((sSearch.Replace("""", "").Trim & vbTab & sPreviousOriginalRow))
                            iQueryCount += 1
                            sSearch = ""
                            ' The counter is reset to 1 because the row now being read is the
                            ' first row of the new group.
                            iCurrentRowInGroup = 1
                        End If
                        sCurrentTitle = sLineArray(iTitleCol)
                        sCurrentYear = sLineArray(iPubYearCol)
                        If iSourceCol >= 0 Then sCurrentSource = sLineArray(iSourceCol)

                        If sLineArray(iAuthorCol).IndexOf("""") >= 0 Then
                            sLineArray(iAuthorCol) = sLineArray(iAuthorCol).Replace("""", "") ' remove quotes from author name
                        End If
                        If sLineArray(iAuthorCol).IndexOf("-") > 0 Then
                            sLineArray(iAuthorCol) = sLineArray(iAuthorCol).Substring(0, sLineArray(iAuthorCol).IndexOf("-")) ' remove second name
                        End If
                        sSearch &= sLineArray(iAuthorCol).Trim & " "
                        ' The title element is passed to the shared title-cleaning helper before
                        ' it is split into words.
                        GoogleBooks.RemoveUnwantedCharactersFromBookTitle(sLineArray(iTitleCol))

                        ' Example: with iMaxTitleTerms = 3, the title "Citation analysis of
                        ' journals" becomes `"Citation analysis of"`. If iMaxTitleTerms is 0 or
                        ' negative, the count never equals it and every word is kept.
                        sTitleWords = sLineArray(iTitleCol).Split(" ")
                        iTitleWordCount = 0
                        For iTitleWord = 0 To UBound(sTitleWords)
                            If Not bFirstWordQuoted Then
                                bFirstWordQuoted = True
                                sSearch &= """" & sTitleWords(iTitleWord)
                            Else ' Other title words
                                sSearch &= " " & sTitleWords(iTitleWord)
                            End If
                            iTitleWordCount += 1
                            If iTitleWordCount = iMaxTitleTerms Then
                                Exit For
                            End If
                        Next
                        If bFirstWordQuoted Then
                            sSearch &= """"
                        End If

                        If Not iSourceCol < 0 Then
                            ' This gives a query such as `Smith "Citation analysis of" 2010
                            ' "Scientometrics" `, or without the quoted source when no source
                            ' column is set.
                            sSearch &= " " & sLineArray(iPubYearCol) & " """ & sLineArray(iSourceCol) & """ "
                        Else
                            sSearch &= " " & sLineArray(iPubYearCol) & " "
                        End If
                        ' An empty title or an empty source leaves a space followed by two quote
                        ' marks. That sequence is replaced by one space so that no empty phrase is
                        ' sent.
                        If Not sSearch.IndexOf(" """"") < 0 Then
                            sSearch = sSearch.Replace(" """"", " ")
                        End If
                        ' Each pass turns pairs of spaces into single spaces. Two passes fully
                        ' collapse runs of up to four spaces: four become two and then one.
                        If Not sSearch.IndexOf("  ") < 0 Then
                            sSearch = sSearch.Replace("  ", " ")
                        End If
                        If Not sSearch.IndexOf("  ") < 0 Then
                            sSearch = sSearch.Replace("  ", " ")
                        End If
                        ' The original row is stored only when a group starts, so later rows in
                        ' the same group do not replace it.
                        sPreviousOriginalRow = sLine
                    End If

                End If
            End If
            sLine = srIn.ReadLine
        Loop
        ' The last group has no following row to trigger its output, so it is written here after
        ' the loop.
        If sSearch <> "" Then
            swOut.WriteLine((sSearch.Trim & vbTab & sPreviousOriginalRow))
            swOutNoQuotes.WriteLine((sSearch.Replace("""", "").Trim & vbTab & sPreviousOriginalRow))
            iQueryCount += 1
        End If

        srIn.Close()
        swOut.Close()
        swOutNoQuotes.Close()
        Return iQueryCount & " queries made from " & iRowCount
    End Function

    ''' <summary>
    ''' Reads the DoiLookup results file and writes each record's first match with "1" (accepted) or
    ''' "0" in front. Further matches for the same record are not written. A match is accepted when
    ''' the volume and issue in its citation agree with the record, or when only the volume is
    ''' present, agrees, and similarity is above 3.5, or when neither is present and similarity is
    ''' above 4. In every case the similarity must also exceed 2.5 and the match year must equal the
    ''' record year.
    ''' </summary>
    Public Sub DoiFilterIncorrectMatches(ByRef sSearchResultsFile As String, ByVal iMatchYearCol As Integer, ByVal iMatchCitationCol As Integer, ByVal iMatchSimilarityCol As Integer, ByVal iTitleCol As Integer, iSourceCol As Integer, iYearCol As Integer, iVolCol As Integer, iPartCol As Integer, ByRef sFilteredResultsFile As String)
        Dim sPreviousPartNo As String = ""
        Dim srIn As StreamReader
        Dim swOut As StreamWriter
        Dim sLine As String
        Dim sLineArray() As String
        Dim iCitationVol As Integer
        Dim iCitationNo As Integer
        Dim sThisPartNo As String
        Dim fCurrentSimilarity As Single
        Dim iMatchYear As Integer
        Dim iYear As Integer
        Dim iVol As Integer
        Dim iPart As Integer
        Dim iJudgement As Integer

        iMatchYearCol -= 1
        iMatchCitationCol -= 1
        iMatchSimilarityCol -= 1
        iTitleCol -= 1
        iSourceCol -= 1
        iYearCol -= 1
        iVolCol -= 1
        iPartCol -= 1

        srIn = New StreamReader(sSearchResultsFile)
        swOut = New StreamWriter(sFilteredResultsFile)

        sLine = srIn.ReadLine
        If Not sLine Is Nothing Then
            swOut.WriteLine("Correct" & vbTab & sLine)
            sLine = srIn.ReadLine
        End If
        Do While Not (sLine Is Nothing)
            If sLine <> "" Then
                sLineArray = sLine.Split(vbTab)
                ' Rows with fewer fields than the volume column needs are skipped and produce no
                ' output line.
                If Not UBound(sLineArray) < iVolCol Then
                    ' The record key joins these fields with no separator. Consecutive rows with
                    ' the same key are the matches for one record, and only the first of them is
                    ' judged.
                    sThisPartNo = sLineArray(iTitleCol) & sLineArray(iYearCol) & sLineArray(iSourceCol) & sLineArray(iPartCol) & sLineArray(iVolCol)
                    If sThisPartNo <> sPreviousPartNo Then
                        ' Val returns 0 for blank or non-numeric text. The no-match rows from
                        ' DoiLookupQuery therefore have a similarity of 0 and are always written
                        ' with "0".
                        fCurrentSimilarity = Val(sLineArray(iMatchSimilarityCol))
                        iMatchYear = Val(sLineArray(iMatchYearCol))
                        iYear = Val(sLineArray(iYearCol))
                        iVol = Val(sLineArray(iVolCol))
                        iPart = Val(sLineArray(iPartCol))
                        ExtractVolumeAndPartFromCitation(sLineArray(iMatchCitationCol), iCitationVol, iCitationNo)
                        ' Example: the citation gives volume 12 and issue 3, the record has volume
                        ' 12 and part 3, the similarity is 3.0, and the years are equal. The first
                        ' test gives -1, the check below passes on 3.0 > 2.5, and "1" is written.
                        If iCitationVol > 0 AndAlso iCitationNo > 0 Then
                            If iCitationVol = iVol AndAlso iCitationNo = iPart Then
                                iJudgement = -1
                            Else
                                iJudgement = 0
                            End If
                        ElseIf iCitationVol > 0 Then
                            If iCitationVol = iVol AndAlso fCurrentSimilarity > 3.5 Then
                                iJudgement = -1
                            Else
                                iJudgement = 0
                            End If
                        Else
                            If fCurrentSimilarity > 4 Then
                                iJudgement = -1
                            Else
                                iJudgement = 0
                            End If
                        End If
                        ' -1 marks a match that passed the citation test. The similarity floor and
                        ' the year equality apply on top of it.
                        If iJudgement <> 0 AndAlso fCurrentSimilarity > 2.5 AndAlso iMatchYear = iYear Then
                            swOut.WriteLine("1" & vbTab & sLine)
                        Else
                            swOut.WriteLine("0" & vbTab & sLine)
                        End If
                        ' The key is updated only after a row is written, so later rows with the
                        ' same key fall through without output.
                        sPreviousPartNo = sThisPartNo
                    End If
                End If
            End If
            sLine = srIn.ReadLine
        Loop

        srIn.Close()
        swOut.Close()

    End Sub

    ''' <summary>
    ''' Reads the volume from ", vol. N," and the issue from ", no. N" in a citation string, and
    ''' leaves 0 for any part not found. For example, "J. Doc., vol. 12, no. 3, pp. 1-10" gives 12
    ''' and 3. The volume must be followed by a comma, while the issue may run to the end of the
    ''' string. Val reads only the leading number, so "3a" gives 3. Any exception is swallowed, and
    ''' the outputs keep the values set so far.
    ''' </summary>
    Private Sub ExtractVolumeAndPartFromCitation(ByRef sCitation As String, ByRef iCitationVol As Integer, ByRef iCitationNo As Integer)
        Dim iStartPos As Integer
        Dim iEndPos As Integer
        iCitationNo = 0
        iCitationVol = 0

        If sCitation Is Nothing OrElse sCitation = "" Then
            Exit Sub
        End If
        Try
            iStartPos = sCitation.IndexOf(", vol. ")
            ' Both patterns begin with ", ", so a match at position 0 is treated as absent.
            If iStartPos > 0 Then
                iStartPos += 7
                iEndPos = sCitation.IndexOf(",", iStartPos)
                If iEndPos > 0 Then
                    iCitationVol = Val(sCitation.Substring(iStartPos, iEndPos - iStartPos))
                End If

            End If
            iStartPos = sCitation.IndexOf(", no. ")
            If iStartPos > 0 Then
                iStartPos += 6
                iEndPos = sCitation.IndexOf(",", iStartPos)
                If iEndPos > 0 Then
                    iCitationNo = Val(sCitation.Substring(iStartPos, iEndPos - iStartPos))
                Else
                    iCitationNo = Val(sCitation.Substring(iStartPos))
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Asks which database the input file came from and preloads default column numbers for answers
    ''' 2 and 3. It then asks for each column in turn, showing the file's column headers in every
    ''' prompt. Any other answer, including 1 or 4, leaves the caller's values as the defaults. An
    ''' empty or cancelled prompt gives 0 through Val.
    ''' </summary>
    Public Sub ChooseCalculateJIFColumns(ByRef sInputFile As String, ByRef iCitationCol As Integer, ByRef iYearCol As Integer, ByRef iJournalCol As Integer, ByRef iSubTypeCol As Integer, ByRef sDocumentType As String)
        Dim sInputFileColumnName As String
        sInputFileColumnName = TextProcessing.s_ColumnHeaders(sInputFile, 0, 13, 150)
        Dim fFileSource As Double = Val(InputBox("Is your file saved from the Web of Science (1), Scopus (2), Mendeley with Scopus (3), or other (4)?", "", "2"))
        Select Case fFileSource

            Case 1

            Case 2
                iCitationCol = 14
                iYearCol = 11
                iJournalCol = 3
                iSubTypeCol = 9
                sDocumentType = "Article"
            Case 3
                iCitationCol = 40
                iYearCol = 11
                iJournalCol = 3
                iSubTypeCol = 9
                sDocumentType = "Article"
        End Select

        ' Only answer 3 sets 40, unless the caller passed 40 in, so this choice picks the
        ' reader-count wording for the citation prompt.
        If iCitationCol = 40 Then
            iCitationCol = Val(InputBox("Which column contains the Mendeley reader counts?" & vbCrLf & sInputFileColumnName, , iCitationCol))
        Else
            iCitationCol = Val(InputBox("Which column contains the citation (or other alternative metric) counts?" & vbCrLf & sInputFileColumnName, , iCitationCol))
        End If

        iJournalCol = Val(InputBox("Which column contains the journal names?" & vbCrLf & sInputFileColumnName, , iJournalCol))

        iYearCol = Val(InputBox("Which column contains the publication year or date?" & vbCrLf & sInputFileColumnName, , iYearCol))

        iSubTypeCol = Val(InputBox("Which column contains the publication subtype (e.g., Article, editorial etc.) if used? (enter -1 to ignore)" & vbCrLf & sInputFileColumnName, , iSubTypeCol))

        ' The subtype list is asked for only when a positive column was entered, so -1 or 0 skips
        ' the subtype filter.
        If iSubTypeCol > 0 Then
            sDocumentType = InputBox("Which document subtypes should be included? (enter nothing to ignore; if more than one, separate them by | characters)", "", sDocumentType)
        End If

    End Sub

    ''' <summary>
    ''' For each line, takes the first field as a DOI and writes the DOI, a journal prefix, a year,
    ''' and the rest of the line. The journal is the text after the first slash up to the first
    ''' period. If that period is at index 0 or 1, or there is none, the second period is used
    ''' instead. The registrant part up to the slash is then added in front. For example,
    ''' "10.1000/j.abc.2010.01.002" gives "10.1000/j.abc" and 2010. The returned summary counts the
    ''' years found against the non-blank lines read.
    ''' </summary>
    Public Function s_ExtractDOIYear(ByRef sInputFileName As String, ByRef sResultsFileName As String) As String
        Dim swOut As StreamWriter
        Dim srIn As StreamReader
        Dim sLine As String
        Dim iFirstPeriod As Integer
        Dim iLineNo As Integer
        Dim iTabPos As Integer
        Dim sPublicationID As String
        Dim iSlashPos As Integer
        Dim sShortPublicationID As String
        Dim sJournal As String
        Dim iYearsFound As Integer
        swOut = New StreamWriter(sResultsFileName)
        Application.DoEvents()
        srIn = New StreamReader(sInputFileName)
        sLine = srIn.ReadLine
        If Not sLine Is Nothing Then
            If Not sLine.IndexOf("http://") >= 0 Then
                swOut.WriteLine("DOI" & vbTab & "Journal" & vbTab & "Year" & sLine)
                sLine = srIn.ReadLine
            End If
        End If
        Do While Not (sLine Is Nothing)
            If sLine <> "" Then
                iTabPos = sLine.IndexOf(vbTab)
                If iTabPos >= 0 Then
                    sPublicationID = sLine.Substring(0, iTabPos)
                Else
                    sPublicationID = sLine
                End If
                iSlashPos = sPublicationID.IndexOf("/")
                ' A slash at position 0 is treated as no slash, so the whole DOI is used as the
                ' short form.
                If iSlashPos > 0 Then
                    sShortPublicationID = sPublicationID.Substring(iSlashPos + 1)
                Else
                    sShortPublicationID = sPublicationID
                End If
                iFirstPeriod = sShortPublicationID.IndexOf(".")
                If iFirstPeriod > 0 Then
                    sJournal = sShortPublicationID.Substring(0, iFirstPeriod)
                Else
                    sJournal = ""
                End If
                ' The condition also covers -1 (no period), in which case the search starts from
                ' index 0 again. For "abc.def", the period at index 3 is used, which gives "abc".
                If iFirstPeriod < 2 AndAlso sShortPublicationID.Length > 3 Then
                    iFirstPeriod = sShortPublicationID.IndexOf(".", iFirstPeriod + 1)
                    If iFirstPeriod > 0 Then
                        sJournal = sShortPublicationID.Substring(0, iFirstPeriod)
                    End If
                End If
                If iSlashPos > 0 AndAlso sJournal <> "" Then
                    sJournal = sPublicationID.Substring(0, iSlashPos + 1) & sJournal
                End If
                swOut.Write(sPublicationID & vbTab & sJournal & vbTab)

                ' The first year pattern that matches wins, and only 2006 to 2013 are recognised.
                ' For other years the year column is left empty but its tab is still written.
                If sShortPublicationID.IndexOf(".2006.") >= 0 Then
                    swOut.Write("2006")
                    iYearsFound += 1
                ElseIf sShortPublicationID.IndexOf(".2007.") >= 0 Then
                    swOut.Write("2007")
                    iYearsFound += 1
                ElseIf sShortPublicationID.IndexOf(".2008.") >= 0 Then
                    swOut.Write("2008")
                    iYearsFound += 1
                ElseIf sShortPublicationID.IndexOf(".2009.") >= 0 Then
                    swOut.Write("2009")
                    iYearsFound += 1
                ElseIf sShortPublicationID.IndexOf(".2010.") >= 0 Then
                    swOut.Write("2010")
                    iYearsFound += 1
                ElseIf sShortPublicationID.IndexOf(".2011.") >= 0 Then
                    swOut.Write("2011")
                    iYearsFound += 1
                ElseIf sShortPublicationID.IndexOf(".2012.") >= 0 Then
                    swOut.Write("2012")
                    iYearsFound += 1
                ElseIf sShortPublicationID.IndexOf(".2013.") >= 0 Then
                    swOut.Write("2013")
                    iYearsFound += 1
                Else

                End If

                If iTabPos >= 0 Then
                    swOut.WriteLine(vbTab & sLine.Substring(iTabPos + 1))
                Else
                    swOut.WriteLine()
                End If
                iLineNo += 1
            Else
                ' Blank input lines are copied as blank output lines and are not counted as DOIs.
                swOut.WriteLine()
            End If

            sLine = srIn.ReadLine
        Loop
        srIn.Close()

        swOut.Close()
        Return iYearsFound & " years extracted out of " & iLineNo & " DOIs"
    End Function

    ''' <summary>
    ''' Runs the interval calculation for every *AllData.txt file directly in the folder. All files
    ''' share one writer, so their rows go into a single _rows.txt table. That table is then
    ''' renamed, missing years are filled in to rebuild _rows.txt, and the time-series test is run
    ''' on the result.
    ''' </summary>
    Public Sub TestConfidenceIntervalInPublicationsTimeSeriesAllFiles(ByRef sFolder As String, bTestWhenFirstProportionZero As Boolean, bUsePredictionIntervals As Boolean, ByRef sSaveFile As String, ByRef frmSearch As Search)
        'This function repeatedly calls TestConfidenceIntervalInPublicationsTimeSeries
        Dim sFiles() As String = Directory.GetFiles(sFolder, "*AllData.txt")
        Dim iFileNo As Integer
        ' UBound of an empty array is -1, so this check catches a folder with no matching files.
        If UBound(sFiles) < 0 Then
            MsgBox("No *AllData.txt files found in " & sFolder)
            Exit Sub
        End If
        Dim sRowsSaveFile As String = s_ChopFileNameExtension(sSaveFile) & "_rows.txt"

        Dim srConfidenceIntervalsOut = New StreamWriter(sRowsSaveFile)

        srConfidenceIntervalsOut.WriteLine("File" & vbTab & "Group" & vbTab & "Journal" & vbTab & "Year" & vbTab & "Lower95" & vbTab & "P" & vbTab & "Upper95" & vbTab & "GroupN" & vbTab & "WorldN")
        For iFileNo = 0 To UBound(sFiles)
            ' The progress text pairs a zero-based index with the file count, so the first of five
            ' files shows "0/5".
            frmSearch.Text = iFileNo & "/" & UBound(sFiles) + 1 & " " & sFiles(iFileNo)
            Application.DoEvents()
            Call TestConfidenceIntervalInPublicationsTimeSeries(sFiles(iFileNo), bUsePredictionIntervals, srConfidenceIntervalsOut)
        Next
        srConfidenceIntervalsOut.Close()
        ' The raw rows are moved aside so the gap-filled version can take the _rows.txt name;
        ' File.Move throws if the target exists, so one left by an earlier run is deleted first.
        If File.Exists(s_ChopFileNameExtension(sSaveFile) & "_rowsPossNo0s.txt") Then
            File.Delete(s_ChopFileNameExtension(sSaveFile) & "_rowsPossNo0s.txt")
        End If
        File.Move(sRowsSaveFile, s_ChopFileNameExtension(sSaveFile) & "_rowsPossNo0s.txt")
        Call InsertDummyMissingYearsIntoConfidenceIntervalTimeSeries(s_ChopFileNameExtension(sSaveFile) & "_rowsPossNo0s.txt", sRowsSaveFile)
        Call TestConfidenceIntervalsForTimeSeries(sRowsSaveFile, 1, 2, 3, 4, 5, 6, bTestWhenFirstProportionZero, sSaveFile)

    End Sub

    ''' <summary>
    ''' Reads an AllData file into parallel arrays. For each data row these hold a row number and a
    ''' column number; the column number is kept in the iYear array. Consecutive data rows that
    ''' share a row, or share the period and year parsed from the row heading, are tallied as world
    ''' or group by their column. Each time the key changes, the previous tally goes to
    ''' ConfidenceIntervalInPublications, so rows with the same key must be adjacent.
    ''' </summary>
    Public Sub TestConfidenceIntervalInPublicationsTimeSeries(ByRef sFile As String, ByVal bUsePredictionIntervals As Boolean, ByRef swOut As StreamWriter)
        'sFile is AllData file
        Dim iMAXDATAROWS As Integer = 1000000
        Const iMAXCOLS As Integer = 1000
        Const iMAXROWS As Integer = 100000

        ' The arrays are sized by fixed limits, and the loops below use them from index 1.
        Dim fCitation(iMAXDATAROWS) As Double
        Dim iYear(iMAXDATAROWS) As Integer
        Dim iDataColCount As Integer
        Dim iRowNo(iMAXDATAROWS) As Integer
        Dim iDataRowCount As Integer
        Dim sColHeading(iMAXCOLS) As String
        Dim sRowHeading(iMAXROWS) As String
        Dim iRowCount As Integer
        Dim iCurrentWorldCount As Integer
        Dim iCurrentGroupCount As Integer

        Call ReadAllDataReportFile(sFile, fCitation, iYear, iRowNo, iDataRowCount, iMAXDATAROWS, sColHeading, iDataColCount, sRowHeading, iRowCount)

        Dim iAuthorRowRowNo As Integer
        Dim sTimeSeriesOfRowInfoPeriod(iRowCount + 1) As String
        Dim iTimeSeriesOfRowInfoYear(iRowCount + 1) As Integer
        Dim iRow As Integer
        Dim iSpacePos As Integer
        Dim iColNo As Integer
        Dim iWorldCol As Integer
        Dim iGroupCol As Integer
        Dim iDBRow As Integer
        Dim iCurrentGroupRow As Integer

        'build period and year for each row heading
        For iRow = 1 To iRowCount
            iSpacePos = sRowHeading(iRow).IndexOf(" ")
            ' Each row heading must contain a space followed by at least four characters, or
            ' Substring throws. For example, "JournalA 2010 ..." gives the period "JournalA" and
            ' the year 2010.
            sTimeSeriesOfRowInfoPeriod(iRow) = sRowHeading(iRow).Substring(0, iSpacePos)
            iTimeSeriesOfRowInfoYear(iRow) = Val(sRowHeading(iRow).Substring(iSpacePos + 1, 4))
        Next

        iCurrentGroupRow = 1
        ' Both columns default to 1. If no heading contains "world", case-insensitively, the world
        ' column stays at 1.
        iWorldCol = 1
        iGroupCol = 1

        'Find the world column
        For iColNo = 1 To iDataColCount
            If sColHeading(iColNo).ToLower.IndexOf("world") >= 0 Then
                iWorldCol = iColNo
                Exit For
            End If
        Next

        'Find the first column that is not a world column
        For iColNo = 1 To iDataColCount
            If sColHeading(iColNo).ToLower.IndexOf("world") < 0 Then
                iGroupCol = iColNo
                Exit For
            End If
        Next

        'Loop through the rows, comparing period and year
        'if the same, add to the counts
        'When hit a different group, print the interval for the previous group and start a new count
        For iDBRow = 1 To iDataRowCount
            ' iCurrentGroupRow starts at 1, so the first data row always matches itself and starts
            ' the first tally.
            If iRowNo(iDBRow) = iRowNo(iCurrentGroupRow) OrElse (sTimeSeriesOfRowInfoPeriod(iRowNo(iDBRow)) = sTimeSeriesOfRowInfoPeriod(iRowNo(iCurrentGroupRow)) AndAlso iTimeSeriesOfRowInfoYear(iRowNo(iDBRow)) = iTimeSeriesOfRowInfoYear(iRowNo(iCurrentGroupRow))) Then ' add to the count
                If iYear(iDBRow) = iWorldCol Then
                    iCurrentWorldCount += 1
                Else
                    iCurrentGroupCount += 1
                End If
            Else
                'Different group, so print for the previous and start a new count
                iAuthorRowRowNo += 1
                ConfidenceIntervalInPublications(sFile, sColHeading(iGroupCol), sTimeSeriesOfRowInfoPeriod(iRowNo(iCurrentGroupRow)), iTimeSeriesOfRowInfoYear(iRowNo(iCurrentGroupRow)), iCurrentWorldCount, iCurrentGroupCount, bUsePredictionIntervals, swOut)
                ' The row that ends a group is the first row of the next group, so it starts that
                ' group's tally at 1 instead of being lost.
                If iYear(iDBRow) = iWorldCol Then
                    iCurrentGroupCount = 0
                    iCurrentWorldCount = 1
                Else
                    iCurrentWorldCount = 0
                    iCurrentGroupCount = 1
                End If
                iCurrentGroupRow = iDBRow
            End If
        Next
        ' The last group has no following key change, so its tally is written after the loop.
        ConfidenceIntervalInPublications(sFile, sColHeading(iGroupCol), sTimeSeriesOfRowInfoPeriod(iRowNo(iCurrentGroupRow)), iTimeSeriesOfRowInfoYear(iRowNo(iCurrentGroupRow)), iCurrentWorldCount, iCurrentGroupCount, bUsePredictionIntervals, swOut) 'print last group

    End Sub

    ''' <summary>
    ''' Copies the interval rows file and rewrites any row whose Group field is exactly "world" when
    ''' it follows a row with the same File and Journal. The rewritten row takes the last real group
    ''' name and has zeros for the bounds, P and GroupN, while WorldN is kept. Lines are read in
    ''' pairs, but each line is compared with the line just before it. Rows with fewer than nine
    ''' fields are not copied.
    ''' </summary>
    Private Sub InsertDummyMissingYearsIntoConfidenceIntervalTimeSeries(ByRef sSourceFile As String, ByRef sTargetFile As String)
        Dim srIn As StreamReader
        Dim swOut As StreamWriter
        Dim sLine As String
        Dim sNextLine As String
        Dim sLastGroup As String
        Dim sLineArray() As String
        Dim sNextLineArray() As String

        srIn = New StreamReader(sSourceFile)
        swOut = New StreamWriter(sTargetFile)
        sLine = srIn.ReadLine()
        If Not sLine Is Nothing Then
            ' The header's fields are used as the first "previous line", so the first data row is
            ' compared with the header.
            sNextLineArray = sLine.Split(vbTab)
            swOut.WriteLine(sLine)
            sLine = srIn.ReadLine
        End If
        Do While Not (sLine Is Nothing)
            sLineArray = sLine.Split(vbTab)

            If Not UBound(sLineArray) < 8 Then
                ' This compares fields 0 (File) and 2 (Journal) with the previous line. The group
                ' test is case-sensitive against lowercase "world".
                If sLineArray(0) = sNextLineArray(0) AndAlso sLineArray(1) = "world" AndAlso sLineArray(2) = sNextLineArray(2) Then
                    swOut.WriteLine(sLineArray(0) & vbTab & sLastGroup & vbTab & sLineArray(2) & vbTab & sLineArray(3) & vbTab & 0 & vbTab & 0 & vbTab & 0 & vbTab & 0 & vbTab & sLineArray(8))
                Else
                    swOut.WriteLine(sLine)
                    sLastGroup = sLineArray(1)
                End If
                sNextLine = srIn.ReadLine
                If sNextLine Is Nothing Then
                    Exit Do
                Else
                    sNextLineArray = sNextLine.Split(vbTab)
                End If
                If Not UBound(sNextLineArray) < 8 Then
                    ' The second line of the pair is compared with the first. After this,
                    ' sNextLineArray holds the second line for the next comparison.
                    If sLineArray(0) = sNextLineArray(0) AndAlso sNextLineArray(1) = "world" AndAlso sLineArray(2) = sNextLineArray(2) Then
                        swOut.WriteLine(sNextLineArray(0) & vbTab & sLastGroup & vbTab & sNextLineArray(2) & vbTab & sNextLineArray(3) & vbTab & 0 & vbTab & 0 & vbTab & 0 & vbTab & 0 & vbTab & sNextLineArray(8))
                    Else
                        swOut.WriteLine(sNextLine)
                        sLastGroup = sNextLineArray(1)
                    End If
                End If
            End If

            sLine = srIn.ReadLine

        Loop
        srIn.Close()
        swOut.Close()

    End Sub

    ''' <summary>
    ''' Divides the group count by the world count to get a proportion, then gets its 95% bounds
    ''' from Stats using alpha 0.05. For example, 30 group rows out of 200 world rows gives P =
    ''' 0.1500. For the prediction interval the world count is passed in both count arguments.
    ''' Values are written to four decimal places.
    ''' </summary>
    Public Sub ConfidenceIntervalInPublications(ByRef sFile As String, ByRef sGroup As String, ByRef sJournal As String, ByRef iYear As Integer, ByVal iCurrentWorldCount As Integer, ByVal iCurrentGroupCount As Integer, ByVal bUsePredictionIntervals As Boolean, ByRef swOut As StreamWriter)
        'Calculate confidence intervals for a group/year, and print a row in the results
        'called by TestConfidenceIntervalInPublicationsTimeSeries
        Dim fCurrentP As Double
        Dim fLower As Double
        Dim fUpper As Double

        ' With no world rows the proportion cannot be computed. A shorter row is written instead,
        ' with empty journal, year and interval fields and only the two counts.
        If iCurrentWorldCount = 0 Then
            swOut.WriteLine(sFile & vbTab & sGroup & vbTab & vbTab & vbTab & vbTab & iCurrentGroupCount & vbTab & iCurrentWorldCount)
        Else
            fCurrentP = iCurrentGroupCount / iCurrentWorldCount
            If bUsePredictionIntervals Then
                Stats.PredictionIntervalForSampleProportion(fCurrentP, iCurrentWorldCount, iCurrentWorldCount, 0.05, fLower, fUpper)
            Else
                Stats.ConfidenceIntervalForSampleProportion(fCurrentP, iCurrentWorldCount, 0.05, fLower, fUpper)
            End If
            swOut.WriteLine(sFile & vbTab & sGroup & vbTab & sJournal & vbTab & iYear & vbTab & Format(fLower, "0.0000") & vbTab & Format(fCurrentP, "0.0000") & vbTab & Format(fUpper, "0.0000") & vbTab & iCurrentGroupCount & vbTab & iCurrentWorldCount)
        End If
    End Sub

End Module
