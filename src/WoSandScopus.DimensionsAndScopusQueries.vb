' Turns JSON publication search results into tab-delimited rows, fetches a session id from the
' citation-index login service, and writes and indexes files of subject-code queries.
' i_DimensionsConvertJsonToTabDelimited reads a file of search replies, and
' DimensionsConvertJsonToTabDelimitedBulk reads a file with one JSON record per line; both take
' fields out as text with the twitter JSON helpers rather than with a JSON parser. Both write to a
' StreamWriter the caller opens and closes. The bulk rows line up with the header written by
' DimensionsWriteHeaderBulk. The query builders and field-code lookups all take their subject
' names from s_ScopusCategoryName.
Imports System.IO
Imports System.Xml
Imports System.Windows.Forms
Imports System.Text
Imports System.Net


Partial Module WoSandScopus
    ''' <summary>
    ''' Returns how many publication rows it wrote for the whole file and sets iResultsAvailable
    ''' from the reply's total_count. Fields are found by scanning each line as text, so each
    ''' publication must lie on one line.
    ''' </summary>
    Public Function i_DimensionsConvertJsonToTabDelimited(ByRef sDimJsonFile As String, ByRef sQuery As String, ByRef swSaveFile As StreamWriter, bOneResultPerQuery As Boolean, ByRef iResultsAvailable As Integer, ByRef frmSearch As Search) As Integer
        'This basically works but for only for a few article fields.

        Dim sPubId As String, sJnlId As String, sJnl As String
        Dim sTitle As String, sYear As String, sVolume As String, sIssue As String, sPages As String
        Dim sType As String, sSubType As String, sCategoryIds As String, sDoi As String, sAuthorsId As String
        Dim sAbstract As String, sKeywords As String
        Dim sNumCitations As String, sUsageScore As String, sHIndex As String, sNumRefs As String, sNumAuthors As String
        Dim sAuthorsGiven As String, sAuthorsFamily As String, sAuthorsIds2 As String, sAuth As String, sAffiliations As String
        Dim sResearchers As String, sAuthFirstNames As String
        Dim iResultsExtracted As Integer


        ' The reader is closed only after the last line has been read, so the file stays open for
        ' the whole conversion.
        Dim srDimJsonFile As New StreamReader(sDimJsonFile)
        Dim sTextLine As String = srDimJsonFile.ReadLine
        Dim iPos As Integer, iPos2 As Integer
        Dim sStats As String, sJson As String, sField As String
        Dim iPosArray As Integer, iArrayStart As Integer, iArrayEnd As Integer



        ' Starts at zero so that a file with no _stats block reports no available results.
        iResultsAvailable = 0
        While Not sTextLine Is Nothing
            'Get the bit of text to convert
            If sTextLine.IndexOf("_stats") > 0 Then 'Need to get total available
                ' IndexOf > 0 above means a line that starts with _stats is not matched. The total
                ' is read from inside the _stats object, not from the whole line.
                sJson = "_stats"
                sStats = twitter.s_GetJsonValue(sTextLine, sJson, 1, sTextLine.Length)
                Try
                    sField = "total_count"
                    ' Val turns a missing or non-numeric count into 0. If the lookup throws, the
                    ' empty Catch leaves the earlier value in place.
                    iResultsAvailable = CInt(Val(twitter.s_GetJsonValue(sStats, sField, 0, sStats.Length - 1)))
                Catch ex As Exception
                End Try
            End If

            ' Shorter lines cannot hold the publications array and are skipped.
            If sTextLine.Length > 40 Then

                iPosArray = sTextLine.IndexOf("""publications"": [")
                If iPosArray > 0 Then
                    ' 17 is the length of the marker "publications": [ so the search for the first
                    ' record starts just past the opening bracket.
                    iPosArray += 17
                    Call DimensionsPublicationStartAndEnd(sTextLine, iPosArray, iArrayStart, iArrayEnd)
                    ' DimensionsPublicationStartAndEnd sets the span of one record, and every
                    ' field lookup below is limited to iArrayStart to iArrayEnd so values from
                    ' neighbouring records are not picked up. A negative iArrayStart ends the
                    ' loop.
                    While iArrayStart >= 0  'Need to define iArrayStart and iArrayEnd
                        sJson = """id"": ""pub."
                        ' The pub. prefix is part of the search marker, so it is put back on a
                        ' non-empty result: for "id": "pub.123" the text between marker and quote
                        ' is 123, which becomes pub.123.
                        sPubId = modBasicFileOperations.s_TextInMiddle(sTextLine, sJson, """", iArrayStart, iArrayEnd)
                        If sPubId <> "" Then sPubId = "pub." & sPubId
                        sJson = "year"
                        sYear = twitter.s_GetJsonValue(sTextLine, sJson, iArrayStart, iArrayEnd)
                        sJson = "journal"
                        ' The journal object is taken out first so its own title and id can be
                        ' read inside it.
                        sStats = twitter.s_GetJsonValue(sTextLine, sJson, iArrayStart, iArrayEnd)
                        If sStats <> "" Then
                            sJson = "title"
                            sJnl = twitter.s_GetJsonValue(sStats, sJson, 0, sStats.Length)
                            sJson = "id"
                            sJnlId = twitter.s_GetJsonValue(sStats, sJson, 0, sStats.Length)
                        Else
                            sJnl = ""
                            sJnlId = ""
                        End If
                        sJson = "title"
                        sTitle = twitter.s_GetJsonValue(sTextLine, sJson, iArrayStart, iArrayEnd)
                        ' The journal's nested title can be the first "title" in the record; when
                        ' the first match equals the journal name, the last title in the record is
                        ' used as the article title.
                        If sTitle = sJnl Then
                            sJson = "title"
                            sTitle = twitter.s_GetJsonValueLast(sTextLine, sJson, iArrayStart, iArrayEnd)
                        End If
                        sJson = "volume"
                        sVolume = twitter.s_GetJsonValue(sTextLine, sJson, iArrayStart, iArrayEnd)

                        sJson = "issue"
                        sIssue = twitter.s_GetJsonValue(sTextLine, sJson, iArrayStart, iArrayEnd)
                        sJson = "pages"
                        sPages = twitter.s_GetJsonValue(sTextLine, sJson, iArrayStart, iArrayEnd)
                        sJson = "doi"
                        sDoi = twitter.s_GetJsonValue(sTextLine, sJson, iArrayStart, iArrayEnd)
                        sJson = "type"
                        sType = twitter.s_GetJsonValue(sTextLine, sJson, iArrayStart, iArrayEnd)
                        sJson = "times_cited"
                        sNumCitations = twitter.s_GetJsonValue(sTextLine, sJson, iArrayStart, iArrayEnd)

                        'Could extract author_affiliations as an array
                        sJson = "author_affiliations"
                        sAffiliations = twitter.s_GetJsonValue(sTextLine, sJson, iArrayStart, iArrayEnd)
                        ' Records without author_affiliations fall back to the researchers array,
                        ' which is split the same way.
                        If sAffiliations = "" Then
                            sJson = "researchers"
                            sAffiliations = twitter.s_GetJsonValue(sTextLine, sJson, iArrayStart, iArrayEnd)
                        End If
                        sAuthFirstNames = ""
                        sAuthorsId = ""
                        sAuth = ""
                        If sAffiliations <> "" Then
                            iPos = sAffiliations.IndexOf("{")
                            ' Walks the array one "{" at a time; each segment runs to the next
                            ' brace or to the end of the text, and the names and ids are searched
                            ' only inside that segment.
                            While iPos >= 0
                                ' Searching from iPos + 5 skips the current brace so the same
                                ' position is not found again.
                                iPos2 = sAffiliations.IndexOf("{", iPos + 5)
                                If iPos2 < 0 Then iPos2 = sAffiliations.Length
                                sJson = "first_name"
                                sAuthorsGiven = twitter.s_GetJsonValue(sAffiliations, sJson, iPos, iPos2)
                                sJson = "last_name"
                                sAuthorsFamily = twitter.s_GetJsonValue(sAffiliations, sJson, iPos, iPos2)
                                sJson = "researcher_id"
                                sAuthorsIds2 = twitter.s_GetJsonValue(sAffiliations, sJson, iPos, iPos2)
                                If sAuthorsIds2 = "" Then
                                    sJson = "id"
                                    sAuthorsIds2 = twitter.s_GetJsonValue(sAffiliations, sJson, iPos, iPos2)
                                End If
                                ' Segments with no last_name, such as nested objects, add nothing,
                                ' so the three lists keep the same number of entries and stay
                                ' aligned: two authors give Ann Lee|Bo Chen, with first names
                                ' Ann|Bo.
                                If sAuthorsFamily <> "" Then
                                    If sAuth = "" Then
                                        sAuthFirstNames = sAuthorsGiven
                                        sAuth = sAuthorsGiven & " " & sAuthorsFamily
                                        sAuthorsId = sAuthorsIds2
                                    Else
                                        sAuthFirstNames = sAuthFirstNames & "|" & sAuthorsGiven
                                        sAuth = sAuth & "|" & sAuthorsGiven & " " & sAuthorsFamily
                                        sAuthorsId = sAuthorsId & "|" & sAuthorsIds2
                                    End If
                                End If

                                ' Ends the walk once the last segment, which ran to the end of the
                                ' text, has been read.
                                If iPos2 = sAffiliations.Length Then
                                    iPos = -1
                                Else
                                    iPos = iPos2
                                End If
                            End While
                        End If
                        sJson = "research_org_country_names"
                        ' Country names go in the column after the organisation names. Quoted
                        ' items "UK", "France" become "UK|France" and then UK|France once the
                        ' quotes are removed.
                        sNumAuthors = twitter.s_GetJsonValue(sTextLine, sJson, iArrayStart, iArrayEnd)
                        If sNumAuthors.IndexOf(", ") > 0 Then sNumAuthors = sNumAuthors.Replace("""" & ", " & """", "|")
                        sNumAuthors = sNumAuthors.Replace("""", "")

                        sJson = "altmetric"
                        sUsageScore = twitter.s_GetJsonValue(sTextLine, sJson, iArrayStart, iArrayEnd)
                        sJson = "relative_citation_ratio"
                        sHIndex = twitter.s_GetJsonValue(sTextLine, sJson, iArrayStart, iArrayEnd)

                        sJson = "open_access"
                        sNumRefs = twitter.s_GetJsonValue(sTextLine, sJson, iArrayStart, iArrayEnd)

                        sJson = "category_for"
                        sResearchers = twitter.s_GetJsonValue(sTextLine, sJson, iArrayStart, iArrayEnd)
                        ' category_for is tried first, then FOR. Each category segment starts at
                        ' an "id" key, and only its name is kept, pipe-separated.
                        If sResearchers = "" Then
                            sJson = "FOR"
                            sResearchers = twitter.s_GetJsonValue(sTextLine, sJson, iArrayStart, iArrayEnd)
                        End If

                        sCategoryIds = ""
                        If sResearchers <> "" Then
                            iPos = sResearchers.IndexOf("""id""")
                            While iPos >= 0
                                iPos2 = sResearchers.IndexOf("""id""", iPos + 5)
                                If iPos2 < 0 Then iPos2 = sResearchers.Length
                                If sCategoryIds = "" Then
                                    sJson = "name"
                                    sCategoryIds = twitter.s_GetJsonValue(sResearchers, sJson, iPos, iPos2)
                                Else
                                    sJson = "name"
                                    sCategoryIds += "|" & twitter.s_GetJsonValue(sResearchers, sJson, iPos, iPos2)
                                End If

                                If iPos2 = sResearchers.Length Then
                                    iPos = -1
                                Else
                                    iPos = iPos2
                                End If
                            End While
                        End If

                        sJson = "research_orgs"
                        sStats = twitter.s_GetJsonValue(sTextLine, sJson, iArrayStart, iArrayEnd)
                        Dim sCinNames As String = "", sCinCodesVB As String = ""
                        If sStats <> "" Then
                            ' Organisation names and ids are appended in the same pass, so the nth
                            ' name matches the nth id in the two pipe lists.
                            iPos = sStats.IndexOf("""id""")
                            While iPos >= 0
                                iPos2 = sStats.IndexOf("""id""", iPos + 5)
                                If iPos2 < 0 Then iPos2 = sStats.Length
                                If sCinNames = "" Then
                                    sJson = "name"
                                    sCinNames = twitter.s_GetJsonValue(sStats, sJson, iPos, iPos2)
                                    sJson = "id"
                                    sCinCodesVB = twitter.s_GetJsonValue(sStats, sJson, iPos, iPos2)
                                Else
                                    sJson = "name"
                                    sCinNames += "|" & twitter.s_GetJsonValue(sStats, sJson, iPos, iPos2)
                                    sJson = "id"
                                    sCinCodesVB += "|" & twitter.s_GetJsonValue(sStats, sJson, iPos, iPos2)
                                End If

                                If iPos2 = sStats.Length Then
                                    iPos = -1
                                Else
                                    iPos = iPos2
                                End If
                            End While
                        End If


                        sJson = "funders" 'this is quite like research_orgs
                        Dim sFundingArray As String = twitter.s_GetJsonValue(sTextLine, sJson, iArrayStart, iArrayEnd)
                        Dim sFunderNames As String = "", sFunderIds As String = ""
                        ' Funders use the same "id"-segment walk, giving aligned FunderNames and
                        ' FunderIds lists.
                        If sFundingArray <> "" Then
                            iPos = sFundingArray.IndexOf("""id""")
                            While iPos >= 0
                                iPos2 = sFundingArray.IndexOf("""id""", iPos + 5)
                                If iPos2 < 0 Then iPos2 = sFundingArray.Length
                                If sFunderNames = "" Then
                                    sJson = "name"
                                    sFunderNames = twitter.s_GetJsonValue(sFundingArray, sJson, iPos, iPos2)
                                    sJson = "id"
                                    sFunderIds = twitter.s_GetJsonValue(sFundingArray, sJson, iPos, iPos2)
                                Else
                                    sJson = "name"
                                    sFunderNames += "|" & twitter.s_GetJsonValue(sFundingArray, sJson, iPos, iPos2)
                                    sJson = "id"
                                    sFunderIds += "|" & twitter.s_GetJsonValue(sFundingArray, sJson, iPos, iPos2)
                                End If

                                If iPos2 = sFundingArray.Length Then
                                    iPos = -1
                                Else
                                    iPos = iPos2
                                End If
                            End While
                        End If

                        ' Field order: ids and bibliographic data, authors, organisation codes and
                        ' names, countries, relative_citation_ratio, altmetric, open_access,
                        ' category names, funders, and finally the query, so each row can be
                        ' traced back to the query that found it.
                        swSaveFile.WriteLine(sPubId & vbTab & sTitle & vbTab & sJnl & vbTab & sJnlId & vbTab & sVolume & vbTab & sIssue & vbTab & sPages & vbTab & sType & vbTab & sSubType & vbTab & sDoi & vbTab & sYear & vbTab & sAbstract & vbTab & sKeywords & vbTab & sNumCitations & vbTab & sAuth & vbTab & sAuthFirstNames & vbTab & sAuthorsId & vbTab _
                                & vbTab & sCinCodesVB & vbTab & sCinNames & vbTab & sNumAuthors & vbTab & sHIndex & vbTab & sUsageScore & vbTab & sNumRefs & vbTab & sCategoryIds & vbTab & sFunderNames & vbTab & sFunderIds & vbTab & sQuery)
                        iResultsExtracted += 1

                        ' Stops after the first record when only one result per query is wanted,
                        ' or when the last record reached the end of the line; otherwise the next
                        ' record is looked for from the end of this one.
                        If iArrayEnd = sTextLine.Length OrElse bOneResultPerQuery Then
                            iArrayStart = -1
                        Else
                            'Only a problem if 1 publication spans more than 1 line, can accomodate that later
                            Call DimensionsPublicationStartAndEnd(sTextLine, iArrayEnd, iArrayStart, iArrayEnd)
                        End If
                    End While
                End If
            End If
            sTextLine = srDimJsonFile.ReadLine
        End While
        srDimJsonFile.Close()
        ' The count covers every line in the file, so a file holding several replies gives the
        ' total over all of them.
        Return iResultsExtracted
    End Function

    ''' <summary>
    ''' Adds to iResultsExtracted rather than resetting it, so a caller can add up counts over
    ''' several bulk files.
    ''' </summary>
    Private Sub DimensionsConvertJsonToTabDelimitedBulk(ByRef sDimJsonFile As String, ByRef swSaveFile As StreamWriter, ByRef iResultsExtracted As Integer, ByRef frmSearch As Search)
        'This basically works but for only for a few article fields

        Dim sDimensionsID As String, sJnl As String, sJnlId As String, sStatus As String
        Dim sTitle As String, sYear As String, sVolume As String, sIssue As String, sPages As String
        Dim sType As String, sSubType As String, sCategoryIds As String, sDoi As String, sAbstract As String
        Dim sNumCitations As String, sStats As String
        Dim sAuthorsGiven As String, sAuthorsFamily As String, sAuthorsIds2 As String, sAuth As String, sAffiliations As String
        Dim sResearchers As String, sAuthorsId As String, sAuthFirstNames As String
        Dim iStartPos As Integer, iEndPos As Integer
        Dim iPos As Integer, iPos2 As Integer

        Dim srDimJsonFile As New StreamReader(sDimJsonFile)
        ' Each line is handled as a complete JSON record.
        Dim sTextLine As String = srDimJsonFile.ReadLine
        While Not sTextLine Is Nothing
            iStartPos = 1
            ' DoEvents is called on every line so the form keeps responding during long files.
            Application.DoEvents()
            iEndPos = sTextLine.Length - 1
            ' An empty line would make iEndPos -1, so it is set to the length, 0. Such lines are
            ' skipped anyway by the length test below.
            If iEndPos < 0 Then iEndPos = sTextLine.Length
            If sTextLine.Length > 30 Then
                'Get status first - only save if active
                sStatus = twitter.s_GetJsonValue(sTextLine, "status", iStartPos, iEndPos)
                ' Only records whose status is active are written or counted.
                If sStatus = "active" Then
                    sDimensionsID = twitter.s_GetJsonValue(sTextLine, "id", iStartPos, iEndPos)
                    sType = twitter.s_GetJsonValue(sTextLine, "publication_type", iStartPos, iEndPos)
                    sDoi = twitter.s_GetJsonValue(sTextLine, "doi", iStartPos, iEndPos)
                    sTitle = twitter.s_GetJsonValue(sTextLine, "title", iStartPos, iEndPos)
                    sYear = twitter.s_GetJsonValue(sTextLine, "year", iStartPos, iEndPos)
                    sStats = twitter.s_GetJsonValue(sTextLine, "journal", iStartPos, iEndPos)
                    If sStats <> "" Then
                        sJnl = twitter.s_GetJsonValue(sStats, "title", 0, sStats.Length)
                        sJnlId = twitter.s_GetJsonValue(sStats, "id", 0, sStats.Length)
                    Else
                        sJnl = ""
                        sJnlId = ""
                    End If
                    sVolume = twitter.s_GetJsonValue(sTextLine, "volume", iStartPos, iEndPos)
                    sIssue = twitter.s_GetJsonValue(sTextLine, "issue", iStartPos, iEndPos)
                    sPages = twitter.s_GetJsonValue(sTextLine, "pages", iStartPos, iEndPos)
                    sNumCitations = twitter.s_GetJsonValue(sTextLine, "times_cited", iStartPos, iEndPos)
                    ' Author data is cut from author_affiliations up to the first "}]," so that
                    ' later arrays in the record are not read as authors.
                    sAffiliations = modBasicFileOperations.s_TextInMiddle(sTextLine, "author_affiliations", "}],", iStartPos, iEndPos)

                    'I think needs to be cut down to the correct field, and then parsed
                    sAuthFirstNames = ""
                    sAuthorsId = ""
                    sAuth = ""
                    If sAffiliations <> "" Then
                        iPos = sAffiliations.IndexOf("{""first_name""")
                        While iPos >= 0
                            ' Each author segment starts at {"first_name" and runs to the next one
                            ' or to the end of the cut text.
                            iPos2 = sAffiliations.IndexOf("{""first_name""", iPos + 5)
                            If iPos2 < 0 Then iPos2 = sAffiliations.Length
                            sAuthorsGiven = twitter.s_GetJsonValue(sAffiliations, "first_name", iPos, iPos2)
                            sAuthorsFamily = twitter.s_GetJsonValue(sAffiliations, "last_name", iPos, iPos2)
                            sAuthorsIds2 = twitter.s_GetJsonValue(sAffiliations, "researcher_id", iPos, iPos2)
                            If sAuthorsIds2 = "" Then
                                sAuthorsIds2 = twitter.s_GetJsonValue(sAffiliations, "id", iPos, iPos2)
                            End If
                            ' Unlike the search-reply converter, an author is added even with an
                            ' empty last name, so every author segment gives one entry in each
                            ' list.
                            If sAuth = "" Then
                                sAuthFirstNames = sAuthorsGiven
                                sAuth = sAuthorsGiven & " " & sAuthorsFamily
                                sAuthorsId = sAuthorsIds2
                            Else
                                sAuthFirstNames = sAuthFirstNames & "|" & sAuthorsGiven
                                sAuth = sAuth & "|" & sAuthorsGiven & " " & sAuthorsFamily
                                sAuthorsId = sAuthorsId & "|" & sAuthorsIds2
                            End If

                            If iPos2 = sAffiliations.Length Then
                                iPos = -1
                            Else
                                iPos = iPos2
                            End If
                        End While
                    End If

                    ' The "for" array gives the research categories; each entry is written as id
                    ' then name, for example 0601 Biochemistry|0604 Genetics.
                    sResearchers = twitter.s_GetJsonValue(sTextLine, "for", iStartPos, iEndPos)

                    sCategoryIds = ""
                    If sResearchers <> "" Then
                        iPos = sResearchers.IndexOf("""id""")
                        While iPos >= 0
                            iPos2 = sResearchers.IndexOf("""id""", iPos + 5)
                            If iPos2 < 0 Then iPos2 = sResearchers.Length
                            ' sAuthorsGiven is reused here to hold the category id.
                            sAuthorsGiven = twitter.s_GetJsonValue(sResearchers, "id", iPos, iPos2)
                            If sCategoryIds = "" Then
                                sCategoryIds = sAuthorsGiven & " " & twitter.s_GetJsonValue(sResearchers, "name", iPos, iPos2)
                            Else
                                sCategoryIds += "|" & sAuthorsGiven & " " & twitter.s_GetJsonValue(sResearchers, "name", iPos, iPos2)
                            End If

                            If iPos2 = sResearchers.Length Then
                                iPos = -1
                            Else
                                iPos = iPos2
                            End If
                        End While
                    End If

                    ' The concepts array is flattened: "protein","cell" becomes protein|cell.
                    ' sResearchers is reused to hold this list, and it is written in the Concepts
                    ' column.
                    Dim sAbstracts As String = twitter.s_GetJsonValue(sTextLine, "concepts", iStartPos, iEndPos)
                    If sAbstracts <> "" Then
                        sResearchers = sAbstracts.Replace("""," & """", "|").Replace("""", "")
                    Else
                        sResearchers = ""
                    End If


                    ' Writes eighteen columns in the same order as DimensionsWriteHeaderBulk, so a
                    ' bulk file should start with that header.
                    swSaveFile.WriteLine(sDimensionsID & vbTab & sTitle & vbTab & sJnl & vbTab & sJnlId & vbTab & sVolume & vbTab & sIssue & vbTab & sPages & vbTab & sType & vbTab & sSubType & vbTab & sDoi & vbTab & sYear & vbTab & sAbstract & vbTab & sResearchers & vbTab & sNumCitations & vbTab &
                                         sAuth & vbTab & sAuthFirstNames & vbTab & sAuthorsId & vbTab & sCategoryIds)
                    iResultsExtracted += 1
                End If
            End If
            sTextLine = srDimJsonFile.ReadLine
        End While
        srDimJsonFile.Close()

    End Sub

    ''' <summary>
    ''' These column names match, one for one, the fields of each row written by
    ''' DimensionsConvertJsonToTabDelimitedBulk.
    ''' </summary>
    Private Sub DimensionsWriteHeaderBulk(ByRef swSaveFile As StreamWriter)
        swSaveFile.WriteLine("DimensionsID" & vbTab & "Title" & vbTab & "Journal" & vbTab & "J.ID" & vbTab & "Vol" & vbTab & "Issue" & vbTab & "Pages" & vbTab & "Type" & vbTab & "Subtype" & vbTab & "Doi" & vbTab & "PubYear" & vbTab & "Abstract" & vbTab & "Concepts" & vbTab &
                             "CitedBy" & vbTab & "AuthorNames" & vbTab & "AuthorFirstNames" & vbTab & "AuthorIDs" & vbTab & "FOR")
    End Sub

    ''' <summary>
    ''' Delegates to SoapRequestTest; the session id comes back through sSID.
    ''' </summary>
    Public Sub AuthenticateWosRequests(ByRef sUserName As String, ByRef sPassword As String, ByRef sSID As String)
        SoapRequestTest(sUserName, sPassword, sSID)
    End Sub

    Public Sub SoapRequestTest(ByRef sUserName As String, ByRef sPassword As String, ByRef sSID As String)
        'https://developer.clarivate.com/content/token-authentication

        'This is from a search engine someone sent

        Dim byteArray() As Byte = System.Text.Encoding.UTF8.GetBytes(sUserName & ":" & sPassword)
        ' Basic authentication sends Base64 of user:password; for example a:b becomes YTpi.
        Dim sAuthHeader As String = Convert.ToBase64String(byteArray)

        Dim HttpWReq As System.Net.WebRequest
        Dim HttpWResp As System.Net.WebResponse
        Dim ReqStream As System.IO.Stream
        Dim sr As System.IO.StreamReader

        Dim postData2 As String
        postData2 = "<?xml version=""1.0"" encoding=""utf-8""?>"
        postData2 += "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"">"
        postData2 += "<soapenv:Header/>"
        postData2 += "<soapenv:Body>"
        ' The password is put into the SOAP body as given, with no XML escaping.
        postData2 += "<ns:getAuth> <delisId>id</delisId> <password>" & sPassword & "</password> </ns:getAuth>"
        postData2 += "</soapenv:Body>"
        postData2 += "</soapenv:Envelope>"

        Try
            ' The body is encoded as UTF-8 first so ContentLength counts bytes, not characters.
            Dim byteData As Byte() = System.Text.Encoding.UTF8.GetBytes(postData2)

            'Changed to the following new gateway in Dec 2019
            HttpWReq = System.Net.WebRequest.Create("https://search.webofknowledge.com/esti/wokmws/ws/WOKMWSAuthenticate")
            HttpWReq.Headers.Add("SOAPAction", "")

            HttpWReq.Headers.Add("Authorization", "Basic " & sAuthHeader)

            HttpWReq.ContentType = "text/xml; charset=utf-8"
            ' The length must be set before GetRequestStream, and the bytes written must match it.
            HttpWReq.ContentLength = byteData.Length

            HttpWReq.Method = "POST"
            ReqStream = HttpWReq.GetRequestStream()
            ReqStream.Write(byteData, 0, byteData.Length)
            ReqStream.Close()

            ' GetResponse sends the request and waits for the reply.
            HttpWResp = HttpWReq.GetResponse()
            ReqStream = HttpWResp.GetResponseStream()
            sr = New System.IO.StreamReader(ReqStream)
            Dim strResponse As String = sr.ReadToEnd()
            ' The session id is the text of the reply's <return> element.
            sSID = s_ExtractTextBetweenTwoStrings(strResponse, "<return>", "</return>")

            ReqStream.Close()
            sr.Close()
            HttpWResp.Close()

        Catch e As WebException
            ' Only WebException is caught: the error is shown and sSID keeps its earlier value.
            ' Other exceptions reach the caller.
            MsgBox(e.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one file per subject code from iFirstCat to iLastCat, named code, subject name and
    ''' year or year range. Each line is subjmain(code), then the main query, three tabs and a year,
    ''' one line per year.
    ''' </summary>
    Public Sub MakeScopusQueries(ByVal iFirstCat As Integer, ByVal iLastCat As Integer, ByVal iFirstYear As Integer, ByVal iLastYear As Integer, ByVal bExcludeGenericFields As Boolean, ByVal bIncludeMultidisciplnary As Boolean, ByVal sMainQuery As String, ByVal sSavePath As String)
        Dim i As Integer, iYear As Integer
        Dim sSubjectName As String
        Dim swSaveFile As StreamWriter

        ' Code 1000 is handled first, outside the main range, and only when its name lookup gives
        ' a non-empty name.
        If bIncludeMultidisciplnary = True Then
            sSubjectName = s_ScopusCategoryName(1000)
            If sSubjectName <> "" Then
                If iFirstYear = iLastYear Then
                    swSaveFile = New StreamWriter(sSavePath & "\" & 1000 & " " & sSubjectName & " " & CStr(iFirstYear) & ".txt")
                Else
                    swSaveFile = New StreamWriter(sSavePath & "\" & 1000 & " " & sSubjectName & " " & CStr(iFirstYear) & "-" & CStr(iLastYear) & ".txt")
                End If

                For iYear = iFirstYear To iLastYear
                    ' For years 2010 to 2011 the file gets two lines, ending in 2010 and 2011.
                    swSaveFile.WriteLine("subjmain(1000) " & sMainQuery & vbTab & vbTab & vbTab & CStr(iYear))
                Next iYear
                swSaveFile.Close()
                Application.DoEvents()

            End If
        End If

        For i = iFirstCat To iLastCat

            '2509, 2918, 3323 and 3699 from scopus in Jan 2016. 3699 Other health professions. 2918 is "medicine". 3323 is Medicine (miscellaneous).
            If i <> 2509 And i <> 2918 And i <> 3323 And i <> 3699 Then
                ' Codes ending in 00 are the general code of each broad field; they are skipped
                ' only when bExcludeGenericFields is set. Codes with no name are skipped too.
                If bExcludeGenericFields = False OrElse i Mod 100 <> 0 Then

                    sSubjectName = s_ScopusCategoryName(i)
                    If sSubjectName <> "" Then
                        If iFirstYear = iLastYear Then
                            swSaveFile = New StreamWriter(sSavePath & "\" & CStr(i) & " " & sSubjectName & " " & CStr(iFirstYear) & ".txt")
                        Else
                            swSaveFile = New StreamWriter(sSavePath & "\" & CStr(i) & " " & sSubjectName & " " & CStr(iFirstYear) & "-" & CStr(iLastYear) & ".txt")
                        End If

                        For iYear = iFirstYear To iLastYear
                            swSaveFile.WriteLine("subjmain(" & CStr(i) & ") " & sMainQuery & vbTab & vbTab & vbTab & CStr(iYear))
                        Next iYear
                        swSaveFile.Close()
                        Application.DoEvents()
                    End If
                End If
            End If
        Next i
    End Sub


    ''' <summary>
    ''' Like MakeScopusQueries but walks every broad field from 11 to 36 instead of a given range,
    ''' and writes SUBJMAIN in upper case.
    ''' </summary>
    Public Sub MakeAllScopusQueries(ByVal iFirstYear As Integer, ByVal iLastYear As Integer, ByVal bExcludeGenericFields As Boolean, ByVal bIncludeMultidisciplnary As Boolean, ByVal sMainQuery As String, ByVal sSavePath As String)
        Dim i As Integer, iYear As Integer, iField As Integer, iFromField As Integer, iToField As Integer
        Dim sSubjectName As String, sYears As String
        Dim swSaveFile As StreamWriter

        ' The file-name suffix is built once and shared by every file, for example " 2010.txt" or
        ' " 2010-2012.txt".
        If iFirstYear = iLastYear Then
            sYears = " " & CStr(iFirstYear) & ".txt"
        Else
            sYears = " " & CStr(iFirstYear) & "-" & CStr(iLastYear) & ".txt"
        End If
        If bIncludeMultidisciplnary = True Then
            swSaveFile = New StreamWriter(sSavePath & "\" & 1000 & " " & s_ScopusCategoryName(1000) & sYears)
            For iYear = iFirstYear To iLastYear
                swSaveFile.WriteLine("SUBJMAIN(1000) " & sMainQuery & vbTab & vbTab & vbTab & CStr(iYear))
            Next iYear
            swSaveFile.Close()
            Application.DoEvents()
        End If

        For i = 11 To 36
            iFromField = i * 100
            ' Each broad field i covers codes i*100 up to the last code given by
            ' i_FinalScopusCategory, for example from 1100 for broad field 11.
            iToField = i_FinalScopusCategory(iFromField)
            For iField = iFromField To iToField
                If bExcludeGenericFields = False OrElse iField Mod 100 <> 0 Then
                    sSubjectName = s_ScopusCategoryName(iField)
                    If sSubjectName <> "" Then
                        swSaveFile = New StreamWriter(sSavePath & "\" & CStr(iField) & " " & sSubjectName & sYears)
                        For iYear = iFirstYear To iLastYear
                            swSaveFile.WriteLine("SUBJMAIN(" & CStr(iField) & ") " & sMainQuery & vbTab & vbTab & vbTab & CStr(iYear))
                        Next iYear
                        swSaveFile.Close()
                        Application.DoEvents()
                    End If
                End If

            Next iField
        Next i
    End Sub

    ''' <summary>
    ''' Puts one query per named subject code into a single file, with no year; each line ends with
    ''' three tabs.
    ''' </summary>
    Public Sub MakeScopusQueriesInSingleFile(ByVal bExcludeGenericFields As Boolean, ByVal sMainQuery As String, ByVal sSaveFile As String)

        Dim i As Integer, iField As Integer, iFromField As Integer, iToField As Integer
        Dim sSubjectName As String
        Dim swSaveFile As New StreamWriter(sSaveFile)

        For i = 11 To 36
            ' The range starts at i*100 + 1, so the general x00 codes are never written, whatever
            ' bExcludeGenericFields is set to.
            iFromField = i * 100 + 1
            iToField = i_FinalScopusCategory(iFromField)
            For iField = iFromField To iToField
                If bExcludeGenericFields = False OrElse iField Mod 100 <> 0 Then
                    sSubjectName = s_ScopusCategoryName(iField)
                    If sSubjectName <> "" Then
                        swSaveFile.WriteLine("subjmain(" & CStr(iField) & ") " & sMainQuery & vbTab & vbTab & vbTab)
                    End If
                End If
            Next iField
        Next i
        swSaveFile.Close()
    End Sub

    ''' <summary>
    ''' A code is valid when s_ScopusCategoryName gives a non-empty name for it. Codes outside 1000
    ''' to 3616 are always invalid.
    ''' </summary>
    Public Function b_FieldCodeValid(ByVal iFieldCode As Integer) As Boolean
        Static bFieldValid(3616) As Boolean
        Static iNumValidFields As Integer 'Number of valid fields
        ' The table is built on the first call and kept in Static storage. If no code in the range
        ' has a name, the count stays 0 and the scan runs again on each call.
        If iNumValidFields = 0 Then
            For i = 1000 To 3616
                If s_ScopusCategoryName(i) <> "" Then
                    bFieldValid(i) = True
                    iNumValidFields += 1
                End If
            Next i
        End If
        ' The range check keeps the lookup inside the array, whose bounds are 0 to 3616.
        If iFieldCode < 1000 OrElse iFieldCode > 3616 Then
            Return False
        Else
            Return bFieldValid(iFieldCode)
        End If
    End Function

    ''' <summary>
    ''' Gives each narrow code a position from 1 up, in code order. Passing -1 returns how many
    ''' narrow codes there are.
    ''' </summary>
    Public Function i_NarrowFieldCodeOrder(ByVal iNarrowFieldCode As Integer) As Integer
        'This returns the number of the field within all fields.
        Static iFieldCodeOrder(3616) As Integer   'this stores the overall field code position - between 0 and iNumFieldCodes().  Is field 1000 there at the start or not?
        Static iNumNarrowFields As Integer 'Number of valid fields
        If iNumNarrowFields = 0 Then
            For i = 1000 To 3616
                ' Only valid codes whose last two digits are below 49 get a position. The general
                ' x00 codes pass this test, so 1100 is counted when it has a name.
                If i Mod 100 < 49 AndAlso b_FieldCodeValid(i) Then 'skips the minor fields
                    iNumNarrowFields += 1
                    iFieldCodeOrder(i) = iNumNarrowFields
                End If
            Next i
        End If
        ' Codes in range that were not given a position return 0; codes outside the range return
        ' -1.
        If iNarrowFieldCode = -1 Then
            Return iNumNarrowFields
        ElseIf iNarrowFieldCode < 1000 OrElse iNarrowFieldCode > 3616 Then 'No fields
            Return -1
        Else
            Return iFieldCodeOrder(iNarrowFieldCode)
        End If
    End Function

    Public Sub SetFirstandLastNarrowFieldForBroadField(ByVal iBroadFieldCode As Integer, ByRef iStartFieldCode As Integer, ByRef iEndFieldCode As Integer)
        'This takes a broad field code like 11 and provides both the first and last narrow codes in that broad field - here 1100 and 1108 for example
        iStartFieldCode = iBroadFieldCode * 100
        ' The end code depends on i_FinalScopusCategory, and the start is always the broad code
        ' times 100.
        iEndFieldCode = i_FinalScopusCategory(iStartFieldCode)
    End Sub

End Module
