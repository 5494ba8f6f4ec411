''' <summary>
''' Handlers of the "Search results files" menu: each asks for what its ResultsFilesProcessing job
''' needs (long results files: URL, title, query[, snippet] lines; short results files: query and
''' count; link structure files), runs it with this form as frmSearch and says when it has finished.
''' </summary>
Partial Public Class Search

    ''' <summary>How the queries of a long results file are read (s_ExtractCoreQueryFromString).</summary>
    Private Function i_FrSearchType() As Integer
        ' Val reads the leading number of the answer and gives 0 when there is none, so a blank or
        ' cancelled box returns 0. CInt then rounds, so "2.6" becomes 3. The number reaches each
        ' job that takes a query type without any range check here.
        Return CInt(Val(InputBox("Queries of the file: 1 = as they are, 2 = the whole file as one search, 3 = up to the end of the last restriction (site: etc.), 4 = first term only, 5 = without the [date] part", , "1")))
    End Function

    ''' <summary>
    ''' Each dialog that returns "" (cancelled) ends the handler before the job runs, so nothing is
    ''' processed until every path has been chosen. Every handler below follows this pattern for its
    ''' file and folder dialogs.
    ''' </summary>
    Private Sub mnuFrSummarise_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrSummarise.Click
        Dim sIn As String = s_FrOpen("Long results file") : If sIn = "" Then Exit Sub
        Dim iType As Integer = i_FrSearchType()
        ' Default output names are appended to the full input path, so C:\r\a.txt is offered
        ' C:\r\a.txt.counts.txt and C:\r\a.txt.urls.txt.
        Dim sCounts As String = s_FrSave("Save the counts of each search as", sIn & ".counts.txt") : If sCounts = "" Then Exit Sub
        Dim sURLs As String = s_FrSave("Save the list of URLs as", sIn & ".urls.txt") : If sURLs = "" Then Exit Sub
        ' The two Yes/No questions are asked while the arguments are evaluated, left to right.
        ' Titles are therefore asked before snippets, and both come after the save paths have been
        ' chosen.
        ResultsFilesProcessing.SummariseLongResultsSearches(sIn, iType, sCounts, sURLs, b_FrYes("Include titles?"), b_FrYes("Include snippets?"))
        ' FrFinished shows the message in the status bar and in a message box once the job has
        ' returned.
        FrFinished("Summary saved in " & sCounts & " and " & sURLs)
    End Sub

    Private Sub mnuFrMergeTwo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrMergeTwo.Click
        Dim sIn1 As String = s_FrOpen("First long results file") : If sIn1 = "" Then Exit Sub
        Dim sIn2 As String = s_FrOpen("Second long results file") : If sIn2 = "" Then Exit Sub
        ' The query type is asked once and is used for both input files.
        Dim iType As Integer = i_FrSearchType()
        ' The default name sits beside the first file.
        Dim sOut As String = s_FrSave("Save the merged file as", sIn1 & ".merged long results.txt") : If sOut = "" Then Exit Sub
        ResultsFilesProcessing.MergeTwoLongResultsFiles(sIn1, sIn2, iType, sOut)
        FrFinished("Merged file saved in " & sOut)
    End Sub

    Private Sub mnuFrMergeQueries_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrMergeQueries.Click
        Dim sIn As String = s_FrOpen("Long results file") : If sIn = "" Then Exit Sub
        ' The leading | puts an empty string at index 0, so the queries sit at indexes 1 to
        ' UBound. For example, a|b|c becomes {"", "a", "b", "c"} with UBound 3.
        Dim sQueries() As String = ("|" & InputBox("Queries to merge, separated by |")).Split("|"c)
        If UBound(sQueries) < 1 Then Exit Sub
        Dim sOut As String = s_FrSave("Save as", sIn & ".merged.txt") : If sOut = "" Then Exit Sub
        ' The array keeps its empty index 0, and the job is given UBound, not Length, as the
        ' number of queries.
        ResultsFilesProcessing.MergeMultipleQueriesInLongFile(sIn, sQueries, UBound(sQueries), sOut)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuFrHtmlReport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrHtmlReport.Click
        ' No output path is asked here: the report goes in the folder of the chosen file, as the
        ' closing message says.
        Dim sIn As String = s_FrOpen("Long results file or URL list (the report goes in its folder)") : If sIn = "" Then Exit Sub
        Dim iType As Integer = i_FrSearchType()
        ' The engine argument is BingV5_SEARCH when the form's Bing menu item is checked and 0
        ' otherwise, so the engine choice currently set on the form applies. The form itself is
        ' passed as the last argument.
        ResultsFilesProcessing.PrintADMSummaryOfURLList(sIn, iType, True, b_FrYes("Include page titles?"), b_FrYes("Include snippets?"), False, If(mnuBing.Checked, BingV5_SEARCH, 0), Me)
        FrFinished("Report made: index.html in the folder of " & sIn)
    End Sub

    Private Sub mnuFrRandomPerDomain_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrRandomPerDomain.Click
        Dim sIn As String = s_FrOpen("Long results file") : If sIn = "" Then Exit Sub
        ' This is asked before the query type. A blank or cancelled answer becomes 0 through Val.
        Dim iCount As Integer = CInt(Val(InputBox("Number of URLs to pick", , "10")))
        Dim iType As Integer = i_FrSearchType()
        Dim sOut As String = s_FrSave("Save the web page as", sIn & ".random.htm") : If sOut = "" Then Exit Sub
        ResultsFilesProcessing.SelectRandomURLsFromFileByDomain(sIn, iCount, iType, sOut, b_FrYes("Include page titles?"), b_FrYes("Include snippets?"))
        FrFinished("Web page saved in " & sOut)
    End Sub

    Private Sub mnuFrDomainQueries_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrDomainQueries.Click
        Dim sIn As String = s_FrOpen("List of domains (one a line)") : If sIn = "" Then Exit Sub
        ' Yes chooses site searches, which is the only branch that needs a search text. No chooses
        ' outlink searches, whose extra question comes after the save path.
        Dim bSite As Boolean = b_FrYes("Make a site search of a text for each domain (Yes) or outlink searches (No)?")
        ' If evaluates only the chosen side, so the text box appears only for site searches. A
        ' blank text is passed on as it is.
        Dim sText As String = If(bSite, InputBox("Text to search for in each domain"), "")
        Dim sOut As String = s_FrSave("Save the queries as", sIn & ".queries.txt") : If sOut = "" Then Exit Sub
        If bSite Then
            ResultsFilesProcessing.MakeSearchesForEachDomainName(sIn, sText, sOut)
        Else
            ResultsFilesProcessing.MakeDomainOutlinkSearches(sIn, sOut, b_FrYes("Use the site instead of the domain?"))
        End If
        FrFinished("Queries saved in " & sOut)
    End Sub

    Private Sub mnuFrCompareTwoLists_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrCompareTwoLists.Click
        ' The handler does not sort either list; it relies on the prompts asking for sorted files.
        Dim sIn1 As String = s_FrOpen("First sorted URL list") : If sIn1 = "" Then Exit Sub
        Dim sIn2 As String = s_FrOpen("Second sorted URL list") : If sIn2 = "" Then Exit Sub
        Dim iUnique1, iUnique2, iOverlap As Integer
        ' No save dialogs are shown; the output names are fixed. Each input gets its unique list
        ' beside it, and the overlap and combined lists go beside the first. For example, a.txt
        ' and b.txt give a.txt.unique.txt, b.txt.unique.txt, a.txt.overlap.txt and a.txt.all.txt.
        ResultsFilesProcessing.CompareOverlapsInTwoFiles(sIn1, sIn2, sIn1 & ".unique.txt", sIn2 & ".unique.txt", sIn1 & ".overlap.txt", sIn1 & ".all.txt", iUnique1, iUnique2, iOverlap)
        ' The three counts declared above are read back after the call to build this message.
        FrFinished(iUnique1 & " URLs only in the first list, " & iUnique2 & " only in the second, " & iOverlap & " in both (files <list>.unique.txt, .overlap.txt, .all.txt)")
    End Sub

    Private Sub mnuFrPajekFromLinks_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrPajekFromLinks.Click
        Dim sIn As String = s_FrOpen("Long results file of inlink or interlink searches") : If sIn = "" Then Exit Sub
        Dim sInitial As String = s_FrOpen("File of the initial searches") : If sInitial = "" Then Exit Sub
        ' .net is appended to the long results path as the default name.
        Dim sOut As String = s_FrSave("Save the Pajek matrix as", sIn & ".net") : If sOut = "" Then Exit Sub
        ResultsFilesProcessing.MakePajekMatrixFromLongResultsFile(sIn, sInitial, sOut)
        FrFinished("Pajek matrix saved in " & sOut)
    End Sub

    Private Sub mnuFrSplitLongResults_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrSplitLongResults.Click
        Dim sIn As String = s_FrOpen("Long results file to split") : If sIn = "" Then Exit Sub
        ' The answer is kept as a string and matched exactly. The Case Else below sends 1, a blank
        ' box and any other answer to the UN split.
        Dim sWay As String = InputBox("Split off: 1 = UN URLs, 2 = academic URLs, 3 = URLs containing given texts", , "1")
        ' Both output paths are asked before the choice is acted on, so option 3 asks for its
        ' texts last.
        Dim sMatch As String = s_FrSave("Save the matching results as", sIn & ".match.txt") : If sMatch = "" Then Exit Sub
        Dim sOther As String = s_FrSave("Save the other results as", sIn & ".other.txt") : If sOther = "" Then Exit Sub
        Select Case sWay
            Case "2" : ResultsFilesProcessing.SplitLongResultsFileIntoAcademicAndOtherURLs(sIn, sMatch, sOther)
            ' Split gives one element per text. A blank answer gives a one-element array holding
            ' an empty string.
            Case "3" : ResultsFilesProcessing.FilterLongResultsFileByStringMatchOfURLs(sIn, sMatch, sOther, InputBox("Texts that the URLs contain, separated by |").Split("|"c))
            Case Else : ResultsFilesProcessing.SplitLongResultsFileIntoUNAndOtherURLs(sIn, sMatch, sOther)
        End Select
        FrFinished("Split into " & sMatch & " and " & sOther)
    End Sub

    Private Sub mnuFrSplitLinkStructure_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrSplitLinkStructure.Click
        Dim sIn As String = s_FrOpen("Link structure file") : If sIn = "" Then Exit Sub
        ' A blank or cancelled pattern ends the handler before any output path is asked.
        Dim sPattern As String = InputBox("Text that the target URLs contain") : If sPattern = "" Then Exit Sub
        Dim sMatch As String = s_FrSave("Save the links matching as", sIn & ".match.txt") : If sMatch = "" Then Exit Sub
        Dim sOther As String = s_FrSave("Save the other links as", sIn & ".other.txt") : If sOther = "" Then Exit Sub
        ResultsFilesProcessing.SplitLinkStructureFileByURLTargetPattern(sIn, sPattern, sMatch, sOther)
        FrFinished("Split into " & sMatch & " and " & sOther)
    End Sub

    Private Sub mnuFrWebList_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrWebList.Click
        Dim sIn As String = s_FrOpen("Tab-separated file (URL first)") : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the web page as", sIn & ".htm") : If sOut = "" Then Exit Sub
        ResultsFilesProcessing.CreateWebListFromCSV(sIn, sOut)
        FrFinished("Web page saved in " & sOut)
    End Sub

    Private Sub mnuFrUniqueUrls_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrUniqueUrls.Click
        Dim sIn As String = s_FrOpen("Long results file") : If sIn = "" Then Exit Sub
        ' As in the split menu, any answer other than 2 or 3, blank included, falls to Case Else
        ' and lists unique URLs.
        Dim sWay As String = InputBox("List: 1 = unique URLs, 2 = unique URLs, one a line with the searches merged, 3 = domains with their frequencies", , "1")
        Dim sOut As String = s_FrSave("Save the list as", sIn & ".list.txt") : If sOut = "" Then Exit Sub
        ' Each branch's job returns the number of items it listed, which is reported in the
        ' closing message.
        Dim iCount As Integer
        Select Case sWay
            Case "2" : iCount = ResultsFilesProcessing.i_ConsolidateURLsInLongResultsFile(sIn, sOut)
            ' Only this option asks a further question, and it comes after the save path.
            Case "3" : iCount = ResultsFilesProcessing.i_ExtractUniqueDomainNamesFromLongResultsFile(sIn, sOut, b_FrYes("Top level domains instead of domains?"), True)
            ' Of the three jobs, only this one receives the form.
            Case Else : iCount = ResultsFilesProcessing.i_ListUniqueURLsinLongResultsFile(sIn, sOut, Me)
        End Select
        FrFinished(iCount & " listed in " & sOut)
    End Sub

    Private Sub mnuFrDeduplicate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrDeduplicate.Click
        Dim sIn As String = s_FrOpen("Long results file") : If sIn = "" Then Exit Sub
        Dim sWay As String = InputBox("Remove: 1 = repeated URLs, 2 = repeated titles and descriptions, 3 = repeated URLs, kept with the longest matching query", , "1")
        Dim sOut As String = s_FrSave("Save the results kept as", sIn & ".dedup.txt") : If sOut = "" Then Exit Sub
        ' Only an exact 1 takes the single-output branch. 2, 3, blank and any other answer need a
        ' second path for the removed results, which is asked only in that branch.
        If sWay = "1" Then
            ResultsFilesProcessing.FilterOutDuplicateURLsInLongResults(sIn, sOut)
        Else
            Dim sRemoved As String = s_FrSave("Save the results removed as", sIn & ".removed.txt") : If sRemoved = "" Then Exit Sub
            ' Within that branch, 3 assigns duplicates to the longest matching query, and every
            ' other answer removes repeated titles and descriptions.
            If sWay = "3" Then
                ResultsFilesProcessing.AssignDuplicateLongResultsToLongestMatchingQuery(sIn, sOut, sRemoved)
            Else
                ResultsFilesProcessing.FilterOutDuplicateTitlesAndDescriptionsInLongResults(sIn, sOut, sRemoved)
            End If
        End If
        FrFinished("Results kept saved in " & sOut)
    End Sub

    Private Sub mnuFrFile2NotInFile1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrFile2NotInFile1.Click
        Dim sIn1 As String = s_FrOpen("File 1 (lines to leave out)") : If sIn1 = "" Then Exit Sub
        Dim sIn2 As String = s_FrOpen("File 2 (lines to copy)") : If sIn2 = "" Then Exit Sub
        ' The default copy is placed beside file 2, the file whose lines are copied.
        Dim sOut As String = s_FrSave("Save the copy as", sIn2 & ".new.txt") : If sOut = "" Then Exit Sub
        ResultsFilesProcessing.MakeCopyOfFile2IgnoringFile1(sIn1, sIn2, sOut)
        FrFinished("Copy saved in " & sOut)
    End Sub

    Private Sub mnuFrBatchFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrBatchFile.Click
        Dim sFolder As String = s_FrFolder("Folder of the files") : If sFolder = "" Then Exit Sub
        ' A cancelled box passes "" as the pattern. Only a blank command ends the handler.
        Dim sPattern As String = InputBox("File name pattern", , "*.txt")
        Dim sCommand As String = InputBox("Command to run on each file") : If sCommand = "" Then Exit Sub
        ' The defaults for the target folder and the batch file are built by appending to the
        ' chosen folder path.
        Dim sTarget As String = InputBox("Folder for the command's output", , sFolder & "\out")
        Dim sEnding As String = InputBox("Ending of the output files", , ".out.txt")
        Dim sOut As String = s_FrSave("Save the batch file as", sFolder & "\process.bat") : If sOut = "" Then Exit Sub
        ' TrimEnd followed by one added space leaves exactly one trailing space, so "sort   " and
        ' "sort" both become "sort ".
        ResultsFilesProcessing.MakeBatchFileToProcessAllFilesInFolder(sFolder, sPattern, sCommand.TrimEnd() & " ", sTarget, sEnding, sOut)
        FrFinished("Batch file saved in " & sOut)
    End Sub

    Private Sub mnuFrUrlSearchTable_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrUrlSearchTable.Click
        ' A cancelled dialog gives an empty array, which is tested by Length.
        Dim sFiles() As String = s_FrOpenMany("Long results file(s)") : If sFiles.Length = 0 Then Exit Sub
        ' The default table name is built from the first chosen file.
        Dim sOut As String = s_FrSave("Save the table as", sFiles(0) & ".table.txt") : If sOut = "" Then Exit Sub
        ' sLong is declared with upper bound sFiles.Length, one slot more than there are files.
        ' Copying to index 1 makes it 1-based with slot 0 left Nothing. For example, three files
        ' fill sLong(1) to sLong(3), and 3 is passed as the count.
        Dim sLong(sFiles.Length) As String
        Array.Copy(sFiles, 0, sLong, 1, sFiles.Length)
        ResultsFilesProcessing.MakeTableOfSearchesForEachURL(sLong, sFiles.Length, sOut)
        FrFinished("Table saved in " & sOut)
    End Sub

    Private Sub mnuFrOverviewBySite_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrOverviewBySite.Click
        Dim sIn As String = s_FrOpen("Overview page (overview.html of a report)") : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the table as", sIn & ".sites.txt") : If sOut = "" Then Exit Sub
        ResultsFilesProcessing.SummariseOverviewTableBySite(sIn, sOut)
        FrFinished("Table saved in " & sOut)
    End Sub

    Private Sub mnuFrShortByDomain_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrShortByDomain.Click
        Dim sIn As String = s_FrOpen("Short results file grouped by domain") : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the table as", sIn & ".domains.txt") : If sOut = "" Then Exit Sub
        ResultsFilesProcessing.ConsolidateShortResultsWithMultipleSearches(sIn, sOut)
        FrFinished("Table saved in " & sOut)
    End Sub

    Private Sub mnuFrLinkTargets_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrLinkTargets.Click
        Dim sIn As String = s_FrOpen("Link targets or link structure file") : If sIn = "" Then Exit Sub
        ' Yes counts targets matching texts; No counts target file extensions, and that branch
        ' asks nothing more.
        Dim bTexts As Boolean = b_FrYes("Count targets matching texts (Yes) or the file extensions of the targets (No)?")
        Dim sOut As String = s_FrSave("Save the counts as", sIn & ".counts.txt") : If sOut = "" Then Exit Sub
        If bTexts Then
            ' The texts are asked before the extensions, both after the save path. The extensions
            ' default htm|pdf splits to {"htm", "pdf"}.
            ResultsFilesProcessing.CountLinkTargetsMatchingStrings(sIn, InputBox("Texts, separated by | (* at an end matches any start or end)").Split("|"c), InputBox("File extensions, separated by |", , "htm|pdf").Split("|"c), sOut)
        Else
            ResultsFilesProcessing.SummariseLSFTargetFileExtensions(sIn, sOut)
        End If
        FrFinished("Counts saved in " & sOut)
    End Sub

    Private Sub mnuFrEngineOverlap_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrEngineOverlap.Click
        ' The folder is the only input. The three output paths passed are fixed names inside it,
        ' and no save prompt is shown.
        Dim sFolder As String = s_FrFolder("Folder of two or more '<name>. Bing long results.txt' files") : If sFolder = "" Then Exit Sub
        ResultsFilesProcessing.LongResultsCompareOverlapsAndOrder(sFolder, sFolder & "\Overlaps.txt", sFolder & "\OverlapsTop10.txt", sFolder & "\OverlapsAll.txt")
        FrFinished("Overlaps saved in " & sFolder & " (OverlapsAll.txt, OverlapsTop10.txt, OverlapsAllUrls.txt, OverlapsTop10Urls.txt)")
    End Sub

    Private Sub mnuFrSyllabusFilter_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrSyllabusFilter.Click
        Dim sIn As String = s_FrOpen("Long results file") : If sIn = "" Then Exit Sub
        ' Words of the lists, separated by |, * at an end for any start or end. A tab, which no field
        ' holds, stands for a blank list and matches nothing, as an empty list does.
        Dim sPrompts() As String = {"Keep the results whose snippet has a word of (case sensitive)", "... or whose title has a word of",
            "... or whose URL has a part of", "Then remove those whose title has a word of", "... or whose URL has a part of"}
        ' These are the defaults for the five prompts, in the same order. The two removal lists
        ' start empty.
        Dim sLists() As String = {"syllabus|Syllabus", "syllabus", "syllabus", "", ""}
        For i As Integer = 0 To 4
            ' InputBox returns "" both when cleared and when cancelled, so cancelling a list does
            ' not end the handler. The list simply becomes a tab, as described above.
            sLists(i) = InputBox(sPrompts(i) & " (separated by |; blank for none)", , sLists(i)) : If sLists(i) = "" Then sLists(i) = vbTab
        Next
        Dim sKept As String = s_FrSave("Save the results kept as", sIn & ".kept.txt") : If sKept = "" Then Exit Sub
        Dim sRemoved As String = s_FrSave("Save the results removed as", sIn & ".removed.txt") : If sRemoved = "" Then Exit Sub
        ' The lists are passed in the order 0, 1, 3, 2, 4, not in prompt order: the first removal
        ' list goes third and the URL keep list fourth. Reordering the prompts means changing this
        ' call as well.
        ResultsFilesProcessing.CheckSearchResultsForSyllabusMentions(sIn, sLists(0), sLists(1), sLists(3), sLists(2), sLists(4), sKept, sRemoved, Me)
        FrFinished("Results kept saved in " & sKept)
    End Sub

    Private Sub mnuFrShortFromLong_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrShortFromLong.Click
        Dim sIn As String = s_FrOpen("Long results file") : If sIn = "" Then Exit Sub
        Dim sQueries As String = s_FrOpen("Query file") : If sQueries = "" Then Exit Sub
        ' The default name replaces "long results" with "short results", case-sensitively, so "x
        ' long results.txt" becomes "x short results.txt". A path without that text is offered
        ' unchanged, which is the input path itself.
        Dim sOut As String = s_FrSave("Save the short results as", sIn.Replace("long results", "short results")) : If sOut = "" Then Exit Sub
        ResultsFilesProcessing.MakeShortResultsFromLongResultsAndQueries(sIn, sQueries, sOut)
        FrFinished("Short results saved in " & sOut)
    End Sub

    Private Sub mnuFrCompareReports_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrCompareReports.Click
        Dim sIn1 As String = s_FrOpen("First results web page") : If sIn1 = "" Then Exit Sub
        Dim sIn2 As String = s_FrOpen("Second results web page") : If sIn2 = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the comparison as", sIn1 & ".compared.htm") : If sOut = "" Then Exit Sub
        ResultsFilesProcessing.CompareAndContrastTwoResultsPages(sIn1, sIn2, sOut)
        FrFinished("Comparison saved in " & sOut)
    End Sub

    Private Sub mnuFrLinesMatching_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrLinesMatching.Click
        Dim sIn As String = s_FrOpen("File to search (matching lines go to <file without extension>.matching.txt)") : If sIn = "" Then Exit Sub
        ' This uses the same leading-| layout as merging queries: the texts sit at indexes 1 to
        ' UBound, and UBound is passed as their count.
        Dim sTexts() As String = ("|" & InputBox("Texts, separated by |")).Split("|"c)
        If UBound(sTexts) < 1 Then Exit Sub
        ' No output path is passed; the job receives only the input path. The two questions are
        ' asked in argument order.
        ResultsFilesProcessing.MakeNewFileFromAllLinesMatchingSearch(sTexts, UBound(sTexts), b_FrYes("Only at line starts?"), b_FrYes("Add the matching text to each line?"), sIn)
        ' ChangeExtension with Nothing drops the extension, so C:\d\a.txt is reported as
        ' C:\d\a.matching.txt.
        FrFinished("Matching lines saved in " & System.IO.Path.ChangeExtension(sIn, Nothing) & ".matching.txt")
    End Sub

    Private Sub mnuFrWebIndicators_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrWebIndicators.Click
        ' Only an exact 1 uses a single query file. 3 uses structured file names, and any other
        ' answer, blank included, processes the whole folder.
        Dim sWay As String = InputBox("Web search indicators for: 1 = one query file and its long results file, 2 = every '* long results.txt' of a folder, 3 = a folder of set-world and set-group query files with their long results files (MNLCS and NPC against each world)", , "1")
        ' These are declared outside the branches so the report path is still available for the
        ' closing message.
        Dim sData As String, sReport As String
        If sWay = "1" Then
            Dim sQueries As String = s_FrOpen("Query file") : If sQueries = "" Then Exit Sub
            Dim sLong As String = s_FrOpen("Its long results file") : If sLong = "" Then Exit Sub
            ' Both default names are built from the query file path.
            sData = s_FrSave("Save the data as", sQueries & ".AllData.txt") : If sData = "" Then Exit Sub
            sReport = s_FrSave("Save the report as", sQueries & ".Report.txt") : If sReport = "" Then Exit Sub
            ResultsFilesProcessing.CalculategMNCSForWebSearchesInFile(sQueries, sLong, sData, sReport)
        Else
            Dim sFolder As String = s_FrFolder("Folder of query and long results files") : If sFolder = "" Then Exit Sub
            ' In the folder modes, the default names are fixed file names inside the chosen
            ' folder.
            sData = s_FrSave("Save the data as", sFolder & "\AllData.txt") : If sData = "" Then Exit Sub
            sReport = s_FrSave("Save the report as", sFolder & "\Report.txt") : If sReport = "" Then Exit Sub
            If sWay = "3" Then
                ResultsFilesProcessing.CalculategMnlcsNpcForWebSearchesInStructuredFilenames(sFolder, sData, sReport)
            Else
                ResultsFilesProcessing.CalculategMNCSForWebSearchesInFolder(sFolder, sData, sReport)
            End If
        End If
        FrFinished("Indicators saved in " & sReport)
    End Sub

    Private Sub mnuFrColumnIndicator_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrColumnIndicator.Click
        Dim bFolder As Boolean = b_FrYes("A folder of world and group files (Yes) or one data file (No)?")
        ' If evaluates only the chosen side, so exactly one dialog appears, either for a folder or
        ' for a file.
        Dim sIn As String = If(bFolder, s_FrFolder("Folder of world and group files"), s_FrOpen("Data file")) : If sIn = "" Then Exit Sub
        ' The column defaults to 2 and goes through Val, so a blank or cancelled answer gives 0.
        Dim iCol As Integer = i_FrCol("Indicator column", "2")
        ' Here the suffix is joined with an underscore, so C:\d\x.txt gives
        ' C:\d\x.txt_AllData.txt.
        Dim sData As String = s_FrSave("Save the data as", sIn & "_AllData.txt") : If sData = "" Then Exit Sub
        Dim sReport As String = s_FrSave("Save the report as", sIn & "_Report.txt") : If sReport = "" Then Exit Sub
        If bFolder Then
            ' Both endings are passed as typed, with the world endings still joined by | rather
            ' than split here. They are asked after both save paths.
            ResultsFilesProcessing.CalculategMNCSForColumnInFilesInFolderStructuredFilenames(sIn, iCol, InputBox("World file name endings, separated by |", , "*-world.txt"), InputBox("Group file name ending", , "*.txt"), sData, sReport, Me)
        Else
            ResultsFilesProcessing.CalculategMNCSForColumnInFile(sIn, iCol, sData, sReport, Me)
        End If
        FrFinished("Indicator saved in " & sReport)
    End Sub

    Private Sub mnuFrWikipedia_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrWikipedia.Click
        Dim sFiles() As String = s_FrOpenMany("Wikipedia results files") : If sFiles.Length = 0 Then Exit Sub
        ' No output path is asked. The two questions are asked in argument order.
        ResultsFilesProcessing.WikipediaCitationFiltering(sFiles, b_FrYes("Change mobile URLs to standard ones?"), b_FrYes("Split the results by country?"))
        FrFinished("Wikipedia results processed")
    End Sub

    Private Sub mnuFrShortestUrl_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrShortestUrl.Click
        Dim sQueries As String = s_FrOpen("Query file") : If sQueries = "" Then Exit Sub
        Dim sLong As String = s_FrOpen("Long results file") : If sLong = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the matches as", sQueries & ".matches.txt") : If sOut = "" Then Exit Sub
        ResultsFilesProcessing.MatchQueryFileWithLongResultsSaveShortestURL(sQueries, sLong, sOut)
        FrFinished("Matches saved in " & sOut)
    End Sub

    Private Sub mnuFrExpandShortUrls_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrExpandShortUrls.Click
        Dim sIn As String = s_FrOpen("File with short URLs") : If sIn = "" Then Exit Sub
        ' The starts are passed as one |-joined string. A blank or cancelled answer ends the
        ' handler.
        Dim sFormats As String = InputBox("Short URL starts, separated by |", , "http://t.co/|http://bit.ly/") : If sFormats = "" Then Exit Sub
        ' Val turns the service and delay answers into numbers, giving 0 when they are blank. 0 is
        ' also the default service.
        Dim iService As Integer = CInt(Val(InputBox("Expand by: 0 = following the redirects, 1 = expandurl.appspot.com, 2 = longurl.org, 3 = unshort.tk", , "0")))
        Dim iDelay As Integer = CInt(Val(InputBox("Milliseconds to wait between URLs", , "1000")))
        Dim sOut As String = s_FrSave("Save the expanded URLs as", sIn & ".expanded.txt") : If sOut = "" Then Exit Sub
        ' The text returned by the job begins the closing message. Failures go to a fixed path
        ' beside the input, which is never asked for.
        FrFinished(ResultsFilesProcessing.s_ExpandShortURLs(sIn, sFormats, iDelay, iService, sOut, sIn & ".failed.txt", Me) & " (" & sOut & ", failures in " & sIn & ".failed.txt)")
    End Sub

    Private Sub mnuFrTedCitations_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrTedCitations.Click
        Dim sIn As String = s_FrOpen("TED citations file") : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the time series as", sIn & ".years.txt") : If sOut = "" Then Exit Sub
        ResultsFilesProcessing.AnalyseTEDCitationsTimeSeries(sIn, sOut)
        FrFinished("Time series saved in " & sOut)
    End Sub

    Private Sub mnuFrLinkTypes_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrLinkTypes.Click
        Dim sIn As String = s_FrOpen("Link structure file") : If sIn = "" Then Exit Sub
        ' The default ends in |, so its third text is empty. The pattern is passed as one string,
        ' and a blank answer ends the handler.
        Dim sPattern As String = InputBox("Three texts separated by | (targets containing the first two are marked as files, .pdf)", , "twitter.com|status|") : If sPattern = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save as", sIn & ".types.txt") : If sOut = "" Then Exit Sub
        ResultsFilesProcessing.ModifyLSFToHelpIdentifyLinkTypes(sIn, sPattern, sOut)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuFrAllUrls_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrAllUrls.Click
        Dim sIn As String = s_FrOpen("Tab-separated file") : If sIn = "" Then Exit Sub
        ' 1 stands for the first column. A blank or cancelled answer gives 0.
        Dim iCol As Integer = CInt(Val(InputBox("First column to look in (1 = first column)", , "1")))
        Dim sOut As String = s_FrSave("Save the URLs as", sIn & ".urls.txt") : If sOut = "" Then Exit Sub
        ResultsFilesProcessing.ExtractAllUrlsFromAllColsOfFile(sIn, iCol, sOut)
        FrFinished("URLs saved in " & sOut)
    End Sub

    Private Sub mnuFrSentiment_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrSentiment.Click
        Dim sIn As String = s_FrOpen("Numbered sentiment records (saved as <file>Out.txt)") : If sIn = "" Then Exit Sub
        ' Only the input path is passed. The message names the output by dropping the extension
        ' and appending Out.txt, so C:\d\r.txt is reported as C:\d\rOut.txt.
        ResultsFilesProcessing.VelbenoProcessSentimentFormat(sIn)
        FrFinished("Records rejoined in " & System.IO.Path.ChangeExtension(sIn, Nothing) & "Out.txt")
    End Sub

End Class
