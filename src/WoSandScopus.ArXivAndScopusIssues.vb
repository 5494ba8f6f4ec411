Option Strict Off
Option Explicit On

Imports System.Xml
Imports System
Imports System.Net
Imports System.IO
Imports VB = Microsoft.VisualBasic

Partial Module WoSandScopus

    ''' <summary>
    ''' Writes one tab-separated line per OAI record in sXML to swOut and returns the resumption
    ''' token text.
    ''' </summary>
    Private Function s_ExtractArXivRecords(ByRef sXML As String, ByRef swOut As System.IO.StreamWriter) As String
        Dim xml As XmlDocument = New XmlDocument() 'Create an XML object to store the result
        Dim tempXML As XmlDocument = New XmlDocument() 'Create an XML object to store the result
        Dim xNodeList, xChildNodeList As XmlNodeList
        Dim singleNode, topNode, childNode, MiddleNode, grandChildNode As XmlNode

        Dim arXivIDe, datestamp, setspec As String
        Dim arXivID, r_submitter, versionn, title, authors, categories, journalref, doi, abstract As String
        Dim acmclass, mscclass, reportno, license, comments, tSize, version_type As String
        Dim bMoreThan200 As Boolean

        s_ExtractArXivRecords = ""
        Try
            xml.LoadXml(sXML)

            'arXiv records are all under records/record. Each node contains a header block and then a metadata block, in different formats
            'The best thing to do is to extract the header and then to extract all nodes under metadata
            xNodeList = xml.GetElementsByTagName("record")
            For Each singleNode In xNodeList
                For Each topNode In singleNode.ChildNodes()
                    Select Case topNode.Name.ToLower
                        Case "header"
                            'Extract all child nodes - identifier, datestamp, setSpec
                            For Each MiddleNode In topNode.ChildNodes()
                                Select Case MiddleNode.Name.ToLower
                                    Case "identifier"
                                        arXivIDe = s_CleanTextFromTabCrLf(MiddleNode.InnerText).Trim
                                    Case "datestamp"
                                        datestamp = s_CleanTextFromTabCrLf(MiddleNode.InnerText).Trim
                                    Case "setspec"
                                        setspec = s_CleanTextFromTabCrLf(MiddleNode.InnerText).Trim
                                End Select
                            Next MiddleNode
                        Case "metadata"
                            For Each MiddleNode In topNode.ChildNodes()
                                Select Case MiddleNode.Name.ToLower
                                    Case "arxivraw"
                                        tempXML.LoadXml(MiddleNode.OuterXml) 'Convert the string to an XML object
                                        ' GetElementsByTagName("*") returns every element at any
                                        ' depth, including arXivRaw itself and the date and size
                                        ' under version. Only the names listed below are used.
                                        xChildNodeList = tempXML.GetElementsByTagName("*")
                                        For Each childNode In xChildNodeList
                                            Select Case childNode.Name.ToLower
                                                Case "id"
                                                    arXivID = s_CleanTextFromTabCrLf(childNode.InnerText).Trim
                                                Case "submitter"
                                                    r_submitter = s_CleanTextFromTabCrLf(childNode.InnerText).Trim
                                                Case "version"
                                                    'This is actually an attribute - so we need to iterate over attributes to find version details, no or v1
                                                    Dim childAttributeCollection As XmlAttributeCollection

                                                    childAttributeCollection = childNode.Attributes
                                                    For Each ChildAttribute As XmlAttribute In childAttributeCollection
                                                        If ChildAttribute.Name = "version" Then
                                                            version_type = ChildAttribute.Value
                                                        End If
                                                    Next
                                                    ' Date and size come from the first version element
                                                    ' of a record, or from the one marked v1 even if
                                                    ' another came first. Other versions are ignored.
                                                    If version_type = "v1" Or versionn Is Nothing Or versionn = "" Then
                                                        For Each grandChildNode In childNode.ChildNodes
                                                            Select Case grandChildNode.Name.ToLower
                                                                Case "date"
                                                                    versionn = s_CleanTextFromTabCrLf(grandChildNode.InnerText).Trim
                                                                Case "size"
                                                                    tSize = s_CleanTextFromTabCrLf(grandChildNode.InnerText).Trim
                                                            End Select
                                                        Next grandChildNode
                                                    End If
                                                Case "title"
                                                    title = s_CleanTextFromTabCrLf(childNode.InnerText).Trim
                                                Case "authors"
                                                    authors = s_CleanTextFromTabCrLf(childNode.InnerText).Trim
                                                Case "categories"
                                                    categories = s_CleanTextFromTabCrLf(childNode.InnerText).Trim
                                                Case "journal-ref"
                                                    journalref = s_CleanTextFromTabCrLf(childNode.InnerText).Trim
                                                Case "doi"
                                                    doi = s_CleanTextFromTabCrLf(childNode.InnerText).Trim
                                                Case "abstract"
                                                    abstract = s_CleanTextFromTabCrLf(childNode.InnerText).Trim
                                                Case "acm-class"
                                                    acmclass = s_CleanTextFromTabCrLf(childNode.InnerText).Trim
                                                Case "msc-class"
                                                    mscclass = s_CleanTextFromTabCrLf(childNode.InnerText).Trim
                                                Case "report-no"
                                                    reportno = s_CleanTextFromTabCrLf(childNode.InnerText).Trim
                                                Case "license"
                                                    license = s_CleanTextFromTabCrLf(childNode.InnerText).Trim
                                                Case "comments"
                                                    comments = s_CleanTextFromTabCrLf(childNode.InnerText).Trim
                                            End Select
                                        Next childNode
                                End Select
                            Next MiddleNode
                    End Select
                Next topNode
                'After each record output what we've got stored so far
                swOut.Write(arXivIDe & Chr(9) & datestamp & Chr(9) & setspec & Chr(9) & arXivID & Chr(9))
                ' Together with the write above, the columns are: identifier, datestamp, setSpec,
                ' id, submitter, title, authors, categories, journal-ref, doi, abstract, version
                ' date, size, acm-class, license, comments, msc-class, report-no. A missing
                ' element gives an empty column.
                swOut.Write(r_submitter & Chr(9) & title & Chr(9) & authors & Chr(9) & categories & Chr(9) & journalref & Chr(9) & doi & Chr(9))
                swOut.Write(abstract & Chr(9))
                swOut.WriteLine(versionn & Chr(9) & tSize & Chr(9) & acmclass & Chr(9) & license & Chr(9) & comments & Chr(9) & mscclass & Chr(9) & reportno)
                'Empty variables
                arXivIDe = "" : datestamp = "" : setspec = "" : arXivID = "" : r_submitter = "" : title = "" : authors = "" : categories = "" : journalref = "" : doi = "" : abstract = ""
                ' Clearing is needed because a record lacking an element would otherwise repeat
                ' the previous record's value in that column.
                versionn = "" : tSize = "" : acmclass = "" : license = "" : comments = "" : mscclass = "" : reportno = ""

            Next singleNode

            'Next contains the resumptionToken if present
            xNodeList = xml.GetElementsByTagName("resumptionToken")
            ' If several resumptionToken elements exist the last one wins. Having none gives an
            ' empty return.
            For Each singleNode In xNodeList
                s_ExtractArXivRecords = s_CleanTextFromTabCrLf(singleNode.InnerText).Trim
            Next singleNode

        Catch ex As Exception
            ' On an error, records already written to swOut stay there and an empty string is
            ' returned.
            MsgBox("XML load/parsing error" & Chr(13) & Chr(10) & ex.Message, , "s_ExtractArXivRecords")
        End Try
    End Function

    Public Function i_CompareScopusResultsWithWholeIssue(ByRef sQueriesToCheckFiles() As String, ByVal iSourceCol As Integer, ByVal iVolCol As Integer, _
                                                         ByVal iIssueCol As Integer, ByVal iDateCol As Integer, ByVal iCitedCol As Integer, _
                                                         ByVal iAuthorsCol As Integer, ByVal iTitleCol As Integer, ByVal sAPIKey As String, _
                                                         ByVal sSavedWholeIssuesFolder As String, ByVal sMendeleyColumnHeadersToExtract() As String, _
                                                         ByRef frmSearch As Search) As Integer
        'Takes a file of search results from Scopus - gets Vol, Issue, and Year from each record

        Dim sOneResultsFile, sFoundResultsSaveName, sCheckQueryResultsFile As String
        Dim jIssues As JournalIssues
        Dim i As Integer
        Dim iCountOfRecordsWithIssues As Integer

        i = 0
        'Randomize random number generating routine to generate different random numbers every time program is run
        Randomize()

        iCountOfRecordsWithIssues = 0
        ' One JournalIssues instance, filled once from the saved folder, serves every results
        ' file.
        jIssues = New JournalIssues(iVolCol, iIssueCol)
        LookBusyAgain("Reading saved issues from files in " & sSavedWholeIssuesFolder, frmSearch, 0, 0)
        'Read the saved files
        jIssues.PopulateJournalVolumeIssueYearFromSavedData(sSavedWholeIssuesFolder, sMendeleyColumnHeadersToExtract)

        'Now loop over each query and its results and write found "closest matches" for each citing article of a cited source
        For Each sOneResultsFile In sQueriesToCheckFiles

            'get file to save to
            Do
                ' Int(Rnd() * 100000) gives 0 to 99999, for example "Issues 48213.txt". The loop
                ' repeats until the name is not already in the folder. Randomize above seeds Rnd
                ' from the timer so that runs do not repeat the same names.
                sFoundResultsSaveName = sSavedWholeIssuesFolder & "\Issues " & VB.Format(Int(Rnd() * 100000), "") & ".txt"
            Loop Until Not File.Exists(sFoundResultsSaveName)

            ' Stats for each results file are written to a file named from it with "_stats.txt".
            sCheckQueryResultsFile = s_ChopFileNameExtension(sOneResultsFile) & "_stats.txt"

            LookBusyAgain("Checking " & s_FileNameOfFile(sOneResultsFile), frmSearch, 0, 0)
            i = i + i_CalculateJournalVolumeIssueYearStats(sOneResultsFile, sFoundResultsSaveName, sAPIKey, iSourceCol, iVolCol, iIssueCol, iDateCol,
                                                           iCitedCol, iAuthorsCol, iTitleCol, jIssues, sCheckQueryResultsFile, frmSearch)
        Next

        Return i
    End Function

    ''' <summary>
    ''' Copies each row of a results file to the stats file with issue-level citation columns
    ''' appended, fetching unseen issues through the API when a key is given.
    ''' </summary>
    Private Function i_CalculateJournalVolumeIssueYearStats(ByRef sQueryCheckFile As String, ByRef sSaveWholeIssueFile As String, ByRef sAPIKey As String,
                                                            ByVal iSourceCol As Integer, ByVal iVolCol As Integer, ByVal iIssueCol As Integer,
                                                            ByVal iDateCol As Integer, ByRef iCitedCol As Integer, ByVal iAuthorsCol As Integer, ByVal iTitleCol As Integer,
                                                            ByRef jIssues As JournalIssues, ByRef sQueryCheckSaveFile As String, ByRef frmSearch As Search) As Integer
        Dim fCheck As System.IO.StreamReader
        Dim sw_WholeIssue, sw_SaveFig, fSave As System.IO.StreamWriter
        Dim sCheckRecord As String
        Dim sSplitRec() As String
        Dim sJournalName, sVolume, sIssueNumber, sYear, sTitle, sAuthors, sAbstract, sStatsFile As String
        Dim iCommaLoc, iJournalVolIssYearID As Integer
        Dim iCountOfRecords As Integer
        Dim iNewIssuesGot As Integer
        Dim iCitationCount, iDistrib1, iDistrib2, iRank, iPaperID, iTempCit As Integer
        Dim fNMC, fNMIC, fMedCit As Single
        Dim sCountRecords, sFirstAuthor As String
        Dim bNewIssue As Boolean
        Dim sDialogBoxLegend As String

        fCheck = New System.IO.StreamReader(sQueryCheckFile)
        fSave = New System.IO.StreamWriter(sQueryCheckSaveFile)
        sDialogBoxLegend = frmSearch.Text
        'Saved whole issue file only used when API key specified - as we otherwise don't create one
        If sAPIKey <> "" Then
            ' This file is opened for append, and only when an API key is given. The Close at the
            ' end is guarded by the same test, so the two conditions must stay identical.
            sw_SaveFig = New System.IO.StreamWriter(sSaveWholeIssueFile, True)
            'If scopus, we extract abstract and ISSN
            Dim sTemp As String = ""
            WriteScopusApiTableHeader(sw_SaveFig, sTemp)
        End If

        iCountOfRecords = 0
        iNewIssuesGot = 0

        'Read header line and write to output file
        sCheckRecord = fCheck.ReadLine
        'Out some extra column heads for stats for each issue
        fSave.WriteLine(sCheckRecord & Chr(9) & "IssueCitations" & Chr(9) & "IssueNumbers" & Chr(9) & "Above1/Equal0/Below-1 issue mean" & Chr(9) & "Issue Median" & Chr(9) & "Above1/Equal0/Below-1 issue median" & Chr(9) & "IssueRank" & Chr(9) & "Citations updated from issue" & Chr(9) & "ScopusID of matched article" & jIssues.s_MendeleyColumnStatsHeaders)
        'Read next line of actual data
        If Not sCheckRecord Is Nothing Then sCheckRecord = fCheck.ReadLine

        ' The first line is always treated as the header. For an empty input file only the extra
        ' headings are written and this loop does not run.
        Do While Not sCheckRecord Is Nothing
            If sCheckRecord <> "" Then
                'Read each line
                sSplitRec = sCheckRecord.Split(Chr(9))
                iCountOfRecords = iCountOfRecords + 1
                'Every 500 check, update status bar and check for escape key press
                If iCountOfRecords Mod 500 = 0 Then
                    ' Every 500 rows the form title shows the count and DoEvents lets the form
                    ' handle pending events. The original title is restored after the loop.
                    frmSearch.Text = iCountOfRecords & " " & sDialogBoxLegend
                    Application.DoEvents()
                End If
                ' Blank lines, rows with no column at index iCitedCol, and rows whose year part is
                ' shorter than four characters write nothing to the stats file. The stats file can
                ' therefore have fewer rows than the input.
                If UBound(sSplitRec) >= iCitedCol Then
                    'Check year and trim to just year
                    iCommaLoc = sSplitRec(iDateCol).IndexOf("-")
                    If iCommaLoc > 0 Then
                        sYear = sSplitRec(iDateCol).Substring(0, iCommaLoc)
                    Else
                        sYear = sSplitRec(iDateCol)
                    End If
                    If sYear.Length >= 4 Then
                        'Year probably valid
                        If iVolCol >= 0 Then
                            sVolume = sSplitRec(iVolCol)
                        Else
                            sVolume = ""
                        End If
                        If iIssueCol >= 0 Then
                            sIssueNumber = sSplitRec(iIssueCol)
                        Else
                            sIssueNumber = ""
                        End If
                        'Check for and remove any double-double consectuve spaces
                        If sSplitRec(iSourceCol).IndexOf("  ") >= 0 Then sSplitRec(iSourceCol) = sSplitRec(iSourceCol).Replace("  ", " ").Replace("  ", " ")
                        ' The two Replace passes above collapse runs of up to four spaces to one
                        ' ("a    b" to "a  b" to "a b"). i_GetScopusIssue applies the same passes
                        ' to the journal name in its query.
                        iJournalVolIssYearID = jIssues.i_GetIDofIssue(sSplitRec(iSourceCol), sVolume, sIssueNumber, sYear, True, bNewIssue)
                        'If this is new issue (and API specified) get it from Scopus
                        If bNewIssue And sAPIKey <> "" Then
                            frmSearch.Text = s_FileNameOfFile(sQueryCheckFile)
                            iNewIssuesGot = iNewIssuesGot + i_GetScopusIssue(sAPIKey, sSplitRec(iSourceCol), sVolume, sIssueNumber, sYear, sw_SaveFig, jIssues, iJournalVolIssYearID, frmSearch)
                        End If
                        'If no saved issue stored, can't do anything more
                        If jIssues.i_JournalVolIssYearItems(iJournalVolIssYearID) = 0 Then
                            ' This placeholder row has the same eight extra columns as a matched
                            ' row. The 999 in both comparison columns and the -1 for rank and
                            ' citations mark an issue with no stored items. No Mendeley stats
                            ' columns are added to this row.
                            fSave.WriteLine(sCheckRecord & Chr(9) & "0" & Chr(9) & "0" & Chr(9) & "999" & Chr(9) & "0" & Chr(9) & "999" & Chr(9) & "-1" & Chr(9) & "-1" & Chr(9) & "" & "")
                        Else
                            'Now find paper in saved whole issue - or closest match based av least on starting title characters and using Levenshtein edit distances for other parts of line
                            Try
                                ' Any exception from the matching or stats calls is caught and
                                ' ignored, and that row then gets no output line.
                                iPaperID = jIssues.i_GetIDOfPaperInIssue(iJournalVolIssYearID, sSplitRec(iTitleCol), sSplitRec(iAuthorsCol), sFirstAuthor)

                                'Display citation count, errors only with no issue to compare
                                iCitationCount = jIssues.i_GetCitationsForPaper(iPaperID)
                                ' A negative count means no match in the issue. The row's own
                                ' cited value is then used for the mean and median comparisons
                                ' (Val, so empty text gives 0), while 0 is written under
                                ' "Citations updated from issue".
                                If iCitationCount < 0 Then
                                    iTempCit = 0
                                    If iCitedCol >= 0 Then
                                        iTempCit = Val(sSplitRec(iCitedCol))
                                    End If
                                    iCitationCount = 0
                                Else
                                    iTempCit = iCitationCount
                                End If
                                fNMC = jIssues.f_GetNormalisedCitationRankInIssue(iJournalVolIssYearID, iPaperID)
                                'How many n the issue is this source
                                fNMIC = jIssues.f_IssueMeanCitations(iJournalVolIssYearID)
                                ' Example: with an issue mean of 4.5, 7 citations gives 1 and 3
                                ' gives -1. Only an exact match gives 0.
                                If iTempCit > fNMIC Then
                                    iDistrib1 = 1
                                ElseIf iTempCit < fNMIC Then
                                    iDistrib1 = -1
                                Else
                                    iDistrib1 = 0
                                End If
                                fMedCit = jIssues.f_IssueMedianCitations(iJournalVolIssYearID)
                                If iTempCit > fMedCit Then
                                    iDistrib2 = 1
                                ElseIf iTempCit < fMedCit Then
                                    iDistrib2 = -1
                                Else
                                    iDistrib2 = 0
                                End If

                                ' Column order follows the header written above: issue citations,
                                ' item count, mean comparison, median ("0.0"), median comparison,
                                ' rank ("0.00"), citation count, then sFirstAuthor and the
                                ' Mendeley stats columns.
                                fSave.WriteLine(sCheckRecord & Chr(9) & jIssues.i_JournalVolIssYearCitations(iJournalVolIssYearID) & Chr(9) & jIssues.i_JournalVolIssYearItems(iJournalVolIssYearID) _
                                    & Chr(9) & iDistrib1 & Chr(9) & VB.Format(fMedCit, "0.0") & Chr(9) & iDistrib2 & Chr(9) & VB.Format(fNMC, "0.00") _
                                    & Chr(9) & iCitationCount & Chr(9) & sFirstAuthor & jIssues.s_MendeleyColumnStats(iPaperID, iJournalVolIssYearID))
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If
            End If
            sCheckRecord = fCheck.ReadLine
        Loop
        fSave.Close()
        fCheck.Close()
        frmSearch.Text = sDialogBoxLegend
        Application.DoEvents()
        If sAPIKey <> "" Then sw_SaveFig.Close()

        Return iNewIssuesGot

    End Function

    Private Function i_GetScopusIssue(ByRef sAPIKey As String, ByRef sJournalName As String, ByVal sVol As String, ByRef sIssue As String, ByRef sYear As String,
                                      ByRef swIssuesOut As System.IO.StreamWriter, ByRef jIssues As JournalIssues, ByRef iIssueID As Integer, ByRef frmSearch As Search) As Integer
        Dim sQuery As String
        Dim iResultsFound As Integer

        ' With no journal name or year, no request is made and 0 is returned.
        If sJournalName = "" Or sYear = "" Then
            'Note all Scopus records reporting a source name has some issue info!
        Else
            ' Example: SRCTITLE("Some Journal") AND YEAR(2015) AND VOLUME(9) AND ISSUE(2). Volume
            ' and issue terms are added only when present, so a blank one widens the search to the
            ' whole year.
            sQuery = "SRCTITLE(" & Chr(34) & sJournalName.Replace("  ", " ").Replace("  ", " ").Replace("&", "%26").Replace("#", "%23") & Chr(34) & ") AND YEAR(" & sYear & ")"
            'To speed up processing only focus on year if available
            If sVol <> "" Then sQuery = sQuery & " AND VOLUME(" & sVol & ")"
            If sIssue <> "" Then sQuery = sQuery & " AND ISSUE(" & sIssue & ")"
            iResultsFound = i_SciverseRunIssueQuery("", sAPIKey, sQuery, "", "", "", "", swIssuesOut, jIssues, iIssueID, frmSearch)
        End If

        Return iResultsFound

    End Function

    ''' <summary>
    ''' Pages through Scopus search results 25 at a time, passing each response to
    ''' ExtractScopusRecords.
    ''' </summary>
    Public Function i_SciverseRunIssueQuery(ByRef sCompleteURLUptoStart As String, ByRef sAPI As String, ByRef sFullQuery As String,
                                            ByRef sAuthLastName As String, ByRef sSubjArea As String, ByRef sDateRange As String,
                                            ByRef sFieldsToReturn As String, ByRef swTable As System.IO.StreamWriter,
                                            ByRef jIssues As JournalIssues, ByRef iIssueID As Integer, ByRef frmSearch As Search) As Integer
        Dim responseString, query, sLastError As String
        Dim iPauseCount As Integer = 10
        Dim sStatusLabel As String = ""
        Dim sBase As String = "https://api.elsevier.com/content/search/scopus?query="
        Dim sQuery As String = ""
        Dim iDownloadedItems, iNewItems, iResultsFound, iStart, iExtractCount As Integer
        Dim sStartingPath As String
        Dim sStatusBox As String
        Dim iMainStart As Integer
        Dim iNoResults, iTotalQueries, iMaxResults As Integer

        'Copy main dialog legend
        sStatusBox = frmSearch.Text
        Dim bDoubleResults As Boolean = False

        If sCompleteURLUptoStart <> "" Then
            'If we have a complete base URL pass this as qu
            sStartingPath = sCompleteURLUptoStart
        Else
            'Other wise create it
            'Break apart full query input and check for fields to returm, date range, subject area and add these
            ' only when using short author last name created query.
            If sFullQuery <> "" Then
                sQuery = sFullQuery.Trim
            Else
                If sAuthLastName <> "" Then sQuery = "AUTHLASTNAME(" & sAuthLastName.Trim & ")"
                If sSubjArea <> "" Then
                    ' Only the author/subject-area query joins its terms with %20AND%20. A full
                    ' query is passed with literal spaces, which are turned into %20 before the
                    ' requests.
                    If sQuery <> "" Then sQuery = sQuery & "%20AND%20"
                    sQuery = sQuery & "SUBJAREA(" & sSubjArea.Trim.ToUpper & ")"
                End If
            End If
            'Now lets see what fields to return and date ranges are specified
            Dim sFieldsAndDate As String = ""
            If sFieldsToReturn <> "" Then sFieldsAndDate = "&field=" & sFieldsToReturn.Trim
            If sDateRange <> "" Then sFieldsAndDate = sFieldsAndDate & "&date=" & sDateRange.Trim
            'Add these to any other query we have put together above
            sQuery = sQuery & sFieldsAndDate

            sStartingPath = sBase & sQuery & "&apikey=" & sAPI & "&httpAccept=application/json&view=COMPLETE&count=25&start="

        End If

        'Now we have a full query do the loop for alternate sort orders
        iMainStart = 0
        Do
            'Loop to possibly do substitue sort orders
            iStart = 0
            iNoResults = 0
            iMainStart = iMainStart + 1
            If bDoubleResults Then
                If iMainStart = 1 Then
                    'Add sort by data
                    If sStartingPath.IndexOf("coverDate") > 0 Then
                        MsgBox("Can't process query using get double results option - has coverDate in URL " & sStartingPath)
                        End
                    End If
                    sStartingPath = sStartingPath & "&sort=-coverDate"
                Else
                    'and reverse sort order for second pass
                    sStartingPath = sStartingPath.Replace("&sort=-coverDate", "&sort=+coverDate")
                End If
            End If
            'Escape any blanks
            If sStartingPath.IndexOf(" ") > 0 Then sStartingPath = sStartingPath.Replace(" ", "%20")
            'Loop to actually do search
            Do
                iNoResults = 0
                Try
                    'Splash current status
                    frmSearch.Text = sStatusBox & " Req. results from " & iStart & ". Got " & iDownloadedItems & " results out of max: " & iMaxResults
                    Application.DoEvents()
                    ' Page offsets are inserted by replacing "&start=". A complete URL passed in
                    ' sCompleteURLUptoStart must therefore end with that parameter, as the built
                    ' URL does. The count=25 in the built URL matches the step of 25 used below.
                    query = sStartingPath.Replace("&start=", "&start=" & iStart)
                    iTotalQueries = iTotalQueries + 1

                    Using wRequest As WebClient = New WebClient()
                        Using reply As Stream = wRequest.OpenRead(query)
                            Using readStream As StreamReader = New StreamReader(reply)
                                responseString = readStream.ReadToEnd()
                                reply.Close()
                            End Using
                        End Using
                    End Using

                    'responseString contains fields from entry elements in feed
                    ExtractScopusRecords(responseString, swTable, iNewItems, iResultsFound, iExtractCount, sQuery, jIssues, iIssueID, sLastError)
                    ' The first request (start=0) also sets iMaxResults from the feed total, so a
                    ' total of 0 ends the call after one request. With a total of 60, requests go
                    ' to start 0, 25 and 50, and the third brings the downloaded count to 60.
                    iDownloadedItems = iDownloadedItems + iNewItems
                    'Only get iMaxResults the first run through - the total number of items we can get
                    If iMaxResults = 0 Then iMaxResults = iResultsFound
                    'Exit if we've got all items noted in feed
                    If iDownloadedItems >= iMaxResults Then Return iTotalQueries

                    'Once we've got at least one set of items, step on by 25 to get the next items.
                    'This skips loop on first run to get count of items
                    If iMaxResults > 0 Then iStart = iStart + 25
                    'Halt after limit of 4975 items to avoid POST parsed query limit of 5000. Needed to get other items.
                    'Need to do some rework with dates when limit hit first time probably
                    If iStart >= iMaxResults Then Return iTotalQueries

                    If iNewItems = 0 Then
                        iNoResults = iNoResults + 1
                    Else
                        iNoResults = 0
                    End If

                Catch ex As Exception 'Error with this query
                    'Possible errors include HTTP 403 or 401 which means daily (usually) allocation has run out/hit this key
                    frmSearch.lblInfo.Text = ex.Message & Chr(13) & Chr(10) & query
                    frmSearch.lblInfo.BackColor = Color.Yellow

                    If ex.Message.IndexOf("403") >= 0 Then Return iTotalQueries
                    If ex.Message.IndexOf("429") >= 0 Then
                        'This is likely a max query per hour type error. At present once we hit this limit getting requests generally
                        'scotches the query for a while and hitting it again snuffs it more. So, best thing likely to do is put in a weewee sleep and try again
                        iPauseCount = iPauseCount * 2
                        ' iPauseCount starts at 10 and doubles before each wait, so successive 429
                        ' responses pause 20, 40, 80, 160, 320, 640 and then 780 minutes, the cap.
                        ' The same start offset is retried after the pause. The counter is local,
                        ' so each call starts again from 10.
                        If iPauseCount > 780 Then iPauseCount = 780

                        sStatusLabel = "Pausing " & iPauseCount & " mins from " & VB.Format(Now(), "General date")
                        frmSearch.Text = sStatusBox & " " & sStatusLabel
                        frmSearch.sbrStatusBar.Text = sStatusLabel
                        Application.DoEvents()
                        ' The wait is given in milliseconds: 780 minutes is 46,800,000, which
                        ' stays within Integer range.
                        ResponsiveSleep(iPauseCount * 60000, 30000)
                    Else
                        'Miss out this start as we have no results for it
                        iStart = iStart + 25
                        ' A 403 ends the query at once, while any error other than 429 moves on to
                        ' the next page without retrying it. Up to 25 records of that page can
                        ' then be missing from the table.
                        iNoResults = iNoResults + 1
                    End If
                End Try

                frmSearch.sbrStatusBar.Text = iTotalQueries & " queries: " & query
                Application.DoEvents()

                'Keep going by 25 until reach end (and or error). If we get nothing three times in a row, give up
            Loop Until iNoResults > 2 And iMainStart = 2 Or iNoResults > 100 And iMainStart = 1 Or iStart > iMaxResults Or iStart >= 5000 _
            Or iDownloadedItems >= iMaxResults And iMaxResults > 0

            'Exit anyway if we have hit iMaxResults as we have everything
        Loop Until iMainStart = 2 Or bDoubleResults = False Or iNewItems >= iMaxResults Or iMaxResults < 5000

        i_SciverseRunIssueQuery = iTotalQueries

    End Function

End Module
