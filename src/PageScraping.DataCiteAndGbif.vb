' Harvests dataset and literature metadata from the DataCite and GBIF web APIs into tab-separated
' files, and walks folders of saved HTML pages to hand each page to a per-site extractor. Each API
' routine builds a query URL, fetches a page, writes the raw JSON to a side file, and parses
' records out by plain string searching. It then requests the next page until a parse returns zero
' records or the API reports the end, calling ResponsiveSleep2(1000) between requests. Public
' entry points open the writers, write or request header rows, call a private worker and close the
' writers; the folder walkers recurse through files first, then subfolders. Progress is shown in
' the Search form's title text.
Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic.FileIO

Partial Module PageScraping


    ''' <summary>
    ''' Pages through the DataCite works query, optionally filtered by data center and member IDs,
    ''' writing one TSV row per work and each raw page to swDatasetsJsonOut. The caller owns and
    ''' closes both writers. Page 1 is requested without a page parameter, and later pages add
    ''' page[number]=i. The loop stops on the first page that yields no parsed record.
    ''' </summary>
    Private Sub ExtractDataCiteDatasetsFromAPI(ByRef sDataCenterID As String, ByRef sMemberID As String, ByRef swDataSetsOut As StreamWriter, ByRef swDatasetsJsonOut As StreamWriter, ByRef frmSearch As Search)

        ' Added Dec 3, 2016
        ' Note that DataCite requires registration to access ...
        'https://api.datacite.org/works?data-center-id=  &member-id=

        Dim i, iCount As Integer
        Dim iTotal As Integer
        Dim iTotalResultsAvailable, iTotalPagesAvailable As Integer
        Dim sCMS As String
        Dim sEstTotalTime As String

        sEstTotalTime = ""

        ' Filters are appended as a query string. Both IDs empty queries all works.
        Dim sLink As String = "https://api.datacite.org/works"

        i = 1
        ' When a data center ID is present, '?' is already in the link, so the member ID must join
        ' with '&'. For example, IDs "A" and "B" give works?data-center-id=A&member-id=B, and only
        ' "B" gives works?member-id=B.
        If sDataCenterID <> "" Then
            sLink &= "?data-center-id=" & sDataCenterID
        End If
        If sMemberID <> "" Then
            If sLink.IndexOf("?") > 0 Then
                sLink &= "&member-id=" & sMemberID
            Else
                sLink &= "?member-id=" & sMemberID
            End If
        End If

        ' The first request carries no page number. The parse call also fills
        ' iTotalResultsAvailable and iTotalPagesAvailable, which the progress text uses.
        sCMS = s_GetHTML(sLink)
        swDatasetsJsonOut.WriteLine(sCMS)
        iCount = i_ExtractDataCiteDatasetsFromAPI(sCMS, swDataSetsOut, iTotalResultsAvailable, iTotalPagesAvailable)

        ' Leaves the link ending in a separator so each later page only needs page[number]=i
        ' appended; with no filters the second request is works?page[number]=2.
        If sLink.IndexOf("?") > 0 Then
            sLink &= "&"
        Else
            sLink &= "?"
        End If

        ' iCount is the record count of the page just parsed, so it is added to iTotal before the
        ' next page is fetched. A page with no records, including an empty response, ends the
        ' loop.
        Do While iCount > 0
            iTotal += iCount
            If iTotalPagesAvailable > 0 Then
                ' The guard skips the percentage when no page total was parsed. With i=3 and 40
                ' pages, it shows "7.5% ".
                sEstTotalTime = Format(i / iTotalPagesAvailable, "0.0%") & " "
            End If
            frmSearch.Text = iTotal & " out of " & iTotalResultsAvailable & " DataCite datasets found (" & i & "/" & iTotalPagesAvailable & " pages) " & sEstTotalTime & sLink
            ResponsiveSleep2(1000)
            i += 1
            ' i is raised before the request, so the first pass of the loop fetches page 2, which
            ' follows the unnumbered first request.
            sCMS = s_GetHTML(sLink & "page[number]=" & i)
            swDatasetsJsonOut.WriteLine(sCMS)
            iCount = i_ExtractDataCiteDatasetsFromAPI(sCMS, swDataSetsOut, iTotalResultsAvailable, iTotalPagesAvailable)
        Loop

    End Sub


    ''' <summary>
    ''' Parses one page of DataCite JSON, writes one tab-separated row per work and returns the
    ''' number of rows written. The ByRef totals are refreshed from the page's metadata when they
    ''' are found; otherwise they keep their previous values.
    ''' </summary>
    Private Function i_ExtractDataCiteDatasetsFromAPI(ByRef sJson As String, ByRef swDataSetsOut As StreamWriter, ByRef iTotalResultsAvailable As Integer, ByRef iTotalPagesAvailable As Integer) As Integer

        Dim i As Integer
        '        "id":"1.1.2000",
        '"type":"media",
        '"attributes":{
        '"doi":"10.1.2000",
        '"identifier":"http://www.tib.eu/en/metadata/detail/1.1.2000/",
        '"title":"Model representation Jupyter notebook",
        '"description":"The notebook was published with the article \"Closing the fast-inhibitory gap...",
        '"data-center-id":"TIB.TIBKAT",
        '"member-id":"TIB.TIBKAT",
        '"container-title":"Journal of Computational Neuroscience",
        '"resource-type-id":"software",
        '"work-type-id":"software",
        '"license":"MIT license",
        '"published":"2015",
        '"registration-agency-id":"datacite",
        '"media":"cce594595eee183b97bec7100df29bf703cc";    "creators":[
        '"literal":"The Center For Computational Neuroscience And Neural Technology"}

        Dim sID, sType, sDOI, sTitle, sDescription As String
        Dim sDataCenterID, sMemberID, sContainerTitle, sLicense As String
        Dim sResourceTypeID, sWorkTypeID, sPublished, sRegistrationAgencyID, sMedia As String
        Dim sRegistered, sUpdated As String

        Dim sURL As String

        Dim sCreatorFamily, sCreatorGiven, sCreator As String

        Dim iStart, iEnd, iTo, iLen As Integer

        Try
            ' The totals are searched for only in the last 200 characters of the response. A
            ' response of 200 characters or fewer leaves both totals as they were. Val yields 0
            ' for non-numeric text, and any exception here is ignored so record parsing still
            ' runs.
            iLen = sJson.Length - 200
            If iLen > 0 Then
                iTotalResultsAvailable = Val(s_TextInMiddle(sJson, """total"":", ",", iLen, sJson.Length))
                iTotalPagesAvailable = Val(s_TextInMiddle(sJson, """total-pages"":", ",", iLen, sJson.Length))
            End If
        Catch ex As Exception

        End Try

        ' The first "id": key marks the start of the first record. Without it, the page counts as
        ' empty.
        iStart = sJson.IndexOf("""id"":")
        If iStart < 0 Then Return 0

        ' The record's own fields end where its relationships block opens. The search starts 15
        ' characters past the record start. A page with no such block returns 0.
        iEnd = sJson.IndexOf(",""relationships"":{", iStart + 15)
        If iEnd < 0 Then Return 0

        ' The next record begins at the "},{"id":" joint after the relationships block. When there
        ' is none, this is the last record and its window runs to the end of the text.
        iTo = sJson.IndexOf("},{""id"":", iEnd + 10)
        If iTo < 0 Then
            iTo = sJson.Length
        End If

        Do
            i += 1
            ' Every field is looked up only in the window from 4 characters before the record's
            ' "id": key up to its relationships marker. Values from neighbouring records therefore
            ' cannot leak in, and a missing key gives that column whatever s_TextInMiddle returns
            ' for no match.
            sID = s_TextInMiddle(sJson, "id"":""", """", iStart - 4, iEnd)
            sType = s_TextInMiddle(sJson, "type"":""", """", iStart - 4, iEnd)
            sDOI = s_TextInMiddle(sJson, "doi"":""", """", iStart - 4, iEnd)
            sURL = s_TextInMiddle(sJson, "url"":""", """", iStart - 4, iEnd)
            sTitle = s_TextInMiddle(sJson, "title"":""", """", iStart - 4, iEnd)
            sDataCenterID = s_TextInMiddle(sJson, "data-center-id"":""", """", iStart - 4, iEnd)
            sMemberID = s_TextInMiddle(sJson, "member-id"":""", """", iStart - 4, iEnd)
            sContainerTitle = s_TextInMiddle(sJson, "container-title"":""", """", iStart - 4, iEnd)
            sDescription = s_TextInMiddle(sJson, "description"":""", """", iStart - 4, iEnd)
            sRegistered = s_TextInMiddle(sJson, "registered"":""", """", iStart - 4, iEnd)
            sUpdated = s_TextInMiddle(sJson, "updated"":""", """", iStart - 4, iEnd)
            sResourceTypeID = s_TextInMiddle(sJson, "resource-type-id"":""", """", iStart - 4, iEnd)
            sWorkTypeID = s_TextInMiddle(sJson, "work-type-id"":""", """", iStart - 4, iEnd)
            sLicense = s_TextInMiddle(sJson, "license"":""", """", iStart - 4, iEnd)
            sPublished = s_TextInMiddle(sJson, "published"":""", """", iStart - 4, iEnd)
            ' Each name part is the first match in the window, so only the first creator of a work
            ' is recorded.
            sCreatorFamily = s_TextInMiddle(sJson, "family"":""", """", iStart - 4, iEnd)
            sCreatorGiven = s_TextInMiddle(sJson, "given"":""", """", iStart - 4, iEnd)
            sCreator = s_TextInMiddle(sJson, "literal"":""", """", iStart - 4, iEnd)
            sRegistrationAgencyID = s_TextInMiddle(sJson, "registration-agency-id"":""", """", iStart - 4, iEnd)
            sMedia = s_TextInMiddle(sJson, "media"":""", """", iStart - 4, iEnd)

            ' Twenty columns in the same order as WriteDataCiteDataDetsInfoHeader. Any change to
            ' either one must be made in both, or the columns will misalign.
            swDataSetsOut.WriteLine(sID & vbTab & sType & vbTab & sDOI & vbTab & sURL & vbTab & sTitle & vbTab &
                                        sContainerTitle & vbTab & sDescription & vbTab & sDataCenterID & vbTab & sMemberID & vbTab &
                                        sResourceTypeID & vbTab & sWorkTypeID & vbTab & sRegistered & vbTab & sUpdated & vbTab & sLicense & vbTab &
                                        sPublished & vbTab & sRegistrationAgencyID & vbTab & sCreator & vbTab & sCreatorGiven & vbTab &
                                        sCreatorFamily & vbTab & sMedia)

            ' The window reaching the end of the text means the last record has been written.
            If iTo = sJson.Length Then Exit Do
            ' The next record starts at the "},{" joint, and its relationships marker is again
            ' searched for from 15 characters past that start. If a record has no relationships
            ' block, parsing of the page stops there.
            iStart = iTo
            iEnd = sJson.IndexOf(",""relationships"":{", iStart + 15)
            If iEnd < 0 Then
                Exit Do
            End If
            iTo = sJson.IndexOf("},{""id"":", iEnd + 10)
            If iTo < 0 Then
                iTo = sJson.Length
            End If
        Loop

        ' The count of written rows doubles as the caller's signal to continue paging.
        Return i

    End Function

    ''' <summary>
    ''' Writes the twenty-column header that matches the row layout of
    ''' i_ExtractDataCiteDatasetsFromAPI.
    ''' </summary>
    Private Sub WriteDataCiteDataDetsInfoHeader(ByRef swDataSetsOut As StreamWriter)

        swDataSetsOut.WriteLine("RecordID" & vbTab & "Type" & vbTab & "DOI" & vbTab & "URL" & vbTab & "Title" & vbTab &
                                "ContainerTitle" & vbTab & "Description" & vbTab & "DataCenterID" & vbTab & "MemberID" & vbTab &
                                "ResourceTypeId" & vbTab & "WorkTypeId" & vbTab & "Registered" & vbTab &
                                "Updated" & vbTab & "License" & vbTab & "Published" & vbTab & "RegistrationAgencyId" & vbTab &
                                "Literal" & vbTab & "Given" & vbTab & "Family" & vbTab & "Media")

    End Sub


    ''' <summary>
    ''' For each data row of a tab-separated key file, takes column iGBIFKeyCol as a GBIF dataset
    ''' key and pages through the literature that cites it. Reference rows go to sGBIFSaveFileName,
    ''' raw JSON to a ".json.txt" side file, and per-key counts to a "_res.txt" stats file. The key
    ''' file's first line is treated as a header.
    ''' </summary>
    Public Sub GBIFListDatasetReferencesViaApi(ByRef sGBIFKeyFileName As String, ByVal iGBIFKeyCol As Integer,
                                               ByRef sGBIFSaveFileName As String, ByRef frmSearch As Search)

        ' Added October 7, 2020
        ' 
        ' API Example: https://www.gbif.org/api/resource/search?contentType=literature&gbifDatasetKey=3f8a1297-3259-4700-91fc-acc4170b27ce


        Dim sOneRecordJson, sHeader, sLine As String
        Dim iTotal, iterations, MaxPageNum, iPage, iCount As Integer
        Dim bEndOfRecords As Boolean

        ' One less than the line count, which leaves out the header. It serves only as the
        ' denominator in the progress text.
        iPage = i_CountLinesInFile(sGBIFKeyFileName, False) - 1
        Dim swReferencesOut As New StreamWriter(sGBIFSaveFileName, False, Encoding.UTF8)
        ' The stats file is opened for appending, so repeated runs add to it, and each run writes
        ' its header row again.
        Dim swStats As New StreamWriter(s_ChopFileNameExtension(sGBIFSaveFileName) & "_res.txt", True, Encoding.UTF8)
        Dim swJsonOut As New StreamWriter(sGBIFSaveFileName & ".json.txt", False, Encoding.UTF8)

        Dim srGBIFKeys As New StreamReader(sGBIFKeyFileName)
        ' The key file's header is copied to the stats header after a leading Citations column, so
        ' each stats row is a count followed by the original input row.
        sHeader = srGBIFKeys.ReadLine
        swStats.WriteLine("Citations" & vbTab & sHeader)

        swReferencesOut.WriteLine(
        "GBIFkey" & vbTab & "RecordID" & vbTab & "Title" & vbTab & "Year" & vbTab & "Source" & vbTab & "DOI" & vbTab &
        "ISSN" & vbTab & "Vol" & vbTab & "Issue" & vbTab & "Pages" & vbTab & "FirstAuthorFirstName" & vbTab & "FirstAuthorLastName" & vbTab &
        "Language" & vbTab & "ContentType" & vbTab & "Country" & vbTab & "Abstract")

        sLine = srGBIFKeys.ReadLine
        Do While sLine IsNot Nothing
            Dim sa = sLine.Split(vbTab)
            ' Rows with too few columns to reach the key column are skipped. They are not counted
            ' in iterations and get no stats line.
            If UBound(sa) >= iGBIFKeyCol Then
                ' Trim removes leading and trailing whitespace from the key before it is put into
                ' the URL.
                If sa(iGBIFKeyCol).IndexOf(" ") >= 0 Then
                    sa(iGBIFKeyCol) = sa(iGBIFKeyCol).Trim
                End If
                Dim GBIFlink As String = "https://www.gbif.org/api/resource/search?contentType=literature" & "&gbifDatasetKey=" & sa(iGBIFKeyCol)
                sOneRecordJson = s_GetHTML(GBIFlink)
                iterations = iterations + 1
                ResponsiveSleep2(1000)
                ' offset counts the pages already fetched. The first request has no offset, and
                ' the loop then asks for offset=20, 40, and so on. For example, 45 references
                ' arrive as 20, 20 and 5 rows, after which the flag reports the end and iCount is
                ' 45.
                Dim offset As Integer = 1
                swJsonOut.WriteLine(sa(iGBIFKeyCol))
                swJsonOut.WriteLine(sOneRecordJson)
                swJsonOut.WriteLine()

                ' Despite the variable name, the parser returns the number of references written
                ' from this page, and it sets bEndOfRecords from the response.
                MaxPageNum = i_ExtractGBIFReferencesFromJson(sOneRecordJson, sa(iGBIFKeyCol), swReferencesOut, bEndOfRecords)
                iCount = MaxPageNum
                ' Paging stops when the API reports the end or a page yields no records. An empty
                ' or failed response therefore cannot cause endless requests.
                Do Until bEndOfRecords = True OrElse MaxPageNum <= 0
                    GBIFlink = "https://www.gbif.org/api/resource/search?contentType=literature" & "&gbifDatasetKey=" & sa(iGBIFKeyCol) & "&offset=" & (offset * 20)
                    sOneRecordJson = s_GetHTML(GBIFlink)
                    ResponsiveSleep2(1000)
                    offset = offset + 1
                    swJsonOut.WriteLine(sa(iGBIFKeyCol))
                    swJsonOut.WriteLine(sOneRecordJson)
                    swJsonOut.WriteLine()
                    MaxPageNum = i_ExtractGBIFReferencesFromJson(sOneRecordJson, sa(iGBIFKeyCol), swReferencesOut, bEndOfRecords)
                    iCount = iCount + MaxPageNum
                Loop

                ' One stats line per processed key, containing the reference count and the
                ' untrimmed original row.
                swStats.WriteLine(iCount & vbTab & sLine)
                iTotal += iCount
                frmSearch.Text = iterations & "/" & iPage & " records processed and " & iTotal & " references extracted"
            End If
            sLine = srGBIFKeys.ReadLine
        Loop

        ' Closing flushes the buffered output of all three writers and releases the key file.
        swReferencesOut.Close()
        swStats.Close()
        swJsonOut.Close()
        srGBIFKeys.Close()

    End Sub


    ''' <summary>
    ''' Parses one page of GBIF literature search JSON, writes a 16-column row per reference tagged
    ''' with sGbifKey, and returns the row count. It also sets bEndOfRecords, which
    ''' GBIFListDatasetReferencesViaApi uses to decide whether to request another offset.
    ''' </summary>
    Private Function i_ExtractGBIFReferencesFromJson(ByRef sJson As String,
                                                      ByRef sGbifKey As String, ByRef swReferencesOut As StreamWriter, ByRef bEndOfRecords As Boolean) As Integer

        ' Added June 2, 2021
        ' "total":209,"limit":20,"offset":0,"endOfRecords":false,"results":[{"title":"Agricultural Practices in High Biodiversity Sites Influence Bee Abundance, Richness, and Host-Parasitoid Interactions",
        '"date":"2014",
        '"author":"...",
        '"source":"PLoS ONE","abstract":"...","doi":"10.1371/journal.pone.0092405"....


        Dim i As Integer
        Dim iStart, iEnd As Integer
        Dim sTitle, sYear, sSource, sDOI, sISSN, sVol, sIssue, sPages, sAuthors, sID As String
        Dim sLanguage, sContentType, sCountry, sAbstract, sAuthFirstName, sAuthLastName As String

        ' A response under 100 characters is treated as empty and final, which covers failed
        ' fetches.
        If sJson.Length < 100 Then
            bEndOfRecords = True
            Return 0
        End If

        ' Paging is assumed to be finished unless the literal "endOfRecords":false appears. A
        ' response without the flag therefore stops the loop.
        bEndOfRecords = True
        If sJson.IndexOf("""endOfRecords"":false") > 0 Then
            bEndOfRecords = False
        End If

        ' Each reference object is found by its opening {"title":" text, and the next such opening
        ' bounds the current record's window.
        iStart = sJson.IndexOf("{""title"":""")
        If iStart < 0 Then Return 0

        ' The search starts 15 characters on so that it skips the current record's own marker.
        iEnd = sJson.IndexOf("{""title"":""", iStart + 15)
        If iEnd < 0 Then
            iEnd = sJson.Length
        End If


        Do
            i += 1

            sTitle = s_TextInMiddle(sJson, "title"":""", """", iStart, iEnd)
            ' year is an unquoted number, so it ends at the next comma rather than a quote.
            sYear = s_TextInMiddle(sJson, "year"":", ",", iStart, iEnd)
            sSource = s_TextInMiddle(sJson, "source"":""", """", iStart, iEnd)
            sDOI = s_TextInMiddle(sJson, "doi"":""", """", iStart, iEnd)
            sISSN = s_TextInMiddle(sJson, "issn"":""", """", iStart, iEnd)
            sVol = s_TextInMiddle(sJson, "volume"":""", """", iStart, iEnd)
            sIssue = s_TextInMiddle(sJson, "issue"":""", """", iStart, iEnd)
            sPages = s_TextInMiddle(sJson, "pages"":""", """", iStart, iEnd)
            sID = s_TextInMiddle(sJson, "id"":""", """", iStart, iEnd)
            sLanguage = s_TextInMiddle(sJson, "lang"":""", """", iStart, iEnd)
            sContentType = s_TextInMiddle(sJson, "contentType"":""", """", iStart, iEnd)
            sCountry = s_TextInMiddle(sJson, "country"":""", """", iStart, iEnd)
            sAbstract = s_TextInMiddle(sJson, "abstract"":""", """", iStart, iEnd)
            ' Takes the raw text inside the authors array. Content of 7 characters or fewer, such
            ' as an empty array, is taken to hold no names.
            sAuthors = s_TextInMiddle(sJson, """authors"":[", "]", iStart, iEnd)

            sAuthFirstName = ""
            sAuthLastName = ""
            If sAuthors.Length > 7 Then
                ' Searches only within the authors text, so the first firstName and lastName found
                ' belong to the first author listed.
                sAuthFirstName = s_TextInMiddle(sAuthors, "firstName"":""", """")
                sAuthLastName = s_TextInMiddle(sAuthors, "lastName"":""", """")
            End If

            ' Column order matches the header written in GBIFListDatasetReferencesViaApi. The key
            ' column comes first so that each reference can be tied back to its input row.
            swReferencesOut.WriteLine(sGbifKey & vbTab & sID & vbTab & sTitle & vbTab & sYear & vbTab & sSource & vbTab &
                                    sDOI & vbTab & sISSN & vbTab & sVol & vbTab & sIssue & vbTab & sPages & vbTab &
                                    sAuthFirstName & vbTab & sAuthLastName & vbTab & sLanguage & vbTab &
                                    sContentType & vbTab & sCountry & vbTab & sAbstract)

            ' The window reaching the end of the text means the last result has been written.
            If iEnd = sJson.Length Then
                Exit Do
            End If

            iStart = iEnd
            iEnd = sJson.IndexOf("{""title"":""", iStart + 15)
            If iEnd < 0 Then
                iEnd = sJson.Length
            End If

        Loop

        Return i


    End Function

    ''' <summary>
    ''' Lists the GBIF datasets into a tab-separated file and keeps the raw API pages in a side file
    ''' named after it with ".json.txt" appended. The header call comes first so that it sits above
    ''' the rows written by the paging routine.
    ''' </summary>
    Public Sub GBIFListDatasetsViaApi(ByRef sGBIFSaveFileName As String, ByRef frmSearch As Search)

        ' Added Dec 3, 2016
        ' Note not all results are datasets.  A "type" field indicates the item type

        Dim swDataSetsOut As New StreamWriter(sGBIFSaveFileName, False, Encoding.UTF8)
        Dim swDatasetsJsonOut As New StreamWriter(sGBIFSaveFileName & ".json.txt", False, Encoding.UTF8)
        WriteGBIFDataDetsInfoHeader(swDataSetsOut)

        ExtractGBIFDatasetsFromAPI(swDataSetsOut, swDatasetsJsonOut, frmSearch)

        swDataSetsOut.Close()
        swDatasetsJsonOut.Close()

    End Sub

    ''' <summary>
    ''' Pages through the GBIF dataset list 20 at a time, writing the raw JSON and the parsed rows
    ''' for each page. It stops at the first page that yields no record.
    ''' </summary>
    Private Sub ExtractGBIFDatasetsFromAPI(ByRef swDataSetsOut As StreamWriter, ByRef swDatasetsJsonOut As StreamWriter, ByRef frmSearch As Search)

        ' Added Dec 3, 2016
        ' http://api.gbif.org/v1/dataset
        ' Required parameters include address, key, language, title, type

        Dim i, iTotal, iCount As Integer

        ' The limit of 20 must match the step used for offset below; otherwise datasets would be
        ' skipped or written twice.
        Dim sLink As String = "http://api.gbif.org/v1/dataset?limit=20"

        Dim sCMS As String = s_GetHTML(sLink)
        swDatasetsJsonOut.WriteLine(sCMS)
        iCount = i_ExtractGBIFDatasetsFromAPI(sCMS, swDataSetsOut)

        ' A zero count from the parser, whether from an empty page or a failed fetch, ends the
        ' paging.
        Do While iCount > 0
            iTotal += iCount
            frmSearch.Text = iTotal & " GBIF datasets"
            ResponsiveSleep2(1000)
            ' i counts the pages already fetched, and the offset is i times 20. The first pass of
            ' the loop requests offset=20, the second offset=40.
            i += 1


            ' http://api.gbif.org/v1/dataset?offset=6080bc9d-8328-4863-84a0-f1c6b20d1b07&limit=500
            sCMS = s_GetHTML(sLink & "&offset=" & (i * 20))
            swDatasetsJsonOut.WriteLine(sCMS)
            iCount = i_ExtractGBIFDatasetsFromAPI(sCMS, swDataSetsOut)
        Loop

    End Sub

    ''' <summary>
    ''' Parses one page of GBIF dataset JSON, writes one 12-column row per dataset and returns the
    ''' row count. Records are anchored on each "installationKey": occurrence, and a record's window
    ''' runs up to the next occurrence or the end of the text.
    ''' </summary>
    Private Function i_ExtractGBIFDatasetsFromAPI(ByRef sJson As String, ByRef swDataSetsOut As StreamWriter) As Integer

        Dim i As Integer


        'DataCite attributes:
        '"id":"1.1.2000",
        '"type":"media",
        '"attributes":{
        '"doi":"10.1.2000",
        '"identifier":"http://www.tib.eu/en/metadata/detail/1.1.2000/",
        '"title":"Model representation Jupyter notebook",
        '"description":"The notebook was published with the article \"Closing the fast-inhibitory gap...",
        '"data-center-id":"TIB.TIBKAT",
        '"member-id":"TIB.TIBKAT",
        '"container-title":"Journal of Computational Neuroscience",
        '"resource-type-id":"software",
        '"work-type-id":"software",
        '"license":"MIT license",
        '"published":"2015",
        '"registration-agency-id":"datacite",
        '"media":"cce594595eee183b97bec7100df29bf703cc";    "creators":[
        '"literal":"The Center For Computational Neuroscience And Neural Technology"}

        'GBIF Dataset attributes
        ' "key":"025c7269-9dce-4a88-9ada-c42fd64a1a31","publishingOrganizationKey":"6f6b97d2-c686-4756-951f-0ecce0f30811",
        '"doi":"10.15468/jpmxbq","title":"Agricultural Practices in High Biodiversity Sites Influence Bee Abundance, Richness, and Host-
        '"description":"Description of sampling locations; Description of experimental design of bee trapping/monitoring; Description
        '"language":"eng",
        '"publishingOrganizationKey":"6f6b97d2-c686-4756-951f-0ecce0f30811","installationKey":"85258a47-83fb-4dca-a301-d7b0ab921174","publishingCountry":"US","protocol":"DWC_ARCHIVE",[{"key":"fcdd4c1b-
        '"indexingPriority":"N","lockYear":2012}],"type":"OCCURRENCE","numConstituents":1
        '"citation":{"text":"... (2014) Agricultural Practices in High Biodiversity Sites Influence Bee Abundance, Richness
        '"rights":"The data is shared under the the citation requirement using the GBIF standard waiver
        '"latitude":-22.9,"longitude":-43.18333,"elevation":3042,"dataProcessingDescription":"observations?occurrenceStatus=PRESENT","
        '"maximumElevationInMeters":3042,"minimumElevationInMeters":3042,"eventDate":"2010-06-01/2012-09-30","day":"1","month":"6","ye



        Dim sKey, sType, sDOI, sTitle, sDescription As String
        Dim sLanguage, sNumConstituents, sPublisherOrg, sHomepage As String
        Dim sPublished, sModified As String

        Dim sCreator As String

        Dim iStart, iEnd As Integer

        ' A page without any installationKey yields no rows and ends the caller's paging.
        iStart = sJson.IndexOf("""installationKey"":")
        If iStart < 0 Then Return 0

        ' The search starts 15 characters past the current anchor so that it finds the next
        ' record's anchor rather than the same one.
        iEnd = sJson.IndexOf("""installationKey"":", iStart + 15)
        If iEnd < 0 Then
            iEnd = sJson.Length
        End If

        Do

            i += 1
            ' key is searched in a window shifted 60 characters earlier, so it can match key text
            ' that lies before the installationKey anchor. With anchors at 500 and 1500, the
            ' search covers 440 to 1440, while the other fields use 500 to 1500.
            sKey = s_TextInMiddle(sJson, "key"":""", """", iStart - 60, iEnd - 60)
            sPublisherOrg = s_TextInMiddle(sJson, "publishingOrganizationKey"":""", """", iStart, iEnd)
            sDOI = s_TextInMiddle(sJson, "doi"":""", """", iStart, iEnd)
            sType = s_TextInMiddle(sJson, "type"":""", """", iStart, iEnd)
            sTitle = s_TextInMiddle(sJson, "title"":""", """", iStart, iEnd)
            sDescription = s_TextInMiddle(sJson, "description"":""", """", iStart, iEnd)
            sLanguage = s_TextInMiddle(sJson, "language"":""", """", iStart, iEnd)
            ' numConstituents is an unquoted number, so it ends at the next comma.
            sNumConstituents = s_TextInMiddle(sJson, "numConstituents"":", ",", iStart, iEnd)
            sHomepage = s_TextInMiddle(sJson, "homepage"":""", """", iStart, iEnd)
            sCreator = s_TextInMiddle(sJson, "citation"":""", """", iStart, iEnd)
            sCreator = s_TextInMiddle(sJson, "text"":""", """", iStart, iEnd)
            ' The created timestamp fills the published column, and modified fills the column
            ' after it.
            sPublished = s_TextInMiddle(sJson, "created"":""", """", iStart, iEnd)
            sModified = s_TextInMiddle(sJson, "modified"":""", """", iStart, iEnd)


            ' Twelve tab-separated columns in this order. The header written by
            ' WriteGBIFDataDetsInfoHeader must keep the same order.
            swDataSetsOut.WriteLine(sKey & vbTab & sPublisherOrg & vbTab & sDOI & vbTab & sType & vbTab & sTitle & vbTab &
                                        sDescription & vbTab & sLanguage & vbTab & sNumConstituents & vbTab & sHomepage & vbTab &
                                        sCreator & vbTab & sPublished & vbTab & sModified)

            ' The window reaching the end of the text means the final dataset on the page has been
            ' written.
            If iEnd = sJson.Length Then Exit Do
            iStart = iEnd
            iEnd = sJson.IndexOf("""installationKey"":", iStart + 15)
            If iEnd < 0 Then
                iEnd = sJson.Length
            End If

        Loop

        Return i


    End Function

    ''' <summary>
    ''' Opens the output file, writes its header, and then extracts GBIF dataset page details from
    ''' every saved .htm page under sRootFolder and its subfolders.
    ''' </summary>
    Public Sub ExtractGBIFDataSetsInfoFromSocSciBotCrawl(ByRef sRootFolder As String, ByRef sGBIFSaveFileName As String, ByRef frmSearch As Search)

        Dim swDataSetsOut As New StreamWriter(sGBIFSaveFileName, False, Encoding.UTF8)
        WriteGBIFDataPageInfoHeader(swDataSetsOut)
        ExtractGBIFDataPagesInfo(sRootFolder, swDataSetsOut, frmSearch)

        swDataSetsOut.Close()

    End Sub

    ''' <summary>
    ''' Same pattern for saved ResearchGate publication pages: open, write header, recurse through
    ''' the folder tree, close.
    ''' </summary>
    Public Sub ExtractResearchGatePublicationInfo(ByRef sRootFolder As String, ByRef sInstitutionsSaveFileName As String, ByRef frmSearch As Search)

        Dim swInstitutionsOut As New StreamWriter(sInstitutionsSaveFileName, False, Encoding.UTF8)
        WriteResearchGatePublicationInfoHeader(swInstitutionsOut)
        ExtractResearchGatePublicationInfo2(sRootFolder, swInstitutionsOut, frmSearch)

        swInstitutionsOut.Close()

    End Sub

    ''' <summary>
    ''' Writes two outputs: a 7-column institution summary, and a stats file whose header has 17
    ''' fixed columns plus 10 top-downloads and 10 top-views member columns, 37 in all. The per-page
    ''' extractor must emit rows in that shape.
    ''' </summary>
    Public Sub ExtractResearchGateInstitutionProfileInfo(ByRef sRootFolder As String, ByRef sInstitutionsSaveFileName As String, ByRef frmSearch As Search)

        Dim i As Integer

        Dim swInstitutionsOut As New StreamWriter(sInstitutionsSaveFileName, False, Encoding.UTF8)
        Dim swInstitutionStatsOut As New StreamWriter(s_ChopFileNameExtension(sInstitutionsSaveFileName) & "_stats.txt", False, Encoding.UTF8)

        swInstitutionsOut.WriteLine("URL" & vbTab & "Institution" & vbTab & "Members" & vbTab & "RG Score" & vbTab & "Publications" & vbTab &
                                     "Impact Points" & vbTab & "Country")

        ' Write rather than WriteLine keeps the header line open so that the member columns below
        ' join it. The WriteLine after the loops ends the line.
        swInstitutionStatsOut.Write("URL" & vbTab & "University" & vbTab & "Country" & vbTab &
                                     "DownloadsOfMembersPublications" & vbTab &
                                     "TopDownloadingCountry1" & vbTab & "TopDownloadingCountryDownloads1" & vbTab &
                                     "TopDownloadingCountry2" & vbTab & "TopDownloadingCountryDownloads2" & vbTab &
                                     "TopDownloadingCountry3" & vbTab & "TopDownloadingCountryDownloads3" & vbTab &
                                     "ViewsOfMembersPublications" & vbTab &
                                     "TopViewingCountry1" & vbTab & "TopViewingCountryDownloads1" & vbTab &
                                     "TopViewingCountry2" & vbTab & "TopViewingCountryDownloads2" & vbTab &
                                     "TopViewingCountry3" & vbTab & "TopViewingCountryDownloads3")
        ' The member columns are numbered 0 to 9, giving ten per group.
        For i = 0 To 9
            swInstitutionStatsOut.Write(vbTab & "TopDownloadsMember" & i)
        Next i
        For i = 0 To 9
            swInstitutionStatsOut.Write(vbTab & "TopViewsMember" & i)
        Next i
        swInstitutionStatsOut.WriteLine()

        ExtractResearchGateInstitutionProfileInfo2(sRootFolder, swInstitutionsOut, swInstitutionStatsOut, frmSearch)

        swInstitutionsOut.Close()
        swInstitutionStatsOut.Close()

    End Sub

    ''' <summary>
    ''' Processes saved profile pages into an authors file, a publication-list file and an
    ''' "_indiv.txt" file for individual publication pages. Only the authors writer is given UTF-8
    ''' explicitly; the other two use the StreamWriter default encoding.
    ''' </summary>
    Public Sub ExtractResearchGateUserProfileInfo(ByRef sRootFolder As String, ByRef sAuthorSaveFileName As String, ByRef sPublicationSaveFileName As String, ByRef frmSearch As Search)

        Dim swAuthorsOut As New StreamWriter(sAuthorSaveFileName, False, Encoding.UTF8)
        Dim swPublicationsOut As New StreamWriter(sPublicationSaveFileName)
        Dim swPublicationsIndividualOut As New StreamWriter(s_ChopFileNameExtension(sPublicationSaveFileName) & "_indiv.txt")
        swAuthorsOut.WriteLine("URL" & vbTab & "Name" & vbTab & "University" & vbTab & "Department" & vbTab & "Research Interests" & vbTab &
                                "Publications" & vbTab & "Following" & vbTab & "Followers")
        swPublicationsOut.WriteLine("AuthorURL" & vbTab & "Type" & vbTab & "ID/URL" & vbTab & "Publication Details" & vbTab & "Authors")

        swPublicationsIndividualOut.WriteLine("Pub URL" & vbTab & "Type" & vbTab & "Title" & vbTab & "Details" & vbTab & "Authors")

        ' With five arguments, this call resolves to the private recursive overload of the same
        ' name, not to this method.
        ExtractResearchGateUserProfileInfo(sRootFolder, swAuthorsOut, swPublicationsOut, swPublicationsIndividualOut, frmSearch)

        swAuthorsOut.Close()
        swPublicationsOut.Close()
        swPublicationsIndividualOut.Close()

    End Sub

    ''' <summary>
    ''' Depth-first walk: the pages in a folder are processed before its subfolders. With GetFiles,
    ''' a three-letter extension pattern such as *.htm also matches longer extensions such as .html.
    ''' </summary>
    Private Sub ExtractGBIFDataPagesInfo(ByRef sFolder As String, ByRef swDataSetsOut As StreamWriter, ByRef frmSearch As Search)

        Dim sFile, sSubFolder As String

        For Each sFile In Directory.GetFiles(sFolder, "*.htm")
            ExtractGBIFDataPagesInfoFromSocSciBotSavedPage(sFile, swDataSetsOut, frmSearch)
        Next

        For Each sSubFolder In Directory.GetDirectories(sFolder)
            ExtractGBIFDataPagesInfo(sSubFolder, swDataSetsOut, frmSearch)
        Next

    End Sub


    ''' <summary>
    ''' Recursive walk of the saved publication pages, handling each folder's files before its
    ''' subfolders.
    ''' </summary>
    Private Sub ExtractResearchGatePublicationInfo2(ByRef sFolder As String, ByRef swPublicationsOut As StreamWriter, ByRef frmSearch As Search)

        Dim sFile, sSubFolder As String

        For Each sFile In Directory.GetFiles(sFolder, "*.htm")
            ExtractResearchGatePublicationInfoFromSocSciBotSavedPage(sFile, swPublicationsOut, frmSearch)
        Next

        For Each sSubFolder In Directory.GetDirectories(sFolder)
            ExtractResearchGatePublicationInfo2(sSubFolder, swPublicationsOut, frmSearch)
        Next

    End Sub


    ''' <summary>
    ''' Recursive walk that passes both institution writers down unchanged to each saved page.
    ''' </summary>
    Private Sub ExtractResearchGateInstitutionProfileInfo2(ByRef sFolder As String, ByRef swInstututionOut As StreamWriter, ByRef swInstitutionStatsOut As StreamWriter,
                                                           ByRef frmSearch As Search)

        Dim sFile, sSubFolder As String

        For Each sFile In Directory.GetFiles(sFolder, "*.htm")
            ExtractResearchGateInstitutionProfileInfoFromSocSciBotSavedPage(sFile, swInstututionOut, swInstitutionStatsOut, frmSearch)
        Next

        For Each sSubFolder In Directory.GetDirectories(sFolder)
            ExtractResearchGateInstitutionProfileInfo2(sSubFolder, swInstututionOut, swInstitutionStatsOut, frmSearch)
        Next

    End Sub

    ''' <summary>
    ''' Recursive walk that passes the three profile writers down to each saved page.
    ''' </summary>
    Private Sub ExtractResearchGateUserProfileInfo(ByRef sFolder As String, ByRef swAuthorOut As StreamWriter, ByRef swPublicationOut As StreamWriter,
                                                     ByRef swPublicationOutIndividual As StreamWriter, ByRef frmSearch As Search)
        Dim sFile, sSubFolder As String

        For Each sFile In Directory.GetFiles(sFolder, "*.htm")
            ExtractResearchGateUserProfileInfoFromSocSciBotSavedPage(sFile, swAuthorOut, swPublicationOut, swPublicationOutIndividual, frmSearch)
        Next

        For Each sSubFolder In Directory.GetDirectories(sFolder)
            ExtractResearchGateUserProfileInfo(sSubFolder, swAuthorOut, swPublicationOut, swPublicationOutIndividual, frmSearch)
        Next

    End Sub

    ''' <summary>
    ''' Reads one saved page in full and routes it by content. A page with a profile link element
    ''' feeds both the author and the publication-list outputs; any other page is treated as an
    ''' individual publication page.
    ''' </summary>
    Private Sub ExtractResearchGateUserProfileInfoFromSocSciBotSavedPage(ByRef sHTMLFile As String, ByRef swAuthorOut As StreamWriter,
                                                                               ByRef swPublicationOut As StreamWriter, ByRef swPublicationOutIndividual As StreamWriter, ByRef frmSearch As Search)

        ' The Static counter survives between calls and between runs in the same session, so the
        ' progress count continues from earlier batches. Updating the title and calling DoEvents
        ' only every 100th file keeps the UI responsive at small cost.
        Static iFileNum As Integer
        Dim sr As StreamReader
        Dim sCMS As String

        iFileNum += 1
        If iFileNum Mod 100 = 0 Then
            frmSearch.Text = iFileNum & " ResearchGate files processed"
            Application.DoEvents()
        End If

        ' The reader is closed before parsing starts, so the file is not held open while the page
        ' is processed.
        sr = New StreamReader(sHTMLFile)
        sCMS = sr.ReadToEnd
        sr.Close()


        If sCMS.IndexOf("<link rel=""profile"" ") > 0 Then
            ExtractResearchGateUserProfileInfoAspectsFromSocSciBotSavedPage(sCMS, swAuthorOut)
            ExtractResearchGatePublicationInfoAspectsFromSocSciBotSavedProfilePage(sCMS, swPublicationOut)
        Else
            ExtractResearchGatePublicationInfoAspectsFromSocSciBotSavedPublicationPage(sCMS, swPublicationOutIndividual)
        End If


    End Sub


End Module
