' Turns tab-separated results files and a saved HTML overview page into HTML link lists, plain URL
' lists, filtered copies, batch files and tab-separated count tables. URL, search and extension
' strings are kept in tries held as parallel arrays: a string array plus lesser and greater
' pointer arrays, read from slot 1 up to a running count that the Trie routines advance. Results
' lines carry the URL in field 0, the title in field 1, the search in field 2 and an optional
' snippet in field 3. MakeTableOfSearchesForEachURL runs the main pipeline in order: it collects
' every URL, then every cleaned search, sizes a URL-by-search table from the two counts, and only
' then walks the same files again to fill that table.
Option Strict Off
Option Explicit On

Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Web

Partial Module ResultsFilesProcessing

	Public Sub CreateWebListFromCSV(ByRef sInputTextFile As String, ByRef sOutputHTMLFile As String)

		Dim stwOutput As StreamWriter
		Dim sData As String
		Dim sbLastCharString As Boolean
		Dim lBeforeColumn As Integer
		Dim stsSplit As String()
		Dim stsInput As StreamReader

		stsInput = New StreamReader(sInputTextFile)
		stwOutput = New StreamWriter(sOutputHTMLFile)
		stwOutput.WriteLine(sgStandardHTMLStartUpToTitleLine)
		stwOutput.WriteLine("<title>Conversion of " & HttpUtility.HtmlEncode(sInputTextFile) & "</title>")
		stwOutput.WriteLine("</head><body>")
		stwOutput.WriteLine("<h1>Conversion of Text File</h1>")
		stwOutput.WriteLine("<p>Conversion of the file: " & HttpUtility.HtmlEncode(sInputTextFile) & "</p>")
		stwOutput.WriteLine("<ul>")

		'Read in file
		sData = stsInput.ReadLine
		Do While Not (sData Is Nothing)
			' VB Split on an empty line gives one empty field, so an empty line still produces an
			' empty list item.
			stsSplit = Split(sData, Chr(9))
			stwOutput.Write("<li>")
			For lBeforeColumn = 0 To UBound(stsSplit)
				' Both tests together require the field to begin with "http". Such a field sets
				' the flag and writes nothing, so when two URL fields are adjacent the second
				' replaces the first as the pending href.
				If stsSplit(lBeforeColumn).IndexOf("://") > 0 AndAlso stsSplit(lBeforeColumn).IndexOf("http") = 0 Then
					sbLastCharString = True
				Else
					' The flag can still be True from a URL that ended the previous line. The
					' lBeforeColumn > 0 test stops column 0 from pairing with it, because there is
					' no column -1, so that field is written as plain text.
					If sbLastCharString AndAlso lBeforeColumn > 0 Then
						stwOutput.Write("<a href=""" & HttpUtility.HtmlAttributeEncode(stsSplit(lBeforeColumn - 1)) & """>" & HttpUtility.HtmlEncode(stsSplit(lBeforeColumn)) & "</a>")
					Else
						stwOutput.Write(HttpUtility.HtmlEncode(stsSplit(lBeforeColumn)))
					End If
					' The flag is cleared after every non-URL field, so a URL pairs only with the
					' field immediately after it.
					sbLastCharString = False
					' Only non-URL fields emit a separator, so a URL field adds neither text nor a
					' comma.
					If lBeforeColumn < UBound(stsSplit) Then stwOutput.Write(", ")
				End If
			Next
			stwOutput.WriteLine("</li>")
			sData = stsInput.ReadLine
		Loop

		stsInput.Close()
		stwOutput.WriteLine("</ul>" & sgBingBottomPageDisclaimer & "</body></html>")
		stwOutput.Close()
	End Sub

    ''' <summary>
    ''' Returns the number of unique URLs in a long results file and writes them, one per line, to
    ''' the target file. ExtractURLsFromLongResultsFileForNextIndividualSearch does the collecting;
    ''' this function only reads sURL from slot 1 up to the count that call leaves in
    ''' iNumberOfUniqueURLs.
    ''' </summary>
    Public Function i_ListUniqueURLsinLongResultsFile(ByRef sSourceLongResultsFile As String, ByRef sTargetURLListFile As String, Optional ByRef fClassicInterfaceForm As Search = Nothing) As Integer

        Dim sURL() As String
        Dim sTitle() As String
        Dim sSnippet() As String
        Dim iURLLesserPtr() As Integer 'To store "Less" subnode of Binary Trie
        Dim iURLGreaterPtr() As Integer 'To store "More" subnode of Binary Trie
        Dim iNextCodeToAssign As Integer
        Dim iNumberOfUniqueURLs As Integer
        Dim swResults As StreamWriter

        Call ExtractURLsFromLongResultsFileForNextIndividualSearch(sSourceLongResultsFile, 2, sURL, sTitle, sSnippet, iURLLesserPtr, iURLGreaterPtr, _
               iNumberOfUniqueURLs, iNextCodeToAssign, "", False, False)

        Try
            swResults = New StreamWriter(sTargetURLListFile)

            ' iNextCodeToAssign is reused here as the loop counter, so any value the extract call
            ' left in it is overwritten.
            For iNextCodeToAssign = 1 To iNumberOfUniqueURLs
                swResults.WriteLine(sURL(iNextCodeToAssign))
            Next iNextCodeToAssign
            swResults.Close()
        Catch err As System.Exception
            ' If the target file cannot be created or written, the failure is shown in a message
            ' box and not rethrown. The count is still returned even when the file was not
            ' written.
            MsgBox("Error opening/saving file " & sTargetURLListFile, , err.Message)
        End Try
        Return iNumberOfUniqueURLs

	End Function
    ''' <summary>
    ''' Copies every non-empty line of the second file that does not occur in the first file into
    ''' the filtered file, then reports how many lines were copied. The first file is loaded into a
    ''' trie once, so each line of the second file needs only one lookup rather than a scan of the
    ''' whole first file.
    ''' </summary>
    Public Sub MakeCopyOfFile2IgnoringFile1(ByRef sFileName1ToIgnore As String, ByRef sFileName2ToCopy As String, ByRef sFilteredFileName As String)
        Dim sData As String
        Dim sSearch() As String
        Dim iSearchLesserPtr() As Integer
        Dim iSearchGreaterPtr() As Integer
        Dim iSearchCount As Integer
        Dim iSearchNextCode As Integer
        Dim iCount As Integer
        Dim stsWebLinks As StreamReader
        Dim stwOutput As StreamWriter

        ' sSearch and both pointer arrays are not allocated in this method before this call.
        Call Trie.ReadFileIntoTrie(sFileName1ToIgnore, sSearch, iSearchLesserPtr, iSearchGreaterPtr, iSearchCount, iSearchNextCode)

        stsWebLinks = New StreamReader(sFileName2ToCopy)
        stwOutput = New StreamWriter(sFilteredFileName)
        sData = stsWebLinks.ReadLine
        Do While Not (sData Is Nothing)
            ' Empty lines are never copied or counted.
            If sData <> "" Then
                ' Only a return of 0 from the lookup causes a line to be copied and counted.
                If Trie.i_GetTriePositionForString(sData, sSearch, iSearchLesserPtr, iSearchGreaterPtr, iSearchCount, True) = 0 Then
                    stwOutput.WriteLine(sData)
                    iCount = iCount + 1
                End If
            End If
            sData = stsWebLinks.ReadLine
        Loop
        stsWebLinks.Close()
        stwOutput.Close()
        MsgBox(iCount & " lines from " & sFileName2ToCopy & " but not " & sFileName1ToIgnore & " saved to " & sFilteredFileName)
    End Sub
    ''' <summary>
    ''' Writes a batch file with one command line per file in sSourcePath that matches
    ''' sFilenamePattern, followed by a final PAUSE line. Each line is sDosCommand followed directly
    ''' by the quoted full source path and then the quoted target path, which is sTargetPath, a
    ''' backslash and the short name. Nothing is inserted after sDosCommand, so it must end with a
    ''' space for the first quote to start a new argument.
    ''' </summary>
    Public Sub MakeBatchFileToProcessAllFilesInFolder(ByRef sSourcePath As String, ByRef sFilenamePattern As String, ByRef sDosCommand As String, ByRef sTargetPath As String, ByRef sFileEnding As String, ByRef sBatchFileName As String)
        Dim sFileamesToProcess() As String
        Dim sFilenameLong As String
        Dim sFilenameShort As String
        Dim stwBatchOutput As StreamWriter

        ' The check is an exact, case-sensitive match of the two path strings as given.
        If sSourcePath = sTargetPath Then
            MsgBox("Source and target must be different")
            Exit Sub
        End If

        stwBatchOutput = New StreamWriter(sBatchFileName)

        ' GetFiles searches the top folder only and returns paths built on sSourcePath. If no file
        ' matches, the batch file holds only PAUSE.
        sFileamesToProcess = Directory.GetFiles(sSourcePath, sFilenamePattern)

        For Each sFilenameLong In sFileamesToProcess
            ' The short name is the output of s_FileNameOfFile passed through
            ' s_ChopFileNameExtension, with sFileEnding appended.
            sFilenameShort = s_ChopFileNameExtension(s_FileNameOfFile(sFilenameLong)) & sFileEnding
            stwBatchOutput.WriteLine(sDosCommand & """" & sFilenameLong & """ """ & sTargetPath & "\" & sFilenameShort & """")
        Next

        ' PAUSE makes the console wait for a key press after the last command, so the output stays
        ' visible.
        stwBatchOutput.WriteLine("PAUSE")

        stwBatchOutput.Close()

    End Sub
    ''' <summary>
    ''' Builds a tab-separated table with one row per distinct URL and one count column per distinct
    ''' cleaned search, across all the long results files. Three passes over the same files are
    ''' needed. The first two fill the URL and search tries so that both counts are known before the
    ''' table is dimensioned; the third adds 1 to a cell for each line with at least three fields.
    ''' Rows are written in the order given by the iURLOrder index, while the table and the title
    ''' and snippet arrays stay indexed by trie slot.
    ''' </summary>
    Public Sub MakeTableOfSearchesForEachURL(ByRef sLongResultsFile() As String, iLongResultsFileCount As Integer, sSaveTableFile As String)
        Dim iLvl1 As Integer
        Dim iLvl2 As Integer
        ' iURLMax and iSearchMax are non-zero, so the extract routines skip their own first-time
        ' allocation and use these arrays instead, doubling them when they fill. Both counts start
        ' at 0.
        Dim iURLMax As Integer = 10000 'Initially dimension arrays to be able to store maximum of 10,000 URLs
        Dim sURL() As String = New String(iURLMax) {}
        Dim sTitle() As String = New String(iURLMax) {}
        Dim sSnippet() As String = New String(iURLMax) {}
        Dim iURLLessPtr() As Integer = New Integer(iURLMax) {}
        Dim iURLMorePtr() As Integer = New Integer(iURLMax) {}
        Dim iURLCount As Integer
        Dim iSearchMax As Integer = 100
        Dim sSearch() As String = New String(iSearchMax) {}
        Dim iSearchLessPtr() As Integer = New Integer(iSearchMax) {}
        Dim iSearchMorePtr() As Integer = New Integer(iSearchMax) {}
        Dim iSearchCount As Integer
        Dim iSearchURLTable(,) As Integer
        Dim iURLOrder() As Integer
        Dim stwOutput As StreamWriter

        ' After this pass, the table and the loops below use URL slots 1 to iURLCount.
        Call ExtractURLsFromLongAllResultsFiles(sLongResultsFile, iLongResultsFileCount, sURL, sTitle, sSnippet, iURLLessPtr, iURLMorePtr, iURLMax, iURLCount)

        ' Searches are cleaned by CleanSearchOfSiteCommandAndSquareBrackets before they are
        ' entered, so queries that differ only by a site: term or a bracketed suffix share one
        ' column.
        Call ExtractSearchesFromLongAllResultsFiles(sLongResultsFile, iLongResultsFileCount, sSearch, iSearchLessPtr, iSearchMorePtr, iSearchMax, iSearchCount)

        ' The table is dimensioned only now, because both counts are final. Index 0 stays unused
        ' in each direction, and every cell starts at 0.
        ReDim iSearchURLTable(iURLCount, iSearchCount)

        ' The recording pass reads the same fields, applies the same cleaning and skips the same
        ' short lines, so every URL and search it looks up was entered by the passes above. It
        ' must be given the same files as those passes.
        Call RecordSearchesTableFromLongAllResultsFiles(sLongResultsFile, iLongResultsFileCount, sURL, iURLLessPtr, iURLMorePtr, _
            iURLMax, iURLCount, sSearch, iSearchLessPtr, iSearchMorePtr, iSearchMax, iSearchCount, iSearchURLTable)

        'Sort URL order
        ReDim iURLOrder(iURLCount)
        ' Identity index over slots 1 to iURLCount, handed to the sort over the same range.
        For iLvl1 = 1 To iURLCount
            iURLOrder(iLvl1) = iLvl1
        Next iLvl1

        Call Sort.QuickSortStringsViaIndex(sURL, iURLOrder, 1, iURLCount)

        'Save results
        stwOutput = New StreamWriter(sSaveTableFile)

        ' Header columns are URL, Title and Snippet, then each search in trie-slot order, which is
        ' also the column order of the counts below.
        stwOutput.Write("URL" & Chr(9) & "Title" & Chr(9) & "Snippet")
        For iLvl2 = 1 To iSearchCount
            stwOutput.Write(Chr(9) & sSearch(iLvl2))
        Next iLvl2
        stwOutput.WriteLine()

        ' Every field in a row comes from the same slot, read through one iURLOrder entry. A URL
        ' with no snippet writes an empty field.
        For iLvl1 = 1 To iURLCount
            stwOutput.Write(sURL(iURLOrder(iLvl1)) & Chr(9) & sTitle(iURLOrder(iLvl1)) & Chr(9) & sSnippet(iURLOrder(iLvl1)))
            For iLvl2 = 1 To iSearchCount
                stwOutput.Write(Chr(9) & iSearchURLTable(iURLOrder(iLvl1), iLvl2))
            Next iLvl2
            stwOutput.WriteLine()
        Next iLvl1

        stwOutput.Close()

    End Sub
    ''' <summary>
    ''' Runs the counting pass over files 1 to iLongResultsFileCount, so element 0 of
    ''' sLongResultsFile is never read. Counts accumulate in iSearchURLTable across files: a URL
    ''' found by the same search in two files scores 2.
    ''' </summary>
    Public Sub RecordSearchesTableFromLongAllResultsFiles(ByRef sLongResultsFile() As String, iLongResultsFileCount As Integer, ByRef sURL() As String, _
           ByRef iURLLessPtr() As Integer, ByRef iURLMorePtr() As Integer, ByRef iURLMax As Integer, ByRef iURLCount As Integer, _
           ByRef sSearch() As String, ByRef iSearchLessPtr() As Integer, ByRef iSearchMorePtr() As Integer, ByRef iSearchMax As Integer, _
           ByRef iSearchCount As Integer, ByRef iSearchURLTable(,) As Integer)
        Dim iFile As Integer

        For iFile = 1 To iLongResultsFileCount
            Call RecordSearchesTableFromLongResultsFile(sLongResultsFile(iFile), sURL, iURLLessPtr, iURLMorePtr, iURLMax, iURLCount, _
                sSearch, iSearchLessPtr, iSearchMorePtr, iSearchMax, iSearchCount, iSearchURLTable)
        Next iFile

    End Sub
    ''' <summary>
    ''' For each line with at least three tab fields, looks up the cleaned search in field 2 and the
    ''' URL in field 0, then adds 1 to the table cell at that URL slot and search slot. A URL
    ''' returned twice for one search within one file also adds 2.
    ''' </summary>
    Public Sub RecordSearchesTableFromLongResultsFile(ByRef sLongResultsFile As String, ByRef sURL() As String, _
           ByRef iURLLessPtr() As Integer, ByRef iURLMorePtr() As Integer, ByRef iURLMax As Integer, ByRef iURLCount As Integer, _
           ByRef sSearch() As String, ByRef iSearchLessPtr() As Integer, ByRef iSearchMorePtr() As Integer, ByRef iSearchMax As Integer, _
           ByRef iSearchCount As Integer, ByRef iSearchURLTable(,) As Integer)

        Dim sData As String
        Dim stsWebResults As StreamReader
        Dim sSplit() As String
        Dim iSearchPtr As Integer
        Dim iURLPtr As Integer

        'Read in results, entering
        stsWebResults = New StreamReader(sLongResultsFile)

        sData = stsWebResults.ReadLine
        Do While Not (sData Is Nothing)
            If sData <> "" Then
                sSplit = sData.Split(Chr(9))
                ' Lines with fewer than three fields are skipped here exactly as in both extract
                ' passes, which keeps the three passes in step.
                If UBound(sSplit) >= 2 Then
                    ' Field 2 is cleaned in place, the same way as in
                    ' ExtractSearchesFromLongResultsFile, so the lookup sees the same string that
                    ' was entered.
                    CleanSearchOfSiteCommandAndSquareBrackets(sSplit(2))
                    iSearchPtr = Trie.i_GetTriePositionForString(sSplit(2), sSearch, iSearchLessPtr, iSearchMorePtr, iSearchCount, False)
                    iURLPtr = Trie.i_GetTriePositionForString(sSplit(0), sURL, iURLLessPtr, iURLMorePtr, iURLCount, False)
                    iSearchURLTable(iURLPtr, iSearchPtr) += 1
                End If
            End If
            sData = stsWebResults.ReadLine
        Loop

        stsWebResults.Close()

    End Sub
    ''' <summary>
    ''' Gathers searches from files 1 to iLongResultsFileCount into one shared trie, so a search
    ''' that appears in several files keeps a single slot.
    ''' </summary>
    Public Sub ExtractSearchesFromLongAllResultsFiles(ByRef sLongResultsFile() As String, iLongResultsFileCount As Integer, ByRef sSearch() As String, _
        ByRef iSearchLessPtr() As Integer, ByRef iSearchMorePtr() As Integer, ByRef iSearchMax As Integer, ByRef iSearchCount As Integer)
        Dim iFile As Integer

        For iFile = 1 To iLongResultsFileCount
            Call ExtractSearchesFromLongResultsFile(sLongResultsFile(iFile), sSearch, iSearchLessPtr, iSearchMorePtr, iSearchMax, iSearchCount)
        Next iFile

    End Sub
    ''' <summary>
    ''' Enters field 2 of every results line with at least three fields into the search trie after
    ''' cleaning it. Passing iSearchMax as 0 makes the method allocate 10000 slots and reset the
    ''' count; a caller whose arrays are already sized passes their upper bound instead.
    ''' </summary>
    Public Sub ExtractSearchesFromLongResultsFile(ByRef sLongResultsFile As String, ByRef sSearch() As String, ByRef iSearchLessPtr() As Integer, _
           ByRef iSearchMorePtr() As Integer, ByRef iSearchMax As Integer, ByRef iSearchCount As Integer)
        Dim sData As String
        Dim stsWebResults As StreamReader
        Dim sSplit() As String
        Dim iIndex As Integer

        ' iSearchMax = 0 is the first-call signal. Repeated calls from
        ' ExtractSearchesFromLongAllResultsFiles keep the existing arrays, because iSearchMax is
        ' non-zero by then.
        If iSearchMax = 0 Then
            iSearchMax = 10000
            iSearchCount = 0
            ReDim sSearch(iSearchMax), iSearchLessPtr(iSearchMax), iSearchMorePtr(iSearchMax)
        End If

        'Read in results, entering
        stsWebResults = New StreamReader(sLongResultsFile)

        sData = stsWebResults.ReadLine
        Do While Not (sData Is Nothing)
            If sData <> "" Then
                sSplit = sData.Split(Chr(9))
                If UBound(sSplit) >= 2 Then
                    ' Capacity is checked before every lookup. When the count has reached the
                    ' upper bound, all three arrays double together (for example from 100 to 200),
                    ' so slot count + 1 always exists. The check runs even when the search turns
                    ' out to be present already.
                    If iSearchMax = iSearchCount Then
                        iSearchMax = iSearchMax * 2
                        ReDim Preserve sSearch(iSearchMax), iSearchLessPtr(iSearchMax), iSearchMorePtr(iSearchMax)
                    End If
                    CleanSearchOfSiteCommandAndSquareBrackets(sSplit(2))
                    ' iIndex is not read afterwards; only the call's effect on the trie arrays and
                    ' iSearchCount is used.
                    iIndex = Trie.i_GetTriePositionForString(sSplit(2), sSearch, iSearchLessPtr, iSearchMorePtr, iSearchCount, False)
                End If
            End If
            sData = stsWebResults.ReadLine
        Loop

        stsWebResults.Close()

    End Sub
    ''' <summary>
    ''' Removes a bracketed tail and the first site: term from a search string, changing the
    ''' caller's variable. A "[" at position p &gt; 0 cuts the string to its first p - 1 characters,
    ''' so the character before the bracket is dropped too: "cats [5]" becomes "cats". A "[" at
    ''' position 0 leaves the string unchanged.
    ''' </summary>
    Public Sub CleanSearchOfSiteCommandAndSquareBrackets(ByRef sSearch As String)
        Dim iPos As Integer
        Dim iNextSpace As Integer

        iPos = sSearch.IndexOf("[")
        If iPos > 0 Then sSearch = sSearch.Substring(0, iPos - 1)

        iPos = sSearch.IndexOf("site:")
        If iPos >= 0 Then
            ' The space search starts at iPos + 4, which is the colon, so any space found lies
            ' after the start of "site:". A result of -1 means the site term runs to the end of
            ' the string.
            iNextSpace = sSearch.IndexOf(" ", iPos + 4)
            ' Term at the start: "site:bbc.co.uk news" becomes "news", and "site:bbc.co.uk" on its
            ' own becomes "".
            If iPos = 0 Then
                If iNextSpace < 0 Then
                    sSearch = ""
                Else
                    sSearch = sSearch.Substring(iNextSpace + 1)
                End If
            Else
                ' Term at the end: in "news site:x.org", iPos is 5, so the first 4 characters are
                ' kept, giving "news" and dropping the space before the term.
                If iNextSpace < iPos Then
                    sSearch = sSearch.Substring(0, iPos - 1)
                Else
                    ' Term in the middle: "news site:x.org today" keeps "news " up to iPos and
                    ' appends the text after the space at index 15, giving "news today". Only the
                    ' first site: occurrence is removed.
                    sSearch = sSearch.Substring(0, iPos) & sSearch.Substring(iNextSpace + 1)
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Gathers URLs from files 1 to iLongResultsFileCount into one shared trie, with parallel title
    ''' and snippet arrays.
    ''' </summary>
    Public Sub ExtractURLsFromLongAllResultsFiles(ByRef sLongResultsFile() As String, iLongResultsFileCount As Integer, ByRef sURL() As String, _
        ByRef sTitle() As String, ByRef sSnippet() As String, ByRef iURLLessPtr() As Integer, ByRef iURLMorePtr() As Integer, _
        ByRef iURLMax As Integer, ByRef iURLCount As Integer)
        Dim iFile As Integer

        For iFile = 1 To iLongResultsFileCount
            Call ExtractURLsFromLongResultsFile(sLongResultsFile(iFile), sURL, sTitle, sSnippet, iURLLessPtr, iURLMorePtr, iURLMax, iURLCount)
        Next iFile

    End Sub
    ''' <summary>
    ''' Enters field 0 of every results line with at least three tab fields into the URL trie, and
    ''' stores field 1 as the title and field 3, if present, as the snippet. When iURLMax is 0, the
    ''' method sets it to 10000, reallocates sURL and the pointer arrays, and resets the count to 0.
    ''' Growth doubles all five arrays together, so slot numbers stay aligned across them.
    ''' </summary>
    Public Sub ExtractURLsFromLongResultsFile(ByRef sLongResultsFile As String, ByRef sURL() As String, ByRef sTitle() As String, ByRef sSnippet() As String, _
                                              ByRef iURLLessPtr() As Integer, ByRef iURLMorePtr() As Integer, ByRef iURLMax As Integer, ByRef iURLCount As Integer)
        Dim sData As String
        Dim stsWebResults As StreamReader
        Dim sSplit() As String
        Dim iIndex As Integer

        If iURLMax = 0 Then
            iURLMax = 10000
            iURLCount = 0
            ReDim sURL(iURLMax), iURLLessPtr(iURLMax), iURLMorePtr(iURLMax)
        End If

        'Read in results, entering
        stsWebResults = New StreamReader(sLongResultsFile)

        sData = stsWebResults.ReadLine
        Do While Not (sData Is Nothing)
            If sData <> "" Then
                sSplit = sData.Split(Chr(9))
                If UBound(sSplit) >= 2 Then
                    If iURLMax = iURLCount Then
                        iURLMax = iURLMax * 2
                        ReDim Preserve sURL(iURLMax), sTitle(iURLMax), sSnippet(iURLMax), iURLLessPtr(iURLMax), iURLMorePtr(iURLMax)
                    End If

                    iIndex = Trie.i_GetTriePositionForString(sSplit(0), sURL, iURLLessPtr, iURLMorePtr, iURLCount, False)
                    ' A returned position equal to iURLCount marks the newest entry, so the title
                    ' and snippet are stored when a URL is first added. A repeat of the most
                    ' recently added URL also passes this test and overwrites them.
                    If iIndex = iURLCount Then
                        sTitle(iURLCount) = sSplit(1)
                        ' Field 3 is optional. Without it, the snippet slot keeps its previous
                        ' value, which is Nothing for a new slot.
                        If UBound(sSplit) >= 3 Then
                            sSnippet(iURLCount) = sSplit(3)
                        End If
                    End If
                End If
            End If
            sData = stsWebResults.ReadLine
        Loop

        stsWebResults.Close()
    End Sub
    ''' <summary>
    ''' Reads an HTML overview page and writes two tab-separated grids, with sites as rows and
    ''' search heads as columns. Only table rows containing
    ''' "&lt;tr&gt;&lt;td&gt;-&lt;/td&gt;&lt;td&gt;" are used, and their second cell must read "head
    ''' site:domain", which is split into a head and a site. The number in the third cell fills the
    ''' first grid, and the number in the fourth cell fills the second. Sites and heads are kept in
    ''' lists searched linearly, with slot 0 unused.
    ''' </summary>
    Public Sub SummariseOverviewTableBySite(ByRef sOverviewPage As String, ByRef sOutputFileName As String)
        Dim stsOverview As StreamReader
        Dim stwOutput As StreamWriter
        ' Sites use slots 1 to 100 and heads use slots 1 to 1000. The two count grids share these
        ' bounds.
        Dim sSiteComScPaIpFullHPCount(100) As String
        Dim sSiteMinSCHead(1000) As String
        Dim sData As String
        Dim sSite As String
        Dim sHead As String
        Dim sSplit() As String
        Dim iSiteMinSC As Integer
        Dim iHeadMGTP As Integer
        Dim iHeadMinSC As Integer
        Dim iPos As Integer
        Dim iPtr As Integer
        Dim iSiteMinSCPtr As Integer
        Dim iHeadMinSCPtr As Integer
        Dim iHeadMGTPPtr As Integer
        Dim iSiteMinSCHeadMGTP(100, 1000) As Integer
        Dim iSiteMinSCHeadMinSC(100, 1000) As Integer

        stsOverview = New StreamReader(sOverviewPage)
        sData = stsOverview.ReadLine
        Do While Not (sData Is Nothing)
            ' Example: "<tr><td>-</td><td>a site:x.org</td><td>5</td><td>7</td><td>9</td></tr>"
            ' becomes a leading tab followed by "a site:x.org", 5, 7 and 9. Field 0 is therefore
            ' empty, and field 1 holds the head and the site.
            If sData.IndexOf("<tr><td>-</td><td>") >= 0 Then
                sData = sData.Replace("</td><td>", Chr(9))
                sData = sData.Replace("</strong>", "")
                sData = sData.Replace("<strong>", "")
                sData = sData.Replace("<tr><td>-", "")
                sData = sData.Replace("</td></tr>", "")
                sSplit = sData.Split(Chr(9))
                ' Five fields are required (UBound 4), even though field 4 is never read.
                If UBound(sSplit) >= 4 Then
                    sHead = sSplit(1)
                    ' Only the first " site:" is used, and at least one character must come before
                    ' it. The site is everything after those six characters, including any later
                    ' text.
                    iPos = sHead.IndexOf(" site:")
                    If iPos > 0 Then
                        sSite = sHead.Substring(iPos + 6)
                        sHead = sHead.Substring(0, iPos)

                        ' Linear search of the existing sites. A result of 0 after the loop means
                        ' the site was not found, so it is appended at the next slot; with an
                        ' empty list, the loop does not run.
                        iSiteMinSCPtr = 0
                        For iPtr = 1 To iSiteMinSC
                            If sSiteComScPaIpFullHPCount(iPtr) = sSite Then
                                iSiteMinSCPtr = iPtr
                                Exit For
                            End If
                        Next iPtr
                        If iSiteMinSCPtr = 0 Then
                            iSiteMinSC = iSiteMinSC + 1
                            iSiteMinSCPtr = iSiteMinSC
                            sSiteComScPaIpFullHPCount(iSiteMinSCPtr) = sSite
                        End If


                        ' The same find-or-append step for heads, independent of the sites, so
                        ' each head gets one column shared by all sites.
                        iHeadMinSCPtr = 0
                        For iPtr = 1 To iHeadMinSC
                            If sSiteMinSCHead(iPtr) = sHead Then
                                iHeadMinSCPtr = iPtr
                                Exit For
                            End If
                        Next iPtr
                        If iHeadMinSCPtr = 0 Then
                            iHeadMinSC = iHeadMinSC + 1
                            iHeadMinSCPtr = iHeadMinSC
                            sSiteMinSCHead(iHeadMinSCPtr) = sHead
                        End If

                        ' A repeated site and head pair overwrites the earlier values. The cells'
                        ' links are stripped before Val reads the numbers.
                        iSiteMinSCHeadMGTP(iSiteMinSCPtr, iHeadMinSCPtr) = Val(s_StripTagsFromHTML(sSplit(2)))
                        iSiteMinSCHeadMinSC(iSiteMinSCPtr, iHeadMinSCPtr) = Val(s_StripTagsFromHTML(sSplit(3)))
                    End If
                End If
            End If
            sData = stsOverview.ReadLine
        Loop
        stsOverview.Close()

        ' Both grids print every site against every head; a pair never seen in the page prints 0.
        stwOutput = New StreamWriter(sOutputFileName)

        stwOutput.Write("Site")
        For iHeadMinSCPtr = 1 To iHeadMinSC
            stwOutput.Write(Chr(9) & sSiteMinSCHead(iHeadMinSCPtr))
        Next iHeadMinSCPtr
        stwOutput.WriteLine()

        For iSiteMinSCPtr = 1 To iSiteMinSC
            stwOutput.Write(sSiteComScPaIpFullHPCount(iSiteMinSCPtr))
            For iHeadMinSCPtr = 1 To iHeadMinSC
                stwOutput.Write(Chr(9) & iSiteMinSCHeadMGTP(iSiteMinSCPtr, iHeadMinSCPtr))
            Next iHeadMinSCPtr
            stwOutput.WriteLine()
        Next iSiteMinSCPtr

        ' A blank line separates the two grids, and the header row is repeated for the second
        ' grid.
        stwOutput.WriteLine()
        stwOutput.Write("Site")
        For iHeadMinSCPtr = 1 To iHeadMinSC
            stwOutput.Write(Chr(9) & sSiteMinSCHead(iHeadMinSCPtr))
        Next iHeadMinSCPtr
        stwOutput.WriteLine()

        For iSiteMinSCPtr = 1 To iSiteMinSC
            stwOutput.Write(sSiteComScPaIpFullHPCount(iSiteMinSCPtr))
            For iHeadMinSCPtr = 1 To iHeadMinSC
                stwOutput.Write(Chr(9) & iSiteMinSCHeadMinSC(iSiteMinSCPtr, iHeadMinSCPtr))
            Next iHeadMinSCPtr
            stwOutput.WriteLine()
        Next iSiteMinSCPtr

        stwOutput.Close()

    End Sub
    ''' <summary>
    ''' Merges runs of consecutive lines that share the domain in field 1, summing fields 0 and 2
    ''' with Val. Only adjacent lines merge, so the input must already be grouped by domain. For
    ''' example, "3 a.com 10", "2 a.com 5" and "1 b.org 0" give "5 a.com 15" and "1 b.org 0". Every
    ''' non-empty line needs at least three tab fields.
    ''' </summary>
    Public Sub ConsolidateShortResultsWithMultipleSearches(ByVal sInputWebSiteFile As String, ByVal sOutputFileName As String)

        Dim stsWebSiteFile As StreamReader
        Dim stwWebSiteFile As StreamWriter
        Dim sData As String
        Dim sSplit() As String
        Dim sSaveSplit As String
        Dim sLastDomain As String
        Dim iCount As Integer
        Dim iALTAVCOUNT As Integer

        stsWebSiteFile = New StreamReader(sInputWebSiteFile)
        stwWebSiteFile = New StreamWriter(sOutputFileName)

        sData = stsWebSiteFile.ReadLine
        Do While Not (sData Is Nothing)
            If sData <> "" Then
                sSplit = sData.Split(Chr(9))
                ' sLastDomain holds the domain of the group currently being summed.
                If sSplit(1) = sLastDomain Then
                    iCount = iCount + Val(sSplit(0))
                    iALTAVCOUNT = iALTAVCOUNT + Val(sSplit(2))
                Else
                    ' sSaveSplit is empty only before the first non-empty line, so the first line
                    ' starts a group without writing an empty one.
                    If sSaveSplit <> "" Then
                        stwWebSiteFile.WriteLine(iCount & Chr(9) & sLastDomain & Chr(9) & iALTAVCOUNT)
                    End If
                    iCount = Val(sSplit(0))
                    iALTAVCOUNT = Val(sSplit(2))
                    sLastDomain = sSplit(1)
                End If
                ' Any non-empty line makes sSaveSplit non-empty, which lets each later domain
                ' change write the group before it.
                sSaveSplit = sData
            End If
            sData = stsWebSiteFile.ReadLine
        Loop

        ' Writes the last group, which the loop never writes. An input with no non-empty lines
        ' still produces one line: two zeros around an empty domain.
        stwWebSiteFile.WriteLine(iCount & Chr(9) & sLastDomain & Chr(9) & iALTAVCOUNT)

        stsWebSiteFile.Close()
        stwWebSiteFile.Close()
    End Sub
    ''' <summary>
    ''' Target lines start with a tab, and every other line is a page line. At each page line, the
    ''' method writes the page URL and the counts gathered from the target lines read since the
    ''' previous page line, then resets the counts. A page line whose last character is "2" discards
    ''' the gathered counts and writes no row. There is one column per query, counting matching
    ''' targets, and one column per extension, counting targets whose extension equals it exactly.
    ''' </summary>
    Public Sub CountLinkTargetsMatchingStrings(ByRef sInputFile As String, ByRef sQuery() As String, ByRef sExtension() As String, ByRef sOutputFile As String)
        ' Counts number of targets in a linktargets file matching supplied strings

        Dim iQueryCount As Integer = UBound(sQuery)
        Dim iExtensionCount As Integer = UBound(sExtension)
        Dim iFile As Integer
        Dim sData As String
        Dim sTargetFileName As String
        ' Counters are indexed like sQuery and sExtension, from 0 to UBound.
        Dim iCount(iQueryCount) As Integer
        Dim iExtCount(iExtensionCount) As Integer
        Dim bRootDirectoryStart(iQueryCount) As Boolean 'Flag indicating search must match from start of root directory (after "/") in URL
        Dim bFileNameEnd(iQueryCount) As Boolean        'Flag indicating search must match to end of domain name, root directory or filename in URL
        Dim bMatchAnywhere(iQueryCount) As Boolean      'Flag indicating anywhere in URL
        Dim iPos As Integer
        Dim stsLinkTargets As StreamReader
        Dim stwSummary As StreamWriter

        stsLinkTargets = New StreamReader(sInputFile)
        stwSummary = New StreamWriter(sOutputFile, False)
        stwSummary.Write("Page URL")
        For iFile = 0 To iQueryCount
            ' The header shows each query as supplied, before its stars are stripped. The
            ' stripping below also changes the caller's array elements.
            stwSummary.Write(Chr(9) & sQuery(iFile))
            bRootDirectoryStart(iFile) = False
            bFileNameEnd(iFile) = False
            bMatchAnywhere(iFile) = False
            ' A leading star sets bRootDirectoryStart and a trailing star sets bFileNameEnd. In
            ' the matching below, a leading star means "ends with", a trailing star "starts with",
            ' both together "contains", and neither "equals".
            If sQuery(iFile).IndexOf("*") = 0 Then
                sQuery(iFile) = sQuery(iFile).Substring(1)
                bRootDirectoryStart(iFile) = True
            End If
            If sQuery(iFile).IndexOf("*") = sQuery(iFile).Length - 1 Then
                sQuery(iFile) = sQuery(iFile).Substring(0, sQuery(iFile).Length - 1)
                bFileNameEnd(iFile) = True
            End If
            ' This test runs after the stars are stripped. A "/" after the first character makes
            ' the query compare with the whole target string; otherwise the query compares only
            ' with the part before the first "/".
            If sQuery(iFile).IndexOf("/") > 0 Then
                bMatchAnywhere(iFile) = True
            End If
        Next iFile

        For iFile = 0 To iExtensionCount
            stwSummary.Write(Chr(9) & sExtension(iFile))
        Next iFile
        stwSummary.WriteLine()

        sData = stsLinkTargets.ReadLine

        Do While Not (sData Is Nothing)
            ' The input is lowercased but the queries and extensions are not, so a query or
            ' extension containing a capital letter never matches.
            sData = sData.ToLower
            If sData.IndexOf(vbTab) = 0 Then
                'Target file name
                sTargetFileName = s_URLFileNameExtension(sData)
                For iFile = 0 To iExtensionCount
                    If sTargetFileName = sExtension(iFile) Then iExtCount(iFile) += 1
                Next iFile

                If sData.Length > 1 Then sData = sData.Substring(1)
                If sData.IndexOf("/") > 0 Then
                    sTargetFileName = sData.Substring(0, sData.IndexOf("/"))
                Else
                    sTargetFileName = sData
                End If
                For iFile = 0 To iQueryCount
                    If bMatchAnywhere(iFile) Then
                        If bRootDirectoryStart(iFile) And bFileNameEnd(iFile) Then
                            If sData.IndexOf(sQuery(iFile)) >= 0 Then iCount(iFile) += 1
                        ElseIf bFileNameEnd(iFile) Then
                            If sData.IndexOf(sQuery(iFile)) = 0 Then iCount(iFile) += 1
                        ElseIf bRootDirectoryStart(iFile) Then
                            ' The same end test as in the host-part branch below, applied to the
                            ' whole target string.
                            iPos = sData.IndexOf(sQuery(iFile))
                            If iPos >= 0 Then
                                If iPos + sQuery(iFile).Length = sData.Length Then iCount(iFile) += 1
                            End If
                        ElseIf sData = sQuery(iFile) Then
                            iCount(iFile) += 1
                        End If
                    Else
                        If bRootDirectoryStart(iFile) And bFileNameEnd(iFile) Then
                            If sTargetFileName.IndexOf(sQuery(iFile)) >= 0 Then iCount(iFile) += 1
                        ElseIf bFileNameEnd(iFile) Then
                            If sTargetFileName.IndexOf(sQuery(iFile)) = 0 Then iCount(iFile) += 1
                        ElseIf bRootDirectoryStart(iFile) Then
                            iPos = sTargetFileName.IndexOf(sQuery(iFile))
                            If iPos >= 0 Then
                                If iPos + sQuery(iFile).Length = sTargetFileName.Length Then iCount(iFile) += 1
                            End If
                        ElseIf sTargetFileName = sQuery(iFile) Then
                            iCount(iFile) += 1
                        End If
                    End If
                Next iFile
            Else
                'Page URL
                If sData.Length > 1 AndAlso sData.Substring(sData.Length - 1, 1) = "2" Then
                    'Prevent error if there is duplicate URL
                    For iFile = 0 To iQueryCount
                        iCount(iFile) = 0
                    Next iFile
                    For iFile = 0 To iExtensionCount
                        iExtCount(iFile) = 0
                    Next iFile
                Else
                    ' These page lines must contain a tab, because the URL written is the text
                    ' before the first tab. The counts are written and then cleared for the next
                    ' page.
                    stwSummary.Write(sData.Substring(0, sData.IndexOf(vbTab)))
                    For iFile = 0 To iQueryCount
                        stwSummary.Write(Chr(9) & iCount(iFile))
                        iCount(iFile) = 0
                    Next iFile
                    For iFile = 0 To iExtensionCount
                        stwSummary.Write(Chr(9) & iExtCount(iFile))
                        iExtCount(iFile) = 0
                    Next iFile
                    stwSummary.WriteLine()
                End If
            End If
            sData = stsLinkTargets.ReadLine
        Loop

        stsLinkTargets.Close()
        stwSummary.Close()
    End Sub

    ''' <summary>
    ''' Counts the extension that s_URLFileNameExtension gives for each target line (lines starting
    ''' with a tab) of a lowercased link-target file, using a trie with a parallel count array. It
    ''' writes one extension and count row per distinct extension, in slot order 1 to iExtCounter.
    ''' Page lines are ignored.
    ''' </summary>
    Public Sub SummariseLSFTargetFileExtensions(ByRef sInputFile As String, ByRef sOutputFile As String)
        ' Fixed room for 100000 slots; this method has no growth step.
        Dim sExtensions(100000) As String
        Dim iExtCount(100000) As Integer
        Dim iExtLesserPtr(100000) As Integer
        Dim iExtGreaterPtr(100000) As Integer
        Dim iExtCounter As Integer
        Dim iPtr As Integer
        Dim sTargetFileName As String
        Dim sDataLine As String
        Dim stsLinkTargets As StreamReader
        Dim stwSummary As StreamWriter

        stsLinkTargets = New StreamReader(sInputFile)

        sDataLine = stsLinkTargets.ReadLine
        Do While Not (sDataLine Is Nothing)
            sDataLine = sDataLine.ToLower
            If sDataLine.IndexOf(vbTab) = 0 Then
                'Target file name
                sTargetFileName = s_URLFileNameExtension(sDataLine)
                ' Passes 1 as the amount to record for each target line.
                Call Trie.i_GetTriePositionForStringAndRecordCount(sTargetFileName, 1, sExtensions, iExtCount, iExtLesserPtr, iExtGreaterPtr, iExtCounter)
            End If
            sDataLine = stsLinkTargets.ReadLine
        Loop
        stsLinkTargets.Close()
        stwSummary = New StreamWriter(sOutputFile)
        stwSummary.WriteLine("Extension" & Chr(9) & "Links")
        For iPtr = 1 To iExtCounter
            stwSummary.WriteLine(sExtensions(iPtr) & Chr(9) & iExtCount(iPtr))
        Next iPtr
        stwSummary.Close()
    End Sub
End Module
