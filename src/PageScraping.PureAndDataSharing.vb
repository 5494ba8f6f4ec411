' Downloads and processes web data for three jobs, with batch PDF conversion in between. Meetup
' records become group and topic tables, with member statistics for each topic. Pure portal search
' result pages yield lists of PDF and author links. Text converted from PDFs is searched for a
' data-sharing statement, which is then classified.
' PureDownloadPdfMatchingQueryConvertToTextClassifyDataSharingStatements chains the Pure steps,
' and each step reads the file the previous step wrote. The Meetup routines share 1-based parallel
' arrays and counts passed ByRef, and each per-file helper writes into a StreamWriter that its
' caller opens and closes.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Diagnostics.Process

Partial Module PageScraping

#Region "Meetup"
    ''' <summary>
    ''' Writes one tab-separated row for each distinct topic: the number of connections to groups,
    ''' the largest member count among them, and their mean and geometric mean. It relies on the
    ''' 1-based iTgTopic/iTgGroup connection arrays that MeetupReadExtractedRecords fills.
    ''' </summary>
    Private Sub MeetupSaveTopics(ByRef sGroup() As String, ByRef sGroupCountry() As String, ByRef iGroupLessPtr() As Integer, ByRef iGroupMorePtr() As Integer, ByRef iGroupMembers() As Integer, ByRef iGroupCount As Integer, _
                            ByRef sTopic() As String, ByRef iTopicLessPtr() As Integer, ByRef iTopicMorePtr() As Integer, ByRef iTopicCount As Integer, ByRef iTgTopic() As Integer, ByRef iTgGroup() As Integer, ByRef iTgConnectionsCount As Integer, ByRef sSaveTopicsFile As String, ByRef frmSearch As Search)

        ' iInd starts as the identity permutation 1..n. After the sort, the connection arrays are
        ' read through it, so connections with the same topic sit next to each other while
        ' iTgTopic and iTgGroup are read only via iInd.
        Dim iInd(), i, iCount, iMax, iMin As Integer
        Dim dMean, dGeoMean As Double
        ' Holds the member counts of the groups in the current run of one topic; a run can never
        ' be longer than the total number of connections, which sets its size.
        Dim a(iTgConnectionsCount) As Integer 'The array to sort
        Dim swTopicsOut As StreamWriter

        ReDim iInd(iTgConnectionsCount)
        For i = 1 To iTgConnectionsCount
            iInd(i) = i
        Next i
        QuickSortNumbersDescendingViaIndex(iTgTopic, iInd, 1, iTgConnectionsCount)

        'Count Members and Groups for Topics
        swTopicsOut = New StreamWriter(sSaveTopicsFile)
        swTopicsOut.WriteLine("Topic" & vbTab & "Groups" & vbTab & "MaxMembers" & vbTab & "MeanMembers" & vbTab & "GeoMeanMembers")
        ' The first sorted connection seeds the first run before the loop compares neighbours.
        iCount = 1
        a(1) = iGroupMembers(iTgGroup(iInd(1)))
        For i = 2 To iTgConnectionsCount
            ' A change of topic id closes the previous run. For example, sorted topics 7,7,3 with
            ' members 10,40,5 reach i=3, and a row for topic 7 is written with 2 groups, max 40
            ' and mean 25.0.
            If iTgTopic(iInd(i)) <> iTgTopic(iInd(i - 1)) Then
                dMean = f_SampleMean(a, 1, iCount)
                dGeoMean = f_GeometricMean1(a, 1, iCount)
                iMax = i_MaxArray(a, iCount)
                swTopicsOut.WriteLine(sTopic(iTgTopic(iInd(i - 1))) & vbTab & iCount & vbTab & iMax & vbTab & Format(dMean, "0.0") & vbTab & Format(dGeoMean, "0.0"))
                ' The count is reset to 0, not 1, because the lines below add 1 before storing the
                ' current connection's members.
                iCount = 0
            End If
            iCount = iCount + 1
            a(iCount) = iGroupMembers(iTgGroup(iInd(i)))
        Next i

        ' The last run is never followed by a topic change inside the loop, so it is flushed here.
        dMean = f_SampleMean(a, 1, iCount)
        dGeoMean = f_GeometricMean1(a, 1, iCount)
        iMax = i_MaxArray(a, iCount)
        swTopicsOut.WriteLine(sTopic(iTgTopic(iInd(iTgConnectionsCount))) & vbTab & iCount & vbTab & iMax & vbTab & Format(dMean, "0.0") & vbTab & Format(dGeoMean, "0.0"))
        swTopicsOut.Close()

    End Sub

    ''' <summary>
    ''' Writes every group with its country and member count, largest member count first, by sorting
    ''' an index permutation of 1..iGroupCount.
    ''' </summary>
    Private Sub MeetupSaveGroups(ByRef sGroup() As String, ByRef sGroupCountry() As String, ByRef iGroupLessPtr() As Integer, ByRef iGroupMorePtr() As Integer, ByRef iGroupMembers() As Integer, ByRef iGroupCount As Integer, ByRef sSaveGroupFile As String)

        Dim iInd(), i As Integer
        Dim swGroupsOut As StreamWriter

        ReDim iInd(iGroupCount)
        For i = 1 To iGroupCount
            iInd(i) = i
        Next i
        QuickSortNumbersDescendingViaIndex(iGroupMembers, iInd, 1, iGroupCount)

        'Sort by Members and output 
        swGroupsOut = New StreamWriter(sSaveGroupFile)

        swGroupsOut.WriteLine("Group" & vbTab & "Country" & vbTab & "Members")
        For i = 1 To iGroupCount
            swGroupsOut.WriteLine(sGroup(iInd(i)) & vbTab & sGroupCountry(iInd(i)) & vbTab & iGroupMembers(iInd(i)))
        Next i
        swGroupsOut.Close()

    End Sub

    ''' <summary>
    ''' Reads a tab-separated extract after skipping its header row. Each row with at least ten
    ''' columns and a positive member count in column 9 registers the group (column 8) and topic
    ''' (column 7) through trie lookups, then appends one topic–group connection. Arrays double in
    ''' size when their count reaches the allocated maximum.
    ''' </summary>
    Private Sub MeetupReadExtractedRecords(ByRef sInputFile As String, ByRef sGroup() As String, ByRef sGroupCountry() As String, ByRef iGroupLessPtr() As Integer, ByRef iGroupMorePtr() As Integer, ByRef iGroupMembers() As Integer, ByRef iGroupCount As Integer, ByRef iGroupMax As Integer, _
                                      ByRef sTopic() As String, ByRef iTopicLessPtr() As Integer, ByRef iTopicMorePtr() As Integer, ByRef iTopicCount As Integer, ByRef iTopicMax As Integer, ByRef iTgTopic() As Integer, ByRef iTgGroup() As Integer, ByRef iTgConnectionsCount As Integer, ByRef iTgConnectionsMax As Integer, ByRef frmSearch As Search)

        Dim sRow() As String
        Dim iTopicPos, iGroupPos As Integer
        Dim swGroupsOut, swAboutOut As StreamWriter
        Dim sRecord, sSaveGroupFile, sSaveTopicsFile, sSaveAboutFile As String
        Dim iMembers As Integer
        Dim srIn As StreamReader

        srIn = New StreamReader(sInputFile)
        sRecord = srIn.ReadLine 'Skip header
        ' The header line is discarded. An empty file leaves sRecord as Nothing, so the loop never
        ' runs.
        If sRecord IsNot Nothing Then
            sRecord = srIn.ReadLine
        End If
        Do While sRecord IsNot Nothing

            'Split the record into its columns
            sRow = sRecord.Split(vbTab)
            ' UBound 9 means ten columns, indexes 0 to 9, which covers every column used below.
            If UBound(sRow) >= 9 Then
                Try
                    ' Commas are removed before Val so "1,234" parses as 1234 rather than stopping
                    ' at the comma and giving 1.
                    iMembers = CInt(Val(sRow(9).Replace(",", "")))
                Catch ex As Exception
                    iGroupMembers(iGroupPos) = 0
                End Try
                If iMembers > 0 Then
                    ' All three array groups grow before the lookups, so a new entry can be stored
                    ' after the count has reached the current maximum; for example, max 1000
                    ' becomes 2000 and the existing contents are kept.
                    If iGroupCount = iGroupMax Then
                        iGroupMax = iGroupMax * 2
                        ReDim Preserve sGroup(iGroupMax), sGroupCountry(iGroupMax), iGroupLessPtr(iGroupMax), iGroupMorePtr(iGroupMax), iGroupMembers(iGroupMax)
                    End If

                    If iTopicCount = iTopicMax Then
                        iTopicMax = iTopicMax * 2
                        ReDim Preserve sTopic(iTopicMax), iTopicLessPtr(iTopicMax), iTopicMorePtr(iTopicMax)
                    End If

                    If iTgConnectionsCount = iTgConnectionsMax Then
                        iTgConnectionsMax = iTgConnectionsMax * 2
                        ReDim Preserve iTgTopic(iTgConnectionsMax), iTgGroup(iTgConnectionsMax)
                    End If

                    'Get position of the Group in arrays
                    iGroupPos = i_GetTriePositionForString(sRow(8), sGroup, iGroupLessPtr, iGroupMorePtr, iGroupCount, False)

                    'Get position of the Topic in arrays
                    iTopicPos = i_GetTriePositionForString(sRow(7), sTopic, iTopicLessPtr, iTopicMorePtr, iTopicCount, False)


                    'Add more details
                    If iGroupPos = iGroupCount Then
                        ' Country (column 4) and members are stored only when the returned
                        ' position equals the group count, i.e. for the entry at the end of the
                        ' arrays; rows naming an earlier group keep the values first stored for
                        ' it.
                        sGroupCountry(iGroupPos) = sRow(4)
                        iGroupMembers(iGroupPos) = iMembers
                        ' The title bar shows progress, and DoEvents lets the form repaint during
                        ' a long read.
                        frmSearch.Text = iGroupCount & " groups and " & iTopicCount & " topics read"
                        Application.DoEvents()
                    End If

                    ' Every accepted row adds a connection, so a topic–group pair that appears
                    ' twice is counted twice in the topic statistics.
                    iTgConnectionsCount = iTgConnectionsCount + 1
                    iTgTopic(iTgConnectionsCount) = iTopicPos
                    iTgGroup(iTgConnectionsCount) = iGroupPos

                End If
            End If
            sRecord = srIn.ReadLine
        Loop
        srIn.Close()

    End Sub

#End Region

#Region "PureGeneral"

    ''' <summary>
    ''' Collects every *.html file in the folder into one tab-separated list. If no files are found,
    ''' it returns without creating the output file.
    ''' </summary>
    Public Sub PureExtractPdfAndURLs(ByRef sSearchFilesFolder As String, ByRef sSaveFile As String, ByRef frmSearch As Search)

        Dim i As Integer
        Dim sFiles(), sSearchResults As String
        Dim swOut As StreamWriter

        sFiles = Directory.GetFiles(sSearchFilesFolder, "*.html")
        If UBound(sFiles) < 0 Then
            Exit Sub
        End If
        swOut = New StreamWriter(sSaveFile)
        swOut.WriteLine("PDF" & vbTab & "HTML" & vbTab & "Type" & vbTab & "Journal" & vbTab & "Title" & vbTab & "Author" & vbTab & "AuthorURL" & vbTab & "Date")
        For i = 0 To UBound(sFiles)
            PureExtractPdfAndURLsFromFile(sFiles(i), swOut)
        Next
        swOut.Close()

    End Sub

    ''' <summary>
    ''' Cuts the page into items that start at each portal_list_item marker and end at the next
    ''' marker, or at the closing &lt;/ol&gt; for the last item. Every field is searched only inside
    ''' the current item's range, and each item gives one output row.
    ''' </summary>
    Private Sub PureExtractPdfAndURLsFromFile(ByRef sSearchFile As String, ByRef swOut As StreamWriter)
        Dim sText, sBlock As String
        Dim iOlEnd, iBlockStart, iBlockEnd As Integer
        Dim sURLPdf, sURLHTML, sTypeClass, sAuthorURL, sAuthor, sDate, sJournal, sTitle As String

        sText = s_ReadFile(sSearchFile)
        ' Files that are missing or under 100 characters are skipped as holding no result list.
        If sText Is Nothing OrElse sText.Length < 100 Then Exit Sub
        iBlockStart = sText.IndexOf("<li class=""portal_list_item"">")
        If iBlockStart < 0 Then Exit Sub
        iOlEnd = sText.IndexOf("</ol>", iBlockStart)
        ' With no closing </ol>, the scan stops 20 characters before the end of the text.
        If iOlEnd < 0 Then iOlEnd = sText.Length - 20
        ' Within each pass, iBlockEnd holds the current item's start and iBlockStart moves to the
        ' next item's start. When it is set to iOlEnd for the last item, the loop ends after
        ' writing that row.
        Do While iBlockStart > 0 AndAlso iBlockStart < iOlEnd

            iBlockEnd = iBlockStart
            ' Searching from 25 characters on skips past the marker just found, so the same item
            ' is not matched again.
            iBlockStart = sText.IndexOf("<li class=""portal_list_item"">", iBlockEnd + 25)
            If iBlockStart < 0 Then iBlockStart = iOlEnd
            ' The first link inside the item is taken as the PDF address.
            sURLPdf = s_TextInMiddle(sText, "<a href=""", """>", iBlockEnd, iBlockStart)
            ' The title heading is cut out first, so the href and span searches on the next lines
            ' cannot match other parts of the item.
            sBlock = s_TextInMiddle(sText, "<h2 class=""title"">", "</a>", iBlockEnd, iBlockStart)
            sURLHTML = s_TextInMiddle(sBlock, "href=""", """")
            sTitle = s_TextInMiddle(sBlock, "<span>", "</span>")
            StripLfCrTab(sTitle)
            sTypeClass = s_TextInMiddle(sText, "<span class=""type_classification"">", "</span>", iBlockEnd, iBlockStart)
            ' The journal marker includes the "In : " prefix, and the end marker ".</span>" drops
            ' the final full stop.
            sJournal = s_TextInMiddle(sText, "<span class=""journal"">In : <span>", ".</span>", iBlockEnd, iBlockStart)
            StripLfCrTab(sJournal)
            ' Only the first Person link in the item is read, so each row carries one author.
            sBlock = s_TextInMiddle(sText, "<a rel=""Person""", "</a>", iBlockEnd, iBlockStart)
            sAuthorURL = s_TextInMiddle(sBlock, "href=""", """")
            sAuthor = s_TextInMiddle(sBlock, "<span>", "</span>")
            sDate = s_TextInMiddle(sText, "<span class=""date"">", "</span>", iBlockEnd, iBlockStart)

            swOut.WriteLine(sURLPdf & vbTab & sURLHTML & vbTab & sTypeClass & vbTab & sJournal & vbTab & sTitle & vbTab & sAuthor & vbTab & sAuthorURL & vbTab & sDate)
        Loop

    End Sub
#End Region

#Region "DataSharing"

    ''' <summary>
    ''' Writes one classification row per *.txt file in the folder. The title shows the zero-based
    ''' index of the file just processed against the file count, e.g. "0/5" after the first of five
    ''' files.
    ''' </summary>
    Public Sub DataSharingExtractAndClassifyFromText(ByRef sArticleTextFilesFolder As String, ByRef sSaveFile As String, ByRef frmSearch As Search)

        Dim i As Integer
        Dim sFiles() As String
        Dim swOut As StreamWriter

        sFiles = Directory.GetFiles(sArticleTextFilesFolder, "*.txt")
        If UBound(sFiles) < 0 Then
            Exit Sub
        End If
        swOut = New StreamWriter(sSaveFile)
        swOut.WriteLine("Filename" & vbTab & "What" & vbTab & "How" & vbTab & "Why" & vbTab & "Statement")
        For i = 0 To UBound(sFiles)
            DataSharingExtractAndClassifyFromTextFile(sFiles(i), swOut)
            frmSearch.Text = i & "/" & UBound(sFiles) + 1
            Application.DoEvents()
        Next
        swOut.Close()

    End Sub

    ''' <summary>
    ''' A row is written for every file; when no statement is found, the What, How and Why columns
    ''' stay empty. The file name without its extension is the key used later when lists are merged.
    ''' </summary>
    Private Sub DataSharingExtractAndClassifyFromTextFile(ByRef sTextFile As String, ByRef swOut As StreamWriter)

        Dim sStatement, sWhat, sHow, sWhy As String
        Dim iWhat, iHow, iWhy As Integer

        ' sStatement is filled through ByRef, and an empty string means no statement was found.
        DataSharingExtractFromTextFile(sTextFile, sStatement)

        If sStatement <> "" Then
            ' The three returned codes are turned into labels by the s_DataAvailability* lookups.
            DataAvailabilityStatementClassify(sStatement, iWhat, iHow, iWhy)
            sWhat = s_DataAvailabilityType(iWhat)
            sHow = s_DataAvailabilitySource(iHow)
            sWhy = s_DataAvailabilityIssues(iWhy)
        End If

        swOut.WriteLine(s_ChopFileNameExtension(s_FileNameOfFile(sTextFile)) & vbTab & sWhat & vbTab & sHow & vbTab & sWhy & vbTab & sStatement)

    End Sub

    ''' <summary>
    ''' Scans the file line by line for the first line that contains "Data" or "DATA" followed by a
    ''' data sharing or data availability heading phrase (compared in lower case). It then decides
    ''' whether the statement follows on the same line or on the next non-empty line. Every exit
    ''' closes the reader, either here or inside DataSharingStatementReadNextNonEmptyLine.
    ''' </summary>
    Private Sub DataSharingExtractFromTextFile(ByRef sTextFile As String, ByRef sStatement As String)
        'Attempt to extract the data-sharing statement from text
        Dim srIn As StreamReader
        Dim sRecord, sRecordLower, sNextChar As String
        Dim iDataPos, iDataSharingPos, iDataSharingEnd, iStatementPos As Integer

        srIn = New StreamReader(sTextFile)
        sRecord = srIn.ReadLine
        Do While sRecord IsNot Nothing
            ' Lines of 10 characters or fewer are skipped.
            If sRecord.Length > 10 Then
                'Look for 'Data' or 'DATA'
                iDataPos = sRecord.IndexOf("Data")
                ' The phrase searches below start at iDataPos, so the phrase has to begin at or
                ' after the "Data" that was found.
                If iDataPos < 0 Then
                    iDataPos = sRecord.IndexOf("DATA")
                End If
                If iDataPos >= 0 Then
                    sRecordLower = sRecord.ToLower
                    'Is 'data sharing' or 'data-sharing'  or 'data availablity' or 'availability of data and materials' after it
                    iDataSharingPos = sRecordLower.IndexOf("data sharing", iDataPos)
                    If iDataSharingPos < 0 Then iDataSharingPos = sRecordLower.IndexOf("data-sharing", iDataPos)
                    If iDataSharingPos >= 0 Then
                        ' The values 12 and 17 are the lengths of "data sharing" (or
                        ' "data-sharing") and "data availability", so iDataSharingEnd is the index
                        ' just past the phrase.
                        iDataSharingEnd = iDataSharingPos + 12
                    Else
                        iDataSharingPos = sRecordLower.IndexOf("data availability", iDataPos)
                        If iDataSharingPos >= 0 Then
                            iDataSharingEnd = iDataSharingPos + 17
                        Else
                            iDataSharingPos = sRecordLower.IndexOf("availability of data and materials", iDataPos)
                            If iDataSharingPos >= 0 Then
                                iDataSharingEnd = iDataSharingPos + "Availability of data and materials".Length
                            End If
                        End If
                    End If

                    If iDataSharingPos >= 0 Then
                        ' If the phrase ends the line, it is read as a heading and the statement
                        ' is taken from the next non-empty line.
                        If iDataSharingEnd = sRecord.Length Then
                            DataSharingStatementReadNextNonEmptyLine(srIn, sStatement)
                            Exit Sub
                        Else
                            sNextChar = sRecord.Substring(iDataSharingEnd, 1)
                            ' If exactly one character follows the phrase and it is "." or ":", as
                            ' in "Data availability:", the line is read as a heading. Any other
                            ' single character falls through to the next line of the file.
                            If iDataSharingEnd = sRecord.Length - 1 Then
                                'Probably misread by extracting program at end of line due to end of column
                                If sNextChar = "." OrElse sNextChar = ":" Then
                                    DataSharingStatementReadNextNonEmptyLine(srIn, sStatement)
                                    Exit Sub
                                End If
                            Else
                                ' For example, "Data sharing: All data..." has ":" at index 12, so
                                ' Substring(13) gives " All data..." with its leading space kept.
                                If sNextChar = "." OrElse sNextChar = ":" Then
                                    sStatement = sRecord.Substring(iDataSharingEnd + 1)
                                    srIn.Close()
                                    Exit Sub
                                End If
                                ' A " statement" within four characters of the phrase extends the
                                ' heading. For "Data availability statement: X", the phrase ends
                                ' at 17, " statement" starts at 17, the new end is 27 (the colon),
                                ' and the text from 28 on is returned. When the heading leaves
                                ' fewer than about three characters, the next line is read
                                ' instead.
                                iStatementPos = sRecordLower.IndexOf(" statement", iDataSharingEnd)
                                If iStatementPos > 0 AndAlso iStatementPos < iDataSharingEnd + 4 Then
                                    iDataSharingEnd = iStatementPos + 10
                                    If iDataSharingEnd >= sRecord.Length - 3 Then
                                        DataSharingStatementReadNextNonEmptyLine(srIn, sStatement)
                                        Exit Sub
                                    Else
                                        sStatement = sRecord.Substring(iDataSharingEnd + 1)
                                        srIn.Close()
                                        Exit Sub
                                    End If
                                End If
                                ' A space followed by a capital letter also starts the statement;
                                ' "Data sharing All code..." returns the text from index 13, "All
                                ' code...".
                                If sNextChar = " " AndAlso iDataSharingEnd + 2 < sRecord.Length Then
                                    sNextChar = sRecord.Substring(iDataSharingEnd + 1, 1)
                                    If Char.IsUpper(CChar(sNextChar)) Then
                                        sStatement = sRecord.Substring(iDataSharingEnd + 1)
                                        srIn.Close()
                                        Exit Sub
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            sRecord = srIn.ReadLine
        Loop
        ' No line matched, so an empty statement is returned.
        sStatement = ""
        srIn.Close()

    End Sub

    ''' <summary>
    ''' Reads forward until a trimmed line longer than 2 characters is found. A line under 6
    ''' characters that Val reads as a positive number, such as "7" or "123", is discarded as a
    ''' likely page number. The reader is closed both on success and at end of file, so callers must
    ''' not read from it afterwards.
    ''' </summary>
    Private Sub DataSharingStatementReadNextNonEmptyLine(ByRef srIn As StreamReader, ByRef sStatement As String)

        'Local Variables
        Dim iValueTemp As Double

        'Read the next non-empty line as the statement
        Do
            sStatement = srIn.ReadLine
            If sStatement Is Nothing Then
                srIn.Close()
                sStatement = ""
                Exit Do
            ElseIf sStatement.Length > 0 Then
                sStatement = sStatement.Trim
                ' Only short lines are tested, so "12345" is skipped but "2019 data were..." is
                ' kept.
                If sStatement.Length < 6 AndAlso sStatement.Length > 0 Then
                    'Check whether sStatement is a number then ignore as possibly a page number
                    Try
                        iValueTemp = Val(sStatement)
                        If iValueTemp > 0 Then
                            sStatement = ""
                        End If
                    Catch ex As Exception

                    End Try
                End If
                ' Lines of one or two characters left after trimming are also passed over.
                If sStatement.Length > 2 Then
                    srIn.Close()
                    Exit Do
                End If
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Whole-file variant: returns everything from the last "data sharing" (preferred) or else the
    ''' last "data availability" to the end of the file. If neither is found, sStatement is left as
    ''' it was passed in.
    ''' </summary>
    Private Sub DataSharingExtractFromTextFileUltraSimple(ByRef sTextFile As String, ByRef sStatement As String)
        'Attempt to extract the data-sharing statement from text
        Dim sArticle, sArticleLower As String
        Dim iDataSharingPos, iDataAvailabilityPos As Integer

        sArticle = s_ReadFile(sTextFile)

        If sArticle Is Nothing OrElse sArticle.Length < 50 Then
            sStatement = ""
            Exit Sub
        End If

        'Look for 'data sharing' 
        sArticleLower = sArticle.ToLower
        ' LastIndexOf lets a later mention, such as a section near the end of the article, win
        ' over earlier mentions in the text.
        iDataSharingPos = sArticleLower.LastIndexOf("data sharing")
        iDataAvailabilityPos = sArticleLower.LastIndexOf("data availability")
        If iDataSharingPos >= 0 Then
            sStatement = sArticle.Substring(iDataSharingPos)
            StripLfCrTab(sStatement)
        ElseIf iDataAvailabilityPos >= 0 Then
            sStatement = sArticle.Substring(iDataAvailabilityPos)
            StripLfCrTab(sStatement)
        End If

    End Sub

#End Region

#Region "PdfConversion"

    ''' <summary>
    ''' Runs PDF conversion only when there are more PDFs than text files, e.g. 10 PDFs and 8 texts.
    ''' With 10 and 10, it goes straight to extraction. Process.Start does not wait for the batch to
    ''' finish, so the blocking message box is what holds back extraction until the user confirms.
    ''' </summary>
    Public Sub DataSharingConvertPdfAndClassifyDataSharing(ByRef sPdfFolder As String, ByRef sPdfToTextExe As String, ByRef sDataSharingList As String, ByRef frmSearch As Search)

        Dim sPdfs(), sTexts() As String
        Dim sBatchFile, sBatch As String

        sPdfs = Directory.GetFiles(sPdfFolder, "*.pdf")
        sTexts = Directory.GetFiles(sPdfFolder, "*.txt")
        If UBound(sPdfs) >= 0 AndAlso UBound(sPdfs) > UBound(sTexts) Then
            sBatchFile = sPdfFolder & "\Pdf2Text.bat"
            ' The batch switches to the drive given by the first two characters of the folder path
            ' (such as "C:"), changes into the folder, and runs the converter on each PDF. %% is
            ' the loop-variable form required inside a .bat file, and PAUSE keeps the window open.
            sBatch = "ECHO Starting to convert PDFs to text" & vbCrLf & sPdfFolder.Substring(0, 2) & vbCrLf & "CD """ & sPdfFolder & """" & vbCrLf & "for %%f in (*.pdf) do """ & sPdfToTextExe & """ ""%%f""" & vbCrLf & "ECHO Now click OK in PelneRel to continue" & vbCrLf & "PAUSE"
            SaveTextToFile(sBatch, sBatchFile, False)
            Try
                Start(sBatchFile)
            Catch ex As Exception
                MsgBox("Unable to run batch file! Please double click on it to run it and wait for it to finish")
            End Try
            MsgBox("Click OK when the batch file has finished (may take hours)")
        End If
        DataSharingExtractAndClassifyFromText(sPdfFolder, sDataSharingList, frmSearch)
        frmSearch.Text = Application.ProductName
    End Sub

    ''' <summary>
    ''' Same batch conversion as above, done unconditionally and without the classification step.
    ''' </summary>
    Public Sub ConvertPdfToText(ByRef sPdfAndTextFolder As String, ByRef sPdfToTextExe As String, ByRef frmSearch As Search)

        Dim sBatchFile, sBatch As String

        sBatchFile = sPdfAndTextFolder & "\Pdf2Text.bat"
        sBatch = "ECHO Starting to convert PDFs to text" & vbCrLf & sPdfAndTextFolder.Substring(0, 2) _
            & vbCrLf & "CD """ & sPdfAndTextFolder & """" & vbCrLf & "for %%f in (*.pdf) do """ & sPdfToTextExe & """ ""%%f""" & vbCrLf & "ECHO Now click OK in PelneRel to continue" & vbCrLf & "PAUSE"
        SaveTextToFile(sBatch, sBatchFile, False)
        Try
            Start(sBatchFile)
        Catch ex As Exception
            MsgBox("Unable to run batch file! Please double click on it to run it and wait for it to finish")
        End Try
        MsgBox("Click OK when the batch file " & vbCrLf & sBatchFile & vbCrLf & "has finished (may take hours)")

    End Sub

    ''' <summary>
    ''' Full pipeline, each step feeding the next through files under sSaveFolder: save the query
    ''' URL, download result pages, extract the PDF/HTML list, download PDFs while logging them,
    ''' convert to text by batch, classify statements, and finally merge the download log with the
    ''' classification list on column 0 of each.
    ''' </summary>
    Public Sub PureDownloadPdfMatchingQueryConvertToTextClassifyDataSharingStatements(ByRef sPureURL As String, ByRef sSaveFolder As String, ByRef sPdfToTextExe As String, ByVal iDelayMilliseconds As Integer, ByRef frmSearch As Search)

        'Should be something like : http://pure.example/portal/en/publications/search.html?query=%22data+sharing%22
        Dim sAboutFile, sSearchResultsFolder, sPdfFolder, sPdfBatchFile, sBatch, sSearchResultsList, sDownloadFileList, sDataSharingList, sFinalMergedList As String

        sAboutFile = sSaveFolder & "\About.txt"
        SaveTextToFile(sPureURL, sAboutFile, False)

        sSearchResultsFolder = sSaveFolder & "\searchresults"
        sPdfFolder = sSaveFolder & "\Pdf"
        sPdfBatchFile = sPdfFolder & "\Pdf2Text.bat"
        sSearchResultsList = sSaveFolder & "\SearchResultsList.txt"
        sDownloadFileList = sSaveFolder & "\DownloadFileList.txt"
        sDataSharingList = sSaveFolder & "\DataSharingList.txt"
        sFinalMergedList = sSaveFolder & "\FinalMergedList.txt"

        Try
            ' CreateDirectory does nothing if the folder already exists. If it fails, the user is
            ' asked to create the folder, and End stops the application if it is still missing.
            Directory.CreateDirectory(sPdfFolder)
        Catch ex As Exception
            MsgBox("Please create the following folder and then click OK" & vbCrLf & sPdfFolder)
            If Not Directory.Exists(sPdfFolder) Then
                MsgBox("Folder not found! Giving up.")
                End
            End If
        End Try
        PureDownloadAllPagesOfResultsMatchingQuery(sPureURL, sSearchResultsFolder, iDelayMilliseconds, frmSearch)
        PureExtractPdfAndURLs(sSearchResultsFolder, sSearchResultsList, frmSearch)

        Application.DoEvents()
        ' Downloads the ".pdf" links from the result list into sPdfFolder and records each
        ' download in sDownloadFileList.
        DownloadBinaryFromLongResultsOrUrlListFile(sSearchResultsList, ".pdf", iDelayMilliseconds, sPdfFolder, sDownloadFileList, frmSearch)
        sBatch = "ECHO Starting to convert PDFs to text" & vbCrLf & sPdfFolder.Substring(0, 2) & vbCrLf & "CD """ & sPdfFolder & """" & vbCrLf & "for %%f in (*.pdf) do """ & sPdfToTextExe & """ ""%%f""" & vbCrLf & "ECHO Now click OK in PelneRel to continue" & vbCrLf & "PAUSE"

        SaveTextToFile(sBatch, sPdfBatchFile, False)
        Try
            Start(sPdfBatchFile)
        Catch ex As Exception
            MsgBox("Unable to run batch file! Please double click on it to run it and wait for it to finish")
        End Try
        ' Extraction must wait until the batch has finished writing the text files, and this
        ' message box provides that wait.
        MsgBox("Click OK when the batch file has finished (may take hours)")
        DataSharingExtractAndClassifyFromText(sPdfFolder, sDataSharingList, frmSearch)
        frmSearch.Text = Application.ProductName
        ' Joins the two lists on their first columns; in sDataSharingList that column holds the
        ' file name without its extension.
        i_Match2FilesByCols(sDownloadFileList, sDataSharingList, 0, 0, True, False, True, True, sFinalMergedList, True, False, False, 0)

    End Sub

#End Region

#Region "WebScraping"

    ''' <summary>
    ''' Saves every page of a Pure search as 0.html, 1.html and so on. It keeps going while a page
    ''' contains the next-page link marker and stops at the first empty response. &amp;pageSize=100
    ''' is added unless the URL already sets a page size, and the optional delay follows every
    ''' request.
    ''' </summary>
    Private Sub PureDownloadAllPagesOfResultsMatchingQuery(ByRef sPureURL As String, ByRef sSearchResultsFolder As String, ByVal iDelayMilliseconds As Integer, ByRef frmSearch As Search)

        Dim iSearchResultPage As Integer
        Dim sSearchResults, sPageSize, sSaveFile, sQuery As String
        Dim iAmpersand As Integer

        'Add pageSize=100 if not already in the URL
        If sPureURL.IndexOf("pageSize") < 0 Then
            sPageSize = "&pageSize=100"
        Else
            sPageSize = ""
        End If

        ' sQuery is used only for the progress title: the text after "?" with "&" and "%2F"
        ' replaced by spaces. Without a "?", it stays Nothing and the title ends after "of".
        iAmpersand = sPureURL.IndexOf("?")
        If iAmpersand > 0 Then
            sQuery = sPureURL.Substring(iAmpersand + 1).Replace("&", " ").Replace("%2F", " ")
        End If

        If Not Directory.Exists(sSearchResultsFolder) Then
            Try
                Directory.CreateDirectory(sSearchResultsFolder)
            Catch ex As Exception
                MsgBox("Please create the following folder and then click OK" & vbCrLf & sSearchResultsFolder)
                If Not Directory.Exists(sSearchResultsFolder) Then
                    MsgBox("Folder not found! Giving up.")
                    End
                End If
            End Try
        End If
        frmSearch.Text = "Submitting Pure queries"
        Application.DoEvents()

        ' The first request carries no page number, and its result is saved as page 0.
        sSearchResults = s_GetWebPage(sPureURL & sPageSize, frmSearch)
        If iDelayMilliseconds > 0 Then
            ResponsiveSleep2(iDelayMilliseconds)
        End If

        Do While sSearchResults <> ""
            sSaveFile = sSearchResultsFolder & "\" & iSearchResultPage & ".html"
            SaveTextToFile(sSearchResults, sSaveFile, False)

            ' The page is saved before this check, so the last page is kept even though it ends
            ' the loop.
            If sSearchResults.IndexOf("portal_navigator_next common_link") < 0 Then
                Exit Sub
            End If
            iSearchResultPage = iSearchResultPage + 1
            frmSearch.Text = "Page " & iSearchResultPage & " of " & sQuery
            Application.DoEvents()
            ' Later pages are requested as &page=1, &page=2 and so on, matching the file numbers.
            sSearchResults = s_GetWebPage(sPureURL & sPageSize & "&page=" & iSearchResultPage, frmSearch)
            If iDelayMilliseconds > 0 Then
                ResponsiveSleep2(iDelayMilliseconds)
            End If
        Loop

    End Sub

#End Region

End Module
