''' <summary>
''' Sorts tab-separated search results into two files: those whose page contains one of the
''' addresses tied to the query that produced them, as judged by FileDownload, and those whose page
''' does not. The query file is parsed into a trie of query strings, and each query gets up to five
''' target addresses in each of two tables. The results file is loaded into module-level arrays,
''' where each result URL gets an ID from a second trie and its lines are grouped by that ID. Worker
''' threads share out the URL groups, fetch each page once and set a flag for each line. Once every
''' thread has counted itself finished, the results file is read again and each line is copied to
''' the match or no-match file according to its flag. The older single-threaded routine does the
''' check in one pass and appends the found link to each matched line.
''' </summary>
Module LinkedTitleMentions
    ''' <summary>
    ''' Result URLs, stored at the trie position that serves as their URL ID. Together with the
    ''' Less/More pointer arrays below, they form the structure that Trie.i_GetTriePositionForString
    ''' searches and grows.
    ''' </summary>
    Dim sgTitleMentionsUrl() As String
    ''' <summary>
    ''' Query text (third tab field) of each kept result line, indexed by line number.
    ''' </summary>
    Dim sgTitleMentionsQuery() As String
    Dim fgForm As Windows.Forms.Form
    ''' <summary>
    ''' Number of worker threads that have finished. It is raised only through Interlocked.Increment
    ''' and is polled by the waiting form thread.
    ''' </summary>
    Dim igThreadsFinished As Integer

    Dim igTitleMentionsUrlLessPtr() As Integer
    Dim igTitleMentionsUrlMorePtr() As Integer
    ''' <summary>
    ''' URL ID of each kept line, by line number. Later code reads it through
    ''' igTitleMentionUrlIDIndex, so that lines of the same URL are contiguous.
    ''' </summary>
    Dim igTitleMentionsUrlID() As Integer


    Dim igTitleMentionsUrlCount As Integer
    Dim igTitleMentionsLineCount As Integer
    Dim igTitleMentionsLinesForURL() As Integer
    ''' <summary>
    ''' For group k, the first and last positions in the sorted index igTitleMentionUrlIDIndex that
    ''' belong to it.
    ''' </summary>
    Dim igTitleMentionsLinesForURLFirstViaIndex() As Integer
    Dim igTitleMentionsLinesForURLLastViaIndex() As Integer
    ''' <summary>
    ''' Line numbers ordered so that their URL IDs ascend; entry i gives the original line for
    ''' sorted position i.
    ''' </summary>
    Dim igTitleMentionUrlIDIndex() As Integer
    ''' <summary>
    ''' Despite the name, this is indexed by URL group rather than by line. A thread sets it before
    ''' working a group, so later readers skip that group.
    ''' </summary>
    Dim bgTitleMentionLineChecked() As Boolean
    ''' <summary>
    ''' Result for each line, read when saving. Lines never checked, or whose query is unknown, stay
    ''' False and go to the no-match file.
    ''' </summary>
    Dim bgTitleMentionLineContainsLink() As Boolean

    ''' <summary>
    ''' Query trie and per-query target tables. They are filled once by LoadSearchQueriesIntoArrays
    ''' before any thread starts, and the shown code only reads them afterwards.
    ''' </summary>
    Dim sgQuery() As String
    Dim sgPartialURL(,) As String
    Dim sgPartialURL2(,) As String
    Dim igPartialURLPerSearchCount() As Integer
    Dim igPartialURL2PerSearchCount() As Integer
    Dim igQueryLessPtr() As Integer
    Dim igQueryMorePtr() As Integer
    Dim igQueryCount As Integer

    ''' <summary>
    ''' Passed unchanged to every FileDownload check; the threaded entry overwrites it from its
    ''' argument.
    ''' </summary>
    Public bgTitleMentionCheckLinksRatherThanSearchingFullText As Boolean = True


    'Seems faster to match back from each search result to the original line for the
    'query incorporated in that title, load current data and upload to database rather than loading
    'the whole (many GB) file. Copies that approach.

    'Not threaded - is slow


    Public Sub CheckSearchResultsForLinkedMentions_old(ByRef sOriginalQueryFile As String, ByRef sLongResultsFile As String, ByRef sNewLongResultsFileWithLinks As String, ByRef sNewLongResultsFileWithoutLinks As String, ByRef frmForm As Windows.Forms.Form)
        'Checks the long search results whether they contain the address of the page where they were reported from (i.e. own link)

        Dim sQuery() As String
        Dim sPartialURL(,) As String
        Dim sPartialURL2(,) As String

        Dim iPartialURLPerSearchCount() As Integer
        Dim iPartialURL2PerSearchCount() As Integer
        Dim iQueryLessPtr() As Integer
        Dim iQueryMorePtr() As Integer
        Dim iQueryCount As Integer

        ' The line count only feeds the progress caption.
        Dim iLineCount As Integer = modBasicFileOperations.i_CountLinesInFile(sLongResultsFile, False)
        Windows.Forms.Application.DoEvents()

        LoadSearchQueriesIntoArrays(sOriginalQueryFile, sQuery, iQueryLessPtr, iQueryMorePtr, iQueryCount, sPartialURL, iPartialURLPerSearchCount, sPartialURL2, iPartialURL2PerSearchCount)

        Dim objReader As New IO.StreamReader(sLongResultsFile)
        Dim objWriterWithLinks As New IO.StreamWriter(sNewLongResultsFileWithLinks)
        Dim objWriterNoLinks As New IO.StreamWriter(sNewLongResultsFileWithoutLinks)

        Dim sLineText As String = objReader.ReadLine
        Dim sFoundLink As String
        Dim sLineElements() As String
        Dim iQueryNumber As Integer
        Dim iLineCheckedCount As Integer = 0

        Do Until sLineText Is Nothing
            If sLineText <> "" Then
                sLineElements = sLineText.Split(ControlChars.Tab)
                If UBound(sLineElements) >= 2 Then
                    ' Only lines whose first field holds "://" after its first character are
                    ' checked. These lines, and lines with fewer than three fields, are written to
                    ' neither output.
                    If sLineElements(0).IndexOf("://") > 0 Then
                        iLineCheckedCount += 1
                        ' The third field is looked up as a query. A result below 1 means the
                        ' query is not in the query file, and the line is then dropped from both
                        ' outputs.
                        iQueryNumber = Trie.i_GetTriePositionForString(sLineElements(2), sQuery, iQueryLessPtr, iQueryMorePtr, iQueryCount, True)
                        If iQueryNumber >= 1 Then
                            ' The query position picks the row in both target tables, and the two
                            ' counts say how many of slots 1 to 5 are filled.
                            sFoundLink = FileDownload.s_FindAnyLinkURLInPageSingleThread(sLineElements(0), sPartialURL, sPartialURL2, iQueryNumber, iPartialURLPerSearchCount(iQueryNumber), iPartialURL2PerSearchCount(iQueryNumber))
                            frmForm.Text = "Result " & iLineCheckedCount & "/" & iLineCount & " from query " & iQueryNumber & " " & sLineElements(0)
                            Windows.Forms.Application.DoEvents()
                            If sFoundLink <> "" Then
                                ' A matched line gets the found link appended as an extra tab
                                ' field.
                                objWriterWithLinks.WriteLine(sLineText & ControlChars.Tab & sFoundLink)
                            Else
                                objWriterNoLinks.WriteLine(sLineText)
                            End If
                        Else
                            'Can happen e.g. for the URL of the search result at the HEAD of the critical search query file 
                            'in which case the timings are wrong
                            frmForm.Text = "Skipping result (initial?) without URL in query " & iLineCheckedCount & "/" & iLineCount & " from query " & iQueryNumber

                            Windows.Forms.Application.DoEvents()
                        End If
                    End If
                End If
            End If
            sLineText = objReader.ReadLine
        Loop

        objReader.Close()
        objWriterWithLinks.Close()
        objWriterNoLinks.Close()
    End Sub

    Private Sub LoadSearchQueriesIntoArrays(ByRef sOriginalQueryFile As String, ByRef sQuery() As String, ByRef iQueryLessPtr() As Integer, ByRef iQueryMorePtr() As Integer, ByRef iQueryCount As Integer, ByRef sURL(,) As String, ByRef iURLPerSearchCount() As Integer, ByRef sURL2(,) As String, ByRef iURL2PerSearchCount() As Integer)
        'Reads file of search queries
        'Parses out 
        'sParameters strings from query

        Dim iQueryRecordCount As Integer = 1 + modBasicFileOperations.i_CountLinesInFile(sOriginalQueryFile, False)
        Windows.Forms.Application.DoEvents()

        ReDim sQuery(iQueryRecordCount)
        'Limit to 5 possible instances of links for the same URL and final link-back (supports pipe delimiters)
        ReDim sURL(iQueryRecordCount, 5)
        ReDim sURL2(iQueryRecordCount, 5)
        ReDim iURLPerSearchCount(iQueryRecordCount)
        ReDim iURL2PerSearchCount(iQueryRecordCount)
        ReDim iQueryLessPtr(iQueryRecordCount)
        ReDim iQueryMorePtr(iQueryRecordCount)
        iQueryCount = 0

        Dim objReader As New IO.StreamReader(sOriginalQueryFile)
        Dim sLineText As String
        Dim sLineElements() As String
        Dim sURLSplit() As String
        Dim sTempURL As String
        Dim iPosition As Integer

        sLineText = objReader.ReadLine
        Do Until sLineText Is Nothing
            If sLineText <> "" Then
                sLineElements = sLineText.Split(ControlChars.Tab)
                If UBound(sLineElements) >= 1 Then

                    ' Only the target fields are lowercased; the query in field 0 is stored as
                    ' written.
                    sLineElements(1) = sLineElements(1).ToLower
                    iPosition = Trie.i_GetTriePositionForString(sLineElements(0), sQuery, iQueryLessPtr, iQueryMorePtr, iQueryCount, False)
                    ' Without a pipe, the field is a single target: the count is set to 1 and slot
                    ' 1 is overwritten. With pipes, each non-empty piece is appended while fewer
                    ' than five are held, and the count carries over across repeated lines of the
                    ' same query. For example, "a.org|b.org|" fills slots 1 and 2, and a later
                    ' line "c.org|d.org|e.org|f.org" for that query adds only c, d and e, reaching
                    ' five.
                    If sLineElements(1).IndexOf("|") < 0 Then
                        iURLPerSearchCount(iPosition) = 1
                        sURL(iPosition, 1) = zPARSEURL.s_PartialURL(sLineElements(1))
                    Else
                        sURLSplit = sLineElements(1).Split("|"c)

                        For Each sTempURL In sURLSplit
                            If sTempURL <> "" Then
                                If iURLPerSearchCount(iPosition) < 5 Then
                                    iURLPerSearchCount(iPosition) += 1
                                    sURL(iPosition, iURLPerSearchCount(iPosition)) = zPARSEURL.s_PartialURL(sTempURL)
                                End If
                            End If
                        Next
                    End If
                End If
                ' Field 2 fills the second target table by the same rules. Three fields imply at
                ' least two, so iPosition was already set for this line above.
                If UBound(sLineElements) >= 2 Then
                    sLineElements(2) = sLineElements(2).ToLower
                    If sLineElements(2).IndexOf("|") < 0 Then
                        iURL2PerSearchCount(iPosition) = 1
                        sURL2(iPosition, 1) = zPARSEURL.s_PartialURL(sLineElements(2))
                    Else
                        sURLSplit = sLineElements(2).Split("|"c)

                        For Each sTempURL In sURLSplit
                            If sTempURL <> "" Then
                                If iURL2PerSearchCount(iPosition) < 5 Then
                                    iURL2PerSearchCount(iPosition) += 1
                                    sURL2(iPosition, iURL2PerSearchCount(iPosition)) = zPARSEURL.s_PartialURL(sTempURL)
                                End If
                            End If
                        Next
                    End If
                End If
            End If
            sLineText = objReader.ReadLine
        Loop
        objReader.Close()
        Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub CheckSearchResultsForLinkedMentionsThreaded(ByRef sLongResultsFile As String, ByRef sOriginalQueryFile As String, ByRef iThreads As Integer, ByVal bCheckLinksRatherThanSearchingFullText As Boolean, ByRef sLongResultsMatchFile As String, ByRef sLongResultsNoMatchFile As String, ByRef frmForm As Windows.Forms.Form)
        'Checks the long search results whether they contain the address of the page where they were reported from (i.e. own link)

        bgTitleMentionCheckLinksRatherThanSearchingFullText = bCheckLinksRatherThanSearchingFullText

        ' Both loads finish before any thread starts, and the threads then read these arrays
        ' without locking.
        LoadSearchQueriesIntoArrays(sOriginalQueryFile, sgQuery, igQueryLessPtr, igQueryMorePtr, igQueryCount, sgPartialURL, igPartialURLPerSearchCount, sgPartialURL2, igPartialURL2PerSearchCount)
        LoadLongResultsIntoGlobalArraysForLinkedTitleMentionChecking(sLongResultsFile)
        fgForm = frmForm

        Dim iLoop As Integer

        ' Slots 1 to iThreads are used. With iThreads 0, no thread starts, the wait loop exits on
        ' its first pass because 0 >= 0, and every kept line lands in the no-match file.
        Dim thrThread(iThreads) As System.Threading.Thread

        For iLoop = 1 To iThreads

            ' Every thread runs the same routine over the whole group list; the shared checked
            ' flags are what divide the work.
            thrThread(iLoop) = New System.Threading.Thread(AddressOf CheckSavedLongResultsForTitleMentions)
            Windows.Forms.Application.DoEvents()

            thrThread(iLoop).Start()
            Windows.Forms.Application.DoEvents()
        Next

        'Wait for completion of all threads, then save the results
        Do
            Windows.Forms.Application.DoEvents()

            'sleep state added to conserve control of GUI
            System.Threading.Thread.Sleep(100)

            ' Saving waits until each thread has incremented the counter. DoEvents keeps the form
            ' responsive, and the Sleep keeps the wait from spinning.
            If igThreadsFinished >= iThreads Then
                SaveLinkedTitleMentionResults(sLongResultsFile, sLongResultsMatchFile, sLongResultsNoMatchFile)
                Exit Do
            End If
        Loop While 1 = 1

    End Sub

    Private Sub LoadLongResultsIntoGlobalArraysForLinkedTitleMentionChecking(ByRef sLongResultsFile As String)
        'Loads long search results, otherwise creates array with just 1 line
        'saying that long results file is empty or missing

        InitialiseGlobalVariables(sLongResultsFile)

        ' A file counted as exactly one line skips loading and indexing. The URL count then stays
        ' 0, no group is checked, and saving sends that line, if it has three fields, to the
        ' no-match file.
        If igTitleMentionsLineCount = 1 Then
            Exit Sub
        Else
            LoadLongResultsIntoGlobalArrays(sLongResultsFile)
        End If

        ' Indexing needs the URL IDs that the load assigns.
        SetUpIndexForTitleMentionURLs()

    End Sub

    Private Sub SaveLinkedTitleMentionResults(ByRef sLongResultsFile As String, ByRef sLongResultsMatchFile As String, ByRef sLongResultsNoMatchFile As String)
        'The long search results are loaded and those that have links to the underlying search page are saved (separately)
        'Print-versions will also contain the latter
        Dim objReader As New IO.StreamReader(sLongResultsFile)
        Dim objYesWriter As New IO.StreamWriter(sLongResultsMatchFile)
        Dim objNoWriter As New IO.StreamWriter(sLongResultsNoMatchFile)

        Dim sLineText As String
        Dim sLineElements() As String

        Dim iLineCount As Integer

        sLineText = objReader.ReadLine
        Do Until sLineText Is Nothing
            If sLineText <> "" Then
                sLineElements = sLineText.Split(ControlChars.Tab)
                If UBound(sLineElements) >= 2 Then
                    ' The counter advances under the same filter as
                    ' LoadLongResultsIntoGlobalArrays (non-empty line, three or more tab fields),
                    ' so the nth kept line here is line n there. Changing only one of the two
                    ' filters would misalign flags and lines. Lines that fail the filter go to
                    ' neither file.
                    iLineCount += 1
                    If bgTitleMentionLineContainsLink(iLineCount) Then
                        objYesWriter.WriteLine(sLineText)
                    Else
                        objNoWriter.WriteLine(sLineText)
                    End If

                End If
            End If
            sLineText = objReader.ReadLine
        Loop


        objReader.Close()
        objYesWriter.Close()
        objNoWriter.Close()
    End Sub
    Private Sub SetUpIndexForTitleMentionURLs()
        Dim iLoop As Integer
        Dim iTarget As Integer

        For iLoop = 1 To igTitleMentionsLineCount
            ' Starts from the identity order, so the sort yields line numbers ordered by URL ID.
            igTitleMentionUrlIDIndex(iLoop) = iLoop
        Next
        Call Sort.QuickSortNumbersViaIndex(igTitleMentionsUrlID, igTitleMentionUrlIDIndex, 1, igTitleMentionsLineCount)
        iTarget = 1
        igTitleMentionsLinesForURLFirstViaIndex(iTarget) = 1
        For iLoop = 2 To igTitleMentionsLineCount
            If igTitleMentionsUrlID(igTitleMentionUrlIDIndex(iLoop)) <> igTitleMentionsUrlID(igTitleMentionUrlIDIndex(iLoop - 1)) Then
                igTitleMentionsLinesForURLLastViaIndex(iTarget) = iLoop - 1
                iTarget += 1
                igTitleMentionsLinesForURLFirstViaIndex(iTarget) = iLoop
            End If
        Next
        REM for final line
        igTitleMentionsLinesForURLLastViaIndex(iTarget) = igTitleMentionsLineCount
        ' Group k is later used as URL ID k, indexing sgTitleMentionsUrl. This check compares the
        ' number of groups with the trie's URL count.
        If iTarget <> igTitleMentionsUrlCount Then
            MsgBox("System error! URL count mismatch in SetUpIndexForTitleMentionURLs")
        End If
    End Sub
    Private Sub CheckSavedLongResultsForTitleMentions()
        Dim iLoop As Integer
        Dim bPageDownloaded As Boolean
        Dim iQueryNumber As Integer
        Dim iLineLoop As Integer
        Dim sSearchTerm As String
        Dim sFoundURL As String
        ' One page holder per thread, so a downloaded page can be checked again for other lines of
        ' the same URL within this thread.
        Dim oWebPageAndLinks As New WebPageAndLinks

        ' Each thread walks every group. The flag is tested and then set, and this is how groups
        ' are divided between threads.
        For iLoop = 1 To igTitleMentionsUrlCount
            If bgTitleMentionLineChecked(iLoop) = False Then
                bgTitleMentionLineChecked(iLoop) = True
                ' Reset for each group, so that the first eligible line of each URL downloads its
                ' page.
                bPageDownloaded = False

                For iLineLoop = igTitleMentionsLinesForURLFirstViaIndex(iLoop) To igTitleMentionsLinesForURLLastViaIndex(iLoop)
                    'FOR MULTIPLE SMALL FILES IT MIGHT WORK SLIGHTLY BETTER TO ORDER THE SEARCH TERMS BY THEIR FREQUENCY IN THE SEARCH ENGINE RESULTS
                    'Could do that quite easily by iterating the sorted array of results and storing search term,
                    'then reversing their order
                    sSearchTerm = sgTitleMentionsQuery(igTitleMentionUrlIDIndex(iLineLoop))
                    ' Lines in one group may come from different queries, so each line is looked
                    ' up and checked against its own targets.
                    iQueryNumber = Trie.i_GetTriePositionForString(sSearchTerm, sgQuery, igQueryLessPtr, igQueryMorePtr, igQueryCount, True)

                    If iQueryNumber > 0 Then

                        ' URLs with the listed extensions, and any URL containing "citeseerx", are
                        ' never fetched and count as having no link.
                        Select Case modSiteNameExtractionAndSiteADMs.s_FileNameExtension(sgTitleMentionsUrl(iLoop)).ToLower
                            Case Is = "pdf", "doc", "zip", "docx", "xlsx", "xls", "ppt", "pptx", "gz", "xml", "txt"
                                sFoundURL = ""
                            Case Else
                                If sgTitleMentionsUrl(iLoop).IndexOf("citeseerx") < 0 Then
                                    ' Only the first line of a group with a known query downloads
                                    ' the page. Later lines pass an empty URL so the page held in
                                    ' oWebPageAndLinks is checked again against that line's own query targets.
                                    If Not bPageDownloaded Then
                                        sFoundURL = FileDownload.s_FindAnyLinkURLInPageThreadSafe(oWebPageAndLinks, sgTitleMentionsUrl(iLoop), sgPartialURL, sgPartialURL2, iQueryNumber, igPartialURLPerSearchCount(iQueryNumber), igPartialURL2PerSearchCount(iQueryNumber), bgTitleMentionCheckLinksRatherThanSearchingFullText)
                                        bPageDownloaded = True
                                        FileDownload.SetFormCaption(fgForm, "URL " & iLoop & "/" & igTitleMentionsUrlCount & " from query " & iQueryNumber & " " & sgTitleMentionsUrl(iLoop))
                                        Windows.Forms.Application.DoEvents()
                                    Else
                                        'Can skip downloading of page if already done
                                        sFoundURL = FileDownload.s_FindAnyLinkURLInPageThreadSafe(oWebPageAndLinks, "", sgPartialURL, sgPartialURL2, iQueryNumber, igPartialURLPerSearchCount(iQueryNumber), igPartialURL2PerSearchCount(iQueryNumber), bgTitleMentionCheckLinksRatherThanSearchingFullText)
                                        FileDownload.SetFormCaption(fgForm, "URL " & iLoop & "/" & igTitleMentionsUrlCount & " from query " & iQueryNumber & " " & sgTitleMentionsUrl(iLoop))
                                        Windows.Forms.Application.DoEvents()
                                    End If
                                Else
                                    sFoundURL = ""
                                End If

                        End Select
                        ' The flag is keyed by the original line number taken from the sorted
                        ' index, matching the order in which saving reads the file.
                        If sFoundURL <> "" Then
                            bgTitleMentionLineContainsLink(igTitleMentionUrlIDIndex(iLineLoop)) = True
                        Else
                            bgTitleMentionLineContainsLink(igTitleMentionUrlIDIndex(iLineLoop)) = False
                        End If
                    Else
                        ' Lines whose query is not in the query file keep the False set in
                        ' InitialiseGlobalVariables.
                        FileDownload.SetFormCaption(fgForm, "Skipping result (initial?) without query for url " & iLoop & " on line " & igTitleMentionUrlIDIndex(iLineLoop) & " " & sSearchTerm)
                        Windows.Forms.Application.DoEvents()
                    End If
                Next
            End If
        Next
        ' Signals the waiting form thread; the increment is atomic because several threads may
        ' finish at the same moment.
        System.Threading.Interlocked.Increment(igThreadsFinished)
    End Sub

    Private Sub LoadLongResultsIntoGlobalArrays(ByRef sLongResultsFile As String)
        Dim objReader As New IO.StreamReader(sLongResultsFile)
        Dim sLineText As String = objReader.ReadLine
        Dim sLineElements() As String


        ' InitialiseGlobalVariables left this at the file's line count; from here it counts only
        ' kept lines.
        igTitleMentionsLineCount = 0

        Do Until sLineText Is Nothing
            If sLineText <> "" Then
                sLineElements = sLineText.Split(ControlChars.Tab)
                If UBound(sLineElements) >= 2 Then

                    igTitleMentionsLineCount += 1
                    ' The URL trie position becomes the URL ID, and the count passed ByRef is the
                    ' one SetUpIndexForTitleMentionURLs compares its group total against.
                    igTitleMentionsUrlID(igTitleMentionsLineCount) = Trie.i_GetTriePositionForString(sLineElements(0), sgTitleMentionsUrl, igTitleMentionsUrlLessPtr, igTitleMentionsUrlMorePtr, igTitleMentionsUrlCount, False)
                    sgTitleMentionsQuery(igTitleMentionsLineCount) = sLineElements(2)

                End If
            End If
            sLineText = objReader.ReadLine
        Loop
        objReader.Close()

    End Sub

    Private Sub InitialiseGlobalVariables(ByRef sLongResultsFile As String)

        ' Arrays are sized one above the file's line count, and the count is decremented back
        ' afterwards, so every line fits at indices 1 and up.
        igTitleMentionsLineCount = modBasicFileOperations.i_CountLinesInFile(sLongResultsFile, False) + 1
        Windows.Forms.Application.DoEvents()

        ReDim sgTitleMentionsUrl(igTitleMentionsLineCount)
        ReDim sgTitleMentionsQuery(igTitleMentionsLineCount)
        ReDim igTitleMentionsUrlLessPtr(igTitleMentionsLineCount)
        ReDim igTitleMentionsUrlMorePtr(igTitleMentionsLineCount)
        ReDim igTitleMentionsLinesForURL(igTitleMentionsLineCount)
        ReDim igTitleMentionsLinesForURLFirstViaIndex(igTitleMentionsLineCount)
        ReDim igTitleMentionsLinesForURLLastViaIndex(igTitleMentionsLineCount)
        ReDim igTitleMentionsUrlID(igTitleMentionsLineCount)
        ReDim bgTitleMentionLineContainsLink(igTitleMentionsLineCount)
        ReDim bgTitleMentionLineChecked(igTitleMentionsLineCount)
        ReDim igTitleMentionUrlIDIndex(igTitleMentionsLineCount)

        igTitleMentionsUrlCount = 0
        ' The count now equals the raw file line count, which the caller compares to 1 before
        ' replacing it with the kept-line count.
        igTitleMentionsLineCount -= 1

        Dim iLoop As Integer
        For iLoop = 1 To igTitleMentionsLineCount
            bgTitleMentionLineContainsLink(iLoop) = False
            bgTitleMentionLineChecked(iLoop) = False
        Next

        ' Reset here, before any thread starts, so that a second run cannot see the previous run's
        ' total and save early.
        igThreadsFinished = 0
    End Sub


End Module
