Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.FileIO
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Net
Imports System.IO
Imports System.Web
Partial Module WoSandScopus

    ''' <summary>
    ''' Scans every .txt file in the folder and skips each file's first line as a header. From each
    ''' later row it takes the country column, keeps only the text before the first "|" (so
    ''' "Spain|Italy" yields "Spain") and passes it to the trie routine with a count of 1. The
    ''' arrays and the count/max pair are ByRef and outlive the call, so repeated calls add to the
    ''' same tally.
    ''' </summary>
    Private Sub ListFirstAuthorCountriesInScopusRecords(ByRef sScopusFolder As String, ByVal iCountryCol As Integer, _
    ByRef sFirstAuthorCountryNames As String(), ByRef iFirstAuthorCountryNamesLessPtr As Integer(), _
    ByRef iFirstAuthorCountryNamesMorePtr As Integer(), ByRef iFirstAuthorCountryNamesFreq As Integer(), _
    ByRef iFirstAuthorCountryNamesCount As Integer, ByRef iFirstAuthorCountryNamesMax As Integer, ByRef frmSearch As Search)

        Dim sScopusFiles As String() = Directory.GetFiles(sScopusFolder, "*.txt")
        Dim iFile As Integer
        Dim iPtr As Integer
        Dim srScopus As StreamReader
        Dim sScopus As String
        Dim sSplit As String()

        For iFile = 0 To UBound(sScopusFiles)
            srScopus = New StreamReader(sScopusFiles(iFile))
            ' The title shows the running value of the shared counter and the index of the file
            ' being read.
            frmSearch.Text = iFirstAuthorCountryNamesCount & " countries. Processing: " & iFile & " " & sScopusFiles(iFile)
            Application.DoEvents()
            sScopus = srScopus.ReadLine
            ' Only when a first line exists is it dropped as a header and the first data row read.
            If Not sScopus Is Nothing Then sScopus = srScopus.ReadLine
            While Not sScopus Is Nothing
                sSplit = sScopus.Split(vbTab)
                ' Rows too short to reach the country column are skipped rather than indexed out
                ' of range.
                If UBound(sSplit) >= iCountryCol Then
                    iPtr = sSplit(iCountryCol).IndexOf("|")
                    ' A leading "|" means the first listed entry is empty, so the row is treated
                    ' as having no country and adds nothing.
                    If iPtr = 0 Then
                        sSplit(iCountryCol) = ""
                    ElseIf iPtr > 0 Then
                        sSplit(iCountryCol) = sSplit(iCountryCol).Substring(0, iPtr)
                    End If
                    If sSplit(iCountryCol) <> "" Then
                        ' Capacity grows before the insert whenever the count has reached the max,
                        ' and all four parallel arrays are resized together so they keep the same
                        ' upper bound; e.g. max 100 with count 100 becomes max 200, with arrays
                        ' reaching index 200.
                        If iFirstAuthorCountryNamesCount = iFirstAuthorCountryNamesMax Then
                            iFirstAuthorCountryNamesMax = iFirstAuthorCountryNamesMax * 2
                            ReDim Preserve sFirstAuthorCountryNames(iFirstAuthorCountryNamesMax)
                            ReDim Preserve iFirstAuthorCountryNamesLessPtr(iFirstAuthorCountryNamesMax)
                            ReDim Preserve iFirstAuthorCountryNamesMorePtr(iFirstAuthorCountryNamesMax)
                            ReDim Preserve iFirstAuthorCountryNamesFreq(iFirstAuthorCountryNamesMax)
                        End If
                        ' The count is passed ByRef alongside the arrays, so any update the
                        ' routine makes is what the next row's capacity check sees.
                        Trie.i_GetTriePositionForStringAndRecordCount(sSplit(iCountryCol), 1, _
                        sFirstAuthorCountryNames, iFirstAuthorCountryNamesFreq, iFirstAuthorCountryNamesLessPtr, _
                        iFirstAuthorCountryNamesMorePtr, iFirstAuthorCountryNamesCount)
                    End If
                End If
                sScopus = srScopus.ReadLine
            End While
            srScopus.Close()
        Next
    End Sub
    ''' <summary>
    ''' Writes the twelve-column header once, then appends the records of either the single input
    ''' file or every .txt file in that file's folder through the same writer, so a multi-file run
    ''' yields one combined table.
    ''' </summary>
    Public Sub ProquestThesesToTabDelimited(ByRef sInFile As String, ByVal bRepeatForAllTxtFiles As Boolean, _
    ByRef sSaveFile As String, ByRef frmSearch As Search)

        Dim swOut As New StreamWriter(sSaveFile)

        swOut.WriteLine("ProQuestID" & vbTab & _
        "Author" & vbTab & _
        "Title" & vbTab & _
        "Year" & vbTab & _
        "Department" & vbTab & _
        "University" & vbTab & _
        "Country" & vbTab & _
        "Degree" & vbTab & _
        "Classification" & vbTab & _
        "Subject" & vbTab & _
        "Identifier/keywords" & vbTab & _
        "ISBN")

        If bRepeatForAllTxtFiles Then
            Dim sInFolder As String = s_FolderOfFile(sInFile)
            Dim iFile As Integer
            Dim sFiles() As String = Directory.GetFiles(sInFolder, "*.txt")
            For iFile = 0 To UBound(sFiles)
                ' The output file is skipped so that, when it is saved into the same folder with a
                ' .txt name, it is not read back as input while being written; the test is a plain
                ' string match, so both paths must be spelled the same way.
                If sFiles(iFile) <> sSaveFile Then
                    Call ProquestThesesToTabDelimitedSingleFile(sFiles(iFile), swOut)
                End If
            Next
        Else
            Call ProquestThesesToTabDelimitedSingleFile(sInFile, swOut)
        End If
        swOut.Close()
    End Sub
    ''' <summary>
    ''' Reads a listing in which each record is a run of "Label: value" lines closed by a line
    ''' starting with "___". Fields are chosen by the label at the start of the line, and the record
    ''' is written as one tab-separated row when its separator is reached.
    ''' </summary>
    Private Sub ProquestThesesToTabDelimitedSingleFile(ByRef sInFile As String, ByRef swOut As StreamWriter)

        Dim swInput As New StreamReader(sInFile)
        Dim sInput As String
        Dim iPtr As Integer
        Dim sProQuestNumber As String, sAuthor As String, sTitle As String, sYear As String, sDepartment As String
        Dim sUniversity As String, sCountry As String, sDegree As String, sClassification As String, sSubject As String
        Dim sIdentifiers As String, sISBN As String

        sInput = swInput.ReadLine

        While Not sInput Is Nothing
            If sInput.IndexOf("___") = 0 Then
                ' A record is written only if it has a number or a title, so a separator with
                ' nothing collected before it writes no row; on the first pass the variables are
                ' still Nothing, which VB compares as equal to "".
                If sProQuestNumber <> "" OrElse sTitle <> "" Then
                    swOut.WriteLine(sProQuestNumber & vbTab & _
                    sAuthor & vbTab & _
                    sTitle & vbTab & _
                    sYear & vbTab & _
                    sDepartment & vbTab & _
                    sUniversity & vbTab & _
                    sCountry & vbTab & _
                    sDegree & vbTab & _
                    sClassification & vbTab & _
                    sSubject & vbTab & _
                    sIdentifiers & vbTab & _
                    sISBN)
                End If
                ' Every field is cleared after each separator so that a label missing from one
                ' record does not inherit the value from the record before it.
                sProQuestNumber = ""
                sAuthor = ""
                sTitle = ""
                sYear = ""
                sDepartment = ""
                sUniversity = ""
                sCountry = ""
                sDegree = ""
                sClassification = ""
                sSubject = ""
                sIdentifiers = ""
                sISBN = ""
            ElseIf sInput <> "" Then
                ' The value is everything after the first colon, trimmed: "Author: A. Writer" has
                ' its colon at 6, giving Substring(7) = "A. Writer". For labels matched without a
                ' colon, such as "Classification", a line with no colon gives iPtr = -1 and the
                ' whole line becomes the value.
                iPtr = sInput.IndexOf(":")
                If sInput.IndexOf("Dissertation/thesis number:") = 0 Then
                    sProQuestNumber = sInput.Substring(iPtr + 1).Trim
                ElseIf sInput.IndexOf("Author:") = 0 Then
                    sAuthor = sInput.Substring(iPtr + 1).Trim
                ElseIf sInput.IndexOf("Title:") = 0 Then
                    sTitle = sInput.Substring(iPtr + 1).Trim
                ElseIf sInput.IndexOf("Publication year:") = 0 Then
                    sYear = sInput.Substring(iPtr + 1).Trim
                ElseIf sInput.IndexOf("Department:") = 0 Then
                    sDepartment = sInput.Substring(iPtr + 1).Trim
                ElseIf sInput.IndexOf("University/institution") = 0 Then
                    sUniversity = sInput.Substring(iPtr + 1).Trim
                ElseIf sInput.IndexOf("University location") = 0 Then
                    sCountry = sInput.Substring(iPtr + 1).Trim
                ElseIf sInput.IndexOf("Degree:") = 0 Then
                    sDegree = sInput.Substring(iPtr + 1).Trim
                ElseIf sInput.IndexOf("Classification") = 0 Then
                    sClassification = sInput.Substring(iPtr + 1).Trim
                ElseIf sInput.IndexOf("Subject:") = 0 Then
                    sSubject = sInput.Substring(iPtr + 1).Trim
                ElseIf sInput.IndexOf("Identifier / keyword") = 0 Then
                    sIdentifiers = sInput.Substring(iPtr + 1).Trim
                ElseIf sInput.IndexOf("ISBN:") = 0 Then
                    sISBN = sInput.Substring(iPtr + 1).Trim
                End If
            End If
            sInput = swInput.ReadLine
        End While
        swInput.Close()
    End Sub
    ''' <summary>
    ''' For each input line it takes an ID, queries the Altmetric API for the chosen ID type and
    ''' writes one output row. The row holds the ID, preceded by the whole input line when there is
    ''' a header, followed either by the fields written from the response or by empty tab padding
    ''' when the lookup failed. Queries are spaced one second apart; a 420 response pauses for an
    ''' hour and retries the same line, and other non-404 failures back off for a growing number of
    ''' minutes.
    ''' </summary>
    Public Sub GetAltmetricInfoForFileOfIDs(ByRef sInputFileName As String, ByVal iInputType As Integer, _
    ByVal sAltmetricKey As String, ByVal iIdCol As Integer, ByVal bHeaderLine As Boolean, _
    ByRef sSaveFileName As String, ByRef frmSearch As Search)

        Dim wcWebClient As New WebClient
        Dim sInput As String, sId As String
        Dim sSplit As String()
        Dim sHeaderLine As String, sQuery As String, sResponse As String, sError As String, sTab As String
        Dim bRateLimited As Boolean = False
        Dim bAltMetricError As Boolean = False
        Dim bGetOK As Boolean = True
        Dim iQueryCount As Integer, iResultCount As Integer, iRateLimitCount As Integer, iCount As Integer
        Dim iAltmetricError As Integer, iAltmetricGetError As Integer
        Dim iSleepTime As Integer
        Dim dteQueryTime As Date

        ' An input with no lines exits before any output file is created.
        iCount = modBasicFileOperations.i_CountLinesInFile(sInputFileName, False)
        If iCount = 0 Then Exit Sub
        sTab = vbTab
        ' This run of tab copies is appended after the ID on rows for failed lookups, standing in
        ' for the response columns.
        sTab = s_MakeTextWithNCopiesOfString(sTab, 57)

        Dim srIn As New StreamReader(sInputFileName)
        If bHeaderLine Then sHeaderLine = srIn.ReadLine

        Dim swOut As New StreamWriter(sSaveFileName)
        ' With a header line, its original text is kept at the front of the new header, matching
        ' data rows that also begin with the full input line.
        If bHeaderLine Then swOut.Write(sHeaderLine & vbTab)
        WriteAltmetricInfoHeaders(swOut)

        ' The key is turned into a query-string suffix once here so it can be appended to every
        ' URL; an empty key sends queries without one.
        If sAltmetricKey <> "" Then sAltmetricKey = "?key=" & sAltmetricKey

        sInput = srIn.ReadLine
        ' iQueryCount numbers the line about to be processed, starting at 1; it drives both the
        ' one-second spacing test and the progress fraction.
        iQueryCount += 1
        While Not sInput Is Nothing
            bAltMetricError = False
            If sInput <> "" Then
                ' A column index of 0 or more picks that tab-separated field. A negative index
                ' takes the whole line, or, when the line has a tab after position 0, only the
                ' text before the first tab, and in that case sInput is cut to that first field as
                ' well.
                If iIdCol >= 0 Then
                    sSplit = sInput.Split(vbTab)
                    If UBound(sSplit) >= iIdCol Then
                        sId = sSplit(iIdCol).Trim
                    Else
                        sId = ""
                    End If
                Else
                    sId = sInput.Trim
                    If sInput.IndexOf(vbTab) > 0 Then
                        Try
                            sInput = sInput.Substring(0, sInput.IndexOf(vbTab))
                            sId = sInput.Trim
                        Catch ex As Exception

                        End Try
                    End If
                End If
                If sId <> "" Then
                    'Construct Altmetric query
                    'arxiv/<arxiv-id>.<version>
                    'doi/<doi>
                    'pmid/<pubmed-id>
                    'id/<altmetric-id>
                    Select Case iInputType
                        Case 1
                            sQuery = "http://api.altmetric.com/v1/arxiv/" & sId
                        Case 2
                            sQuery = "http://api.altmetric.com/v1/doi/" & sId
                        Case 3
                            sQuery = "http://api.altmetric.com/v1/pmid/" & sId
                        Case 4
                            sQuery = "http://api.altmetric.com/v1/id/" & sId
                    End Select
                    If sAltmetricKey <> "" Then sQuery = sQuery & sAltmetricKey
                    ' Every query after the first waits 1000 ms beforehand, so requests go out at
                    ' most about once a second.
                    If iQueryCount > 1 Then
                        iSleepTime = 1000
                        Call ResponsiveSleep2(iSleepTime)
                        Application.DoEvents()
                    End If
                    Try
                        'Send an Altmetric query
                        Dim strmResponseStream As Stream = wcWebClient.OpenRead(sQuery)
                        Dim srResponseStreamReader As New StreamReader(strmResponseStream)

                        sResponse = srResponseStreamReader.ReadToEnd
                        strmResponseStream.Close()
                        srResponseStreamReader.Close()
                        bGetOK = True
                    Catch ex As Exception
                        sError = ex.Message
                        ' A message containing 420 is treated as rate limiting. No row is written,
                        ' and the flag makes the loop below sleep and retry the same line instead
                        ' of reading the next.
                        If ex.Message.IndexOf("420") >= 0 Then
                            bAltMetricError = True
                        Else
                            'Probably HTTP 404 - missing - but just in case do the right thing if not
                            If Not bRateLimited AndAlso ex.Message.IndexOf("404") < 0 Then
                                ' This point is reached only for non-404 errors while prompts are
                                ' still wanted; the error count is never reset, so it covers the
                                ' whole run.
                                iAltmetricGetError += 1
                                ' The first 20 such errors sleep for the error count times one
                                ' minute: the 1st waits 1 minute, the 5th 5 minutes and the 20th
                                ' 20 minutes, 210 minutes in total if all 20 occur. The failed ID
                                ' is still written as a padded row and is not retried.
                                If iAltmetricGetError < 21 Then
                                    Call modBasicFileOperations.ResponsiveSleep(iAltmetricGetError * 60 * 1000)
                                Else
                                    ' From the 21st error on, each failure asks the user. Yes
                                    ' keeps prompting, and No sets bRateLimited, which stops
                                    ' backoff and prompts for the rest of the run. Cancel followed
                                    ' by a confirmation ends the whole application with End.
                                    Select Case MsgBox(Format(Now, "General Date") & _
                                    ": Failed to get:" & vbCrLf & sQuery & vbCrLf & ex.Message & vbCrLf & _
                                    "Show this message again?", MsgBoxStyle.YesNoCancel, iAltmetricGetError & " errors this time")
                                        Case MsgBoxResult.Cancel
                                            If MsgBox("Are you sure you wish to quit?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                                End
                                            End If
                                        Case MsgBoxResult.No
                                            bRateLimited = True
                                    End Select
                                End If
                            End If
                        End If
                        ' A row is written for every failure other than rate limiting, which is
                        ' retried, so IDs that were looked up but not found still appear in the output.
                        If Not bAltMetricError Then
                            If bHeaderLine Then
                                swOut.WriteLine(sInput & vbTab & sId & sTab)
                            Else
                                swOut.WriteLine(sId & sTab)
                            End If
                        End If

                        ' Clearing bGetOK here keeps the success branch below from writing a
                        ' second row for this ID; only the next successful read sets it back to
                        ' True.
                        bGetOK = False
                    End Try

                    ' On success the row starts with the same prefix as a failed row, and
                    ' SaveAltmetricInfoForOneTitle then writes the response fields onto the same
                    ' line.
                    If bGetOK Then
                        If bHeaderLine Then
                            swOut.Write(sInput & vbTab & sId & vbTab)
                        Else
                            swOut.Write(sId & vbTab)
                        End If

                        SaveAltmetricInfoForOneTitle(sResponse, swOut)
                        iResultCount += 1
                        ' Progress is the line number over the counted lines: query 50 of 200
                        ' shows 25.0%.
                        frmSearch.Text = Format(iQueryCount / iCount, "0.0%") & ": " & iResultCount & " results. Queries: " & iQueryCount & "/" & iCount & " " & sId
                        Application.DoEvents()
                    End If
                End If
            End If
            ' On rate limiting, sInput and iQueryCount stay unchanged and the loop sleeps 60 × 60
            ' × 1000 = 3,600,000 ms (one hour) before retrying the same ID. iRateLimitCount
            ' records where the last limit hit, so the title reports queries since then; limits at
            ' queries 150 and 400 report 150 and then 250.
            If bAltMetricError Then
                frmSearch.Text = "Rate limited after " & iQueryCount - iRateLimitCount & " queries " & Format(Now, "General date") & sError
                Application.DoEvents()
                iRateLimitCount = iQueryCount
                iSleepTime = 60 * 60 * 1000
                Call ResponsiveSleep2(iSleepTime)
            Else
                ' Blank lines and lines with an empty ID also reach here, so they advance the
                ' query counter without sending a request or writing a row.
                sInput = srIn.ReadLine
                iQueryCount += 1
            End If
        End While

        srIn.Close()
        swOut.Close()

    End Sub
    ''' <summary>
    ''' Rewrites a tab-separated API export as a CSV in two passes. The first pass renames header
    ''' names, replaces quotes and reformats some multi-valued columns into a temporary tab file.
    ''' ConvertTabSeparatedToCSV then writes the CSV using the column flags in bKeep, and the
    ''' temporary file is deleted afterwards.
    ''' </summary>
    Public Sub ConvertScopusAPItoVoSViewer(ByRef sInTabSep As String, ByRef sOutCSV As String)
        'Scopus converted from AP: 
        'Keywords to Author Keywords
        'AuthorNames to Authors
        'AffiliationNames to Affiliation
        'Description to Abstract
        'Date to Year
        'Vol to Volume
        'CitedBy to Cited by
        'ScopusId to EID
        'Remove Doctype,PubStage,Document Delivery Number <- AuthorKeywords
        'Author Ids = AuthorIDs
        'Source title = Publication <- 'AuthorKeywords

        Dim sTempFile As String = sInTabSep & ".temp"
        Dim sInput As String
        Dim sSplit As String()
        Dim srIn As New StreamReader(sInTabSep)
        Dim swOut As New StreamWriter(sTempFile)
        Dim bKeep(22) As Boolean
        Dim i As Integer

        ' The renames are plain substring replacements applied in order, so every header
        ' containing a searched text is changed and each later rename sees the results of the
        ' earlier ones. "Vol" is matched only when a tab follows it, so names that merely start
        ' with "Vol", such as "Volume", are left alone.
        sInput = srIn.ReadLine
        sInput = sInput.Replace("Keywords", "Author Keywords")
        sInput = sInput.Replace("AuthorNames", "Authors")
        sInput = sInput.Replace("AffiliationNames", "Affiliation")
        sInput = sInput.Replace("Description", "Abstract")
        sInput = sInput.Replace("Date", "Year")
        sInput = sInput.Replace("CitedBy", "Cited by")
        sInput = sInput.Replace("ScopusId", "EID")
        sInput = sInput.Replace("Publication", "Source title")
        sInput = sInput.Replace("Vol" & vbTab, "Volume" & vbTab)
        sInput = sInput.Replace("AuthorIDs", "Author Ids")
        swOut.WriteLine(sInput)

        If Not sInput Is Nothing Then sInput = srIn.ReadLine
        While Not sInput Is Nothing
            If sInput <> "" Then
                ' The escaped form \" is turned into an apostrophe before plain quotes are;
                ' otherwise it would become \' and keep its backslash. After both steps no double
                ' quote is left in the line for the CSV step.
                If sInput.IndexOf("\" & """") > 0 Then
                    sInput = sInput.Replace("\" & """", "'")
                End If
                If sInput.IndexOf("""") >= 0 Then
                    sInput = sInput.Replace("""", "'")
                End If
                sSplit = sInput.Split(vbTab)
                ' Each column fix sits inside a length check, so short rows pass through without
                ' indexing beyond their last field. Column 10 keeps only its year when a dash is
                ' at index 4, so "2019-05-01" becomes "2019".
                If UBound(sSplit) >= 10 Then
                    'Reduce Publication Dates - for now only get years for print and e-date: format
                    If sSplit(10).IndexOf("-") = 4 Then sSplit(10) = sSplit(10).Substring(0, 4)
                    ' Column 12 turns " |" into ";", so "111 |222" becomes "111;222"; a "|" with
                    ' no space before it is left as it is.
                    If UBound(sSplit) >= 12 Then
                        'Author Ids = AuthorIDs
                        If sSplit(12).IndexOf("|") >= 0 Then sSplit(12) = sSplit(12).Replace(" |", ";")
                        ' Column 14 joins its "|"-separated parts with ", ", so "A|B" becomes "A,
                        ' B".
                        If UBound(sSplit) >= 14 Then
                            'Affiliation = AffiliationNames
                            If sSplit(14).IndexOf("|") >= 0 Then sSplit(14) = sSplit(14).Replace("|", ", ")
                            ' Column 19 joins its parts with "; " instead.
                            If UBound(sSplit) >= 19 Then
                                'Authors with Affiliations = Affiliations
                                If sSplit(19).IndexOf("|") >= 0 Then sSplit(19) = sSplit(19).Replace("|", "; ")
                            End If
                        End If
                    End If
                End If
                ' Every non-blank row is written whether or not any fix applied; blank lines are
                ' dropped.
                Call WriteArrayToTabSeparatedFile(sSplit, swOut)
            End If
            sInput = srIn.ReadLine
        End While
        srIn.Close()
        swOut.Close()
        Application.DoEvents()

        ' bKeep has indices 0 to 22, and only 0 to 21 are set True here, so index 22 stays False.
        ' Columns 0, 3, 8, 9, 10 and 13 are then flagged False for the CSV step.
        For i = 0 To 21
            bKeep(i) = True
        Next i
        'Remove Doctype,PubStage,Document Delivery Number <- AuthorKeywords
        bKeep(10) = False
        bKeep(9) = False
        bKeep(13) = False
        bKeep(3) = False
        bKeep(8) = False
        bKeep(0) = False
        Call ConvertTabSeparatedToCSV(sTempFile, bKeep, sOutCSV)

        Application.DoEvents()
        ' The temporary file is deleted only after the CSV step has finished with it.
        File.Delete(sTempFile)

    End Sub
    ''' <summary>
    ''' Merges every *LogSummary.txt file in the folder into one table. The header comes from the
    ''' first file with one column added, and each later file's header is skipped. Each data row
    ''' with at least four fields gets column 1 minus column 0 appended, followed by its source file
    ''' path.
    ''' </summary>
    Public Sub SummariseScopusSummaryFiles(ByRef sDirectory As String, ByRef sSaveFilename As String)
        Dim sFiles() As String = Directory.GetFiles(sDirectory, "*LogSummary.txt")
        If sFiles Is Nothing OrElse UBound(sFiles) < 0 Then Exit Sub

        Dim sr As StreamReader
        Dim sw As New StreamWriter(sSaveFilename)
        Dim iFile As Integer
        Dim sInput As String
        Dim sSplit As String()

        For iFile = 0 To UBound(sFiles)

            sr = New StreamReader(sFiles(iFile))
            sInput = sr.ReadLine
            If Not sInput Is Nothing Then
                ' Only the file at index 0 supplies the header, so if that file is empty the
                ' merged output has none.
                If iFile = 0 Then sw.WriteLine(sInput & vbTab & "Available-gotFile")
                sInput = sr.ReadLine
            End If
            While Not sInput Is Nothing
                sSplit = sInput.Split(vbTab)
                ' Rows with fewer than four fields are dropped. Val reads the leading number of
                ' each field, so "120" in column 1 and "100" in column 0 give "20", and a field
                ' with no leading number counts as 0.
                If UBound(sSplit) >= 3 Then
                    Try
                        sw.WriteLine(sInput & vbTab & CStr(Val(sSplit(1)) - Val(sSplit(0))) & vbTab & sFiles(iFile))
                    Catch ex As Exception
                        sw.WriteLine(sInput & vbTab & "UNKNOWN" & vbTab & sFiles(iFile))
                    End Try
                End If
                sInput = sr.ReadLine
            End While
            sr.Close()
        Next

        sw.Close()
    End Sub
    Public Sub RemoveAbstractCopyrightStatement(ByRef sData() As String, ByVal iAbstractCol As Integer)

        ' The last occurrence is used, and only one after position 0 counts. Substring(0, iStart -
        ' 1) also drops the character just before the marker, normally the separating space.
        Dim iStart As Integer = sData(iAbstractCol).LastIndexOf("(PsycINFO")
        Dim iPtr As Integer

        If iStart > 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Substring(0, iStart - 1)
        End If

        iStart = sData(iAbstractCol).LastIndexOf("©")

        ' A © at position 0 means the notice opens the abstract, so only the text after the
        ' notice's end is kept.
        If iStart = 0 Then
            ' When this publisher name follows, the notice is taken to end at "New York", and the
            ' text after that is returned directly.
            If sData(iAbstractCol).IndexOf(" Springer") > 0 Then
                Dim sNewYork As String = "New York"
                iPtr = sData(iAbstractCol).IndexOf(sNewYork)
                If iPtr > 0 Then
                    sData(iAbstractCol) = sData(iAbstractCol).Substring(iPtr + sNewYork.Length)
                    Exit Sub
                End If
            End If
            ' The end point is tried in order: the last character of "All rights reserved.", then
            ' the end of either publisher pattern, then the first period. Example: "© 2020 X. All
            ' rights reserved. Text" finds the phrase at 10, moves iPtr to its final period at 29
            ' and keeps Substring(30) = " Text".
            iPtr = sData(iAbstractCol).IndexOf("All rights reserved.")
            If iPtr > 0 Then
                iPtr = iPtr + ("All rights reserved.".Length - 1)
            End If
            If iPtr < 0 Then
                iPtr = sData(iAbstractCol).IndexOf(" Elsevier Ltd ")
                If iPtr > 0 Then
                    iPtr = iPtr + (" Elsevier Ltd ".Length - 1)
                End If
            End If
            If iPtr < 0 Then
                iPtr = sData(iAbstractCol).IndexOf(" Sons Ltd ")
                If iPtr > 0 Then
                    iPtr = iPtr + (" Sons Ltd ".Length - 1)
                End If
            End If
            If iPtr < 0 Then iPtr = sData(iAbstractCol).IndexOf(".")
            If iPtr > 0 AndAlso iPtr < sData(iAbstractCol).Length Then
                sData(iAbstractCol) = sData(iAbstractCol).Substring(iPtr + 1)
                Exit Sub
            Else
                sData(iAbstractCol) = ""
            End If
        ElseIf iStart > 0 Then
            ' iEnd is the length from the © to the end. When that tail is shorter than the text
            ' before it, the notice is treated as trailing and cut off; e.g. 200 characters with ©
            ' at 150 give iEnd 50 < 150, keeping the first 149 characters.
            Dim iEnd As Integer = sData(iAbstractCol).Length - iStart
            If iEnd < iStart Then
                sData(iAbstractCol) = sData(iAbstractCol).Substring(0, iStart - 1)
                Exit Sub
            End If

            ' The © sits in the first half here, so the text after the notice's end is kept. The
            ' end is found from the © onward: the end of "All rights reserved." or else the next
            ' period. If neither exists, the cell falls through unchanged.
            iPtr = sData(iAbstractCol).IndexOf("All rights reserved.", iStart)
            If iPtr > 0 Then
                iPtr = iPtr + ("All rights reserved.".Length - 1)
            End If
            If iPtr < 0 Then
                iPtr = sData(iAbstractCol).IndexOf(".", iStart)
            End If
            If iPtr > 0 Then
                sData(iAbstractCol) = sData(iAbstractCol).Substring(iPtr + 1)
                Exit Sub
            Else
                'Remains as is
            End If
        Else
            'Remains as is
        End If

        iStart = sData(iAbstractCol).LastIndexOf("Copyright")
        If iStart > 0 Then
            Dim iEnd As Integer = sData(iAbstractCol).Length - iStart
            If iEnd < iStart Then
                sData(iAbstractCol) = sData(iAbstractCol).Substring(0, iStart - 1)
                Exit Sub
            End If
            iPtr = sData(iAbstractCol).IndexOf(".", iStart)
            If iPtr > 0 Then
                sData(iAbstractCol) = sData(iAbstractCol).Substring(iPtr + 1)
            Else
                'Remains as is
            End If
        Else
            'Remains as is
        End If

    End Sub
    ''' <summary>
    ''' Deletes structured-abstract section headings from one abstract cell in place by replacing
    ''' every occurrence of each heading with nothing. Matching is case-sensitive and works anywhere
    ''' in the text, so matching words inside sentences go too and the spaces around a heading
    ''' remain. Order matters for overlapping terms: "AIMS AND OBJECTIVES" runs before "AIMS" and
    ''' "OBJECTIVES", and "OBJECTIVES" before "OBJECTIVE", which would otherwise leave a stray "S".
    ''' </summary>
    Public Sub RemoveStructuredAbstractTerms(ByRef sData() As String, ByVal iAbstractCol As Integer)

        Dim sTerm As String = "Introduction:"
        Dim iPtr As Integer

        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Aims and objectives:"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Aim:"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Aims:"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Objectives:"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Objective:"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Purpose:"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Background:"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Design:"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Methods:"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Setting:"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Participants:"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Results:"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Findings:"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Conclusions:"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        ' The upper-case headings have no colon, so they also match inside any upper-case word
        ' containing them; e.g. "DESIGN" inside "DESIGNED" leaves "ED".
        sTerm = "INTRODUCTION"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "AIMS AND OBJECTIVES"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "AIM:"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "AIMS"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "OBJECTIVES"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "OBJECTIVE"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "PURPOSE"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "BACKGROUND"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "DESIGN"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "METHODS"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "SETTING"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "PARTICIPANTS"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "RESULTS"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "FINDINGS"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "CONCLUSIONS"
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        ' These match only the capitalised word followed by a period, so a lower-case "results."
        ' at the end of a sentence is kept.
        sTerm = "Aims and objectives."
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Aim."
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Aims."
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Objectives."
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Purpose."
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Background."
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Design."
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Methods."
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Setting."
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Participants."
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Results."
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Findings."
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        sTerm = "Conclusions."
        iPtr = sData(iAbstractCol).IndexOf(sTerm)
        If iPtr >= 0 Then sData(iAbstractCol) = sData(iAbstractCol).Replace(sTerm, "")

        Exit Sub
        '  Introduction
        'Aims and objectives
        'Aim
        'Aims
        'Objectives
        'Purpose
        'Background 
        'Design
        'Methods
        'Setting
        'Participants
        'Results
        'Findings
        'Conclusions


    End Sub

End Module
