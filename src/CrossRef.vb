' Turns folders of Crossref JSON files, one record per line, into a single tab-separated text file
' with one row per record. The folder routine writes the header row, then hands every matching
' file to the per-file routine, which appends rows through the same shared StreamWriter and
' returns how many it wrote. Each field is pulled out of the raw line with s_GetJsonValue, and
' text fields are unescaped by ConvertUnicodeExceptDoubleQuotes before they are joined. The folder
' routine must open and close the writer around the per-file calls, because the per-file routine
' only writes to it.
Option Strict On

Module CrossRef

    Public Function i_CrossRefJsonConvertFolderToText(ByRef sCrossRefJsonFolder As String, _
                                                      ByRef sFileNamePattern As String, _
                                                      ByRef sQueryText As String, _
                                                      ByRef sSaveFile As String, _
                                                                      ByRef frmSearch As Search) As Integer
        ' An empty match list gives UBound -1, so the function returns 0 before the output file is
        ' created or overwritten.
        Dim sCrossRefFiles() As String = System.IO.Directory.GetFiles(sCrossRefJsonFolder, sFileNamePattern)
        If UBound(sCrossRefFiles) < 0 Then Return 0

        ' Any existing file at sSaveFile is overwritten; the writer is shared by every per-file
        ' call below and is flushed only by the Close after the loop.
        Dim swCrossRef As IO.StreamWriter = New IO.StreamWriter(sSaveFile)
        ' There are 20 columns, in the same order as the row built in
        ' i_CrossRefJsonConvertFileToText. The "Authors" column receives the author count, and
        ' "AuthorNames" receives the name text.
        swCrossRef.WriteLine("AlternativeId" & vbTab & _
                             "Title" & vbTab & _
                             "Publication" & vbTab & _
                             "ISSN/ISBN" & vbTab & _
                             "Vol" & vbTab & _
                             "Issue" & vbTab & _
                             "PageRange" & vbTab & _
                             "Type" & vbTab & _
                             "Authors" & vbTab & _
                             "Doi" & vbTab & _
                             "DatePublishedPrint" & vbTab & _
                             "Publisher" & vbTab & _
                             "ReferenceCount" & vbTab & _
                             "CitedBy" & vbTab & _
                             "AuthorNames" & vbTab & _
                             "FirstAuthorAffiliation" & vbTab & _
                             "CreatedDateTime" & vbTab & _
                             "IndexedDateTime" & vbTab & _
                             "Subjects" & vbTab & _
                             "Source")

        Dim iTotalRecordsFound As Integer
        For i As Integer = 0 To UBound(sCrossRefFiles)
            ' The running total adds the rows each file wrote; lines that the per-file routine
            ' skips add nothing.
            iTotalRecordsFound = iTotalRecordsFound + i_CrossRefJsonConvertFileToText(sCrossRefFiles(i), sQueryText, swCrossRef)
            ' The title updates only on files 0, 10, 20 and so on, showing zero-based indexes.
            ' With 25 files it shows 0/24, 10/24 and 20/24.
            If i Mod 10 = 0 Then
                frmSearch.Text = CStr(iTotalRecordsFound) & " records by file " & CStr(i) & "/" & CStr(UBound(sCrossRefFiles))
            End If
            ' DoEvents runs after every file, so the form stays responsive during a long folder.
            Application.DoEvents()
        Next i

        swCrossRef.Close()

        Return iTotalRecordsFound
    End Function

    Public Function i_CrossRefJsonConvertFileToText(ByRef sCrossRefJsonFile As String, _
                                                        ByRef sQueryText As String, _
                                                        ByRef swOut As System.IO.StreamWriter) As Integer
        ' Every top-level lookup in a line starts searching at offset 8, and the end bound is the
        ' line length.
        Const cAuthorPos0 As Integer = 8 '8 works for current position in " {"abstract":null,"author": [ "
        Dim sAuthors As String
        Dim iCurrentPos As Integer

        'Reading back in to look for author names that need to end up in quotes
        'and things like Doi pub dates (etc) that aren't at the current position
        Dim srCrossRefJson As New System.IO.StreamReader(sCrossRefJsonFile)
        Dim sLine As String = srCrossRefJson.ReadLine
        Dim iRecordCount As Integer
        Do While Not sLine Is Nothing
            ' Lines shorter than 18 characters, such as blank lines or bare brackets, are skipped
            ' and not counted as records.
            If sLine.Length >= (cAuthorPos0 + 10) Then
                iCurrentPos = sLine.Length

                'It has to work for the start of line
                sAuthors = s_GetJsonValue(sLine, "author", cAuthorPos0, iCurrentPos)
                ' Trim(Chr(34)) removes the surrounding double quotes. Volume, issue, page, type
                ' and DOI below are written exactly as the lookup returns them.
                Dim sAlternativeId As String = s_GetJsonValue(sLine, "alternative-id", cAuthorPos0, iCurrentPos).Trim(Chr(34))
                Dim sTitle As String = s_GetJsonValue(sLine, "title", cAuthorPos0, iCurrentPos).Trim(Chr(34))
                ConvertUnicodeExceptDoubleQuotes(sTitle)
                Dim sISSN_ISBN As String = s_GetJsonValue(sLine, "ISSN", cAuthorPos0, iCurrentPos).Trim(Chr(34))
                ' The ISBN is used only when no ISSN value came back, so both never appear
                ' together.
                If sISSN_ISBN = "" Then sISSN_ISBN = s_GetJsonValue(sLine, "ISBN", cAuthorPos0, iCurrentPos).Trim(Chr(34))
                Dim sPublication As String = s_GetJsonValue(sLine, "container-title", cAuthorPos0, iCurrentPos).Trim(Chr(34))
                ConvertUnicodeExceptDoubleQuotes(sPublication)
                Dim sVolume As String = s_GetJsonValue(sLine, "volume", cAuthorPos0, iCurrentPos)
                Dim sIssue As String = s_GetJsonValue(sLine, "issue", cAuthorPos0, iCurrentPos)
                Dim sPageRange As String = s_GetJsonValue(sLine, "page", cAuthorPos0, iCurrentPos)
                Dim sType As String = s_GetJsonValue(sLine, "type", cAuthorPos0, iCurrentPos)
                Dim sDoi As String = s_GetJsonValue(sLine, "DOI", cAuthorPos0, iCurrentPos)

                Dim sAuthorCount As String
                Dim sAllAuthors As String
                Dim sFirstAuthorAffiliation As String
                ' An author value of 6 characters or fewer is treated as having no authors, giving
                ' a count of "0" and empty name and affiliation columns.
                If sAuthors.Length > 6 Then 'authors do exist
                    ' The count is the number of {"given": occurrences, so an author entry without
                    ' a given key is not counted.
                    sAuthorCount = i_CountMatchingStringsInString(sAuthors, "{""given"":").ToString()
                    ' The family and given values are looked up inside the author block only, and
                    ' are joined as "family, given".
                    sAllAuthors = s_GetJsonValue(sAuthors, "family", 0, sAuthors.Length) & ", " & s_GetJsonValue(sAuthors, "given", 0, sAuthors.Length)
                    sFirstAuthorAffiliation = s_GetJsonValue(sAuthors, "affiliation", 0, sAuthors.Length)
                    If sFirstAuthorAffiliation.Length > 0 Then
                        ' The affiliation block is searched again for its "name" value, and the
                        ' quotes are trimmed.
                        sFirstAuthorAffiliation = s_GetJsonValue(sFirstAuthorAffiliation, "name", 0, sFirstAuthorAffiliation.Length).Trim(Chr(34))
                    End If
                    ConvertUnicodeExceptDoubleQuotes(sAllAuthors)
                    ConvertUnicodeExceptDoubleQuotes(sFirstAuthorAffiliation)
                Else
                    sAuthorCount = "0"
                    sAllAuthors = ""
                    sFirstAuthorAffiliation = ""
                End If
                Dim sIsReferencedByCount As String = s_GetJsonValue(sLine, "is-referenced-by-count", cAuthorPos0, iCurrentPos)
                Dim sSource As String = s_GetJsonValue(sLine, "source", cAuthorPos0, iCurrentPos)
                ' A source equal to "Crossref" is blanked, so the Source column only shows other
                ' values.
                If sSource = "Crossref" Then sSource = ""
                Dim sPrintPublishedDate As String = ""
                Dim sCheckPrintPublishedDate As String = s_GetJsonValue(sLine, "published-print", cAuthorPos0, iCurrentPos)
                If sCheckPrintPublishedDate <> "" Then
                    ' The date text is taken from between "date-parts":[[ and ]]. For example,
                    ' [[2019,5,3]] yields "2019,5,3".
                    Dim sDates As String = s_TextInMiddle(sCheckPrintPublishedDate, """date-parts"":[[", "]]")
                    If sDates <> "" AndAlso sDates <> "null" Then
                        ' Commas decide the format: "2019" becomes 2019-07-02, "2019,5" becomes
                        ' 2019-5-01, and "2019,5,3" becomes 2019-5-3. Parts are not zero-padded,
                        ' and three or more commas leave the date empty.
                        Select Case i_CountMatchingCharsInString(sDates, ",")
                            Case 0 'only a year
                                sPrintPublishedDate = sDates & "-07-02" 'mid-year, from a year to half way through will be correct
                            Case 1 'year and month 
                                sPrintPublishedDate = sDates.Replace(",", "-") & "-01" 'start of month will be correct for any month
                            Case 2 'year, month and date (hopefully!)
                                sPrintPublishedDate = sDates.Replace(",", "-")
                        End Select
                    End If
                End If
                Dim sPublisher As String = s_GetJsonValue(sLine, "publisher", cAuthorPos0, iCurrentPos)
                ConvertUnicodeExceptDoubleQuotes(sPublisher)
                Dim sReferencesCount As String = s_GetJsonValue(sLine, "reference-count", cAuthorPos0, iCurrentPos)
                ' The separators "," between subjects become | and the remaining quotes are
                ' dropped. For example, "Biology","Ecology" becomes Biology|Ecology.
                Dim sSubjects As String = s_GetJsonValue(sLine, "subject", cAuthorPos0, iCurrentPos).Replace("""" & "," & """", "|").Replace("""", "")
                ' This is the first date-time the lookup finds from offset 8 in the line. The
                ' created date-time, by contrast, is searched only inside the created block.
                Dim sIndexedDateTime As String = s_GetJsonValue(sLine, "date-time", cAuthorPos0, iCurrentPos)

                Dim sCreated As String = s_GetJsonValue(sLine, "created", cAuthorPos0, iCurrentPos)
                Dim sCreatedDateTime As String
                If sCreated.Length > 6 Then sCreatedDateTime = s_GetJsonValue(sCreated, "date-time", 0, sCreated.Length) Else sCreatedDateTime = ""
                Dim s_Text As String = sAlternativeId & vbTab & _
                                        sTitle & vbTab & _
                                        sPublication & vbTab & _
                                        sISSN_ISBN & vbTab & _
                                        sVolume & vbTab & _
                                        sIssue & vbTab & _
                                        sPageRange & vbTab & _
                                        sType & vbTab & _
                                        sAuthorCount & vbTab & _
                                        sDoi & vbTab & _
                                        sPrintPublishedDate & vbTab & _
                                        sPublisher & vbTab & _
                                        sReferencesCount & vbTab & _
                                        sIsReferencedByCount & vbTab & _
                                        sAllAuthors & vbTab & _
                                        sFirstAuthorAffiliation & vbTab & _
                                        sCreatedDateTime & vbTab & _
                                        sIndexedDateTime & vbTab & _
                                        sSubjects & vbTab & _
                                        sSource
                swOut.WriteLine(s_Text)
                ' Only rows actually written are counted, and this count is returned to the folder
                ' routine.
                iRecordCount = iRecordCount + 1
            End If
            sLine = srCrossRefJson.ReadLine
        Loop

        srCrossRefJson.Close()

        Return iRecordCount
    End Function

    ''' <summary>
    ''' Changes sText in place. The order is: unescape, then pass through s_StripLfCrTab, then swap
    ''' double quotes for single quotes, so the value cannot break a tab-separated row.
    ''' </summary>
    Sub ConvertUnicodeExceptDoubleQuotes(ByRef sText As String)

        If sText Is Nothing OrElse sText.Length < 6 Then Exit Sub 'Nothing to tidy up
        If sText.IndexOf("\u") < 0 Then Exit Sub

        sText = s_StripLfCrTab(System.Text.RegularExpressions.Regex.Unescape(sText))

        If sText.IndexOf("""") >= 0 Then 'Have to change double quotes to single else they will spoil the tab-separated file
            sText = sText.Replace("""", "'")
        End If

    End Sub

End Module
