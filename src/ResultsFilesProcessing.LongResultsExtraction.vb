Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO

Partial Module ResultsFilesProcessing

    ''' <summary>
    ''' The line read ahead but not yet used, kept between calls of
    ''' ExtractURLsFromLongResultsFileForNextIndividualSearch.
    ''' </summary>
    Private qj As String
    ''' <summary>
    ''' Name of the file open in ql; "" means no reader is open. Only one long results file can be
    ''' streamed at a time.
    ''' </summary>
    Private qk As String
    Private ql As StreamReader

#Region "       Extract Or Combine Results File Subs"


    Public Function i_ExtractUniqueDomainNamesFromLongResultsFile(ByRef sLongOrConsolidatedFileName As String, _
    ByRef sDomainListFileName As String, Optional ByRef bUseTLDs As Boolean = False, Optional ByRef bSaveCounts As Boolean = False) As Integer

    'processes long results files extracting a sorted list of individual domains

    '  arguments         sLongOrConsolidatedFileName=filename of long results or consolidated file to be processed,
    '                    sDomainListFileName=filename for sorted list of individual domains to be saved
    '                    bUseTLDs=True for TLDs only, false (default) if not specified for domain names
    '                    bSaveCounts=false for list of Dnames (default),
    '                    bSaveCounts=true if number of occurrences of post of each domain required
    'results           function returns integer giving number of individual domains

        ' VB6 (same) LARGELY IMPLEMENTED 11.9.07

        'notes             called by Network Diagrams tab of runws, may b useful for various possible research questions
        '                  REMOVED streaming reader/writer 15.3.07
        '                  REMOVED bounds checking on arrays for speed 17.5.07
        '                  UPDATED no longer uses single value arrays and single parameter versions of Trie subs 21.5.07
        '                  TESTED works as expected 13.9.07

        Dim iNumberOfLinksInXFile As Integer

        'count number of lines in file
        iNumberOfLinksInXFile = modBasicFileOperations.i_CountLinesInFile(sLongOrConsolidatedFileName, False)

        ' Arrays are 1-based and sized to the line count, since each line adds at most one domain.
        Dim sPostedPages(iNumberOfLinksInXFile) As String
        Dim iLowerTriePtr(iNumberOfLinksInXFile) As Integer
        Dim iHigherTriePtr(iNumberOfLinksInXFile) As Integer
        Dim iCountPostsOfEachPage(iNumberOfLinksInXFile) As Integer

        Dim sDomain As String
        Dim iNumberOfDifferentURLs As Integer
        Dim iTrieSetupPointer As Integer
        Dim sData() As String
        Dim sLine As String
        Dim i As Integer
        Dim j As Integer
        Dim b As Boolean
        Dim LDHIMarker As Integer


        'open x file
        FileOpen(1, sLongOrConsolidatedFileName, OpenMode.Input)

        'load array with different urls
        iNumberOfDifferentURLs = 0
        Do While Not EOF(1)

            sLine = LineInput(1)
            sData = Split(sLine, vbTab)
            ' Field 0 holds the URL; lines with fewer than three fields are reported and left out.
            If UBound(sData) >= 2 Then
                If bUseTLDs Then
                    sDomain = s_TLDofURL(sData(0))
                Else
                    sDomain = s_DomainNameOfURL(sData(0), False, False)
                End If
                iTrieSetupPointer = 1
                LDHIMarker = Trie.i_GetTriePositionForStringAndRecordCount(sDomain, iTrieSetupPointer, sPostedPages, iCountPostsOfEachPage, iLowerTriePtr, iHigherTriePtr, iNumberOfDifferentURLs)
            Else
                MsgBox("[i_ExtractUniqueDomainNamesFromLongResultsFile]Error, not 2 tabs in line:" & vbCrLf & sLine, MsgBoxStyle.OkOnly, sLongOrConsolidatedFileName)
            End If
        Loop

        FileClose(1)

        'save unique domains, or unique domains and number of posts
        FileOpen(2, sDomainListFileName, OpenMode.Output)
        If bSaveCounts Then
            Dim ThDomainIndexInPostOrder(iNumberOfLinksInXFile) As Integer
            For i = 1 To iNumberOfDifferentURLs
                ThDomainIndexInPostOrder(i) = i
            Next
            iTrieSetupPointer = 1
            ' Sorts the indices by count in ascending order. Reading them backwards below lists
            ' the most frequent first. Example: counts a=3, b=1, c=5 give "5 c", "3 a", "1 b".
            Call Sort.QuickSortNumbersViaIndex(iCountPostsOfEachPage, ThDomainIndexInPostOrder, iTrieSetupPointer, iNumberOfDifferentURLs)
            PrintLine(2, "Freq" & vbTab & "Domain")
            For j = iNumberOfDifferentURLs To 1 Step -1
                PrintLine(2, iCountPostsOfEachPage(ThDomainIndexInPostOrder(j)).ToString & vbTab & sPostedPages(ThDomainIndexInPostOrder(j)))
            Next
        Else
            For i = 1 To iNumberOfDifferentURLs
                PrintLine(2, sPostedPages(i))
            Next
        End If
        'close file
        FileClose(2)

        ' The count of unique domains or TLDs, which is also the number of lines written, not
        ' counting the header.
        Return iNumberOfDifferentURLs

    End Function

    Public Sub SummariseLongResultsSearches(ByRef sLongResultsFileName As String, ByVal iTypeOfSearch As Long, ByRef sSearchCountsOutputFileName As String, ByRef sURLListOutputFileName As String, ByVal bIncludeTitles As Boolean, ByVal bIncludeSnippets As Boolean)


        'extracts unique urls ( optionally titles and snippets as well ) from a long results file and saves a count of individual
        'searches together with all unique urls with their title and snippet if present

        '           Arguments           sLongResultsFileName - long results file name to be processed
        '                               iTypeOfSearch - type of search in long results file: Any=0,Phrase=1,MatchAll=2
        '                               sSearchCountsOutputFileName - name of output file reporting individual searches
        '                               sURLListOutputFileName - list of unique urls, optionally including title and snippets
        '          Returns              these are the outputs

        'notes                          called by WebPageLists & Results Files tab of runws for Add to Linklist function

        'updated                        24.11.07 created

        Dim iSearchCountsFileNum As Integer
        iSearchCountsFileNum = FreeFile()
        FileOpen(iSearchCountsFileNum, sSearchCountsOutputFileName, OpenMode.Output)


        'open output file for additional unique url list
        Dim iURLListOutFileNum As Integer
        iURLListOutFileNum = FreeFile()
        FileOpen(iURLListOutFileNum, sURLListOutputFileName, OpenMode.Output)

        'for each iteration of extract urls from long results file
        Dim sNewURLList() As String
        Dim sNewTitleList() As String
        Dim sNewSnippetList() As String
        Dim iNewLessPtr() As Integer
        Dim iNewMorePtr() As Integer
        Dim iNewURLCount As Integer
        Dim iMaxNewURLs As Integer
        Dim sNewCoreQuery As String
        Dim i As Integer
        ExtractURLsFromLongResultsFileForNextIndividualSearch(sLongResultsFileName, iTypeOfSearch, sNewURLList, sNewTitleList, sNewSnippetList, iNewLessPtr, iNewMorePtr, iNewURLCount, iMaxNewURLs, sNewCoreQuery, bIncludeTitles, bIncludeSnippets)
        ' A count of 0 from the extract call means the file is finished; iMaxNewURLs starts at 0
        ' so the first call allocates the arrays.
        Do While iNewURLCount

            'save count of searches with number of unique urls found
            PrintLine(iSearchCountsFileNum, Format(iNewURLCount, "") & vbTab & sNewCoreQuery)

            'save unique urls etc found in the new search
            For i = 1 To iNewURLCount
                ' Output fields are tab separated: URL, then title, then query, then snippet,
                ' depending on the options chosen.
                If bIncludeTitles Or bIncludeSnippets Then
                    If bIncludeTitles And bIncludeSnippets Then
                        PrintLine(iURLListOutFileNum, sNewURLList(i) & vbTab & sNewTitleList(i) & vbTab & sNewCoreQuery & vbTab & sNewSnippetList(i))
                    ElseIf bIncludeTitles Then
                        PrintLine(iURLListOutFileNum, sNewURLList(i) & vbTab & sNewTitleList(i) & vbTab & sNewCoreQuery)
                    Else
                        PrintLine(iURLListOutFileNum, sNewURLList(i) & vbTab & sNewCoreQuery & vbTab & sNewSnippetList(i))
                    End If
                Else
                    PrintLine(iURLListOutFileNum, sNewURLList(i) & vbTab & sNewCoreQuery)
                End If
            Next i

            ExtractURLsFromLongResultsFileForNextIndividualSearch(sLongResultsFileName, iTypeOfSearch, sNewURLList, sNewTitleList, sNewSnippetList, iNewLessPtr, iNewMorePtr, iNewURLCount, iMaxNewURLs, sNewCoreQuery, bIncludeTitles, bIncludeSnippets)
        Loop

        'close all open files
        FileClose(iSearchCountsFileNum, iURLListOutFileNum)

    End Sub

    Public Function i_DownloadUniqueURLsinLongResultsFileAndSaveToLinkStructureFile(ByRef sSourceLongResultsFile As String, ByVal bOneURLPerDomain As Boolean, ByVal iMaxToDownload As Integer, ByVal bDownloadInRandomOrder As Boolean, ByRef sTargetLinkStructureFile As String, ByRef fClassicInterfaceForm As Search) As Integer

        'extracts the unique urls from a long results file, selects some of them and downloads them, saving their links

        fClassicInterfaceForm.Text = "Extracting URLs and removing duplicates..."
        ' Lets the form repaint the new caption before the long work starts.
        Application.DoEvents()

        Dim sURLList() As String
        Dim sTitleList() As String
        Dim sSnippetList() As String
        Dim iLessPtr() As Integer
        Dim iMorePtr() As Integer
        Dim iURLCount As Integer
        Dim iMaxURLs As Integer
        Dim bSelected() As Boolean
        Dim iIndex() As Integer
        Dim i As Integer
        Dim dRandom() As Double
        Dim sCoreQuery As String = ""
        ' Type 2 reads the whole file as one search and closes it afterwards, so all unique URLs
        ' come back in one call.
        ExtractURLsFromLongResultsFileForNextIndividualSearch(sSourceLongResultsFile, 2, sURLList, sTitleList, sSnippetList, iLessPtr, iMorePtr, iURLCount, iMaxURLs, sCoreQuery, False, False)

        fClassicInterfaceForm.Text = "Selecting random URLs..."
        Application.DoEvents()
        SelectRandomURLsFromList(sURLList, iURLCount, bOneURLPerDomain, iMaxToDownload, bSelected)

        'put the urls into a random order
        ReDim iIndex(iURLCount + 1)
        ReDim dRandom(iURLCount + 1)
        ' Sorting random keys together with the indices 1..iURLCount leaves the indices in a
        ' random order. Index 0 is unused.
        For i = 1 To iURLCount
            dRandom(i) = Rnd()
            iIndex(i) = i
        Next i
        If bDownloadInRandomOrder Then Sort.QuickSortDoubleViaIndex(dRandom, iIndex, 1, iURLCount)

        DownloadSelectedURLsAndSaveLinksToLinkStructureFile(sURLList, iIndex, iURLCount, bSelected, sTargetLinkStructureFile, fClassicInterfaceForm)

        ' The number of unique URLs found, not the number selected or downloaded.
        Return iURLCount

    End Function

    Public Sub ExtractURLsFromLongResultsFileForNextIndividualSearch(ByRef sLongResultsFileName As String, ByVal iTypeOfSearch As Long, ByRef sURLList() As String, ByRef sTitle() As String, ByRef sSnippet() As String, ByRef iLessPtr() As Integer, ByRef iMorePtr() As Integer, ByRef iURLCount As Integer, ByRef iMaxURLs As Integer, ByRef sCoreQuery As String, ByVal bIncludePageTitles As Boolean, ByVal bIncludeSnippets As Boolean)

        'reads the lines of the next individual search from a long results file, keeping the file open between calls,
        'and returns the unique urls found ( optionally with titles and snippets ) together with the core query

        If iMaxURLs = 0 Then
            iMaxURLs = modBasicFileOperations.i_CountLinesInFile(sLongResultsFileName, False)
            ReDim sURLList(iMaxURLs)
            If bIncludePageTitles Then ReDim sTitle(iMaxURLs)
            If bIncludeSnippets Then ReDim sSnippet(iMaxURLs)
            ReDim iLessPtr(iMaxURLs)
            ReDim iMorePtr(iMaxURLs)
        End If
        iURLCount = 0

        'open the file if not already open
        If qk <> sLongResultsFileName Then
            ' Asking for a different file closes the one currently being streamed.
            If qk <> "" Then ql.Close()
            ql = New StreamReader(sLongResultsFileName)
            ' The line read here is the first one of the next search; it stays in qj across calls,
            ' so each later call starts with the line that ended the previous search.
            qj = ql.ReadLine()
            qk = sLongResultsFileName
        End If

        Dim sData() As String
        Dim sQuery As String
        Dim sLastQuery As String
        Dim sPosition As String

        'process the first line of the search
        If qj IsNot Nothing Then
            sData = Split(qj, vbTab)
            If UBound(sData) >= 2 Then
                sQuery = s_ExtractCoreQueryFromString(sData(2), iTypeOfSearch)
                If iTypeOfSearch = 2 Then
                    sCoreQuery = sData(2) & " [all in file]"
                Else
                    sCoreQuery = sQuery
                End If
                If sQuery <> "" Then
                    If iURLCount = iMaxURLs Then
                        ' Doubles the capacity when the arrays are full, keeping the 1-based
                        ' entries already stored.
                        iMaxURLs = iMaxURLs * 2
                        ReDim Preserve sURLList(iMaxURLs)
                        If bIncludePageTitles Then ReDim Preserve sTitle(iMaxURLs)
                        If bIncludeSnippets Then ReDim Preserve sSnippet(iMaxURLs)
                        ReDim Preserve iLessPtr(iMaxURLs)
                        ReDim Preserve iMorePtr(iMaxURLs)
                    End If
                    sPosition = Trie.i_GetTriePositionForString(sData(0), sURLList, iLessPtr, iMorePtr, iURLCount, False)
                    ' A position equal to the new count marks a URL added by this line, so title
                    ' and snippet come from its first occurrence only.
                    If sPosition = iURLCount Then
                        If bIncludePageTitles Then sTitle(sPosition) = sData(1)
                        ' The snippet is the last field, and only lines with at least four fields
                        ' have one.
                        If bIncludeSnippets AndAlso UBound(sData) >= 3 Then sSnippet(sPosition) = sData(UBound(sData))
                    End If
                    sLastQuery = sQuery
                Else
                    If qj <> "" Then
                        MsgBox("Incorrect format of long results file warning! Query not found in line:" & vbCrLf & qj & vbCrLf & "Please check that your file is a long results file", MsgBoxStyle.OkOnly, sLongResultsFileName)
                    End If
                End If
            Else
                If qj <> "" Then
                    ' Answering Yes ends the whole program.
                    If MsgBox("[ExtractURLsFromLongResultsFileForIndividualSearch_1]Error, expected 2 tabs in line but found " & UBound(sData).ToString & vbCrLf & qj & vbCrLf & vbCrLf & "Do you wish to give up now?", MsgBoxStyle.YesNo, sLongResultsFileName) = MsgBoxResult.Yes Then End
                End If
            End If
        Else
            If qj <> "" And qj <> Nothing Then
                MsgBox("Incorrect results warning! Blank line found!", MsgBoxStyle.OkOnly, sLongResultsFileName)
            End If
        End If

        'process the remaining lines with the same query
        Do While qj IsNot Nothing
            qj = ql.ReadLine()
            If qj IsNot Nothing Then
                sData = Split(qj, vbTab)
                If UBound(sData) >= 2 Then
                    sQuery = s_ExtractCoreQueryFromString(sData(2), iTypeOfSearch)
                    If sQuery = sLastQuery Then
                        If iURLCount = iMaxURLs Then
                            iMaxURLs = iMaxURLs * 2
                            ReDim Preserve sURLList(iMaxURLs)
                            If bIncludePageTitles Then ReDim Preserve sTitle(iMaxURLs)
                            If bIncludeSnippets Then ReDim Preserve sSnippet(iMaxURLs)
                            ReDim Preserve iLessPtr(iMaxURLs)
                            ReDim Preserve iMorePtr(iMaxURLs)
                        End If
                        sPosition = Trie.i_GetTriePositionForString(sData(0), sURLList, iLessPtr, iMorePtr, iURLCount, False)
                        If sPosition = iURLCount Then
                            If bIncludePageTitles Then sTitle(sPosition) = sData(1)
                            If bIncludeSnippets AndAlso UBound(sData) >= 3 Then sSnippet(sPosition) = sData(UBound(sData))
                        End If
                    Else
                        ' A new query ends this search, and the line already read stays in qj for
                        ' the next call. Returning here skips the close or reset below.
                        Exit Sub
                    End If
                Else
                    If qj <> "" AndAlso MsgBox("[ExtractURLsFromLongResultsFileForIndividualSearch_2]Error, expected 2 tabs in line but found " & UBound(sData).ToString & vbCrLf & qj & vbCrLf & vbCrLf & "Do you wish to give up now?", MsgBoxStyle.YesNo, sLongResultsFileName) = MsgBoxResult.Yes Then End
                End If
            End If
        Loop

        'close the file at the end or when all of it is one search
        If iURLCount = 0 Or iTypeOfSearch = 2 Then
            ql.Close()
            qk = ""
        Else
            ' The end of the file was reached with URLs found. Setting qj to "" instead of Nothing
            ' makes the next call read nothing and return a count of 0, which ends the caller's
            ' loop and closes the file there.
            qj = ""
        End If

    End Sub

    Public Sub MergeTwoLongResultsFiles(ByRef sLongResultsFileName1 As String, ByRef sLongResultsFileName2 As String, ByVal iTypeOfSearch As Long, ByRef sMergedFileName As String)

        'merges two long results files so that the lines of matching queries are kept together

        Dim sBaseQueryList1() As String
        Dim iBaseQueryLastLinePos1() As Integer
        Dim iBaseQueryCount1 As Integer
        Dim iMaxBaseQueries1 As Integer
        CreateListOfDifferentBaseQueries(sLongResultsFileName1, iTypeOfSearch, sBaseQueryList1, iBaseQueryLastLinePos1, iBaseQueryCount1, iMaxBaseQueries1)

        Dim sBaseQueryList2() As String
        Dim iBaseQueryLastLinePos2() As Integer
        Dim iBaseQueryCount2 As Integer
        Dim iMaxBaseQueries2 As Integer
        CreateListOfDifferentBaseQueries(sLongResultsFileName2, iTypeOfSearch, sBaseQueryList2, iBaseQueryLastLinePos2, iBaseQueryCount2, iMaxBaseQueries2)

        Dim iFileNum1 As Integer = FreeFile()
        FileOpen(iFileNum1, sLongResultsFileName1, OpenMode.Input)
        Dim iFileNum2 As Integer = FreeFile()
        FileOpen(iFileNum2, sLongResultsFileName2, OpenMode.Input)
        Dim iMergedFileNum As Integer = FreeFile()
        FileOpen(iMergedFileNum, sMergedFileName, OpenMode.Output)

        Dim iQuery1 As Integer
        Dim iQuery2 As Integer
        Dim iLinesDone1 As Integer
        Dim iLinesDone2 As Integer
        Dim j As Integer
        Dim sLine As String
        Do While iQuery1 < iBaseQueryCount1
            iQuery1 = iQuery1 + 1
            'copy the lines of file 2 up to the end of the matching query, if any
            For j = iQuery2 + 1 To iBaseQueryCount2
                If sBaseQueryList1(iQuery1) = sBaseQueryList2(j) Then
                    iQuery2 = j
                    ' Positions count every line, blank ones included, so they match the number of
                    ' LineInput calls.
                    Do While iLinesDone2 < iBaseQueryLastLinePos2(iQuery2)
                        sLine = LineInput(iFileNum2)
                        PrintLine(iMergedFileNum, sLine)
                        iLinesDone2 = iLinesDone2 + 1
                    Loop
                    Exit For
                End If
            Next j
            'copy the lines of file 1 for this query
            Do While iLinesDone1 < iBaseQueryLastLinePos1(iQuery1)
                sLine = LineInput(iFileNum1)
                PrintLine(iMergedFileNum, sLine)
                iLinesDone1 = iLinesDone1 + 1
            Loop
        Loop

        'copy the rest of file 2
        If iQuery2 < iBaseQueryCount2 Then
            Do While Not EOF(iFileNum2)
                sLine = LineInput(iFileNum2)
                PrintLine(iMergedFileNum, sLine)
            Loop
        End If

        FileClose(iFileNum1, iFileNum2, iMergedFileNum)

    End Sub

    Public Sub CreateListOfDifferentBaseQueries(ByRef sLongResultsFileName As String, ByVal iTypeOfSearch As Long, ByRef sBaseQueryList() As String, ByRef iBaseQueryLastLinePos() As Integer, ByRef iBaseQueryCount As Integer, ByRef iMaxBaseQueries As Integer)

        'lists the different base queries in a long results file with the line number of the last line of each

        Dim iFileNum As Integer = FreeFile()
        If iMaxBaseQueries = 0 Then
            ' The lists start at 10000 entries and are doubled when full.
            iMaxBaseQueries = 10000
            ReDim sBaseQueryList(iMaxBaseQueries)
            ReDim iBaseQueryLastLinePos(iMaxBaseQueries)
        End If
        iBaseQueryCount = 0
        FileOpen(iFileNum, sLongResultsFileName, OpenMode.Input)

        Dim sLine As String
        Dim sData() As String
        Dim sQuery As String
        Dim sLastQuery As String
        Dim iLineCount As Integer
        Do While Not EOF(iFileNum)
            sLine = LineInput(iFileNum)
            sData = Split(sLine, vbTab)
            iLineCount = iLineCount + 1
            If UBound(sData) >= 2 Then
                sQuery = s_ExtractCoreQueryFromString(sData(2), iTypeOfSearch)
                ' A query is recorded each time it changes, so a query that appears again later,
                ' after a different one, is listed again.
                If sQuery <> sLastQuery Then
                    If iLineCount > 1 Then
                        If iBaseQueryCount >= iMaxBaseQueries Then
                            iMaxBaseQueries = iMaxBaseQueries * 2
                            ReDim Preserve sBaseQueryList(iMaxBaseQueries)
                            ReDim Preserve iBaseQueryLastLinePos(iMaxBaseQueries)
                        End If
                        iBaseQueryCount = iBaseQueryCount + 1
                        sBaseQueryList(iBaseQueryCount) = sLastQuery
                        iBaseQueryLastLinePos(iBaseQueryCount) = iLineCount - 1
                    End If
                    sLastQuery = sQuery
                End If
            Else
                If sLine <> "" Then
                    MsgBox("[CreateListOfDifferentBaseQueries_2] Fatal error, not 2 tabs in line, found" & Str(UBound(sData)) & ":" & vbCrLf & sLine, MsgBoxStyle.OkOnly, sLongResultsFileName)
                    ' A non-blank line with fewer than three fields stops the program after
                    ' closing the file.
                    FileClose(iFileNum)
                    End
                End If
            End If
        Loop

        'record the last query
        If sLastQuery <> "" Then
            If iBaseQueryCount >= iMaxBaseQueries Then
                iMaxBaseQueries = iMaxBaseQueries * 2
                ReDim Preserve sBaseQueryList(iMaxBaseQueries)
                ReDim Preserve iBaseQueryLastLinePos(iMaxBaseQueries)
            End If
            iBaseQueryCount = iBaseQueryCount + 1
            sBaseQueryList(iBaseQueryCount) = sLastQuery
            iBaseQueryLastLinePos(iBaseQueryCount) = iLineCount
        End If

        FileClose(iFileNum)

    End Sub

    Private Sub LoadHTMLStartAndEndTemplates(ByVal iSearchEngine As Integer, ByRef sHTMLStartTemplate As String, ByRef sHTMLEndTemplate As String)

        ' _title_, _home_ and _info_ are placeholders for the caller to replace. The table is left
        ' open for rows and is closed by the end template.
        sHTMLStartTemplate = sgStandardHTMLStartUpToTitleLine & "   <meta name=""robots"" content=""noindex,nofollow"">" & vbCrLf & _
            "   <title>_title_</title>" & vbCrLf & _
            s_CssStyle() & "</head>" & vbCrLf & _
            "<body>" & vbCrLf & _
            "<p><a href=""_home_"">Home page</a></p>" & vbCrLf & _
            "<h1>_title_</h1>" & vbCrLf & _
            "<p>_info_</p>" & vbCrLf & _
            "<table  border=""1"" cellpadding=""1"" cellspacing=""0"" >"
        ' BingV5_SEARCH selects the Bing disclaimer, and every other value gets the Google one.
        If iSearchEngine = BingV5_SEARCH Then
            sHTMLEndTemplate = "</table>" & vbCrLf & sgBingBottomPageDisclaimer & "</body>" & vbCrLf & "</html>"
        Else
            sHTMLEndTemplate = "</table>" & vbCrLf & sgGoogleBottomPageDisclaimer & "</body>" & vbCrLf & "</html>"
        End If

    End Sub

#End Region
End Module
