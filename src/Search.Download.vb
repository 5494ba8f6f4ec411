' Adds a Downloads menu to the Search form and runs eleven download, web and file jobs from its
' click handlers. AddDownloadMenu creates the items. Because the fields are WithEvents, assigning
' them there is what connects them to the Handles clauses below, so it must run after mnuMainMenu
' exists. Each handler gathers its inputs through the form's shared open and save dialogs,
' InputBox prompts and Yes/No boxes, and leaves before calling its job when a required answer is
' blank. It then hands the answers to a single job method, passing this form where the job takes
' one. All handlers but the move-files one end with a message box once that call returns.
Partial Public Class Search

    ''' <summary>
    ''' WithEvents makes the Handles clauses below follow whatever item is assigned to each field,
    ''' so the handlers stay unconnected until AddDownloadMenu assigns new items.
    ''' </summary>
    Friend WithEvents mnuDownloads As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDownloadFilesOfURLList As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDownloadMissedFiles As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSavePagesOfLongResults As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFindRedirectedURLs As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDownloadPeerReviewReports As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSplitDoisByPublisher As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDownloadSciPostAndArXiv As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExtractGovUkRecords As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMoveFilesById As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCreateBlankUoaFiles As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCrawlWebSite As System.Windows.Forms.MenuItem

    ''' <summary>
    ''' Builds the menu of this part's jobs and adds it to the main menu.
    ''' </summary>
    Private Sub AddDownloadMenu()
        mnuDownloadFilesOfURLList = New System.Windows.Forms.MenuItem("Download the files of a URL list or long results file...")
        mnuDownloadMissedFiles = New System.Windows.Forms.MenuItem("Download the files that an earlier download missed, from its index file...")
        mnuSavePagesOfLongResults = New System.Windows.Forms.MenuItem("Save the web pages of a long results file...")
        mnuFindRedirectedURLs = New System.Windows.Forms.MenuItem("Find where the URLs of a file redirect to...")
        mnuDownloadPeerReviewReports = New System.Windows.Forms.MenuItem("Download the peer review reports of a list of DOIs...")
        mnuSplitDoisByPublisher = New System.Windows.Forms.MenuItem("Split a list of DOIs into one file per publisher...")
        mnuDownloadSciPostAndArXiv = New System.Windows.Forms.MenuItem("Download SciPost and arXiv PDFs (and arXiv sources) from a file of IDs and URLs...")
        mnuExtractGovUkRecords = New System.Windows.Forms.MenuItem("Extract the records of gov.uk searches from a file of search URLs...")
        mnuMoveFilesById = New System.Windows.Forms.MenuItem("Move the files named in an ID list to another folder...")
        mnuCreateBlankUoaFiles = New System.Windows.Forms.MenuItem("Create empty files 1.txt to 34.txt (one per Unit of Assessment) in a folder...")
        mnuCrawlWebSite = New System.Windows.Forms.MenuItem("Crawl a web site, following the links that contain a given text...")
        ' The order of this array is the order of the submenu, top to bottom. A new item must be
        ' both created above and listed here to appear.
        mnuDownloads = New System.Windows.Forms.MenuItem("Downloads", New System.Windows.Forms.MenuItem() {mnuDownloadFilesOfURLList, mnuDownloadMissedFiles, mnuSavePagesOfLongResults, mnuFindRedirectedURLs, mnuDownloadPeerReviewReports, mnuSplitDoisByPublisher, mnuDownloadSciPostAndArXiv, mnuExtractGovUkRecords, mnuMoveFilesById, mnuCreateBlankUoaFiles, mnuCrawlWebSite})
        ' Each call adds another Downloads menu and replaces the items held in the fields, so this
        ' is meant to run once, after the main menu is built.
        mnuMainMenu.MenuItems.Add(mnuDownloads)
    End Sub

    ''' <summary>
    ''' The file chosen in the open dialog, or "" when it was cancelled.
    ''' </summary>
    Private Function s_AskForFileToDownloadFrom(ByVal sTitle As String) As String
        ofdOpenFileDialog.Title = sTitle
        ' The dialog is shared with the other handlers, so clearing the name keeps an earlier
        ' choice from being offered again.
        ofdOpenFileDialog.FileName = ""
        ' Cancel or closing the dialog returns "", which every caller treats as "stop".
        If ofdOpenFileDialog.ShowDialog <> System.Windows.Forms.DialogResult.OK Then Return ""
        Return ofdOpenFileDialog.FileName
    End Function

    Private Sub mnuDownloadFilesOfURLList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDownloadFilesOfURLList.Click
        Dim sFile As String = s_AskForFileToDownloadFrom("URL list or long results file (the URL is the first tab field of each line)")
        If sFile = "" Then Exit Sub
        ' InputBox returns "" on Cancel, so cancelling here or clearing the box ends the job. The
        ' default is the folder of the chosen list.
        Dim sFolder As String = InputBox("Folder to save the files in (named by line number)", "Download files", IO.Path.GetDirectoryName(sFile))
        If sFolder = "" Then Exit Sub
        Dim sExtension As String = InputBox("File name extension to save the files with", "Download files", ".pdf")
        ' Val reads only a leading number, so "5 at once" gives 5 and text without a leading
        ' number gives 0. The Double is narrowed to Integer because implicit conversion is allowed
        ' here.
        Dim iThreads As Integer = Val(InputBox("Number of downloads at once", "Download files", "5"))
        ' Runs the whole download before the message below. The extension is passed even if the
        ' user cleared it to "".
        DownloadBinaryURLsFromLongResultsFileMultiThreading(sFile, sFolder, iThreads, sExtension, True, Me)
        MsgBox("Downloads finished: " & sFolder)
    End Sub

    Private Sub mnuDownloadMissedFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDownloadMissedFiles.Click
        Dim sIndex As String = s_AskForFileToDownloadFrom("Index file of an earlier download (number TAB URL on each line)")
        If sIndex = "" Then Exit Sub
        Dim sFolder As String = InputBox("Folder of the downloaded files", "Download missed files", IO.Path.GetDirectoryName(sIndex))
        If sFolder = "" Then Exit Sub
        Dim sExtension As String = InputBox("File name extension of the downloaded files", "Download missed files", ".pdf")
        Dim iDelay As Integer = Val(InputBox("Pause after each download (milliseconds)", "Download missed files", "1000"))
        ' The arguments come in a different order from the call above (extension, delay, folder,
        ' index), so keep that order when changing either call.
        DownloadBinaryFromLongResultsOrUrlListFileUpdate(sExtension, iDelay, sFolder, sIndex, Me)
        MsgBox("Downloads finished: " & sFolder)
    End Sub

    Private Sub mnuSavePagesOfLongResults_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSavePagesOfLongResults.Click
        Dim sFile As String = s_AskForFileToDownloadFrom("Long results file (the URL is the first tab field of each line)")
        If sFile = "" Then Exit Sub
        Dim sFolder As String = InputBox("Folder to save the pages in (named by line number)", "Save web pages", IO.Path.GetDirectoryName(sFile))
        If sFolder = "" Then Exit Sub
        Dim iDelay As Integer = Val(InputBox("Pause before each download (milliseconds)", "Save web pages", "1000"))
        ' Only an explicit Yes turns on the index pages. No or closing the box leaves bFrames
        ' False.
        Dim bFrames As Boolean = MsgBox("Also make web pages listing the saved pages (_index.html)?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes
        DownloadHTMLFromLongResultsFile(sFile, iDelay, sFolder, Me, bFrames)
        ' The log name is derived from the input file through s_ChopFileNameExtension plus
        ' "_log.txt", not asked for.
        MsgBox("Pages saved in " & sFolder & "; the log is " & s_ChopFileNameExtension(sFile) & "_log.txt")
    End Sub

    Private Sub mnuFindRedirectedURLs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFindRedirectedURLs.Click
        Dim sFile As String = s_AskForFileToDownloadFrom("File of URLs (the URL is the first tab field of each line)")
        If sFile = "" Then Exit Sub
        sfdSaveFileDialog.Title = "File to save the redirected URLs in"
        sfdSaveFileDialog.FileName = ""
        ' Cancelling the save dialog ends the job before the two number prompts, so nothing is
        ' written.
        If sfdSaveFileDialog.ShowDialog <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        Dim iMaxRedirects As Integer = Val(InputBox("Most redirects to follow from each URL", "Find redirects", "5"))
        Dim iDelay As Integer = Val(InputBox("Pause after each URL (milliseconds)", "Find redirects", "0"))
        ' The message shows whatever text s_GetRedirectedURLs returns, so the wording of the
        ' report comes from that function.
        MsgBox(s_GetRedirectedURLs(sFile, iDelay, iMaxRedirects, sfdSaveFileDialog.FileName, Me))
    End Sub

    Private Sub mnuDownloadPeerReviewReports_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDownloadPeerReviewReports.Click
        Dim sFile As String = s_AskForFileToDownloadFrom("List of DOIs, one a line")
        If sFile = "" Then Exit Sub
        Dim sFolder As String = InputBox("Folder to save the reports in (named by line number)", "Peer review reports", IO.Path.GetDirectoryName(sFile))
        If sFolder = "" Then Exit Sub
        Dim iPause As Integer = Val(InputBox("Pause after each DOI (milliseconds)", "Peer review reports", "5000"))
        ' Each Yes/No box is independent. Any answer other than Yes counts as No.
        Dim bRandomOrder As Boolean = MsgBox("Take the DOIs in a random order?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes
        Dim bIgnorePublons As Boolean = MsgBox("Skip the DOIs of other publishers instead of looking for them in Publons?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes
        ' The returned count of DOIs looked up is shown below.
        Dim iDois As Integer = i_PeerReviewReportsDownloadFromPublonsOrJournal(sFile, iPause, bRandomOrder, bIgnorePublons, sFolder, Me)
        ' The index name is built from the DOI list's name with "_index_full.txt" as its new
        ' ending, not asked for.
        MsgBox(iDois & " DOIs looked up; the index is " & s_FilenameNewEnding(sFile, "_index_full.txt"))
    End Sub

    Private Sub mnuSplitDoisByPublisher_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSplitDoisByPublisher.Click
        Dim sFile As String = s_AskForFileToDownloadFrom("List of DOIs, one a line")
        If sFile = "" Then Exit Sub
        ' Takes only the list. The output location is decided by DoiSplitArticlesByPublisher.
        DoiSplitArticlesByPublisher(sFile)
        MsgBox("Finished: one file per publisher beside " & sFile)
    End Sub

    Private Sub mnuDownloadSciPostAndArXiv_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDownloadSciPostAndArXiv.Click
        Dim sFile As String = s_AskForFileToDownloadFrom("Tab file with a header line, an ID column (a file name) and a URL column")
        If sFile = "" Then Exit Sub
        ' These columns count from 0, unlike the column prompts in the file-handling menu, which
        ' start at 1. A blank or non-numeric answer gives column 0.
        Dim iIdCol As Integer = Val(InputBox("Column of the IDs (0 = first)", "SciPost and arXiv", "0"))
        Dim iUrlCol As Integer = Val(InputBox("Column of the URLs (0 = first)", "SciPost and arXiv", "1"))
        DownloadSciPostAndArXivPages(sFile, iIdCol, iUrlCol, Me)
        ' The folder name in this message is fixed text beside the chosen file.
        MsgBox("Finished: the files are in the folder PdfOrTex beside " & sFile)
    End Sub

    Private Sub mnuExtractGovUkRecords_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExtractGovUkRecords.Click
        Dim sFile As String = s_AskForFileToDownloadFrom("File of gov.uk search URLs, one a line")
        If sFile = "" Then Exit Sub
        sfdSaveFileDialog.Title = "File to save the records in"
        sfdSaveFileDialog.FileName = ""
        ' Cancelling here ends the job before the Yes/No question.
        If sfdSaveFileDialog.ShowDialog <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        ' Yes asks for every result page of each search. Any other answer keeps only the first.
        Dim bAllPages As Boolean = MsgBox("Extract all the result pages of each search (not only the first)?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes
        GovUkExtractRecords(sFile, bAllPages, sfdSaveFileDialog.FileName, Me)
        MsgBox("Records saved in " & sfdSaveFileDialog.FileName)
    End Sub

    Private Sub mnuMoveFilesById_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMoveFilesById.Click
        Dim sIdFile As String = s_AskForFileToDownloadFrom("List of IDs (file names without extension) in the first column, below a header line")
        If sIdFile = "" Then Exit Sub
        Dim sSourceFolder As String = InputBox("Folder of the files to move", "Move files", IO.Path.GetDirectoryName(sIdFile))
        Dim sPattern As String = InputBox("Files to look at", "Move files", "*.pdf")
        Dim sTargetFolder As String = InputBox("Folder to move them to", "Move files", "")
        ' Or evaluates both tests, and either blank folder ends the job. A blank pattern is not
        ' checked and is passed on as it is.
        If sSourceFolder = "" Or sTargetFolder = "" Then Exit Sub
        ' Unlike the other handlers, no finishing message follows this call.
        MoveFilesById(sSourceFolder, sIdFile, sPattern, sTargetFolder)
    End Sub

    Private Sub mnuCreateBlankUoaFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCreateBlankUoaFiles.Click
        ' There is no default folder, so an empty answer or Cancel ends the job.
        Dim sFolder As String = InputBox("Folder to create the empty files 1.txt to 34.txt in", "Empty files", "")
        If sFolder = "" Then Exit Sub
        CreateBlankUoaFiles(sFolder)
        MsgBox("Finished: " & sFolder)
    End Sub

    Private Sub mnuCrawlWebSite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCrawlWebSite.Click
        Dim sStartURL As String = InputBox("URL to start the crawl at", "Crawl a web site", "http://")
        If sStartURL = "" Then Exit Sub
        Dim sCrawlPath As String = InputBox("Text that the links to follow contain (e.g. the site's name)", "Crawl a web site", "")
        Dim sSaveFolder As String = InputBox("Folder to save the pages in (1.html, 2.html, ... in crawl order)", "Crawl a web site", "")
        ' Either blank answer stops the crawl before the gzip question. The start URL was already
        ' checked above.
        If sCrawlPath = "" Or sSaveFolder = "" Then Exit Sub
        Dim bGZipped As Boolean = MsgBox("Are the site's pages sent gzipped?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes
        ' The crawl finishes before the message, so the form waits until every followed page is
        ' saved.
        WebCrawl.CrawlWebSite(sStartURL, sCrawlPath, sSaveFolder, bGZipped)
        MsgBox("Crawl finished: " & sSaveFolder)
    End Sub

End Class
