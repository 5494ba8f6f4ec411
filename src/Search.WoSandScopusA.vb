''' <summary>
''' The classic interface's menu of the Web of Science, Scopus, PubMed and related bibliometric jobs
''' (module WoSandScopus); the handlers are in Search.WoSandScopusA.RecordsArchiveAndAuthors.vb and
''' Search.WoSandScopusA.IndicatorsDoisAndPmc.vb. Columns are asked as 1 for the first column and
''' handed on in the count that each job uses.
''' </summary>
Partial Public Class Search

    ''' <summary>
    ''' Top-level menu item that holds the six submenus. It stays Nothing until AddWoSandScopusAMenu
    ''' runs. It is also the one object that call hands to the main menu, so every job item below
    ''' reaches the screen through it.
    ''' </summary>
    Friend WithEvents mnuWoSandScopusA As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' The 81 job items are declared WithEvents, so any handler with a Handles clause on one of
    ''' them is attached when the field is assigned and detached if the field is later given another
    ''' item. Before AddWoSandScopusAMenu sets them, no click on them can reach a handler.
    ''' </summary>
    Friend WithEvents mnuWaMatchRecords As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' The fields are listed in the same order as the WaItem calls that set them, which is also the
    ''' order the items appear on screen. A new job keeps in step by adding its field and its call
    ''' at matching places.
    ''' </summary>
    Friend WithEvents mnuWaCitedRefDois As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaEmails As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaEmailDomains As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaDoiPmidDuplicates As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaFilterCitations As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaAuthorMatches As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaPubMed As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaArXiv As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaSavedJournal As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaCorrespondingAuthors As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaAlphabetical As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaReferenceIndex As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaMakeScopusQueries As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaRunScopusQueries As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaWholeIssues As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaSummariseLogs As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaYearCounts As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaMergeNarrowFields As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaCopyByCode As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaVosViewer As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaDropUncitedJournals As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaNlcsFiles As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaMatchArchive As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaCovariates As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaFindByGender As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaCountsByField As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaCountryMnlcs As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaDuplicateTitles As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaNamesByCountry As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaRInput As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaSplitByCountry As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaCopyRecords As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaFractionalCountries As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaMatchesByCountry As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaCoAffiliations As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaCountryMoves As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaAuthorIdsToPapers As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaAuthorList As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaFractionalAuthors As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaFirstNames As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaGenderColumn As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaGenderPositions As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaCareerLinks As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaCareerPatterns As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaTrajectories As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaCareerFields As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaJifs As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaCorrelations As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaGeomeanSeries As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaGmncs As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaMncs As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaSeriesStability As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaSplitHalf As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaColumnFromFiles As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaAltmetricVsCitations As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaAltmetricJoin As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaAltmetricApi As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaMendeleyCountries As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaCountryShares As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaDoiLookup As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaCrossrefDates As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaDoiYear As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaDimensionsSearches As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaDimensionsJson As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaRis As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaProquest As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaJournalCategory As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaJournalClasses As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaRepec As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaMallet As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaNamesBySubject As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaPmcExtract As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaPmcRecords As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaCitationContexts As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaPmcSections As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaPmcSectionCitations As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaPmcPositions As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaPmcTextMatches As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaPmcIndexYears As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWaPmcAbbreviations As System.Windows.Forms.MenuItem

    ''' <summary>
    ''' Builds the menu of this part's jobs and adds it to the main menu.
    ''' </summary>
    Private Sub AddWoSandScopusAMenu()
        ' The ampersand before B marks B as the access key of the menu title, so Alt+B opens it
        ' when the main menu is active, and the ampersand itself is not shown. A fresh item is
        ' made on each call, so a second call would build a second, separate menu. It would also
        ' repoint every field to the new items, which leaves the first menu's items with no
        ' handlers attached.
        mnuWoSandScopusA = New System.Windows.Forms.MenuItem("&Bibliometrics (WoS, Scopus, PubMed)")
        ' The submenu headings are kept only in locals. MenuItems.Add with a string creates a new
        ' MenuItem, appends it and returns it. No code here reacts to a click on a heading, so the
        ' headings need no field; they only group the items added under them.
        Dim mnuRec As MenuItem = mnuWoSandScopusA.MenuItems.Add("Web of Science, Scopus and PubMed record files")
        ' Each caption ends in an ellipsis, following the usual Windows convention for commands
        ' that ask for more input before they act. The text in brackets names the choices or keys
        ' the job works with, as in this first item's DOI match with a year, journal and title
        ' fallback.
        mnuWaMatchRecords = WaItem(mnuRec, "Match the records of two files (DOI, else year, journal and title)...")
        mnuWaCitedRefDois = WaItem(mnuRec, "Citations to a set of papers from Web of Science cited-reference DOIs...")
        mnuWaEmails = WaItem(mnuRec, "Extract author e-mails...")
        mnuWaEmailDomains = WaItem(mnuRec, "Research group sizes from e-mail domains...")
        mnuWaDoiPmidDuplicates = WaItem(mnuRec, "Remove DOI and PubMed ID duplicates...")
        mnuWaFilterCitations = WaItem(mnuRec, "Filter by citations (uncited articles, low-cited journals)...")
        mnuWaAuthorMatches = WaItem(mnuRec, "Classify author query hits as match, no match or unknown...")
        mnuWaPubMed = WaItem(mnuRec, "Get PubMed XML or metadata for a list of articles...")
        mnuWaArXiv = WaItem(mnuRec, "Harvest arXiv records (OAI-PMH)...")
        mnuWaSavedJournal = WaItem(mnuRec, "Citations and references from saved online journal pages...")
        mnuWaCorrespondingAuthors = WaItem(mnuRec, "Corresponding authors by authorship position...")
        mnuWaAlphabetical = WaItem(mnuRec, "Alphabetical author order (all files of a folder)...")
        mnuWaReferenceIndex = WaItem(mnuRec, "Cited reference frequency list...")
        ' Second group, with eighteen items. It comes after the record-file group because each Add
        ' appends to the end of its parent's list, so the order of these calls is exactly the
        ' order users see.
        Dim mnuApi As MenuItem = mnuWoSandScopusA.MenuItems.Add("Scopus API download and archive")
        mnuWaMakeScopusQueries = WaItem(mnuApi, "Make Scopus query files for subject fields...")
        mnuWaRunScopusQueries = WaItem(mnuApi, "Run Scopus API queries and save the results...")
        mnuWaWholeIssues = WaItem(mnuApi, "Check Scopus results against whole journal issues...")
        mnuWaSummariseLogs = WaItem(mnuApi, "Summarise Scopus download logs...")
        mnuWaYearCounts = WaItem(mnuApi, "Publications per year from saved Scopus pages...")
        mnuWaMergeNarrowFields = WaItem(mnuApi, "Merge narrow Scopus fields into broad fields...")
        mnuWaCopyByCode = WaItem(mnuApi, "Copy archive files by field and year...")
        mnuWaVosViewer = WaItem(mnuApi, "Convert a Scopus API table to VOSviewer CSV...")
        mnuWaDropUncitedJournals = WaItem(mnuApi, "Drop journals with many uncited articles and rebuild the archive...")
        mnuWaNlcsFiles = WaItem(mnuApi, "Make the article NLCS files of the archive...")
        mnuWaMatchArchive = WaItem(mnuApi, "Match a list of articles to the archive (fields, NLCS, records)...")
        mnuWaCovariates = WaItem(mnuApi, "Regression covariates for articles from the archive...")
        mnuWaFindByGender = WaItem(mnuApi, "Find archive articles by query, country and first-name gender...")
        mnuWaCountsByField = WaItem(mnuApi, "Authors, countries, institutions, citations and MNLCS per year by field...")
        mnuWaCountryMnlcs = WaItem(mnuApi, "Country MNLCS by field...")
        mnuWaDuplicateTitles = WaItem(mnuApi, "Duplicate titles in the archive...")
        mnuWaNamesByCountry = WaItem(mnuApi, "Author names by country...")
        mnuWaRInput = WaItem(mnuApi, "Scopus API and score files to R input...")
        ' Third group, with sixteen items. Moving a WaItem call to another parent moves the item
        ' on screen without touching its handler, because the handler follows the field, not the
        ' parent.
        Dim mnuAuth As MenuItem = mnuWoSandScopusA.MenuItems.Add("Countries, authors, gender and careers")
        mnuWaSplitByCountry = WaItem(mnuAuth, "Split files by first author country...")
        mnuWaCopyRecords = WaItem(mnuAuth, "Copy records by author count or country...")
        mnuWaFractionalCountries = WaItem(mnuAuth, "Fractional country counts (all files of a folder)...")
        mnuWaMatchesByCountry = WaItem(mnuAuth, "Matches by first author country...")
        mnuWaCoAffiliations = WaItem(mnuAuth, "Country co-affiliation matrix...")
        mnuWaCountryMoves = WaItem(mnuAuth, "Country mobility matrix...")
        mnuWaAuthorIdsToPapers = WaItem(mnuAuth, "Link author IDs to papers...")
        mnuWaAuthorList = WaItem(mnuAuth, "List authors with counts and affiliations...")
        mnuWaFractionalAuthors = WaItem(mnuAuth, "Fractional author contributions and their averages...")
        mnuWaFirstNames = WaItem(mnuAuth, "First author first names for a country...")
        mnuWaGenderColumn = WaItem(mnuAuth, "Add a gender column...")
        mnuWaGenderPositions = WaItem(mnuAuth, "Author gender by authorship position, or ungendered names...")
        mnuWaCareerLinks = WaItem(mnuAuth, "Author-paper link files, or career summary...")
        mnuWaCareerPatterns = WaItem(mnuAuth, "Career leave, stay and join patterns...")
        mnuWaTrajectories = WaItem(mnuAuth, "NLCS career trajectories...")
        mnuWaCareerFields = WaItem(mnuAuth, "List the fields or affiliations of each author...")
        ' Fourth group, with thirteen items on indicators, statistics and altmetrics. These sit
        ' between the author group and the DOI group purely because of where these calls stand.
        Dim mnuInd As MenuItem = mnuWoSandScopusA.MenuItems.Add("Indicators, statistics and altmetrics")
        mnuWaJifs = WaItem(mnuInd, "Journal impact factors (arithmetic and geometric)...")
        mnuWaCorrelations = WaItem(mnuInd, "Citation-altmetric correlations by journal and year...")
        mnuWaGeomeanSeries = WaItem(mnuInd, "Geometric mean time series with confidence intervals...")
        mnuWaGmncs = WaItem(mnuInd, "gMNCS of selected and unselected articles...")
        mnuWaMncs = WaItem(mnuInd, "MNCS of AllData report files (values or bootstrap)...")
        mnuWaSeriesStability = WaItem(mnuInd, "Stability of indicator time series within confidence intervals...")
        mnuWaSplitHalf = WaItem(mnuInd, "Split-half MNLCS confidence interval check...")
        mnuWaColumnFromFiles = WaItem(mnuInd, "One named column from all files of a folder into one table...")
        mnuWaAltmetricVsCitations = WaItem(mnuInd, "Altmetric scores against citations by journal...")
        mnuWaAltmetricJoin = WaItem(mnuInd, "Join an Altmetric export to Scopus data by DOI...")
        mnuWaAltmetricApi = WaItem(mnuInd, "Get Altmetric API data for a list of IDs...")
        mnuWaMendeleyCountries = WaItem(mnuInd, "Mendeley readers by reader country...")
        mnuWaCountryShares = WaItem(mnuInd, "Country authorship shares or normalised impact...")
        ' Fifth group, with twelve items on DOI lookups, Dimensions and format conversions.
        Dim mnuDoi As MenuItem = mnuWoSandScopusA.MenuItems.Add("DOIs, Dimensions, conversions and other sources")
        mnuWaDoiLookup = WaItem(mnuDoi, "Find DOIs for references (make queries, look up, filter)...")
        mnuWaCrossrefDates = WaItem(mnuDoi, "Crossref online and print dates for DOIs...")
        mnuWaDoiYear = WaItem(mnuDoi, "DOI journal prefix and year...")
        mnuWaDimensionsSearches = WaItem(mnuDoi, "Run Dimensions searches on a schedule (with Altmetric and Mendeley)...")
        mnuWaDimensionsJson = WaItem(mnuDoi, "Convert Dimensions JSON to a tab-separated file...")
        mnuWaRis = WaItem(mnuDoi, "Convert RIS to a tab-separated file...")
        mnuWaProquest = WaItem(mnuDoi, "Convert a ProQuest theses export to a tab-separated file...")
        mnuWaJournalCategory = WaItem(mnuDoi, "Split glued journal and category names...")
        mnuWaJournalClasses = WaItem(mnuDoi, "Classify by journal class (add a column, or split the data)...")
        mnuWaRepec = WaItem(mnuDoi, "RePEc publications with citations...")
        mnuWaMallet = WaItem(mnuDoi, "Mallet topics to a year series...")
        mnuWaNamesBySubject = WaItem(mnuDoi, "Split a name table by subject...")
        ' Last group, with nine PubMed Central items. In all, the six groups hold 13 + 18 + 16 +
        ' 13 + 12 + 9 = 81 items, one for each item field above, and each is set by exactly one
        ' WaItem call.
        Dim mnuPmc As MenuItem = mnuWoSandScopusA.MenuItems.Add("PubMed Central full texts")
        mnuWaPmcExtract = WaItem(mnuPmc, "Extract information from all PMC XML files of a folder tree...")
        mnuWaPmcRecords = WaItem(mnuPmc, "PubMed or PMC XML to a bibliographic table...")
        mnuWaCitationContexts = WaItem(mnuPmc, "Citation contexts...")
        mnuWaPmcSections = WaItem(mnuPmc, "Section headings and article types by journal or category...")
        mnuWaPmcSectionCitations = WaItem(mnuPmc, "Citation counts by article section...")
        mnuWaPmcPositions = WaItem(mnuPmc, "Citation counts by reference position...")
        mnuWaPmcTextMatches = WaItem(mnuPmc, "Text match summaries (by year, or rows with hits)...")
        mnuWaPmcIndexYears = WaItem(mnuPmc, "Citation index documents to years...")
        mnuWaPmcAbbreviations = WaItem(mnuPmc, "Journal abbreviation table from the NLM list...")
        ' The finished top-level item is appended to the main menu only after all its groups and
        ' items exist, so it lands after whatever the main menu already holds at this point. From
        ' here on, mnuWoSandScopusA is the reference that ties this menu into the form.
        mnuMainMenu.MenuItems.Add(mnuWoSandScopusA)
    End Sub

    ''' <summary>
    ''' Creates one item under mnuParent and returns it, so the caller can store it in its
    ''' WithEvents field in the same statement. That store, not this function, is what links the
    ''' item to its click handler.
    ''' </summary>
    Private Function WaItem(ByVal mnuParent As MenuItem, ByVal sCaption As String) As MenuItem
        ' MenuItems.Add gives the new item no shortcut key and appends it after the parent's
        ' existing items. None of the captions passed in contains an ampersand, so no job item
        ' gets an access key; adding one to a caption would underline the letter that follows it.
        Return mnuParent.MenuItems.Add(sCaption)
    End Function

End Class
