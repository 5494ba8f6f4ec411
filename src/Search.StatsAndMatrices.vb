' Builds a "Statistics and matrices" menu on the search form and ties each of its items to a Click
' handler. Each handler gathers file names, numbers and yes/no answers from the user, then passes
' them to one job in another module. AddStatsAndMatricesMenu must run before any item can be
' clicked, because the WithEvents fields stay Nothing until it creates them. Most handlers follow
' the same path: an open-file dialog, then input boxes or questions, then a save dialog, then one
' job call, then StatsJobFinished to report. The form's ofdOpenFileDialog and sfdSaveFileDialog
' are shared by every handler, so settings left on them carry over from one job to the next.
Partial Public Class Search

    ''' <summary>
    ''' WithEvents lets each handler below attach through its Handles clause.
    ''' AddStatsAndMatricesMenu creates these items, so until it runs they are Nothing and no Click
    ''' can reach a handler.
    ''' </summary>
    Friend WithEvents mnuStatsAndMatrices As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStatsFrequencyTable As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStatsMeanCIsForCols As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStatsBootstrapCIsByGroup As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStatsSpssDescriptives As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStatsCorrelateJournalIssues As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStatsCountEmptyOrZero As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStatsSortFile As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStatsSummariseByGroup As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStatsCorrelateByGroup As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStatsEffectSizesByGender As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStatsGeometricMeansOfFiles As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStatsProportionNonzero As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStatsRankIndicatorInFiles As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStatsWeightedTally As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStatsCrossTabulate As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStatsCorrelateColumnsInFolder As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStatsAverageRatersAndCorrelate As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStatsAveragePerLabel As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMatricesLinkListToPajek As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMatricesCoOccurrenceToPajek As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMatricesMatrixToPajek As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMatricesRemoveIsolates As System.Windows.Forms.MenuItem

    ''' <summary>
    ''' The site, language, image and vocabulary items go into the same menu as the statistics
    ''' items, placed after separators in AddStatsAndMatricesMenu rather than in menus of their own.
    ''' </summary>
    Friend WithEvents mnuSitesLinkStructureToADM As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSitesFilterLinkStructure As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSitesCountLinkSourcesAndTargets As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSitesLinkStructureToSourceTargetList As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSitesUrlFrequencyTables As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSitesCompareFrequencySummaries As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSitesAnnotateUrlList As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSitesColinkAnalysis As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSitesAddToSearches As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSitesDomainInlinkSearches As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSitesUrlCitationSearches As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSitesDmozCategories As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSitesMatchDomainNames As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSitesCopyLinesContainingText As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSitesRemoveSpam As System.Windows.Forms.MenuItem
    Friend WithEvents mnuLanguageSplitByWordLists As System.Windows.Forms.MenuItem
    Friend WithEvents mnuLanguageClassifyLongResults As System.Windows.Forms.MenuItem
    Friend WithEvents mnuImagesPicturesWebpage As System.Windows.Forms.MenuItem
    Friend WithEvents mnuImagesListForClassification As System.Windows.Forms.MenuItem
    Friend WithEvents mnuImagesFindDuplicates As System.Windows.Forms.MenuItem
    Friend WithEvents mnuImagesTransform As System.Windows.Forms.MenuItem
    Friend WithEvents mnuImagesAverageFolder As System.Windows.Forms.MenuItem
    Friend WithEvents mnuVocabularyCopy As System.Windows.Forms.MenuItem

    ''' <summary>
    ''' Builds the menu of this part's jobs and adds it to the main menu.
    ''' </summary>
    Private Sub AddStatsAndMatricesMenu()
        ' Each item is created first, with only its caption, so the array passed to the parent
        ' menu below can list it. The position in that array, not the order of these lines, sets
        ' the order shown in the menu.
        mnuStatsFrequencyTable = New MenuItem("Frequency table of a list of numbers...")
        mnuStatsMeanCIsForCols = New MenuItem("Means and 95% confidence intervals of columns, split by a column...")
        mnuStatsBootstrapCIsByGroup = New MenuItem("Bootstrap and formula 95% confidence intervals of a column's mean by group...")
        mnuStatsSpssDescriptives = New MenuItem("Table of means and limits from SPSS descriptives output...")
        mnuStatsCorrelateJournalIssues = New MenuItem("Correlate Scopus and Mendeley counts of journal issues by date...")
        mnuStatsCountEmptyOrZero = New MenuItem("Count empty, zero and positive cells in a column...")
        mnuStatsSortFile = New MenuItem("Sort a file on one or two columns...")
        mnuStatsSummariseByGroup = New MenuItem("Descriptive statistics of columns by group or by date...")
        mnuStatsCorrelateByGroup = New MenuItem("Means and correlation of two columns per date or per text group...")
        mnuStatsEffectSizesByGender = New MenuItem("Female-male effect sizes by field and year from summary files...")
        mnuStatsGeometricMeansOfFiles = New MenuItem("Geometric means of columns across files...")
        mnuStatsProportionNonzero = New MenuItem("Share of rows with nonzero values, per group...")
        mnuStatsRankIndicatorInFiles = New MenuItem("Rank an indicator pooled across files, with cumulative shares...")
        mnuStatsWeightedTally = New MenuItem("Weighted tally of secondary items within main groups...")
        mnuStatsCrossTabulate = New MenuItem("Cross-tabulate one column by two others...")
        mnuStatsCorrelateColumnsInFolder = New MenuItem("Spearman and Pearson correlations between columns of every file in a folder...")
        mnuStatsAverageRatersAndCorrelate = New MenuItem("Correlate averages of repeated rater columns with the last column...")
        mnuStatsAveragePerLabel = New MenuItem("Average, range and 95% limits of a value per label...")
        mnuMatricesLinkListToPajek = New MenuItem("Link list (source, target, value) to Pajek networks...")
        mnuMatricesCoOccurrenceToPajek = New MenuItem("Co-occurrence network of items on the same line to Pajek...")
        mnuMatricesMatrixToPajek = New MenuItem("Square matrix file to Pajek networks...")
        mnuMatricesRemoveIsolates = New MenuItem("Remove unconnected nodes from a Pajek network...")
        mnuSitesLinkStructureToADM = New MenuItem("Link structure file to site-level link files...")
        mnuSitesFilterLinkStructure = New MenuItem("Link structure file without duplicates, or of listed sites only...")
        mnuSitesCountLinkSourcesAndTargets = New MenuItem("Count the sources and targets of the links in a link structure file...")
        mnuSitesLinkStructureToSourceTargetList = New MenuItem("Source-target list of the links matching a pattern in a link structure file...")
        mnuSitesUrlFrequencyTables = New MenuItem("Frequency tables of URLs, domains, sites and top-level domains...")
        mnuSitesCompareFrequencySummaries = New MenuItem("Compare two frequency summaries...")
        mnuSitesAnnotateUrlList = New MenuItem("Annotate a URL list with its top-level domains or path lengths...")
        mnuSitesColinkAnalysis = New MenuItem("Colink searches for a domain list, or the colink matrix from their results...")
        mnuSitesAddToSearches = New MenuItem("Add file types or text to every search in a file...")
        mnuSitesDomainInlinkSearches = New MenuItem("Domain inlink searches from long results files (a random page per search)...")
        mnuSitesUrlCitationSearches = New MenuItem("URL citation searches from a URL list...")
        mnuSitesDmozCategories = New MenuItem("DMOZ categories of the sites in a URL list...")
        mnuSitesMatchDomainNames = New MenuItem("Label long results with the matching names of a domain list...")
        mnuSitesCopyLinesContainingText = New MenuItem("Copy the lines of a file that contain a text...")
        mnuSitesRemoveSpam = New MenuItem("Split spam domains out of a long results file...")
        mnuLanguageSplitByWordLists = New MenuItem("Split a file into English and other-language records by word lists...")
        mnuLanguageClassifyLongResults = New MenuItem("Guess the language of each long results line...")
        mnuImagesPicturesWebpage = New MenuItem("Web page of the most tweeted or of random pictures...")
        mnuImagesListForClassification = New MenuItem("List of the pictures in a picture web page, for classifying...")
        mnuImagesFindDuplicates = New MenuItem("Find identical image files in a folder...")
        mnuImagesTransform = New MenuItem("Resize, invert or find the edges of an image...")
        mnuImagesAverageFolder = New MenuItem("Average the images in a folder...")
        mnuVocabularyCopy = New MenuItem("Copy the query-splitting vocabulary...")
        ' A MenuItem whose caption is a single hyphen is drawn as a separator line. The three New
        ' MenuItem("-") entries split the list into blocks: statistics, network files, sites and
        ' searches, then language, images and vocabulary.
        mnuStatsAndMatrices = New MenuItem("Statistics and matrices", New MenuItem() {
            mnuStatsFrequencyTable, mnuStatsMeanCIsForCols, mnuStatsBootstrapCIsByGroup, mnuStatsSpssDescriptives,
            mnuStatsCorrelateJournalIssues, mnuStatsCountEmptyOrZero, mnuStatsSortFile, mnuStatsSummariseByGroup,
            mnuStatsCorrelateByGroup, mnuStatsEffectSizesByGender, mnuStatsGeometricMeansOfFiles, mnuStatsProportionNonzero,
            mnuStatsRankIndicatorInFiles, mnuStatsWeightedTally, mnuStatsCrossTabulate, mnuStatsCorrelateColumnsInFolder,
            mnuStatsAverageRatersAndCorrelate, mnuStatsAveragePerLabel, New MenuItem("-"),
            mnuMatricesLinkListToPajek, mnuMatricesCoOccurrenceToPajek, mnuMatricesMatrixToPajek, mnuMatricesRemoveIsolates, New MenuItem("-"),
            mnuSitesLinkStructureToADM, mnuSitesFilterLinkStructure, mnuSitesCountLinkSourcesAndTargets, mnuSitesLinkStructureToSourceTargetList,
            mnuSitesUrlFrequencyTables, mnuSitesCompareFrequencySummaries, mnuSitesAnnotateUrlList, mnuSitesColinkAnalysis,
            mnuSitesAddToSearches, mnuSitesDomainInlinkSearches, mnuSitesUrlCitationSearches, mnuSitesDmozCategories,
            mnuSitesMatchDomainNames, mnuSitesCopyLinesContainingText, mnuSitesRemoveSpam, New MenuItem("-"),
            mnuLanguageSplitByWordLists, mnuLanguageClassifyLongResults, mnuImagesPicturesWebpage, mnuImagesListForClassification,
            mnuImagesFindDuplicates, mnuImagesTransform, mnuImagesAverageFolder, mnuVocabularyCopy})
        ' Add appends, so this menu appears after every menu already on the main menu.
        mnuMainMenu.MenuItems.Add(mnuStatsAndMatrices)
    End Sub

    ''' <summary>
    ''' Asks for the files to read (several may be chosen when bSeveral); Nothing when cancelled.
    ''' </summary>
    Private Function s_StatsAskOpenFiles(ByVal sTitle As String, Optional ByVal bSeveral As Boolean = False) As String()
        ' The open dialog is a form field shared with other jobs, so its title and multiselect
        ' setting are set on every call rather than assumed.
        ofdOpenFileDialog.Title = sTitle
        ofdOpenFileDialog.Multiselect = bSeveral
        ' Because of AndAlso, FileName is only read after an OK, and an OK with an empty file name
        ' still counts as a cancel.
        Dim bOK As Boolean = ofdOpenFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK AndAlso ofdOpenFileDialog.FileName <> ""
        ' Multiselect is put back to False straight after the dialog closes, whatever the answer,
        ' so a later caller that expects one file never inherits several-file mode.
        ofdOpenFileDialog.Multiselect = False
        If Not bOK Then Return Nothing
        ' FileNames holds every chosen path. With Multiselect off it holds just the one chosen
        ' file, which s_StatsAskOpenFile relies on when it takes element 0.
        Return ofdOpenFileDialog.FileNames
    End Function

    ''' <summary>
    ''' Single-file wrapper: it turns the Nothing of a cancel into an empty string, which the
    ''' handlers test with = "" before going on.
    ''' </summary>
    Private Function s_StatsAskOpenFile(ByVal sTitle As String) As String
        Dim sFiles() As String = s_StatsAskOpenFiles(sTitle)
        If sFiles Is Nothing Then Return ""
        Return sFiles(0)
    End Function

    ''' <summary>
    ''' Asks for a file to write, proposing the input's name with a new ending; "" when cancelled.
    ''' </summary>
    Private Function s_StatsAskSaveFile(ByVal sTitle As String, ByVal sInputFile As String, ByVal sNewEnding As String) As String
        ' The save dialog is also a shared form field. The FileName set here is still in it when
        ' mnuVocabularyCopy_Click opens the dialog without setting one.
        sfdSaveFileDialog.Title = sTitle
        ' Only the bare name is proposed, without the input's folder. Example: input
        ' C:\data\cites.txt with ending _freq.txt proposes cites_freq.txt.
        sfdSaveFileDialog.FileName = IO.Path.GetFileNameWithoutExtension(sInputFile) & sNewEnding
        ' Any result other than OK, including closing the window, returns "", so callers test a
        ' single value.
        If sfdSaveFileDialog.ShowDialog() <> Windows.Forms.DialogResult.OK Then Return ""
        Return sfdSaveFileDialog.FileName
    End Function

    ''' <summary>
    ''' Asks for comma-separated whole numbers; Nothing when cancelled.
    ''' </summary>
    Private Function i_StatsAskNumbers(ByVal sPrompt As String, ByVal sDefault As String) As Integer()
        ' InputBox returns an empty string when Cancel is pressed, so a cancel and a blank answer
        ' are treated alike.
        Dim sAnswer As String = InputBox(sPrompt, "Statistics and matrices", sDefault)
        ' Trim makes an answer of only spaces count as a cancel too.
        If sAnswer.Trim = "" Then Return Nothing
        ' Each comma-separated piece is read with Val, which skips leading spaces and stops at the
        ' first character that cannot be part of a number, and CInt then rounds it. Example: "3,
        ' 5" gives {3, 5}, while "3,x" gives {3, 0}, so bad text silently becomes 0. The array is
        ' as long as the number of pieces typed, which is why callers check Length before reading
        ' past element 0.
        Return Array.ConvertAll(sAnswer.Split(","c), Function(s) CInt(Val(s)))
    End Function

    ''' <summary>
    ''' Reports a finished job in both the status bar and a message box. sResult is only text to
    ''' show, so callers pass a path, a count with a path, or a name pattern.
    ''' </summary>
    Private Sub StatsJobFinished(ByVal sResult As String)
        sbrStatusBar.Text = "Finished: " & sResult
        MsgBox("Finished! Results in " & sResult)
    End Sub

    ''' <summary>
    ''' Shows the shortest form of the common pattern: pick the input, pick the output, run one job,
    ''' report. Leaving at either dialog means the job is never called.
    ''' </summary>
    Private Sub mnuStatsFrequencyTable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStatsFrequencyTable.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select a file with one number per line")
        If sInFile = "" Then Exit Sub
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the frequency table as", sInFile, "_freq.txt")
        If sSaveFile = "" Then Exit Sub
        Stats.MakeFrequencyTableOfListOfNumbers(sInFile, sSaveFile)
        StatsJobFinished(sSaveFile)
    End Sub

    ''' <summary>
    ''' Runs one summary over several files at once. The reported output name is built from the
    ''' first chosen file only.
    ''' </summary>
    Private Sub mnuStatsMeanCIsForCols_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStatsMeanCIsForCols.Click
        Dim sFiles() As String = s_StatsAskOpenFiles("Select the tab-separated files with a header row", True)
        If sFiles Is Nothing Then Exit Sub
        ' Columns here count from 1, unlike several handlers below that count from 0. The numbers
        ' are passed on unchanged, so the prompt is the only place the convention is stated.
        Dim iCols() As Integer = i_StatsAskNumbers("Columns to summarise, counting from 1 (e.g. 3,5)", "2")
        If iCols Is Nothing Then Exit Sub
        ' Two numbers are expected: the column to split by and the column that must not be blank,
        ' with 0 meaning none for either.
        Dim iSplitAndNonBlank() As Integer = i_StatsAskNumbers("Column to split by and column that must not be blank, counting from 1 (0 for none)", "0,0")
        If iSplitAndNonBlank Is Nothing Then Exit Sub
        Dim sDelimiter As String = ""
        ' The delimiter is asked for only when a split column was given; otherwise it stays ""
        ' when passed to the job.
        If iSplitAndNonBlank(0) > 0 Then sDelimiter = InputBox("Split on the text after the last occurrence of this character (blank for the whole cell)", "Statistics and matrices", "")
        ' The split column is element 0 and the non-blank column is the last element. Example:
        ' "2,4" gives split 2 and non-blank 4, while a single typed "2" is used for both, since
        ' the first and last element are then the same.
        Stats.CalculateMeanAnd95CIForColsInAllFiles(sFiles, iCols, iSplitAndNonBlank(0), sDelimiter, iSplitAndNonBlank(iSplitAndNonBlank.Length - 1))
        ' The reported name is formed here from the first file's name, without its folder: a.txt
        ' is shown as a_CIs.txt.
        StatsJobFinished(IO.Path.GetFileNameWithoutExtension(sFiles(0)) & "_CIs.txt")
    End Sub

    Private Sub mnuStatsBootstrapCIsByGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStatsBootstrapCIsByGroup.Click
        Dim sFiles() As String = s_StatsAskOpenFiles("Select the tab-separated files with a header row", True)
        If sFiles Is Nothing Then Exit Sub
        ' These columns count from 0, and -1 marks an unused second group column. The default
        ' 1,0,-1 means data in column 1 grouped by column 0 alone.
        Dim iCols() As Integer = i_StatsAskNumbers("Data column, group column and second group column, counting from 0 (-1 for none)", "1,0,-1")
        ' Fewer than three numbers would make iCols(2) fail, so a short answer is treated as a
        ' cancel.
        If iCols Is Nothing OrElse iCols.Length < 3 Then Exit Sub
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the confidence intervals as", sFiles(0), "_bootstrap_CIs.txt")
        If sSaveFile = "" Then Exit Sub
        ' Asked only after the save dialog, so a cancelled save never shows this question; No is
        ' taken as False.
        Dim bLog As Boolean = MsgBox("Take ln(1+x) of the data first?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes
        ' The form itself is passed as the last argument, as in several other jobs here.
        Stats.BootstrapConfidenceIntervalsForGroupsAllFiles(sFiles, iCols(0), iCols(1), iCols(2), bLog, sSaveFile, Me)
        StatsJobFinished(sSaveFile)
    End Sub

    Private Sub mnuStatsSpssDescriptives_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStatsSpssDescriptives.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select the SPSS descriptives output saved as tab-separated text")
        If sInFile = "" Then Exit Sub
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the table as", sInFile, "_table.txt")
        If sSaveFile = "" Then Exit Sub
        Stats.ExtractSPSSDescriptives(sInFile, sSaveFile)
        StatsJobFinished(sSaveFile)
    End Sub

    ''' <summary>
    ''' The order of the two prompts matters: the first file chosen is passed as the first argument
    ''' and also names the reported result.
    ''' </summary>
    Private Sub mnuStatsCorrelateJournalIssues_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStatsCorrelateJournalIssues.Click
        Dim sMendeleyFile As String = s_StatsAskOpenFile("Select the Mendeley file of journal issues")
        If sMendeleyFile = "" Then Exit Sub
        Dim sScopusFile As String = s_StatsAskOpenFile("Select the Scopus file with the same articles")
        If sScopusFile = "" Then Exit Sub
        Stats.CorrelateJournalIssuesByDate(sMendeleyFile, sScopusFile)
        ' The shown name is the first file's name after s_ChopFileNameExtension, with
        ' ScopusCor.txt appended directly and no separator added here.
        StatsJobFinished(s_ChopFileNameExtension(sMendeleyFile) & "ScopusCor.txt")
    End Sub

    ''' <summary>
    ''' Writes no output file of its own choosing: it reads one column and shows the counts in a
    ''' message box instead of calling StatsJobFinished.
    ''' </summary>
    Private Sub mnuStatsCountEmptyOrZero_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStatsCountEmptyOrZero.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select a tab-separated file")
        If sInFile = "" Then Exit Sub
        ' Only the first number typed is used; any further numbers are ignored.
        Dim iCol() As Integer = i_StatsAskNumbers("Column to count, counting from 1", "1")
        If iCol Is Nothing Then Exit Sub
        ' The same header answer is given to both counting calls so they treat the first line
        ' alike.
        Dim bSkipHeader As Boolean = MsgBox("Does the file start with a header row?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes
        ' The message below is built from these variables after both calls; iValid and iLines are
        ' passed to both of them.
        Dim iEmpty, iNonEmpty, iZeros, iPositive, iValid, iNonNull, iLines As Integer
        Stats.CountEmptyColumnsInFile(sInFile, iCol(0), bSkipHeader, iEmpty, iNonEmpty, iValid, iLines)
        Stats.CountZerosInFile(sInFile, iCol(0), bSkipHeader, iZeros, iPositive, iValid, iNonNull, iLines)
        sbrStatusBar.Text = "Finished counting column " & iCol(0)
        ' vbCrLf breaks the message into three lines: the totals, the empty counts and the zero
        ' counts.
        MsgBox("Lines: " & iLines & ", with the column: " & iValid & vbCrLf & "Empty: " & iEmpty & ", not empty: " & iNonEmpty & vbCrLf & "Zero: " & iZeros & ", positive: " & iPositive)
    End Sub


    ''' <summary>
    ''' One prompt chooses among three sorts by how many numbers are typed and whether the first is
    ''' 0. A fourth path rewrites the input file in place instead of saving a copy.
    ''' </summary>
    Private Sub mnuStatsSortFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStatsSortFile.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select the file to sort")
        If sInFile = "" Then Exit Sub
        Dim iCols() As Integer = i_StatsAskNumbers("Sort on: 0 for whole lines alphabetically, one column number (counting from 1) for whole numbers, or two column numbers for text then text", "1")
        If iCols Is Nothing Then Exit Sub
        ' AndAlso keeps the in-place question from appearing unless exactly one positive column
        ' was typed. Example: "3" asks, "0" goes straight to a whole-line sort, and "2,4" goes to
        ' the two-column text sort.
        If iCols.Length = 1 AndAlso iCols(0) > 0 AndAlso MsgBox("Sort the file itself, largest number first (No: save a sorted copy)?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            ' The header rows kept at the top default to 1; only the first number typed is used.
            Dim iHeaderRows() As Integer = i_StatsAskNumbers("Number of header rows to keep at the top", "1")
            If iHeaderRows Is Nothing Then Exit Sub
            ' The input file itself is the target here, so no save dialog is shown and the
            ' reported result is the input path.
            modSiteNameExtractionAndSiteADMs.ReorderFileByColumnNumber(sInFile, iHeaderRows(0), iCols(0))
            StatsJobFinished(sInFile)
            ' Leaving here skips the save dialog and the copy-sorting paths below.
            Exit Sub
        End If
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the sorted file as", sInFile, "_sorted.txt")
        If sSaveFile = "" Then Exit Sub
        ' A first number of 0 means whole lines sorted alphabetically, and any further numbers
        ' typed are then ignored.
        If iCols(0) = 0 Then
            Sort.ReadFileSortFileSaveFile(sInFile, sSaveFile)
        Else
            ' The header and direction questions are asked only for column sorts; the whole-line
            ' sort takes neither setting here.
            Dim bHeader As Boolean = MsgBox("Does the file start with a header row?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes
            Dim bAscending As Boolean = MsgBox("Sort in ascending order?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes
            ' Exactly one number sorts on that column as whole numbers. Two or more sort on the
            ' first two columns as text, and the rest are ignored.
            If iCols.Length = 1 Then
                Stats.SortFileOnColumnIntegers(sInFile, iCols(0), bHeader, bAscending, sSaveFile)
            Else
                Sort.SortFileOnColumnsTextText(sInFile, iCols(0), iCols(1), bHeader, bAscending, sSaveFile)
            End If
        End If
        StatsJobFinished(sSaveFile)
    End Sub

    ''' <summary>
    ''' The variant is asked for first because it decides what the three numbers mean; the same
    ''' three-number array feeds three different jobs.
    ''' </summary>
    Private Sub mnuStatsSummariseByGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStatsSummariseByGroup.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select a tab-separated file with a header row")
        If sInFile = "" Then Exit Sub
        ' The answer is matched as exact text, so " 1", "1." or a cancelled box (empty text) all
        ' fall to Case Else and leave.
        Dim sVariant As String = InputBox("Summarise by: 1 a text column, 2 two group columns, 3 a date column", "Statistics and matrices", "1")
        ' Not given a value here: each Case either assigns it or leaves the routine, so it is set
        ' before the check below.
        Dim iCols() As Integer
        Select Case sVariant
            Case "1" : iCols = i_StatsAskNumbers("First data column, last data column and text column, counting from 0", "1,1,0")
            Case "2" : iCols = i_StatsAskNumbers("Data column, first group column and second group column, counting from 0 (-1 for none)", "1,0,-1")
            Case "3" : iCols = i_StatsAskNumbers("Data column, date column (counting from 0) and date type (0 day, 1 year, 2 month)", "1,0,1")
            Case Else : Exit Sub
        End Select
        ' Every variant reads three numbers, so a shorter answer ends the job.
        If iCols Is Nothing OrElse iCols.Length < 3 Then Exit Sub
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the summary as", sInFile, "_summary.txt")
        If sSaveFile = "" Then Exit Sub
        ' The variant is matched again after the save dialog, so the -1 question is only asked
        ' once an output file is chosen.
        Select Case sVariant
            ' The -1 rule is asked inside the argument list, so its box appears just before the
            ' job starts.
            Case "1" : Stats.SummariseColsByCol(sInFile, iCols(0), iCols(1), iCols(2), i_StatsAskMinus1Rule(), sSaveFile)
            Case "2" : Stats.SummariseByColsAB(sInFile, iCols(0), iCols(1), iCols(2), i_StatsAskMinus1Rule(), sSaveFile)
            ' The date variant uses a yes/no for -1 instead of the three-way rule, and passes two
            ' fixed True arguments.
            Case "3" : Stats.SummariseByDate(sInFile, iCols(0), iCols(1), iCols(2), b_StatsAskMinus1IsZero(), True, True, sSaveFile)
        End Select
        StatsJobFinished(sSaveFile)
    End Sub

    ''' <summary>
    ''' Asks how a value of -1 in the data is taken: 1 ignored as missing, 0 as zero, -1 kept.
    ''' </summary>
    Private Function i_StatsAskMinus1Rule() As Integer
        ' Val of the answer is rounded to a whole number. A cancelled box returns "", and Val("")
        ' is 0, so cancelling means "count -1 as zero" rather than the default of 1.
        Return CInt(Val(InputBox("A value of -1 is missing data: 1 to ignore it, 0 to count it as zero, -1 to keep it", "Statistics and matrices", "1")))
    End Function

    ''' <summary>
    ''' Yes/no version used by the date and correlation jobs: Yes gives True and any other answer
    ''' gives False.
    ''' </summary>
    Private Function b_StatsAskMinus1IsZero() As Boolean
        Return MsgBox("Count a value of -1 as zero?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes
    End Function

    ''' <summary>
    ''' A fourth number switches from grouping by text to grouping by date, with that number as the
    ''' date type. Example: "1,2,0" correlates columns 1 and 2 by the text in column 0, while
    ''' "1,2,0,1" groups column 0 as years.
    ''' </summary>
    Private Sub mnuStatsCorrelateByGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStatsCorrelateByGroup.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select a tab-separated file with a header row")
        If sInFile = "" Then Exit Sub
        Dim iCols() As Integer = i_StatsAskNumbers("First data column, second data column and group column, counting from 0; add the date type (0 day, 1 year, 2 month) if the group column holds dates", "1,2,0")
        If iCols Is Nothing OrElse iCols.Length < 3 Then Exit Sub
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the correlations as", sInFile, "_correlations.txt")
        If sSaveFile = "" Then Exit Sub
        If iCols.Length > 3 Then
            Stats.CorrelateByDate(sInFile, iCols(0), iCols(1), iCols(2), iCols(3), b_StatsAskMinus1IsZero(), sSaveFile)
        Else
            Stats.CorrelateByText(sInFile, iCols(0), iCols(1), iCols(2), b_StatsAskMinus1IsZero(), sSaveFile)
        End If
        StatsJobFinished(sSaveFile)
    End Sub

    ''' <summary>
    ''' Takes several summary files at once; the prompt is the only statement here of what their
    ''' names must contain.
    ''' </summary>
    Private Sub mnuStatsEffectSizesByGender_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStatsEffectSizesByGender.Click
        Dim sFiles() As String = s_StatsAskOpenFiles("Select the summary-by-date files (group, M or F, and field in their names)", True)
        If sFiles Is Nothing Then Exit Sub
        ' The ending has no extension, and the title says a group's name is added to it, so the
        ' chosen name acts as a base rather than one finished file name.
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the effect sizes as (a group's name is added)", sFiles(0), "_effects")
        If sSaveFile = "" Then Exit Sub
        Stats.SummariseByDateWithEffectSizes(sFiles, sSaveFile)
        StatsJobFinished(sSaveFile)
    End Sub

    ''' <summary>
    ''' The columns are passed on as the raw typed text and are not parsed into numbers as in most
    ''' other handlers, so this handler does no checking of the list.
    ''' </summary>
    Private Sub mnuStatsGeometricMeansOfFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStatsGeometricMeansOfFiles.Click
        Dim sFiles() As String = s_StatsAskOpenFiles("Select the tab-separated files with the same header row", True)
        If sFiles Is Nothing Then Exit Sub
        Dim sCols As String = InputBox("Columns, counting from 1 (e.g. 3,5)", "Statistics and matrices", "2")
        ' Only an empty answer, which includes Cancel, stops here.
        If sCols = "" Then Exit Sub
        Dim sSaveFile As String = s_StatsAskSaveFile("Add the geometric means to", sFiles(0), "_geomeans.txt")
        If sSaveFile = "" Then Exit Sub
        Stats.GeometricMeanAllFiles(sFiles, sCols, sSaveFile)
        StatsJobFinished(sSaveFile)
    End Sub

    ''' <summary>
    ''' The prompt asks for a file already sorted by its group column; this handler does no sorting.
    ''' </summary>
    Private Sub mnuStatsProportionNonzero_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStatsProportionNonzero.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select a tab-separated file with a header row, sorted by its group column")
        If sInFile = "" Then Exit Sub
        ' The group column comes first, then the first and last of the number columns, all
        ' counting from 0.
        Dim iCols() As Integer = i_StatsAskNumbers("Group column, first and last number columns, counting from 0", "0,1,2")
        If iCols Is Nothing OrElse iCols.Length < 3 Then Exit Sub
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the shares as", sInFile, "_nonzero.txt")
        If sSaveFile = "" Then Exit Sub
        Stats.ProportionNonzeroColsNMbyA(sInFile, iCols(0), iCols(1), iCols(2), sSaveFile)
        StatsJobFinished(sSaveFile)
    End Sub

    ''' <summary>
    ''' The number of typed numbers chooses the job: one gives a single pooled ranking, and two or
    ''' more give tables by year, using the second number as the year column.
    ''' </summary>
    Private Sub mnuStatsRankIndicatorInFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStatsRankIndicatorInFiles.Click
        Dim sFiles() As String = s_StatsAskOpenFiles("Select the tab-separated files with a header row", True)
        If sFiles Is Nothing Then Exit Sub
        Dim iCols() As Integer = i_StatsAskNumbers("Indicator column, and the year column for a table a year (counting from 0)", "1")
        If iCols Is Nothing Then Exit Sub
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the ranking as", sFiles(0), "_ranks.txt")
        If sSaveFile = "" Then Exit Sub
        ' Only the by-year variant is also given the form.
        If iCols.Length > 1 Then
            Stats.RankIndicatorInMultipleFilesAndReportPercentilesByYear(sFiles, iCols(0), iCols(1), sSaveFile, Me)
        Else
            Stats.RankIndicatorInMultipleFilesAndReportPercentiles(sFiles, iCols(0), sSaveFile)
        End If
        StatsJobFinished(sSaveFile)
    End Sub

    ''' <summary>
    ''' Like the share job, this expects the file to be sorted, here by its main column, and does no
    ''' sorting itself.
    ''' </summary>
    Private Sub mnuStatsWeightedTally_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStatsWeightedTally.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select a tab-separated file with a header row, sorted by its main column")
        If sInFile = "" Then Exit Sub
        Dim iCols() As Integer = i_StatsAskNumbers("Main column, secondary column and weights column, counting from 0", "0,1,2")
        If iCols Is Nothing OrElse iCols.Length < 3 Then Exit Sub
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the tally as", sInFile, "_tally.txt")
        If sSaveFile = "" Then Exit Sub
        Stats.CountWeightedEntriesByCol(sInFile, iCols(0), iCols(1), iCols(2), sSaveFile)
        StatsJobFinished(sSaveFile)
    End Sub

    ''' <summary>
    ''' The three columns are given in the order row, column, data, counting from 0.
    ''' </summary>
    Private Sub mnuStatsCrossTabulate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStatsCrossTabulate.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select a tab-separated file with a header row")
        If sInFile = "" Then Exit Sub
        Dim iCols() As Integer = i_StatsAskNumbers("Row column, column column and data column, counting from 0", "0,1,2")
        If iCols Is Nothing OrElse iCols.Length < 3 Then Exit Sub
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the cross-tabulation as", sInFile, "_crosstab.txt")
        If sSaveFile = "" Then Exit Sub
        Stats.CrossTabulateThreeCols(sInFile, iCols(0), iCols(1), iCols(2), sSaveFile)
        StatsJobFinished(sSaveFile)
    End Sub

    ''' <summary>
    ''' The chosen file only fixes the folder and the default pattern; the folder and pattern are
    ''' what the job is given.
    ''' </summary>
    Private Sub mnuStatsCorrelateColumnsInFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStatsCorrelateColumnsInFolder.Click
        Dim sAnyFile As String = s_StatsAskOpenFile("Select any of the tab-separated files in the folder")
        If sAnyFile = "" Then Exit Sub
        ' The default pattern is built from the chosen file's extension: data.txt gives *.txt.
        Dim sPattern As String = InputBox("Files to include", "Statistics and matrices", "*" & IO.Path.GetExtension(sAnyFile))
        If sPattern = "" Then Exit Sub
        Dim sCols As String = InputBox("Columns to correlate, counting from 1 (e.g. 3,4,5)", "Statistics and matrices", "1,2")
        If sCols = "" Then Exit Sub
        ' Five numbers: iYears(0) is the date or year column, iYears(1) the first year, iYears(2)
        ' the last year, iYears(3) the abstract column and iYears(4) its minimum length. Example:
        ' "4,2010,2015,6,100" asks for years 2010 to 2015 and abstracts in column 6 of at least
        ' 100, as the prompt describes.
        Dim iYears() As Integer = i_StatsAskNumbers("Date or year column (counting from 0), first and last year (0 for no limit), abstract column (counting from 0) and its minimum length (0 for no minimum)", "0,0,0,0,0")
        ' All five numbers are read below, so fewer is treated as a cancel.
        If iYears Is Nothing OrElse iYears.Length < 5 Then Exit Sub
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the correlations as", sAnyFile, "_correlations.txt")
        If sSaveFile = "" Then Exit Sub
        ' Asked last, so a cancelled save never reaches this question.
        Dim bSubfolders As Boolean = MsgBox("Also the files in its subfolders?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes
        ' The call interleaves the answers: the three year numbers, then the column text, then the
        ' two abstract numbers. The count it returns is shown in the finished message.
        Dim iFiles As Integer = Stats.i_CorrelateFileColumnsAllFiles(IO.Path.GetDirectoryName(sAnyFile), sPattern, iYears(0), iYears(1), iYears(2), sCols, iYears(3), iYears(4), bSubfolders, sSaveFile, Me)
        StatsJobFinished(iFiles & " files: " & sSaveFile)
    End Sub

    ''' <summary>
    ''' Parses its own answer instead of using i_StatsAskNumbers, because the second value is read
    ''' with Val as a Double and is not rounded.
    ''' </summary>
    Private Sub mnuStatsAverageRatersAndCorrelate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStatsAverageRatersAndCorrelate.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select the tab-separated file of scores (headings repeat for each group of raters; the last column is the target)")
        If sInFile = "" Then Exit Sub
        Dim sAnswer As String = InputBox("First rater column (counting from 0), and the value of missing scores", "Statistics and matrices", "1,-1")
        If sAnswer = "" Then Exit Sub
        ' The first piece is the first rater column and the last piece is the missing-score value.
        ' Example: "1,-1" gives column 1 and -1, while a single "3" gives 3 for both, since the
        ' first and last piece are then the same.
        Dim sParts() As String = sAnswer.Split(","c)
        Stats.RandomlyAverageColumnsAndCorrelateInGroups(sInFile, CInt(Val(sParts(0))), Val(sParts(sParts.Length - 1)), Me)
        ' <heading> is shown exactly as written; it is not replaced by any real name here.
        StatsJobFinished(s_ChopFileNameExtension(sInFile) & "_<heading>_corrs.txt")
    End Sub

    Private Sub mnuStatsAveragePerLabel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStatsAveragePerLabel.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select a tab-separated file of values and whole-number labels (such as years)")
        If sInFile = "" Then Exit Sub
        ' A bin size of 1 keeps each label separate. The default 1,0,1 reads data from column 1
        ' and labels from column 0.
        Dim iCols() As Integer = i_StatsAskNumbers("Data column, label column (counting from 0) and bin size (1 for each label)", "1,0,1")
        If iCols Is Nothing OrElse iCols.Length < 3 Then Exit Sub
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the averages as", sInFile, "_averages.txt")
        If sSaveFile = "" Then Exit Sub
        Stats.CalculateDataAveragePerLabelAnd95Limits(sInFile, iCols(0), iCols(1), iCols(2), sSaveFile)
        StatsJobFinished(sSaveFile)
    End Sub

    ''' <summary>
    ''' The value column here counts from 1, unlike most column prompts in this menu.
    ''' </summary>
    Private Sub mnuMatricesLinkListToPajek_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMatricesLinkListToPajek.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select the tab-separated link list: source, target, value")
        If sInFile = "" Then Exit Sub
        Dim iCol() As Integer = i_StatsAskNumbers("Value column, counting from 1", "3")
        If iCol Is Nothing Then Exit Sub
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the Pajek network as", sInFile, ".net")
        If sSaveFile = "" Then Exit Sub
        ' Asked after the save dialog, so a cancelled save never shows this question.
        Dim bSkipFirst As Boolean = MsgBox("Does the file start with a header row?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes
        Matrices.ConvertColumnsToPajek(sInFile, iCol(0), sSaveFile, bSkipFirst)
        StatsJobFinished(sSaveFile)
    End Sub

    ''' <summary>
    ''' The filter text may be blank, which the prompt says means all items; a cancelled box gives
    ''' the same blank.
    ''' </summary>
    Private Sub mnuMatricesCoOccurrenceToPajek_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMatricesCoOccurrenceToPajek.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select the tab-separated file: the items on each line are linked")
        If sInFile = "" Then Exit Sub
        Dim sMustContain As String = InputBox("Only items whose names contain this text (blank for all)", "Statistics and matrices", "")
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the Pajek network as", sInFile, ".net")
        If sSaveFile = "" Then Exit Sub
        ' Set to "" before the call and then passed in. The finished message is shown only when
        ' sMsg comes back non-empty, and then with that text after the path.
        Dim sMsg As String = ""
        Matrices.ConvertSourceTargetListColsToPajek(sInFile, sMustContain, sSaveFile, sMsg)
        If sMsg <> "" Then StatsJobFinished(sSaveFile & " " & sMsg)
    End Sub

    ''' <summary>
    ''' Two outputs are needed, so two save dialogs are shown in turn. Cancelling the second leaves
    ''' before the job runs, even though the first name was already chosen.
    ''' </summary>
    Private Sub mnuMatricesMatrixToPajek_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMatricesMatrixToPajek.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select the matrix file: a header of column labels, then a label and values on each row")
        If sInFile = "" Then Exit Sub
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the Pajek network with scaled line widths as", sInFile, "_normalised.net")
        If sSaveFile = "" Then Exit Sub
        Dim sRawFile As String = s_StatsAskSaveFile("Save the Pajek network with the actual counts as", sInFile, "_raw.net")
        If sRawFile = "" Then Exit Sub
        Matrices.ConvertMatrixToPajekNetwork(sInFile, sSaveFile, sRawFile)
        StatsJobFinished(sSaveFile)
    End Sub

    ''' <summary>
    ''' Like the matrix job, this asks for both output names before running, so the job is always
    ''' called with two paths.
    ''' </summary>
    Private Sub mnuMatricesRemoveIsolates_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMatricesRemoveIsolates.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select a Pajek network file")
        If sInFile = "" Then Exit Sub
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the network without unconnected nodes as", sInFile, "_connected.net")
        If sSaveFile = "" Then Exit Sub
        Dim sRemovedFile As String = s_StatsAskSaveFile("Save the list of removed nodes as", sInFile, "_removed.txt")
        If sRemovedFile = "" Then Exit Sub
        Matrices.RemoveUnconnectedNodesFromPajek(sInFile, sSaveFile, sRemovedFile)
        StatsJobFinished(sSaveFile)
    End Sub

    ''' <summary>
    ''' The site-site file name is always asked for. A Yes adds a site-page file and switches to the
    ''' job named for keeping duplicates.
    ''' </summary>
    Private Sub mnuSitesLinkStructureToADM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSitesLinkStructureToADM.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select a link structure file (page lines, then tab-indented link lines)")
        If sInFile = "" Then Exit Sub
        Dim sSiteFile As String = s_StatsAskSaveFile("Save the site-site link file as", sInFile, "_sitesite.txt")
        If sSiteFile = "" Then Exit Sub
        ' Yes leads to a second save dialog and the two-file job; No calls the single-file job
        ' with only the site-site name.
        If MsgBox("Also save a site-page link file, keeping duplicate links and site self-links?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            Dim sPageFile As String = s_StatsAskSaveFile("Save the site-page link file as", sInFile, "_sitepage.txt")
            If sPageFile = "" Then Exit Sub
            modSiteNameExtractionAndSiteADMs.LoadAndSaveLinkStructureFileSiteSiteADMandSitePageADMWithDuplicates(sInFile, sSiteFile, sPageFile)
        Else
            modSiteNameExtractionAndSiteADMs.LoadAndSaveLinkStructureFileExcludingSiteSelfLinksSiteADM(sInFile, sSiteFile)
        End If
        StatsJobFinished(sSiteFile)
    End Sub

    ''' <summary>
    ''' One site list serves two jobs: with Yes it lists the only sites to keep, and with No the
    ''' prompt says it lists sites to ignore while duplicate links are dropped.
    ''' </summary>
    Private Sub mnuSitesFilterLinkStructure_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSitesFilterLinkStructure.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select a link structure file")
        If sInFile = "" Then Exit Sub
        Dim sListFile As String = s_StatsAskOpenFile("Select the list of sites, one a line (sites to ignore, or the only sites to keep)")
        If sListFile = "" Then Exit Sub
        ' The whole list file is read once here just to count its lines, so the array below can be
        ' sized.
        Dim iListCount As Integer = IO.File.ReadAllLines(sListFile).Length
        ' Dim sList(n) in VB makes indexes 0 to n, so the array has one slot more than the line
        ' count.
        Dim sList(iListCount) As String
        ' The array and the count go to the loader together, and both are then passed on to the
        ' chosen job.
        modSiteNameExtractionAndSiteADMs.LoadFileIntoArray(sListFile, sList, iListCount, 1)
        If MsgBox("Keep only the listed sites (No: drop duplicate links and links to the listed sites)?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            Dim sLinksFile As String = s_StatsAskSaveFile("Save the links among the listed sites as", sInFile, "_listed.txt")
            If sLinksFile = "" Then Exit Sub
            ' Besides the chosen file, two more names are formed from it, ending _outlinks.txt and
            ' _inlinks.txt, so one dialog names three outputs.
            modSiteNameExtractionAndSiteADMs.LoadLinkStructureFileAndSaveOnlyListedSitesAndListedLinks(sInFile, sLinksFile, s_ChopFileNameExtension(sLinksFile) & "_outlinks.txt", s_ChopFileNameExtension(sLinksFile) & "_inlinks.txt", sList, iListCount)
            StatsJobFinished(sLinksFile)
        Else
            Dim sSaveFile As String = s_StatsAskSaveFile("Save the link structure file as", sInFile, "_filtered.txt")
            If sSaveFile = "" Then Exit Sub
            modSiteNameExtractionAndSiteADMs.LoadAndSaveLinkStructureFileAfterRemovingDuplicates(sInFile, sSaveFile, sList, iListCount)
            StatsJobFinished(sSaveFile)
        End If
    End Sub

    ''' <summary>
    ''' Asks for two outputs, then the input is passed a second time to count its source pages just
    ''' for the finished message.
    ''' </summary>
    Private Sub mnuSitesCountLinkSourcesAndTargets_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSitesCountLinkSourcesAndTargets.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select a link structure file")
        If sInFile = "" Then Exit Sub
        Dim sSourcesFile As String = s_StatsAskSaveFile("Save the link sources and their counts as", sInFile, "_sources.txt")
        If sSourcesFile = "" Then Exit Sub
        Dim sTargetsFile As String = s_StatsAskSaveFile("Save the link targets and their counts as", sInFile, "_targets.txt")
        If sTargetsFile = "" Then Exit Sub
        modSiteNameExtractionAndSiteADMs.CountSourcesAndTargetsOfLinksFromLinkStructureFile(sInFile, sSourcesFile, sTargetsFile)
        ' The page count is computed inside the message text, after the main job has run.
        StatsJobFinished(sSourcesFile & " (" & modSiteNameExtractionAndSiteADMs.i_CountSourcePagesInLinkStructureFile(sInFile) & " pages)")
    End Sub

    ''' <summary>
    ''' The prompt says the link lines come before their page line in this input.
    ''' </summary>
    Private Sub mnuSitesLinkStructureToSourceTargetList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSitesLinkStructureToSourceTargetList.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select a link structure file (link lines before their page line)")
        If sInFile = "" Then Exit Sub
        ' The text may be left blank, and a cancelled box gives the same blank; either way the job
        ' still runs.
        Dim sPattern As String = InputBox("Only links containing this text", "Statistics and matrices", "")
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the source-target list as", sInFile, "_sourcetarget.txt")
        If sSaveFile = "" Then Exit Sub
        ADM_Processing.LSFMakeSourceTabTargetList(sInFile, sPattern, sSaveFile)
        StatsJobFinished(sSaveFile)
    End Sub

    ''' <summary>
    ''' One input file feeds three jobs chosen by a typed number. Any other answer, including
    ''' Cancel, matches no Case, and the routine ends with no message.
    ''' </summary>
    Private Sub mnuSitesUrlFrequencyTables_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSitesUrlFrequencyTables.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select a URL list, or a file of URLs and their frequencies")
        If sInFile = "" Then Exit Sub
        Dim sVariant As String = InputBox("1 ranked tables of pages, domains, sites, second- and top-level domains from a URL list; 2 a URL-frequency file summed by domain, site, STLD or TLD; 3 URLs in any text counted", "Statistics and matrices", "1")
        Select Case sVariant
            Case "1"
                ' This variant asks for no save file: the output base is formed from the input,
                ' and the finished message names only the .sites.txt result.
                modSiteNameExtractionAndSiteADMs.SummariseSitesAndTLDFrequenciesFromURLList(sInFile, s_ChopFileNameExtension(sInFile))
                StatsJobFinished(s_ChopFileNameExtension(sInFile) & ".sites.txt")
            Case "2"
                ' Only the first number is used, 1 to 4 as listed in the prompt.
                Dim iADM() As Integer = i_StatsAskNumbers("Sum by: 1 domain, 2 site, 3 second-level domain, 4 top-level domain", "2")
                If iADM Is Nothing Then Exit Sub
                Dim sSaveFile As String = s_StatsAskSaveFile("Save the frequencies as", sInFile, "_adm.txt")
                If sSaveFile = "" Then Exit Sub
                modSiteNameExtractionAndSiteADMs.ConvertURLFrequenciesIntoADMFrequencies(sInFile, iADM(0), sSaveFile)
                StatsJobFinished(sSaveFile)
            Case "3"
                Dim sStart As String = InputBox("Count URLs starting with", "Statistics and matrices", "http://")
                If sStart = "" Then Exit Sub
                ' A blank answer means no cut at a text, and a length of 0 in the next prompt
                ' means no cut by length, so both cuts can be used together.
                Dim sTruncate As String = InputBox("Cut each URL at this text (blank for none)", "Statistics and matrices", "")
                Dim iLength() As Integer = i_StatsAskNumbers("Cut each URL to this many characters (0 for no cut)", "0")
                If iLength Is Nothing Then Exit Sub
                Dim sSaveFile As String = s_StatsAskSaveFile("Save the URL frequencies as", sInFile, "_urlfreq.txt")
                If sSaveFile = "" Then Exit Sub
                ' Asked last, after the save dialog; Yes gives True.
                Dim bRemoveSpaces As Boolean = MsgBox("Remove spaces from the URLs?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes
                ADM_Processing.MakeFrequencyTableFromURLs(sInFile, sStart, sTruncate, iLength(0), bRemoveSpaces, sSaveFile)
                StatsJobFinished(sSaveFile)
        End Select
    End Sub

    ''' <summary>
    ''' The prompts describe different layouts for the two inputs, so the order in which they are
    ''' chosen matters.
    ''' </summary>
    Private Sub mnuSitesCompareFrequencySummaries_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSitesCompareFrequencySummaries.Click
        Dim sFile1 As String = s_StatsAskOpenFile("Select the first frequency summary (a header, then count, weight and name)")
        If sFile1 = "" Then Exit Sub
        Dim sFile2 As String = s_StatsAskOpenFile("Select the second frequency summary (a header, then count and name)")
        If sFile2 = "" Then Exit Sub
        ' Only the first number is used as the smallest frequency to report; the default is 0.
        Dim iMin() As Integer = i_StatsAskNumbers("Smallest frequency to report", "0")
        If iMin Is Nothing Then Exit Sub
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the comparison as", sFile1, "_comparison.txt")
        If sSaveFile = "" Then Exit Sub
        modSiteNameExtractionAndSiteADMs.MakeComparativeFrequencySummaryFile(sFile1, sFile2, sSaveFile, iMin(0))
        StatsJobFinished(sSaveFile)
    End Sub

    ''' <summary>
    ''' One yes/no picks both the job and, through If, the default ending, so the proposed name
    ''' matches the kind of annotation.
    ''' </summary>
    Private Sub mnuSitesAnnotateUrlList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSitesAnnotateUrlList.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select a URL or domain list (URL in the first column)")
        If sInFile = "" Then Exit Sub
        Dim bTLDs As Boolean = MsgBox("Add the top-level domains (No: the path lengths)?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the annotated list as", sInFile, If(bTLDs, "_tlds.txt", "_pathlengths.txt"))
        If sSaveFile = "" Then Exit Sub
        If bTLDs Then
            modSiteNameExtractionAndSiteADMs.ExtractTLDsAndSTLDsFromURLsOrDomains(sInFile, sSaveFile)
        Else
            modSiteNameExtractionAndSiteADMs.RecordURLStatsFromList(sInFile, sSaveFile)
        End If
        StatsJobFinished(sSaveFile)
    End Sub

    ''' <summary>
    ''' A two-step task behind one menu item: first make the searches, then later feed their results
    ''' back together with the same domain list.
    ''' </summary>
    Private Sub mnuSitesColinkAnalysis_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSitesColinkAnalysis.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select the domain list, one domain a line")
        If sInFile = "" Then Exit Sub
        If MsgBox("Make the colink searches (No: make the colink matrix from the searches' results)?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            Dim sSaveFile As String = s_StatsAskSaveFile("Save the colink searches as", sInFile, "_colinksearches.txt")
            If sSaveFile = "" Then Exit Sub
            modSiteNameExtractionAndSiteADMs.MakeColinkSearchFileFromLinkList(sInFile, sSaveFile)
            StatsJobFinished(sSaveFile)
        Else
            ' The prompt asks for the results in the order of the searches, since the domain list
            ' is passed alongside them.
            Dim sResultsFile As String = s_StatsAskOpenFile("Select the results of the colink searches, in the order of the searches")
            If sResultsFile = "" Then Exit Sub
            modSiteNameExtractionAndSiteADMs.CalculateColinkResults(sInFile, sResultsFile)
            ' The shown name is appended to the full input path, extension included: domains.txt
            ' is reported as domains.txt.colinkmatrix.txt.
            StatsJobFinished(sInFile & ".colinkmatrix.txt")
        End If
    End Sub

    ''' <summary>
    ''' Either file types or a text is added, never both: a blank file-type answer switches to
    ''' asking for text.
    ''' </summary>
    Private Sub mnuSitesAddToSearches_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSitesAddToSearches.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select the searches, one a line")
        If sInFile = "" Then Exit Sub
        ' Types are separated by |. Because Cancel also returns "", cancelling this box leads to
        ' the text question rather than out of the job.
        Dim sFileTypes As String = InputBox("File types to search for, separated by | (blank to add a text instead)", "Statistics and matrices", "pdf|doc")
        Dim sText As String = ""
        If sFileTypes = "" Then
            sText = InputBox("Text to add to the end of every search", "Statistics and matrices", "")
            ' With neither file types nor text there is nothing to add, so the job ends.
            If sText = "" Then Exit Sub
        End If
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the new searches as", sInFile, "_searches.txt")
        If sSaveFile = "" Then Exit Sub
        ' sFileTypes is tested again to pick the job, since sText is only filled on the blank-type
        ' path.
        If sFileTypes <> "" Then
            modSiteNameExtractionAndSiteADMs.ConvertSearchesToDocumentSearches(sInFile, sFileTypes, sSaveFile)
        Else
            modSiteNameExtractionAndSiteADMs.AddTextToEndOfEverySearchInFile(sInFile, sText, sSaveFile)
        End If
        StatsJobFinished(sSaveFile)
    End Sub

    ''' <summary>
    ''' Yes runs over the chosen file's folder, and No over the chosen file alone; the two finished
    ''' messages name results in different places.
    ''' </summary>
    Private Sub mnuSitesDomainInlinkSearches_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSitesDomainInlinkSearches.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select a long results file")
        If sInFile = "" Then Exit Sub
        If MsgBox("Use all the .txt files of its folder (No: this file only)?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            ' The job finds the folder at the last backslash.
            modSiteNameExtractionAndSiteADMs.SelectDomainAtRandomForEachSearchAndMakeDomainInlinkSearchAllFiles(sInFile.Replace("/", "\"))
            ' Reported as searches.txt inside the chosen file's folder: C:\r\a.txt gives
            ' C:\r\searches.txt.
            StatsJobFinished(IO.Path.Combine(IO.Path.GetDirectoryName(sInFile), "searches.txt"))
        Else
            modSiteNameExtractionAndSiteADMs.SelectDomainAtRandomForEachSearchAndMakeDomainInlinkSearch(sInFile)
            ' Here the shown name is the chopped input followed by " searches.txt", with a space.
            StatsJobFinished(s_ChopFileNameExtension(sInFile) & " searches.txt")
        End If
    End Sub

    Private Sub mnuSitesUrlCitationSearches_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSitesUrlCitationSearches.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select the URL list")
        If sInFile = "" Then Exit Sub
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the URL citation searches as", sInFile, "_citationsearches.txt")
        If sSaveFile = "" Then Exit Sub
        ' Asked after the save dialog; Yes gives True.
        Dim bRemoveHttp As Boolean = MsgBox("Remove http:// from the URLs?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes
        ADM_Processing.MakeURLCitationSearches(sInFile, bRemoveHttp, sSaveFile)
        StatsJobFinished(sSaveFile)
    End Sub

    ''' <summary>
    ''' Needs a URL list and a content file; limiting the categories by a file is optional.
    ''' </summary>
    Private Sub mnuSitesDmozCategories_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSitesDmozCategories.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select the URL list")
        If sInFile = "" Then Exit Sub
        Dim sRdfFile As String = s_StatsAskOpenFile("Select the DMOZ content RDF file")
        If sRdfFile = "" Then Exit Sub
        Dim sLimitingFile As String = ""
        ' Cancelling the category dialog leaves sLimitingFile as "", the same value as answering
        ' No.
        If MsgBox("Only categories listed in a file?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then sLimitingFile = s_StatsAskOpenFile("Select the file of categories")
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the sites and categories as", sInFile, "_dmoz.txt")
        If sSaveFile = "" Then Exit Sub
        modSiteNameExtractionAndSiteADMs.DmozMatchUrlsWithCategories(sInFile, sRdfFile, sLimitingFile, sSaveFile, Me)
        StatsJobFinished(sSaveFile)
    End Sub

    Private Sub mnuSitesMatchDomainNames_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSitesMatchDomainNames.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select the long results file")
        If sInFile = "" Then Exit Sub
        Dim sDomainFile As String = s_StatsAskOpenFile("Select the file of domain names")
        If sDomainFile = "" Then Exit Sub
        ' Each number is 0 or 1, as the prompt says: first the host column in the results, then
        ' the domain column in the domain file.
        Dim iCols() As Integer = i_StatsAskNumbers("Column of the host in the results and of the domain in the domain file (0 or 1)", "0,0")
        ' Both numbers are read, so a single number is treated as a cancel.
        If iCols Is Nothing OrElse iCols.Length < 2 Then Exit Sub
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the matched results as", sInFile, "_matched.txt")
        If sSaveFile = "" Then Exit Sub
        ' Two outputs, for matched and unmatched lines; both names are required before the job
        ' starts.
        Dim sNoMatchFile As String = s_StatsAskSaveFile("Save the results without a match as", sInFile, "_unmatched.txt")
        If sNoMatchFile = "" Then Exit Sub
        ' Asked after both save dialogs; Yes gives True.
        Dim bCopyLine As Boolean = MsgBox("Add the whole domain file line to each match?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes
        modSiteNameExtractionAndSiteADMs.CopyLongResultsWhenMatchDomainNames(sInFile, sDomainFile, iCols(0), iCols(1), bCopyLine, sSaveFile, sNoMatchFile, Me)
        StatsJobFinished(sSaveFile)
    End Sub

    Private Sub mnuSitesCopyLinesContainingText_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSitesCopyLinesContainingText.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select a text file")
        If sInFile = "" Then Exit Sub
        ' Cancel and a blank answer both end the job.
        Dim sText As String = InputBox("Copy the lines containing", "Statistics and matrices", "")
        If sText = "" Then Exit Sub
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the lines as", sInFile, "_matching.txt")
        If sSaveFile = "" Then Exit Sub
        ' The job takes an Integer rather than a Boolean, so Yes becomes 1 and No becomes 0.
        Dim iAtEnd As Integer = If(MsgBox("Must the text end just before the first tab?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes, 1, 0)
        modSiteNameExtractionAndSiteADMs.CopyLinesInFileContainingText(sInFile, sSaveFile, sText, iAtEnd)
        StatsJobFinished(sSaveFile)
    End Sub

    ''' <summary>
    ''' No save dialog is shown; the finished message names a log formed from the input's chopped
    ''' name.
    ''' </summary>
    Private Sub mnuSitesRemoveSpam_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSitesRemoveSpam.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select the long results file")
        If sInFile = "" Then Exit Sub
        ' The default is the input's chopped name. A blank answer or Cancel is not stopped here,
        ' and the "" is passed on as the base.
        Dim sBase As String = InputBox("Base name of the spam list (<base>spam.txt; blank for the built-in list)", "Statistics and matrices", s_ChopFileNameExtension(sInFile))
        modSiteNameExtractionAndSiteADMs.RemoveSpamFromLongResultsFile(sBase, sInFile)
        StatsJobFinished(s_ChopFileNameExtension(sInFile) & "_spam.log")
    End Sub

    ''' <summary>
    ''' The prompt says records are decided by ID, so both a text column and an ID column are
    ''' required.
    ''' </summary>
    Private Sub mnuLanguageSplitByWordLists_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLanguageSplitByWordLists.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select the tab-separated file of texts (such as comments)")
        If sInFile = "" Then Exit Sub
        Dim iCols() As Integer = i_StatsAskNumbers("Text column and ID column, counting from 0 (records are decided by ID)", "1,0")
        ' Both numbers are read, so a single number is treated as a cancel.
        If iCols Is Nothing OrElse iCols.Length < 2 Then Exit Sub
        ' Both word lists are comma-separated, and a blank answer is passed on as it is, with no
        ' check here.
        Dim sEnglish As String = InputBox("English words, separated by commas", "Statistics and matrices", "the,and,is,of")
        Dim sForeign As String = InputBox("Words of other languages, separated by commas", "Statistics and matrices", "el,la,der,und,le,et")
        Dim sEnglishFile As String = s_StatsAskSaveFile("Save the English records as", sInFile, "_english.txt")
        If sEnglishFile = "" Then Exit Sub
        Dim sForeignFile As String = s_StatsAskSaveFile("Save the other records as", sInFile, "_foreign.txt")
        If sForeignFile = "" Then Exit Sub
        LanguageClassification.LanguageID(sInFile, iCols(0), iCols(1), sEnglish, sForeign, sEnglishFile, sForeignFile)
        StatsJobFinished(sEnglishFile)
    End Sub

    ''' <summary>
    ''' A single input and output; the form is passed as well.
    ''' </summary>
    Private Sub mnuLanguageClassifyLongResults_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLanguageClassifyLongResults.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select the long results file")
        If sInFile = "" Then Exit Sub
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the lines with their language as", sInFile, "_language.txt")
        If sSaveFile = "" Then Exit Sub
        LanguageClassification.ClassifyLongResultsFileLanguage(sInFile, sSaveFile, Me)
        StatsJobFinished(sSaveFile)
    End Sub

    ''' <summary>
    ''' Two inputs and five numbers, then a yes/no picks the most tweeted or random pictures. Both
    ''' jobs take the same arguments.
    ''' </summary>
    Private Sub mnuImagesPicturesWebpage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuImagesPicturesWebpage.Click
        Dim sPicLog As String = s_StatsAskOpenFile("Select the picture log (<base>_piclog.txt)")
        If sPicLog = "" Then Exit Sub
        Dim sTweets As String = s_StatsAskOpenFile("Select the tweets file")
        If sTweets = "" Then Exit Sub
        ' Element 0 is how many pictures to show; elements 1 to 4 are the tweet, date, author URL
        ' and author name columns, counting from 1.
        Dim iNumbers() As Integer = i_StatsAskNumbers("Number of pictures, then the tweet, date, author URL and author name columns of the tweets file (counting from 1)", "20,1,2,3,4")
        If iNumbers Is Nothing OrElse iNumbers.Length < 5 Then Exit Sub
        If MsgBox("The most tweeted pictures (No: random pictures)?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            Images.MakeTopNPicsWebpage(sPicLog, sTweets, iNumbers(0), iNumbers(1), iNumbers(2), iNumbers(3), iNumbers(4), Me)
        Else
            Images.MakeRandNPicsWebpage(sPicLog, sTweets, iNumbers(0), iNumbers(1), iNumbers(2), iNumbers(3), iNumbers(4), Me)
        End If
        ' The finished message shows the chopped log name followed by the literal " ... .html", a
        ' pattern rather than an exact path.
        StatsJobFinished(s_ChopFileNameExtension(sPicLog) & " ... .html")
    End Sub

    ''' <summary>
    ''' The count returned by the job is put in front of the path in the finished message.
    ''' </summary>
    Private Sub mnuImagesListForClassification_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuImagesListForClassification.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select a picture web page made by this program")
        If sInFile = "" Then Exit Sub
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the list of pictures as", sInFile, "_pictures.txt")
        If sSaveFile = "" Then Exit Sub
        Dim iCount As Integer = Images.i_MakeListOfImagesInTextFileForClassifications(sInFile, sSaveFile)
        StatsJobFinished(iCount & " pictures: " & sSaveFile)
    End Sub

    ''' <summary>
    ''' The chosen image only gives the folder; the folder path is what the job receives.
    ''' </summary>
    Private Sub mnuImagesFindDuplicates_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuImagesFindDuplicates.Click
        Dim sAnyFile As String = s_StatsAskOpenFile("Select any image in the folder")
        If sAnyFile = "" Then Exit Sub
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the list of identical images as", sAnyFile, "_duplicates.txt")
        If sSaveFile = "" Then Exit Sub
        Images.IdentifyDuplicateSavedPictures(IO.Path.GetDirectoryName(sAnyFile), sSaveFile, Me)
        StatsJobFinished(sSaveFile)
    End Sub

    ''' <summary>
    ''' One image, four transforms chosen by a typed number. The settings for each transform are
    ''' asked for only after the save dialog.
    ''' </summary>
    Private Sub mnuImagesTransform_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuImagesTransform.Click
        Dim sInFile As String = s_StatsAskOpenFile("Select an image")
        If sInFile = "" Then Exit Sub
        Dim sVariant As String = InputBox("1 resize by a scale, 2 resize to a width and height, 3 invert the colours, 4 find the edges", "Statistics and matrices", "1")
        ' A string check: the answer must be one character from "1" to "4". Example: "" is below
        ' "1", "5" is above "4", and "12" is longer than one character, so all three leave here.
        If sVariant < "1" OrElse sVariant > "4" OrElse sVariant.Length <> 1 Then Exit Sub
        ' Keeps the input's extension: cat.png proposes cat_new.png.
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the new image as", sInFile, "_new" & IO.Path.GetExtension(sInFile))
        If sSaveFile = "" Then Exit Sub
        Select Case sVariant
            ' The scale is read with Val, so a cancelled box gives 0.
            Case "1" : Images.ResizeImage(sInFile, CSng(Val(InputBox("Scale (such as 0.5)", "Statistics and matrices", "0.5"))), sSaveFile)
            Case "2"
                Dim iWidth, iHeight As Integer
                ' The current size becomes the default answer, so pressing OK without changes
                ' keeps the same width and height.
                Images.GetImageDimentions(sInFile, iWidth, iHeight)
                Dim iSize() As Integer = i_StatsAskNumbers("Width and height in pixels", iWidth & "," & iHeight)
                ' Both numbers are used, so fewer ends the job, even though the save file was
                ' already chosen.
                If iSize Is Nothing OrElse iSize.Length < 2 Then Exit Sub
                Images.ResizeImage(sInFile, iSize(0), iSize(1), sSaveFile)
            Case "3" : Images.InvertImage(sInFile, sSaveFile)
            ' The threshold is rounded with CInt, so a cancelled box gives 0.
            Case "4" : Images.ImageEdgeDetection(sInFile, CInt(Val(InputBox("Smallest colour difference to keep as an edge (0 to 765)", "Statistics and matrices", "100"))), sSaveFile)
        End Select
        StatsJobFinished(sSaveFile)
    End Sub

    ''' <summary>
    ''' The prompt says every file in the chosen image's folder is averaged into one image of the
    ''' typed size.
    ''' </summary>
    Private Sub mnuImagesAverageFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuImagesAverageFolder.Click
        Dim sAnyFile As String = s_StatsAskOpenFile("Select any image in the folder (all its files are averaged)")
        If sAnyFile = "" Then Exit Sub
        Dim iSize() As Integer = i_StatsAskNumbers("Width and height of the average image in pixels", "100,100")
        If iSize Is Nothing OrElse iSize.Length < 2 Then Exit Sub
        ' The proposed ending is .bmp, whatever the input's type.
        Dim sSaveFile As String = s_StatsAskSaveFile("Save the average image as", sAnyFile, "_average.bmp")
        If sSaveFile = "" Then Exit Sub
        Images.AverageImagesInFolder(IO.Path.GetDirectoryName(sAnyFile), iSize(0), iSize(1), sSaveFile)
        StatsJobFinished(sSaveFile)
    End Sub

    ''' <summary>
    ''' Unlike the other handlers, this one uses the save dialog directly and sets no proposed name,
    ''' so whatever name the shared dialog last held is offered.
    ''' </summary>
    Private Sub mnuVocabularyCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuVocabularyCopy.Click
        sfdSaveFileDialog.Title = "Copy the last saved query-splitting vocabulary to"
        If sfdSaveFileDialog.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub
        modDynamicVocabulary.CopyLastSavedVocabularyToNewLocation(sfdSaveFileDialog.FileName)
        ' The finished message appears only when a file named after the chosen path with
        ' .right.dat appended exists after the copy; otherwise the handler ends with no report.
        If IO.File.Exists(sfdSaveFileDialog.FileName & ".right.dat") Then StatsJobFinished(sfdSaveFileDialog.FileName)
    End Sub

End Class
