' Builds the Page scraping menu and sends each of its items to one or more PageScraping routines,
' with each handler working as a short wizard on the form. A handler usually asks for any job
' choice first through i_TpAsk or b_TpYes. It then collects input and output paths through the
' s_Tp dialog helpers, leaving as soon as one returns an empty string, runs the chosen routine and
' reports through TpFinished. Folder-based jobs share b_PsFolderAndSave, extra output files are
' named from s_TpStem of a chosen path, and columns typed from 1 are passed on counted from 0.
' AddPageScrapingMenu has to run before any item works.
Partial Public Class Search

    ''' <summary>
    ''' Each field is assigned only in AddPageScrapingMenu, and because it is declared WithEvents,
    ''' that assignment is what connects its handler below.
    ''' </summary>
    Friend WithEvents mnuPageScraping As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsPageScraper As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsMonitor As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsDrugs As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsProQuest As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsReevoo As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsNews As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsCrawlCitations As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsCrawlURLs As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsF1000 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsRefCaseStudies As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsGoogle As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsWho As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsDryad As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsGbifCrawl As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsGbifApi As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsDataCite As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsResearchGate As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsAcademia As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsTed As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsFigshare As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsGoodreadsOnline As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsGoodreadsBooks As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsGenderize As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsEditors As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsAloi As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsMeetup As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsDataSharing As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsNice As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsEmails As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsWhois As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsSitemap As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsFacebook As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsBreastCancerNow As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsIndeed As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsGlassdoor As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsPeerReview As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsFullText As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsRefSamples As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPsOrcids As System.Windows.Forms.MenuItem

    ''' <summary>
    ''' Builds the menu of this part's jobs and adds it to the main menu.
    ''' </summary>
    Private Sub AddPageScrapingMenu()
        ' The items are created before their parent so they can be handed to its constructor. Only
        ' the parent has an access key.
        mnuPsPageScraper = New MenuItem("Scrape saved search engine result pages, or merge the files of a folder...")
        mnuPsMonitor = New MenuItem("Monitor statistics in web pages...")
        mnuPsDrugs = New MenuItem("Drugs.com crawl: drug information and reference lists...")
        mnuPsProQuest = New MenuItem("ProQuest records: journal mentions...")
        mnuPsReevoo = New MenuItem("Reevoo reviews crawl: comments on product aspects...")
        mnuPsNews = New MenuItem("News site crawl: list of articles...")
        mnuPsCrawlCitations = New MenuItem("Crawl: journal mentions and article citations...")
        mnuPsCrawlURLs = New MenuItem("Crawl: list the URLs of the saved pages...")
        mnuPsF1000 = New MenuItem("F1000Research XML: report table, plain texts, or version 1 and 2 changes...")
        mnuPsRefCaseStudies = New MenuItem("REF case studies crawl: sources to corroborate impact...")
        mnuPsGoogle = New MenuItem("Google Code or Google Patents crawl: project or patent table...")
        mnuPsWho = New MenuItem("WHO publications crawl: metadata or references...")
        mnuPsDryad = New MenuItem("Dryad crawl: dataset table...")
        mnuPsGbifCrawl = New MenuItem("GBIF crawl: dataset table...")
        mnuPsGbifApi = New MenuItem("GBIF online: list datasets, or literature citing datasets...")
        mnuPsDataCite = New MenuItem("DataCite online: datasets of data centres or a member...")
        mnuPsResearchGate = New MenuItem("ResearchGate crawl: publications, institutions or users...")
        mnuPsAcademia = New MenuItem("Academia.edu crawl: users or institutions...")
        mnuPsTed = New MenuItem("TED crawl: talk table...")
        mnuPsFigshare = New MenuItem("figshare profiles: views and shares, or statistics by gender...")
        mnuPsGoodreadsOnline = New MenuItem("Goodreads online: group members, group messages, lists or shelves, author readers' books...")
        mnuPsGoodreadsBooks = New MenuItem("Goodreads books read: co-reading networks or reading order...")
        mnuPsGenderize = New MenuItem("Genderize first names online...")
        mnuPsEditors = New MenuItem("Edited books: match editors with chapter authors...")
        mnuPsAloi = New MenuItem("Clean name[ALOI:n] strings...")
        mnuPsMeetup = New MenuItem("Meetup crawl: records, or groups and topics...")
        mnuPsDataSharing = New MenuItem("Data sharing statements in PDFs, from a folder or a Pure portal search...")
        mnuPsNice = New MenuItem("NICE CKS pages: references...")
        mnuPsEmails = New MenuItem("E-mail addresses in documents, saved pages or the pages of a long results file...")
        mnuPsWhois = New MenuItem("Whois of the sites in a column, online...")
        mnuPsSitemap = New MenuItem("URLs from an XML sitemap...")
        mnuPsFacebook = New MenuItem("Saved Facebook page: comments...")
        mnuPsBreastCancerNow = New MenuItem("Breast Cancer Now forum threads online: posts...")
        mnuPsIndeed = New MenuItem("Indeed company reviews online...")
        mnuPsGlassdoor = New MenuItem("Saved Glassdoor reviews: review table...")
        mnuPsPeerReview = New MenuItem("Open peer review pages: review tables...")
        mnuPsFullText = New MenuItem("Full texts: features for AI, or add features to Scopus files by DOI...")
        mnuPsRefSamples = New MenuItem("REF: Scopus IDs of N articles per UoA, or top and bottom HEIs...")
        mnuPsOrcids = New MenuItem("ORCIDs in a file: list and Scopus queries...")
        ' The order of this array is the order shown in the menu. A new item needs its field, its
        ' New line, a place here and a handler; without the array entry it is never shown, and
        ' without the handler it never reacts.
        mnuPageScraping = New MenuItem("&Page scraping", New MenuItem() {
            mnuPsPageScraper, mnuPsMonitor, mnuPsDrugs, mnuPsProQuest, mnuPsReevoo, mnuPsNews, mnuPsCrawlCitations, mnuPsCrawlURLs,
            mnuPsF1000, mnuPsRefCaseStudies, mnuPsGoogle, mnuPsWho, mnuPsDryad, mnuPsGbifCrawl, mnuPsGbifApi, mnuPsDataCite,
            mnuPsResearchGate, mnuPsAcademia, mnuPsTed, mnuPsFigshare, mnuPsGoodreadsOnline, mnuPsGoodreadsBooks, mnuPsGenderize,
            mnuPsEditors, mnuPsAloi, mnuPsMeetup, mnuPsDataSharing, mnuPsNice, mnuPsEmails, mnuPsWhois, mnuPsSitemap, mnuPsFacebook,
            mnuPsBreastCancerNow, mnuPsIndeed, mnuPsGlassdoor, mnuPsPeerReview, mnuPsFullText, mnuPsRefSamples, mnuPsOrcids})
        ' The menu is appended after those already on the main menu, so its place depends on the
        ' order in which the Add...Menu routines run.
        mnuMainMenu.MenuItems.Add(mnuPageScraping)
    End Sub

    ' The dialogs of the text processing menu (s_TpOpen, s_TpFolder, s_TpSave, ...) hand paths on with backslashes.

    ''' <summary>
    ''' Asks for a crawl folder and a results file; False when either is cancelled.
    ''' </summary>
    Private Function b_PsFolderAndSave(ByVal sWhat As String, ByRef sFolder As String, ByRef sSave As String, ByVal sDefaultName As String) As Boolean
        ' An empty folder means cancel and ends the wizard before the save dialog opens. With
        ' folder "C:\crawl" and default "drugs.txt", the save dialog is offered
        ' "C:\crawl\drugs.txt".
        sFolder = s_TpFolder(sWhat) : If sFolder = "" Then Return False
        sSave = s_TpSave("Results file", sFolder & "\" & sDefaultName)
        ' sFolder is already set when the save is cancelled, but every caller leaves on False
        ' before using it.
        Return sSave <> ""
    End Function

    Private Sub mnuPsPageScraper_Click(sender As Object, e As EventArgs) Handles mnuPsPageScraper.Click
        ' Call is needed to run a method on a New expression as a statement. Each click opens
        ' another independent window, and no reference to it is kept here.
        Call New frmPageScraper().Show()
    End Sub

    Private Sub mnuPsMonitor_Click(sender As Object, e As EventArgs) Handles mnuPsMonitor.Click
        Call New MonitorStatsInPages().Show()
    End Sub

    Private Sub mnuPsDrugs_Click(sender As Object, e As EventArgs) Handles mnuPsDrugs.Click
        Dim sFolder As String = "", sSave As String = ""
        ' Returns False on either cancel, and the handler stops before anything is read or
        ' written.
        If Not b_PsFolderAndSave("Drugs.com crawl folder", sFolder, sSave, "drugs.txt") Then Exit Sub
        ' Three more output files are named by adding suffixes to the stem of the chosen results
        ' path, so they sit beside it. The finish message lists those suffixes.
        Dim sStem As String = s_TpStem(sSave)
        PageScraping.DrugsComExtractInfo(sFolder, sSave, sStem & "_refs1.txt", sStem & "_refs2.txt", sStem & "_refIDs.txt", Me)
        TpFinished(sSave & vbCrLf & sStem & "_refs1.txt, _refs2.txt, _refIDs.txt")
    End Sub

    Private Sub mnuPsProQuest_Click(sender As Object, e As EventArgs) Handles mnuPsProQuest.Click
        Dim sFolder As String = "", sSave As String = "", sMessage As String = ""
        If Not b_PsFolderAndSave("Folder of ProQuest .txt records", sFolder, sSave, "journal mentions.txt") Then Exit Sub
        ' sMessage is passed in empty and is shown under the results path when the routine ends.
        PageScraping.ExtractJournalMentionsFromProQuestFiles(sFolder, sSave, Me, sMessage)
        TpFinished(sSave & vbCrLf & sMessage)
    End Sub

    Private Sub mnuPsReevoo_Click(sender As Object, e As EventArgs) Handles mnuPsReevoo.Click
        Dim sFolder As String = "", sSave As String = ""
        If Not b_PsFolderAndSave("Reevoo crawl folder", sFolder, sSave, "reevoo aspects.txt") Then Exit Sub
        PageScraping.ExtractReevooAspects(sFolder, sSave, Me)
        TpFinished(sSave)
    End Sub

    Private Sub mnuPsNews_Click(sender As Object, e As EventArgs) Handles mnuPsNews.Click
        ' The site is chosen before any dialog, so a number outside 1 to 4, such as 0 or 5, leaves
        ' without asking for folders.
        Dim iSite As Integer = i_TpAsk("News site crawled:" & vbCrLf & "1 = Reuters" & vbCrLf & "2 = Guardian" & vbCrLf & "3 = CNN" & vbCrLf & "4 = BBC", 1)
        If iSite < 1 Or iSite > 4 Then Exit Sub
        Dim sFolder As String = "", sSave As String = ""
        If Not b_PsFolderAndSave("News site crawl folder", sFolder, sSave, "articles.txt") Then Exit Sub
        ' Every site writes to the same results path; only the routine differs.
        Select Case iSite
            Case 1 : PageScraping.ReutersNewsCrawlInfo(sFolder, sSave, Me)
            Case 2 : PageScraping.GuardianNewsCrawlInfo(sFolder, sSave, Me)
            Case 3 : PageScraping.CnnNewsCrawlInfo(sFolder, sSave, Me)
            Case 4 : PageScraping.BbcNewsCrawlInfo(sFolder, sSave, Me)
        End Select
        TpFinished(sSave)
    End Sub

    Private Sub mnuPsCrawlCitations_Click(sender As Object, e As EventArgs) Handles mnuPsCrawlCitations.Click
        Dim sFolder As String = "", sSave As String = ""
        If Not b_PsFolderAndSave("Crawl folder", sFolder, sSave, "citations.txt") Then Exit Sub
        PageScraping.ExtractJournalMentionsAndArticleCitationsFromSocSciBotCrawl(sFolder, sSave, Me)
        TpFinished(sSave)
    End Sub

    Private Sub mnuPsCrawlURLs_Click(sender As Object, e As EventArgs) Handles mnuPsCrawlURLs.Click
        ' Asked before the folder, so both branches share one folder and results dialog. Yes uses
        ' the routine that also takes the form; No only lists the URLs.
        Dim bDetails As Boolean = b_TpYes("List each URL with its length, redirect and title? (No = URLs only)")
        Dim sFolder As String = "", sSave As String = ""
        If Not b_PsFolderAndSave("Crawl folder", sFolder, sSave, "urls.txt") Then Exit Sub
        If bDetails Then
            PageScraping.SocSciBotListURLsCrawled(sFolder, sSave, Me)
        Else
            PageScraping.ListSavedSocSciBotPageURLs(sFolder, sSave)
        End If
        TpFinished(sSave)
    End Sub

    Private Sub mnuPsF1000_Click(sender As Object, e As EventArgs) Handles mnuPsF1000.Click
        Dim iJob As Integer = i_TpAsk("From a folder of F1000Research XML files:" & vbCrLf & "1 = table of articles and reports" & vbCrLf & "2 = plain texts (in \text)" & vbCrLf & "3 = changes between versions 1 and 2", 1)
        ' Only 1 to 3 are accepted, and all three jobs get the same folder prompt and the default
        ' name f1000.txt.
        If iJob < 1 Or iJob > 3 Then Exit Sub
        Dim sFolder As String = "", sSave As String = ""
        If Not b_PsFolderAndSave("Folder of F1000Research XML files", sFolder, sSave, "f1000.txt") Then Exit Sub
        Select Case iJob
            Case 1 : PageScraping.F1000ResearchExtractFromXML(sFolder, sSave, Me)
            Case 2 : PageScraping.F1000ResearchConvertXMLToText(sFolder, sSave, Me)
            Case 3 : PageScraping.F1000ResearchCompareArticleVersions1And2(sFolder, sSave, Me)
        End Select
        TpFinished(sSave)
    End Sub

    Private Sub mnuPsRefCaseStudies_Click(sender As Object, e As EventArgs) Handles mnuPsRefCaseStudies.Click
        Dim sFolder As String = "", sSave As String = ""
        If Not b_PsFolderAndSave("REF case studies crawl folder", sFolder, sSave, "sources.txt") Then Exit Sub
        PageScraping.RefCaseStudyExtractSourcesToCorroborateImpact(sFolder, sSave, Me)
        TpFinished(sSave)
    End Sub

    Private Sub mnuPsGoogle_Click(sender As Object, e As EventArgs) Handles mnuPsGoogle.Click
        Dim bCode As Boolean = b_TpYes("Google Code projects crawl? (No = Google Patents crawl)")
        Dim sFolder As String = "", sSave As String = ""
        ' The default results name follows the answer: projects.txt for Yes, patents.txt for No.
        If Not b_PsFolderAndSave("Crawl folder", sFolder, sSave, If(bCode, "projects.txt", "patents.txt")) Then Exit Sub
        If bCode Then
            ' Only this branch has a second output, named by adding _other.txt to the results
            ' stem.
            PageScraping.ExtractGoogleCodeExtractCrawlInfo(sFolder, sSave, s_TpStem(sSave) & "_other.txt", Me)
        Else
            PageScraping.ExtractGooglePatentExtractCrawlInfo(sFolder, sSave, Me)
        End If
        TpFinished(sSave)
    End Sub

    Private Sub mnuPsWho_Click(sender As Object, e As EventArgs) Handles mnuPsWho.Click
        Dim bMetadata As Boolean = b_TpYes("Extract publication metadata? (No = references)")
        Dim sFolder As String = "", sSave As String = ""
        If Not b_PsFolderAndSave("WHO crawl folder", sFolder, sSave, If(bMetadata, "who metadata.txt", "who references.txt")) Then Exit Sub
        If bMetadata Then
            PageScraping.WHOExtractPublicationMetadata(sFolder, sSave)
        Else
            PageScraping.WHOExtractReferences(sFolder, sSave)
        End If
        TpFinished(sSave)
    End Sub

    Private Sub mnuPsDryad_Click(sender As Object, e As EventArgs) Handles mnuPsDryad.Click
        Dim sFolder As String = "", sSave As String = ""
        If Not b_PsFolderAndSave("Dryad crawl folder", sFolder, sSave, "dryad.txt") Then Exit Sub
        PageScraping.DataDryadExtractInfo(sFolder, sSave)
        TpFinished(sSave)
    End Sub

    Private Sub mnuPsGbifCrawl_Click(sender As Object, e As EventArgs) Handles mnuPsGbifCrawl.Click
        Dim sFolder As String = "", sSave As String = ""
        If Not b_PsFolderAndSave("GBIF crawl folder", sFolder, sSave, "gbif.txt") Then Exit Sub
        PageScraping.ExtractGBIFDataSetsInfoFromSocSciBotCrawl(sFolder, sSave, Me)
        TpFinished(sSave)
    End Sub

    Private Sub mnuPsGbifApi_Click(sender As Object, e As EventArgs) Handles mnuPsGbifApi.Click
        ' The branches need different inputs: Yes needs only a save path, while No needs a key
        ' file, its column and a save path. Neither works from a folder, so b_PsFolderAndSave is
        ' not used.
        If b_TpYes("List all GBIF datasets? (No = literature citing the datasets in a file of keys)") Then
            Dim sSave As String = s_TpSave("GBIF datasets table", "gbif datasets.txt") : If sSave = "" Then Exit Sub
            PageScraping.GBIFListDatasetsViaApi(sSave, Me)
            TpFinished(sSave)
        Else
            Dim sKeys As String = s_TpOpen("Tab-separated file of GBIF dataset keys") : If sKeys = "" Then Exit Sub
            ' The column is asked counting from 1 and passed on counting from 0, so typing 3 hands
            ' the routine 2.
            Dim iCol As Integer = i_TpAsk("Column of the dataset keys (first column is 1)", 1)
            Dim sSave As String = s_TpSave("Citing literature table", s_TpStem(sKeys) & "_refs.txt") : If sSave = "" Then Exit Sub
            PageScraping.GBIFListDatasetReferencesViaApi(sKeys, iCol - 1, sSave, Me)
            TpFinished(sSave)
        End If
    End Sub

    Private Sub mnuPsDataCite_Click(sender As Object, e As EventArgs) Handles mnuPsDataCite.Click
        ' A cancelled InputBox also returns an empty string, so cancelling here is taken as a
        ' choice to give a member ID instead.
        Dim sCentres As String = InputBox("DataCite data centre IDs separated by | (leave empty to give a member ID)")
        Dim sMember As String = ""
        ' In a single-line If, everything after the colon, including the nested If, belongs to
        ' Then. So the member is asked and checked only when no centres were typed. With centres
        ' "a|b" the member stays empty and both values are passed on.
        If sCentres = "" Then sMember = InputBox("DataCite member ID") : If sMember = "" Then Exit Sub
        Dim sSave As String = s_TpSave("DataCite datasets table", "datacite.txt") : If sSave = "" Then Exit Sub
        PageScraping.DataCiteListResources(sCentres, sMember, sSave, Me)
        TpFinished(sSave)
    End Sub

    Private Sub mnuPsResearchGate_Click(sender As Object, e As EventArgs) Handles mnuPsResearchGate.Click
        Dim iJob As Integer = i_TpAsk("ResearchGate crawl of:" & vbCrLf & "1 = publications" & vbCrLf & "2 = institution profiles" & vbCrLf & "3 = user profiles", 1)
        If iJob < 1 Or iJob > 3 Then Exit Sub
        Dim sFolder As String = "", sSave As String = ""
        If Not b_PsFolderAndSave("ResearchGate crawl folder", sFolder, sSave, "researchgate.txt") Then Exit Sub
        Select Case iJob
            Case 1 : PageScraping.ExtractResearchGatePublicationInfo(sFolder, sSave, Me)
            Case 2 : PageScraping.ExtractResearchGateInstitutionProfileInfo(sFolder, sSave, Me)
            ' Only the user-profile job writes a second file, a publications list named from the
            ' results stem.
            Case 3 : PageScraping.ExtractResearchGateUserProfileInfo(sFolder, sSave, s_TpStem(sSave) & "_publications.txt", Me)
        End Select
        TpFinished(sSave)
    End Sub

    Private Sub mnuPsAcademia_Click(sender As Object, e As EventArgs) Handles mnuPsAcademia.Click
        Dim bUsers As Boolean = b_TpYes("Academia.edu user profiles? (No = institution profiles)")
        Dim sFolder As String = "", sSave As String = ""
        If Not b_PsFolderAndSave("Academia.edu crawl folder", sFolder, sSave, "academia.txt") Then Exit Sub
        If bUsers Then
            ' As in the previous menu's user-profile job, user profiles also produce a
            ' publications file beside the results.
            PageScraping.ExtractAcademiaUserProfileInfo(sFolder, sSave, s_TpStem(sSave) & "_publications.txt", Me)
        Else
            PageScraping.ExtractAcademiaInstitutionalProfileInfo(sFolder, sSave, Me)
        End If
        TpFinished(sSave)
    End Sub

    Private Sub mnuPsTed_Click(sender As Object, e As EventArgs) Handles mnuPsTed.Click
        Dim sFolder As String = "", sSave As String = ""
        If Not b_PsFolderAndSave("TED crawl folder", sFolder, sSave, "ted talks.txt") Then Exit Sub
        PageScraping.ExtractTedVideos(sFolder, sSave, Me)
        TpFinished(sSave)
    End Sub

    Private Sub mnuPsFigshare_Click(sender As Object, e As EventArgs) Handles mnuPsFigshare.Click
        ' Yes reads several saved profiles chosen at once. No reads a single table with genders.
        ' Each branch builds its own default output name from its own input.
        If b_TpYes("Extract views and shares from saved figshare profiles? (No = statistics by forename gender of that table)") Then
            ' This dialog returns an array, so cancel is tested through its Length rather than an
            ' empty string.
            Dim sFiles() As String = s_TpOpenMany("Saved figshare profiles") : If sFiles.Length = 0 Then Exit Sub
            Dim sSave As String = s_TpSave("figshare table", "figshare.txt") : If sSave = "" Then Exit Sub
            PageScraping.ExtractInfoFromFighshareProfiles(sFiles, sSave, Me)
            TpFinished(sSave)
        Else
            Dim sFile As String = s_TpOpen("figshare table with genders") : If sFile = "" Then Exit Sub
            Dim sSave As String = s_TpSave("Statistics", s_TpStem(sFile) & "_stats.txt") : If sSave = "" Then Exit Sub
            PageScraping.FigshareStats(sFile, sSave)
            TpFinished(sSave)
        End If
    End Sub

    Private Sub mnuPsGoodreadsOnline_Click(sender As Object, e As EventArgs) Handles mnuPsGoodreadsOnline.Click
        Dim iJob As Integer = i_TpAsk("Goodreads:" & vbCrLf & "1 = members of a group, and their books" & vbCrLf & "2 = messages of a group" & vbCrLf & "3 = books of the lists or shelves in a file of URLs" & vbCrLf & "4 = books of the readers of the authors in a file of URLs", 1)
        If iJob < 1 Or iJob > 4 Then Exit Sub
        Dim sInput As String
        ' Jobs 1 and 2 start from one group URL typed in, and jobs 3 and 4 from a file of URLs.
        ' sInput therefore holds a URL or a path depending on iJob, and the Select below must keep
        ' the same numbering.
        If iJob <= 2 Then
            sInput = InputBox(If(iJob = 1, "URL of the group's members page", "URL of the group's discussions page")) : If sInput = "" Then Exit Sub
        Else
            sInput = s_TpOpen("File of Goodreads URLs, one a line") : If sInput = "" Then Exit Sub
        End If
        ' All four jobs share one default name without a stem, since jobs 1 and 2 have no input
        ' file to take a stem from.
        Dim sSave As String = s_TpSave("Goodreads results", "goodreads.txt") : If sSave = "" Then Exit Sub
        Select Case iJob
            Case 1 : PageScraping.GoodreadsExtractForumMemberInformation(sInput, sSave, Me)
            Case 2 : PageScraping.GoodreadsExtractForumComments(sInput, sSave, Me)
            Case 3 : PageScraping.GoodreadsDownloadListsOrShelves(sInput, sSave, Me)
            Case 4 : PageScraping.GoodreadsGetAuthorReaderBooks(sInput, sSave, Me)
        End Select
        TpFinished(sSave)
    End Sub

    Private Sub mnuPsGoodreadsBooks_Click(sender As Object, e As EventArgs) Handles mnuPsGoodreadsBooks.Click
        Dim bNetwork As Boolean = b_TpYes("Make co-reading networks of books and authors? (No = reading order)")
        ' The members' books file is needed by both branches, so it is opened before they split.
        Dim sFile As String = s_TpOpen("Goodreads members' books file (_Books.txt)") : If sFile = "" Then Exit Sub
        Dim sStem As String = s_TpStem(sFile)
        If bNetwork Then
            ' The defaults are 100 nodes and 2 readers; both values are passed on as typed, with
            ' no range check here.
            Dim iNodes As Integer = i_TpAsk("Number of most read books and authors in the networks", 100)
            Dim iMinReaders As Integer = i_TpAsk("Minimum readers to include an author", 2)
            ' This branch asks for no save path. Its five outputs are all named from the input
            ' file's stem, as the finish message lists.
            PageScraping.GoodreadsMakeBookReadingNetwork(sFile, iNodes, sStem & "_books.net", sStem & "_authors.net", sStem & "_bookfreq.txt",
                                                         sStem & "_authorfreq.txt", sStem & "_booksperauthor.txt", iMinReaders, Me)
            TpFinished(sStem & "_books.net, _authors.net, _bookfreq.txt, _authorfreq.txt, _booksperauthor.txt")
        Else
            Dim sSave As String = s_TpSave("Reading order results", sStem & "_order.txt") : If sSave = "" Then Exit Sub
            PageScraping.GoodreadsInvestigateBookReadingOrder(sFile, sSave, Me)
            TpFinished(sSave)
        End If
    End Sub

    Private Sub mnuPsGenderize_Click(sender As Object, e As EventArgs) Handles mnuPsGenderize.Click
        Dim sFile As String = s_TpOpen("First names, one a line (name, tab, country code optional)") : If sFile = "" Then Exit Sub
        Dim sSave As String = s_TpSave("Genders", s_TpStem(sFile) & "_gender.txt") : If sSave = "" Then Exit Sub
        PageScraping.GenderizeFirstNames(sFile, sSave, Me)
        TpFinished(sSave)
    End Sub

    Private Sub mnuPsEditors_Click(sender As Object, e As EventArgs) Handles mnuPsEditors.Click
        Dim sEditors As String = s_TpOpen("Editors file") : If sEditors = "" Then Exit Sub
        Dim sChapters As String = s_TpOpen("Chapters file") : If sChapters = "" Then Exit Sub
        ' An empty answer, which is also what a cancelled box returns, is valid here and does not
        ' stop the job.
        Dim sMustBe As String = InputBox("Text that must be in an author name (may be empty)")
        Dim sSave As String = s_TpSave("Editor-author pairs", s_TpStem(sEditors) & "_pairs.txt") : If sSave = "" Then Exit Sub
        ' sMsg is passed in empty and is shown under the results path at the end.
        Dim sMsg As String = ""
        PageScraping.MatchEditorsWithAuthors(sEditors, sChapters, sMustBe, sSave, sMsg)
        TpFinished(sSave & vbCrLf & sMsg)
    End Sub

    Private Sub mnuPsAloi_Click(sender As Object, e As EventArgs) Handles mnuPsAloi.Click
        ' Both choices lead to routines with the same arguments: input, output, a log named from
        ' the output stem, and a message shown at the end.
        Dim bDigits As Boolean = b_TpYes("Remove single digits at the end of the ALOI? (No = strip the names, keeping the ALOIs)")
        Dim sFile As String = s_TpOpen("Text with name[ALOI:n] strings") : If sFile = "" Then Exit Sub
        Dim sSave As String = s_TpSave("Cleaned text", s_TpStem(sFile) & "_clean.txt") : If sSave = "" Then Exit Sub
        Dim sMsg As String = ""
        If bDigits Then
            PageScraping.RemoveSingleDigitsAtAloiEnd(sFile, sSave, s_TpStem(sSave) & "_log.txt", sMsg)
        Else
            PageScraping.StripNamesFromNamesAndALOIs(sFile, sSave, s_TpStem(sSave) & "_log.txt", sMsg)
        End If
        TpFinished(sSave & vbCrLf & sMsg)
    End Sub

    Private Sub mnuPsMeetup_Click(sender As Object, e As EventArgs) Handles mnuPsMeetup.Click
        ' Yes works on a crawl folder; No summarises a file of extracted records instead.
        If b_TpYes("Extract records from a Meetup crawl? (No = summarise extracted records into groups and topics)") Then
            Dim sFolder As String = "", sSave As String = ""
            If Not b_PsFolderAndSave("Meetup crawl folder", sFolder, sSave, "meetup.txt") Then Exit Sub
            PageScraping.MeetupCrawlInfo(sFolder, sSave, Me)
            TpFinished(sSave)
        Else
            Dim sFile As String = s_TpOpen("Extracted Meetup records") : If sFile = "" Then Exit Sub
            Dim sSave As String = s_TpSave("Summary", s_TpStem(sFile) & "_summary.txt") : If sSave = "" Then Exit Sub
            PageScraping.MeetupSummariseExtractedRecords(sFile, sSave, Me)
            TpFinished(sSave)
        End If
    End Sub

    Private Sub mnuPsDataSharing_Click(sender As Object, e As EventArgs) Handles mnuPsDataSharing.Click
        Dim bLocal As Boolean = b_TpYes("Classify the PDFs of a folder? (No = download the PDFs of a Pure portal search first)")
        ' The program name is asked before the branch because both branches pass it on. An empty
        ' answer or a cancel stops the job.
        Dim sPdfToText As String = InputBox("pdftotext program", , "pdftotext") : If sPdfToText = "" Then Exit Sub
        If bLocal Then
            Dim sFolder As String = s_TpFolder("Folder of PDFs") : If sFolder = "" Then Exit Sub
            ' These are the same folder-then-save steps as b_PsFolderAndSave, but with this job's
            ' own save-dialog title.
            Dim sSave As String = s_TpSave("Data sharing list", sFolder & "\datasharing.txt") : If sSave = "" Then Exit Sub
            PageScraping.DataSharingConvertPdfAndClassifyDataSharing(sFolder, sPdfToText, sSave, Me)
            TpFinished(sSave)
        Else
            Dim sURL As String = InputBox("URL of the Pure portal search results") : If sURL = "" Then Exit Sub
            Dim sFolder As String = s_TpFolder("Folder to save in") : If sFolder = "" Then Exit Sub
            ' The default pause is 1000 milliseconds, one second between downloads, and the value
            ' is passed on without a range check.
            Dim iDelay As Integer = i_TpAsk("Pause between downloads (milliseconds)", 1000)
            PageScraping.PureDownloadPdfMatchingQueryConvertToTextClassifyDataSharingStatements(sURL, sFolder, sPdfToText, iDelay, Me)
            ' This branch chooses no single results file, so the finish message names the folder
            ' instead.
            TpFinished(sFolder)
        End If
    End Sub

    Private Sub mnuPsNice_Click(sender As Object, e As EventArgs) Handles mnuPsNice.Click
        Dim sFolder As String = "", sSave As String = ""
        If Not b_PsFolderAndSave("Folder of NICE CKS .html pages", sFolder, sSave, "nice references.txt") Then Exit Sub
        PageScraping.ExtractReferencesFromNiceCKSs(sFolder, sSave)
        TpFinished(sSave)
    End Sub

    Private Sub mnuPsEmails_Click(sender As Object, e As EventArgs) Handles mnuPsEmails.Click
        Dim iJob As Integer = i_TpAsk("E-mail addresses:" & vbCrLf & "1 = the first of each document in a folder, with its country" & vbCrLf & "2 = all in the saved HTML of a folder and its subfolders" & vbCrLf & "3 = from the pages of the URLs of a long results file (online)", 1)
        If iJob < 1 Or iJob > 3 Then Exit Sub
        ' Jobs 1 and 2 share the folder and results dialog, and both leave through the Exit Sub
        ' below, so only job 3 reaches the long-results code.
        If iJob < 3 Then
            Dim sFolder As String = "", sResults As String = ""
            If Not b_PsFolderAndSave("Folder of documents", sFolder, sResults, "emails.txt") Then Exit Sub
            If iJob = 1 Then
                PageScraping.ExtractFirstEmailFromAllFilesInFolderWithCountryFiltering(sFolder, sResults, Me)
                TpFinished(sResults)
            Else
                ' The routine's returned count is joined into the message; a count of 42 gives a
                ' second line "42 e-mails".
                TpFinished(sResults & vbCrLf & PageScraping.i_ExtractAllEmailsFromAllHTMLFilesInFolderAndSubfolders(sFolder, sResults, Me) & " e-mails")
            End If
            Exit Sub
        End If
        Dim sLR As String = s_TpOpen("Long results file") : If sLR = "" Then Exit Sub
        ' A cancelled or empty box gives "", which Split turns into one empty element. Such
        ' elements are dropped below, so having no markers is an accepted answer.
        Dim sMarkers() As String = InputBox("Texts that end the useful part of a page, separated by |", , "").Split("|"c)
        Dim sCountries() As String = InputBox("Country names to look for, separated by |", , "UK|USA").Split("|"c)
        ' VB array bounds are upper bounds, so each array gets Length+1 slots and is filled from
        ' index 1. Index 0 stays unused, and the counts tell the routine how many slots hold
        ' values.
        Dim sEndMarker(sMarkers.Length) As String, sCountry(sCountries.Length) As String
        Dim iMarkers As Integer = 0, iCountries As Integer = 0
        For Each s As String In sMarkers
            ' Both statements after Then run only for a non-empty text. For example, "a||b" splits
            ' into three elements and the empty one is skipped, giving sEndMarker(1)="a",
            ' sEndMarker(2)="b" and iMarkers=2. The default "UK|USA" fills two countries the same
            ' way.
            If s <> "" Then iMarkers += 1 : sEndMarker(iMarkers) = s
        Next
        For Each s As String In sCountries
            If s <> "" Then iCountries += 1 : sCountry(iCountries) = s
        Next
        Dim sSave As String = s_TpSave("Long results with e-mails", s_TpStem(sLR) & "_email.txt") : If sSave = "" Then Exit Sub
        ' Besides the results file, the routine gets a name built from the results stem plus
        ' _page.
        PageScraping.ExtractEmailAddressesFromURLListInLongResultsFile(sLR, sEndMarker, iMarkers, sCountry, iCountries, sSave, s_TpStem(sSave) & "_page", Me)
        TpFinished(sSave)
    End Sub

    Private Sub mnuPsWhois_Click(sender As Object, e As EventArgs) Handles mnuPsWhois.Click
        Dim sFile As String = s_TpOpen("Tab-separated file of URLs") : If sFile = "" Then Exit Sub
        Dim iCol As Integer = i_TpAsk("Column of the URLs (first column is 1)", 1)
        Dim sSave As String = s_TpSave("Whois table", s_TpStem(sFile) & "_whois.txt") : If sSave = "" Then Exit Sub
        ' As in the dataset-key job, the column typed as 1 is passed as index 0.
        PageScraping.WhoIs(sFile, iCol - 1, sSave, Me)
        TpFinished(sSave)
    End Sub

    Private Sub mnuPsSitemap_Click(sender As Object, e As EventArgs) Handles mnuPsSitemap.Click
        Dim sFile As String = s_TpOpen("XML sitemap") : If sFile = "" Then Exit Sub
        Dim sSave As String = s_TpSave("URL list (added to the end)", s_TpStem(sFile) & "_urls.txt") : If sSave = "" Then Exit Sub
        ' The number of URLs the routine returns is shown on the second line of the finish
        ' message.
        TpFinished(sSave & vbCrLf & PageScraping.i_ExtractURLsFromXMLSitemap(sFile, sSave) & " URLs")
    End Sub

    Private Sub mnuPsFacebook_Click(sender As Object, e As EventArgs) Handles mnuPsFacebook.Click
        Dim sFile As String = s_TpOpen("Saved Facebook page") : If sFile = "" Then Exit Sub
        Dim sSave As String = s_TpSave("Comments", s_TpStem(sFile) & "_comments.txt") : If sSave = "" Then Exit Sub
        PageScraping.FacebookExtractCommentsFromSavedPage(sFile, sSave)
        TpFinished(sSave)
    End Sub

    Private Sub mnuPsBreastCancerNow_Click(sender As Object, e As EventArgs) Handles mnuPsBreastCancerNow.Click
        Dim sFile As String = s_TpOpen("File of forum thread URLs, one a line") : If sFile = "" Then Exit Sub
        Dim bSaveHTML As Boolean = b_TpYes("Save the HTML of each page too?")
        Dim sSave As String = s_TpSave("Posts", s_TpStem(sFile) & "_posts.txt") : If sSave = "" Then Exit Sub
        ' The HTML question comes between the two dialogs, and the returned post count ends the
        ' finish message.
        TpFinished(sSave & vbCrLf & PageScraping.i_BreastCancerNowPostsExtract(sFile, bSaveHTML, sSave, Me) & " posts")
    End Sub

    Private Sub mnuPsIndeed_Click(sender As Object, e As EventArgs) Handles mnuPsIndeed.Click
        Dim sURL As String = InputBox("URL of the first reviews page") : If sURL = "" Then Exit Sub
        Dim sSave As String = s_TpSave("Reviews", "indeed reviews.txt") : If sSave = "" Then Exit Sub
        ' Only the first page's URL is asked; the count the routine returns ends the finish
        ' message.
        TpFinished(sSave & vbCrLf & PageScraping.i_IndeedComReviewsExtract(sURL, sSave, Me) & " reviews")
    End Sub

    Private Sub mnuPsGlassdoor_Click(sender As Object, e As EventArgs) Handles mnuPsGlassdoor.Click
        Dim sFolder As String = "", sSave As String = ""
        If Not b_PsFolderAndSave("Folder of saved Glassdoor pages", sFolder, sSave, "glassdoor.txt") Then Exit Sub
        PageScraping.GlassdoorReviewsExtract(sFolder, sSave, Me)
        TpFinished(sSave)
    End Sub

    Private Sub mnuPsPeerReview_Click(sender As Object, e As EventArgs) Handles mnuPsPeerReview.Click
        Dim iJob As Integer = i_TpAsk("Saved peer review pages of:" & vbCrLf & "1 = BMJ Open" & vbCrLf & "2 = Copernicus" & vbCrLf & "3 = Nature" & vbCrLf & "4 = PLoS" & vbCrLf & "5 = PeerJ" &
                                      vbCrLf & "6 = eLife" & vbCrLf & "7 = BMC" & vbCrLf & "8 = Publons" & vbCrLf & "9 = SciPost reviews" & vbCrLf & "10 = SciPost as plain text", 1)
        ' Ten sources are offered, so only 1 to 10 continue, and every branch stores the routine's
        ' article count in iCount.
        If iJob < 1 Or iJob > 10 Then Exit Sub
        Dim sFolder As String = "", sSave As String = ""
        If Not b_PsFolderAndSave("Folder of saved .html pages", sFolder, sSave, "reviews.txt") Then Exit Sub
        ' iCount starts at 0, which is what the message would show for a choice the Select does
        ' not cover.
        Dim iCount As Integer
        Select Case iJob
            Case 1 : iCount = PageScraping.i_BmjOpenArticlesExtractFromHtml(sFolder, sSave, Me)
            Case 2 : iCount = PageScraping.i_CopernicusArticlesExtractFromHtml(sFolder, sSave, Me)
            Case 3 : iCount = PageScraping.i_NatureReviewsExtractFromHtml(sFolder, sSave, Me)
            Case 4 : iCount = PageScraping.i_PlosReviewsExtractFromHtml(sFolder, sSave, Me)
            Case 5 : iCount = PageScraping.i_PeerJReviewsExtractFromHtml(sFolder, sSave, Me)
            Case 6 : iCount = PageScraping.i_ElifeReviewsExtractFromHtml(sFolder, sSave, Me)
            Case 7 : iCount = PageScraping.i_BmcReviewsExtractFromHtml(sFolder, sSave, Me)
            Case 8 : iCount = PageScraping.i_PublonsReviewsExtractFromHtml(sFolder, sSave, Me)
            ' Only this source asks a further Yes/No question, and it comes after the folder and
            ' results path have been chosen, as an argument of the call.
            Case 9 : iCount = PageScraping.i_SciPostReviewsExtractFromHtml(sFolder, b_TpYes("Only first versions of SciPost Physics with review scores?"), sSave, Me)
            Case 10 : iCount = PageScraping.i_SciPostToPlainTextFromHtml(sFolder, sSave, Me)
        End Select
        TpFinished(sSave & vbCrLf & iCount & " articles")
    End Sub

    Private Sub mnuPsFullText_Click(sender As Object, e As EventArgs) Handles mnuPsFullText.Click
        If b_TpYes("Extract features for AI from a folder of full texts? (No = add features to Scopus files by DOI)") Then
            Dim sFolder As String = "", sSave As String = ""
            If Not b_PsFolderAndSave("Folder of full texts", sFolder, sSave, "features.txt") Then Exit Sub
            ' The subfolder question is asked only now, after both dialogs, inside the call.
            PageScraping.FullTextProcessingForAiFeatures(sFolder, b_TpYes("Include subfolders?"), sSave, Me)
            TpFinished(sSave)
        Else
            Dim sFile As String = s_TpOpen("Full text feature file") : If sFile = "" Then Exit Sub
            Dim iDoiCol As Integer = i_TpAsk("DOI column of the feature file (first column is 1)", 1)
            ' Columns are typed counting from 1 and shifted by the Select: if i_TpCols gives
            ' {2,5}, the routine gets {1,4}. The DOI column is shifted the same way.
            Dim iCols() As Integer = i_TpCols("Feature columns to add, separated by commas (first column is 1)", "2")
            ' This branch chooses no results file, so the finish message names the folder of files
            ' instead.
            Dim sScopus As String = s_TpFolder("Folder of Scopus files") : If sScopus = "" Then Exit Sub
            PageScraping.CoreMatchFilenumberWithDoi(sFile, iDoiCol - 1, iCols.Select(Function(i) i - 1).ToArray, sScopus, Me)
            TpFinished(sScopus)
        End If
    End Sub

    Private Sub mnuPsRefSamples_Click(sender As Object, e As EventArgs) Handles mnuPsRefSamples.Click
        If b_TpYes("List the Scopus IDs of the articles of each UoA from a rutra file? (No = pick N articles in the top and bottom HEIs)") Then
            Dim sFile As String = s_TpOpen("rutra file") : If sFile = "" Then Exit Sub
            Dim iCols() As Integer = i_TpCols("Columns of the Scopus ID, HEI, UoA and score, separated by commas (first column is 1)", "1,2,3,4")
            ' Fewer than four numbers stop the job, and any beyond four are ignored. The first
            ' four are passed in the prompt's order of ID, HEI, UoA and score, so the default
            ' 1,2,3,4 becomes 0,1,2,3.
            If iCols.Length < 4 Then Exit Sub
            Dim bAll As Boolean = b_TpYes("Make the complete set too?")
            Dim sUoa1 As String = s_TpOpen("UoA_1 file of the articles to pick (UoA_1_Nx2.txt)") : If sUoa1 = "" Then Exit Sub
            PageScraping.ListScopusIdsOfNArticles_All_files(sFile, iCols(0) - 1, iCols(1) - 1, iCols(2) - 1, iCols(3) - 1, bAll, sUoa1, Me)
            ' Neither branch asks for a save path; both finish by showing the chosen UoA_1 file.
            TpFinished(sUoa1)
        Else
            Dim sUoa1 As String = s_TpOpen("UoA_1 file") : If sUoa1 = "" Then Exit Sub
            ' N is asked inside the call, with a default of 10 and no range check here.
            PageScraping.RefPickNarticlesInTopAndBottomHeis_AllFiles(sUoa1, i_TpAsk("N: articles to pick in each of the top and bottom HEIs", 10), Me)
            TpFinished(sUoa1)
        End If
    End Sub

    Private Sub mnuPsOrcids_Click(sender As Object, e As EventArgs) Handles mnuPsOrcids.Click
        Dim sFile As String = s_TpOpen("Text with ORCIDs") : If sFile = "" Then Exit Sub
        ' May be left empty, and a cancelled box also gives an empty string, which does not stop
        ' the job.
        Dim sExtra As String = InputBox("Text to add to each Scopus query (may be empty)")
        Dim sSave As String = s_TpSave("ORCID list", s_TpStem(sFile) & "_orcids.txt") : If sSave = "" Then Exit Sub
        ' The number of ORCIDs the routine returns ends the finish message.
        TpFinished(sSave & vbCrLf & PageScraping.i_OrcidsExtractFromFileAndSaveScopusQueries(sFile, sExtra, sSave, Me) & " ORCIDs")
    End Sub

End Class
