''' <summary>
''' The classic interface's menu of file and folder utilities (modBasicFileOperations) and of the
''' post-processing of search results files (ResultsFilesProcessing); the handlers are in
''' Search.FilesAndResults.Files.vb, .Results.vb and .Pajek.vb.
''' </summary>
Partial Public Class Search

    ''' <summary>
    ''' WithEvents lets the Handles clauses of the menu handlers bind to these fields. A handler
    ''' attaches whenever AddFilesAndResultsMenu assigns a new item to its field. Until then every
    ''' field is Nothing, and no click can reach a handler.
    ''' </summary>
    Friend WithEvents mnuFilesAndResults As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' These two fields are the submenus under the top item. They hold the job items, and no
    ''' handler in this code listens to them.
    ''' </summary>
    Friend WithEvents mnuFrFiles As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrResults As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' From here to mnuFrOrderDois are the items of the text files and folders submenu. They are
    ''' declared in the same order as they are added by the first AddRange below.
    ''' </summary>
    Friend WithEvents mnuFrSaveFileCopy As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrFindText As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrKeepOrDropLines As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrSplitInTwo As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrLineEnds As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrKeepRows As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrWoSHeader As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrTranspose As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrMergeColumns As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrNamesToIDs As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrMergeFolder As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrMergeFiles As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrTextsToRows As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrUniqueValues As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrRepairCharacters As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrRefEcrStatus As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrColumnTransforms As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrExtractColumnsTree As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrDeleteOrRedate As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrWatchDownloads As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrRenameFiles As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrMoveFiles As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrFindFiles As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrMergeCopyFolder As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrRandomRows As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrLineDiagnostics As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrCopyColumn As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrListFiles As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrCountStringColumn As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrCrossTab As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrStopwords As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrFindReplaceFolder As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrSortMergeQueries As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrJoinMany As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrMatchColumns As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrCocitation As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrHeadTail As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrMaxRows As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrDoiAndFirstRows As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrNgrams As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrScopusNgrams As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrOrderDois As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' From here on are the items of the search results submenu. Each is bound to its handler by a
    ''' Handles clause naming this field, so renaming a field means renaming it in that clause too,
    ''' or the code will not compile.
    ''' </summary>
    Friend WithEvents mnuFrSummarise As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrMergeTwo As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrMergeQueries As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrHtmlReport As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrRandomPerDomain As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrDomainQueries As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrCompareTwoLists As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrPajekFromLinks As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrSplitLongResults As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrSplitLinkStructure As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrWebList As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrUniqueUrls As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrDeduplicate As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrFile2NotInFile1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrBatchFile As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrUrlSearchTable As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrOverviewBySite As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrShortByDomain As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrLinkTargets As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrEngineOverlap As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrSyllabusFilter As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrShortFromLong As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrCompareReports As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrLinesMatching As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrWebIndicators As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrColumnIndicator As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrWikipedia As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrShortestUrl As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrExpandShortUrls As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrTedCitations As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrLinkTypes As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrAllUrls As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFrSentiment As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' This is the last item of the results submenu. Its handler opens a modal dialog owned by this
    ''' form instead of prompting step by step.
    ''' </summary>
    Friend WithEvents mnuFrShortToPajek As System.Windows.Forms.MenuItem

    ''' <summary>
    ''' Builds the menu of this part's jobs and adds it to the main menu.
    ''' </summary>
    Private Sub AddFilesAndResultsMenu()
        ' The ampersand makes R the access key of the top item. No other caption here has one.
        mnuFilesAndResults = New System.Windows.Forms.MenuItem("Files and &results")
        ' The submenu captions carry no trailing dots, because choosing them opens their items
        ' rather than a job.
        mnuFrFiles = New System.Windows.Forms.MenuItem("Text files and folders")
        mnuFrResults = New System.Windows.Forms.MenuItem("Search results files")
        ' Every job caption ends in "...", matching the dialogs and prompts its handler shows
        ' before running.
        mnuFrSaveFileCopy = New System.Windows.Forms.MenuItem("Copy a text file, setting aside lines with unreadable characters...")
        mnuFrFindText = New System.Windows.Forms.MenuItem("Find a text in a file and copy the lines after it...")
        mnuFrKeepOrDropLines = New System.Windows.Forms.MenuItem("Keep or remove the lines that contain a text...")
        mnuFrSplitInTwo = New System.Windows.Forms.MenuItem("Split a text file in two (by a text, by one of several texts, odd and even lines)...")
        mnuFrLineEnds = New System.Windows.Forms.MenuItem("Add a text to the end of each line, or cut each line at a text...")
        mnuFrKeepRows = New System.Windows.Forms.MenuItem("Keep only rows with a value (non-zero column, new column values, any non-blank column)...")
        mnuFrWoSHeader = New System.Windows.Forms.MenuItem("Fix Web of Science headers one tab short (all files in a folder)...")
        mnuFrTranspose = New System.Windows.Forms.MenuItem("Transpose a tab-separated file...")
        mnuFrMergeColumns = New System.Windows.Forms.MenuItem("Merge two neighbouring columns...")
        mnuFrNamesToIDs = New System.Windows.Forms.MenuItem("Add IDs to the names in a file from a name-ID list...")
        mnuFrMergeFolder = New System.Windows.Forms.MenuItem("Merge all files of a folder (stacked with file names, by a key column, side by side)...")
        mnuFrMergeFiles = New System.Windows.Forms.MenuItem("Merge files without repeated lines, or merge the bodies of HTML files...")
        mnuFrTextsToRows = New System.Windows.Forms.MenuItem("Put each text file of a folder on one row (name, text)...")
        mnuFrUniqueValues = New System.Windows.Forms.MenuItem("List the different values of a column (with a related column)...")
        mnuFrRepairCharacters = New System.Windows.Forms.MenuItem("Repair characters (mangled UTF-8, non-ASCII, line breaks inside quotes)...")
        mnuFrRefEcrStatus = New System.Windows.Forms.MenuItem("REF: add the early career researcher status column to Scopus files...")
        mnuFrColumnTransforms = New System.Windows.Forms.MenuItem("Transform a column in all files of a folder (zeros to median, logarithms)...")
        mnuFrExtractColumnsTree = New System.Windows.Forms.MenuItem("Extract columns from all files of a folder and its subfolders...")
        mnuFrDeleteOrRedate = New System.Windows.Forms.MenuItem("Delete files matching a pattern, or shift the dates of files...")
        mnuFrWatchDownloads = New System.Windows.Forms.MenuItem("Watch a folder and copy new downloads to another...")
        mnuFrRenameFiles = New System.Windows.Forms.MenuItem("Rename files (number them, move their number to the front, find and replace in names)...")
        mnuFrMoveFiles = New System.Windows.Forms.MenuItem("Move or copy files to another folder, or flatten subfolders...")
        mnuFrFindFiles = New System.Windows.Forms.MenuItem("Find the files that contain texts...")
        mnuFrMergeCopyFolder = New System.Windows.Forms.MenuItem("Copy files into another folder's files, skipping key column repeats...")
        mnuFrRandomRows = New System.Windows.Forms.MenuItem("Random rows (N values of a column, N lines, one line per value)...")
        mnuFrLineDiagnostics = New System.Windows.Forms.MenuItem("Line checks (line break positions, tabs per line, line counts)...")
        mnuFrCopyColumn = New System.Windows.Forms.MenuItem("Copy a column of one file into another file...")
        mnuFrListFiles = New System.Windows.Forms.MenuItem("List the files of a folder...")
        mnuFrCountStringColumn = New System.Windows.Forms.MenuItem("Add a column counting a text in another column...")
        mnuFrCrossTab = New System.Windows.Forms.MenuItem("Count values of a column by another column, or consecutive repeats...")
        mnuFrStopwords = New System.Windows.Forms.MenuItem("Remove stopwords from a column...")
        mnuFrFindReplaceFolder = New System.Windows.Forms.MenuItem("Find and replace a text in all files of a folder...")
        mnuFrSortMergeQueries = New System.Windows.Forms.MenuItem("Sort a rankings-queries file, or merge its queries...")
        mnuFrJoinMany = New System.Windows.Forms.MenuItem("Join one file with several others on a key column...")
        mnuFrMatchColumns = New System.Windows.Forms.MenuItem("Rows of file 1 whose column holds file 2 values, or count them...")
        mnuFrCocitation = New System.Windows.Forms.MenuItem("Co-citation counts from users and resources...")
        mnuFrHeadTail = New System.Windows.Forms.MenuItem("Copy the first lines or the last line of a file...")
        mnuFrMaxRows = New System.Windows.Forms.MenuItem("Keep the first, last, lowest and highest rows of each name, or match IDs with domains...")
        mnuFrDoiAndFirstRows = New System.Windows.Forms.MenuItem("Clean a DOI column, or split first and later occurrences of a key...")
        mnuFrNgrams = New System.Windows.Forms.MenuItem("Word and n-gram frequencies, longest n-grams...")
        mnuFrScopusNgrams = New System.Windows.Forms.MenuItem("Copy Scopus records that match n-grams...")
        mnuFrOrderDois = New System.Windows.Forms.MenuItem("Order DOIs to spread out publishers...")
        ' The results items are created in the same order as they are declared and then added
        ' below.
        mnuFrSummarise = New System.Windows.Forms.MenuItem("Summarise the searches of a long results file (counts and URLs)...")
        mnuFrMergeTwo = New System.Windows.Forms.MenuItem("Merge two long results files...")
        mnuFrMergeQueries = New System.Windows.Forms.MenuItem("Merge several queries of a long results file into one...")
        mnuFrHtmlReport = New System.Windows.Forms.MenuItem("Make a web report of the domains and URLs in a long results file or URL list...")
        mnuFrRandomPerDomain = New System.Windows.Forms.MenuItem("Web page of random URLs, one per domain...")
        mnuFrDomainQueries = New System.Windows.Forms.MenuItem("Make queries for each domain (site searches, outlink searches)...")
        mnuFrCompareTwoLists = New System.Windows.Forms.MenuItem("Compare two sorted URL lists...")
        mnuFrPajekFromLinks = New System.Windows.Forms.MenuItem("Make a Pajek matrix from link searches...")
        mnuFrSplitLongResults = New System.Windows.Forms.MenuItem("Split a long results file by URL (UN, academic, patterns)...")
        mnuFrSplitLinkStructure = New System.Windows.Forms.MenuItem("Split a link structure file by a target URL pattern...")
        mnuFrWebList = New System.Windows.Forms.MenuItem("Make a web page of links from a tab-separated file...")
        mnuFrUniqueUrls = New System.Windows.Forms.MenuItem("List the unique URLs or domains of a long results file...")
        mnuFrDeduplicate = New System.Windows.Forms.MenuItem("Remove duplicate results (URLs, titles and descriptions, longest query)...")
        mnuFrFile2NotInFile1 = New System.Windows.Forms.MenuItem("Copy the lines of file 2 that are not in file 1...")
        mnuFrBatchFile = New System.Windows.Forms.MenuItem("Make a batch file running a command on all files of a folder...")
        mnuFrUrlSearchTable = New System.Windows.Forms.MenuItem("Table of the searches that found each URL...")
        mnuFrOverviewBySite = New System.Windows.Forms.MenuItem("Table by site from an overview page...")
        mnuFrShortByDomain = New System.Windows.Forms.MenuItem("Add up the counts of a short results file by domain...")
        mnuFrLinkTargets = New System.Windows.Forms.MenuItem("Count link targets (matching texts, file extensions)...")
        mnuFrEngineOverlap = New System.Windows.Forms.MenuItem("Compare search engines' overlaps and orders...")
        mnuFrSyllabusFilter = New System.Windows.Forms.MenuItem("Filter a long results file by texts to include and exclude...")
        mnuFrShortFromLong = New System.Windows.Forms.MenuItem("Make a short results file from a long results file and queries...")
        mnuFrCompareReports = New System.Windows.Forms.MenuItem("Compare two results web pages...")
        mnuFrLinesMatching = New System.Windows.Forms.MenuItem("Copy the lines that contain any of several texts...")
        mnuFrWebIndicators = New System.Windows.Forms.MenuItem("Web search indicators (MNLCS, NPC) for query and long results files...")
        mnuFrColumnIndicator = New System.Windows.Forms.MenuItem("Field-normalised indicator (MNLCS) of a column...")
        mnuFrWikipedia = New System.Windows.Forms.MenuItem("Wikipedia results: standard URLs, split by country...")
        mnuFrShortestUrl = New System.Windows.Forms.MenuItem("Match queries with long results, keeping the shortest URL...")
        mnuFrExpandShortUrls = New System.Windows.Forms.MenuItem("Expand short URLs in a file...")
        mnuFrTedCitations = New System.Windows.Forms.MenuItem("TED talk citations over time...")
        mnuFrLinkTypes = New System.Windows.Forms.MenuItem("Mark link types in a link structure file...")
        mnuFrAllUrls = New System.Windows.Forms.MenuItem("List all URLs in all columns of a file...")
        mnuFrSentiment = New System.Windows.Forms.MenuItem("Rejoin numbered sentiment records...")
        mnuFrShortToPajek = New System.Windows.Forms.MenuItem("Short results to a Pajek network...")
        ' AddRange fixes the display order, which is the order of this array, not the order of
        ' creation. An item created but left out of both arrays would never be shown, and its
        ' handler would never run. This array lists every files item once, in declaration order.
        mnuFrFiles.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {mnuFrSaveFileCopy, mnuFrFindText, _
            mnuFrKeepOrDropLines, mnuFrSplitInTwo, mnuFrLineEnds, mnuFrKeepRows, mnuFrWoSHeader, mnuFrTranspose, _
            mnuFrMergeColumns, mnuFrNamesToIDs, mnuFrMergeFolder, mnuFrMergeFiles, mnuFrTextsToRows, mnuFrUniqueValues, _
            mnuFrRepairCharacters, mnuFrRefEcrStatus, mnuFrColumnTransforms, mnuFrExtractColumnsTree, _
            mnuFrDeleteOrRedate, mnuFrWatchDownloads, mnuFrRenameFiles, mnuFrMoveFiles, mnuFrFindFiles, _
            mnuFrMergeCopyFolder, mnuFrRandomRows, mnuFrLineDiagnostics, mnuFrCopyColumn, mnuFrListFiles, _
            mnuFrCountStringColumn, mnuFrCrossTab, mnuFrStopwords, mnuFrFindReplaceFolder, mnuFrSortMergeQueries, _
            mnuFrJoinMany, mnuFrMatchColumns, mnuFrCocitation, mnuFrHeadTail, mnuFrMaxRows, mnuFrDoiAndFirstRows, _
            mnuFrNgrams, mnuFrScopusNgrams, mnuFrOrderDois})
        ' This array lists every results item from mnuFrSummarise to mnuFrShortToPajek once, in
        ' declaration order, so the submenu shows them in the order they are declared.
        mnuFrResults.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {mnuFrSummarise, mnuFrMergeTwo, _
            mnuFrMergeQueries, mnuFrHtmlReport, mnuFrRandomPerDomain, mnuFrDomainQueries, mnuFrCompareTwoLists, _
            mnuFrPajekFromLinks, mnuFrSplitLongResults, mnuFrSplitLinkStructure, mnuFrWebList, mnuFrUniqueUrls, _
            mnuFrDeduplicate, mnuFrFile2NotInFile1, mnuFrBatchFile, mnuFrUrlSearchTable, mnuFrOverviewBySite, _
            mnuFrShortByDomain, mnuFrLinkTargets, mnuFrEngineOverlap, mnuFrSyllabusFilter, mnuFrShortFromLong, _
            mnuFrCompareReports, mnuFrLinesMatching, mnuFrWebIndicators, mnuFrColumnIndicator, mnuFrWikipedia, _
            mnuFrShortestUrl, mnuFrExpandShortUrls, mnuFrTedCitations, mnuFrLinkTypes, mnuFrAllUrls, mnuFrSentiment, _
            mnuFrShortToPajek})
        ' The two submenus go under the top item, text files and folders first.
        mnuFilesAndResults.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {mnuFrFiles, mnuFrResults})
        ' Add appends, so the top item lands after whatever mnuMainMenu already holds, and
        ' mnuMainMenu must exist before this runs. A second call would add a second top item and
        ' rebind every WithEvents field to the new items, leaving the first set of items without
        ' handlers.
        mnuMainMenu.MenuItems.Add(mnuFilesAndResults)
    End Sub

    ''' <summary>Asks for a file to read; "" when cancelled. These ask as the text-processing menu does: paths come back with backslashes, at which the file-name helpers split.</summary>
    Private Function s_FrOpen(ByVal sTitle As String) As String
        ' Each Fr helper passes straight to its Tp counterpart, so both menus ask in the same way,
        ' and a change to a Tp helper changes every handler here. Callers treat "" as a cancel.
        Return s_TpOpen(sTitle)
    End Function

    ''' <summary>Asks for one or more files to read; an empty array when cancelled.</summary>
    Private Function s_FrOpenMany(ByVal sTitle As String) As String()
        ' Callers test Length = 0 for a cancelled dialog. The URL table handler builds its default
        ' output name from element 0.
        Return s_TpOpenMany(sTitle)
    End Function

    ''' <summary>Asks for a folder by a file chosen in it; "" when cancelled.</summary>
    Private Function s_FrFolder(ByVal sTitle As String) As String
        ' Callers build their default output paths by appending names such as "\AllData.txt" or
        ' "\out" to the returned folder.
        Return s_TpFolder(sTitle)
    End Function

    ''' <summary>Asks for a file to write, offering sDefault; "" when cancelled.</summary>
    Private Function s_FrSave(ByVal sTitle As String, Optional ByVal sDefault As String = "") As String
        ' Callers pass the input path with a suffix as sDefault, for example a.txt gives
        ' a.txt.dedup.txt.
        Return s_TpSave(sTitle, sDefault)
    End Function

    ''' <summary>Asks for a column, 1 for the first.</summary>
    Private Function i_FrCol(ByVal sPrompt As String, Optional ByVal sDefault As String = "1") As Integer
        ' Val takes the leading number and CInt rounds it: "3" gives 3 and "2.6" gives 3. Blank,
        ' cancelled or non-numeric answers give 0, which is returned unchecked. " (1 = first
        ' column)" is appended to the prompt, and "Column" is the box title.
        Return CInt(Val(InputBox(sPrompt & " (1 = first column)", "Column", sDefault)))
    End Function

    ''' <summary>
    ''' This is the Yes/No question used by the handlers, asked as the text-processing menu asks it.
    ''' Handlers often call it inside argument lists, so its questions appear in argument order,
    ''' after any dialogs that came earlier.
    ''' </summary>
    Private Function b_FrYes(ByVal sQuestion As String) As Boolean
        Return b_TpYes(sQuestion)
    End Function

    ''' <summary>
    ''' This is the closing step of every handler, called only after its job has returned.
    ''' </summary>
    Private Sub FrFinished(ByVal sMessage As String)
        ' The cursor is set back to the default so the pointer does not stay as the job left it.
        Me.Cursor = Cursors.Default
        ' The status bar keeps the message after the box is closed, so the result stays visible.
        sbrStatusBar.Text = sMessage
        ' MsgBox is modal, so the handler ends only when the user dismisses the box.
        MsgBox(sMessage)
    End Sub

End Class
