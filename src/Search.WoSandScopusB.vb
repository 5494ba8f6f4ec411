''' <summary>
''' The classic interface's menu of the Scopus API, REF, PubMed, Mendeley, CrossRef, WorldCat and
''' database-file jobs (WoSandScopus, ScopusApiIndex, Mendeley, CrossRef, WorldCat,
''' ConvertToMySql). Each handler asks for what its job needs, runs it with this form as frmSearch
''' and says when it has finished. Columns are asked in the count that each job uses, as the prompt says.
''' </summary>
Partial Public Class Search

    ''' <summary>
    ''' Every item is a Friend WithEvents field, so any Handles clause in the class follows
    ''' whichever MenuItem the field holds. Storing a new item here detaches the handlers from the
    ''' old item and attaches them to the new one.
    ''' </summary>
    Friend WithEvents mnuWoSandScopusB As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbNamesCountry As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbCountryMentions As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbMesh As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbConsortia As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbAverageByType As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbAlphabetical As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbDataAvailability As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbEmailWos As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbMatchingRefs As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbOclc As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbGbsMatches As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbFieldNames As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbIndicatorCI As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbCovFiles As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbCovRepair As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbCountArticles As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbFirstAuthorCountry As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbJournalsByYear As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbGeomean As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbSplitYears As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbMnlcsFolders As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbAuthorsByJournal As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbAuthorshipIncrease As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbAiFriendly As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbNlcsCols As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbLibsvm As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbChisq As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbAuthorMnlcs As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbBroadFields As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbIdLookups As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbYearRange As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbJifs As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbExtraCols As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbGenders As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbSampleJournals As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbIndex As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbSplitChisq As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbJournalFieldSimilarity As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbFieldSimilarity As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbSql As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbPredictions As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbProbabilities As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbActualVsPredicted As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbCountrySummaries As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbRefAcrossSets As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbPythonAccuracy As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbRefCheck As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbRefMerge As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbRefSplit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbRefMainPanels As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbRefAgreement As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbRefWeightedGpa As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbRefPartial As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbRefHeiSizes As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbRefBias As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbRefGpaByHei As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbMostAccurate As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbRefByJournal As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbRefScoreCor As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbRefPages As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbActiveLearning As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbAuthorsVsScore As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbScoreVsPrediction As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbBiasMeans As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbCovidScores As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbFunding As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbPubMed As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbPmcPages As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbPmcXml As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbGenderWords As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbQueryYear As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbDois As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbDimensions As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbCareers As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbCareersEmails As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbGaleQueries As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbAffiliationIds As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbMatchUniversities As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbQueryByAffiliation As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbGaleStatus As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbPiNames As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbMendeleyReaders As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbMendeleyQueries As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbMendeleyOverTime As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbConsolidate As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbScopusVsMendeley As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbMendeleyCrawl As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbCrossRef As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWbWorldCat As System.Windows.Forms.MenuItem

    ''' <summary>
    ''' Builds the menu of this part's jobs and adds it to the main menu.
    ''' </summary>
    Private Sub AddWoSandScopusBMenu()
        ' The ampersand makes S the access key of the top-level menu. The item is kept in a field
        ' rather than a local so that the field can be reached after this sub returns.
        mnuWoSandScopusB = New System.Windows.Forms.MenuItem("&Scopus, REF and Mendeley")
        ' The four group items are locals because they only hold children, and no Handles clause
        ' can name a local. They stay alive through the menu tree they are added to, not through
        ' this sub.
        Dim mnuNames As New System.Windows.Forms.MenuItem("Names, MeSH, e-mails and articles")
        Dim mnuApi As New System.Windows.Forms.MenuItem("Scopus API files")
        Dim mnuAi As New System.Windows.Forms.MenuItem("Scopus AI and REF files")
        Dim mnuOther As New System.Windows.Forms.MenuItem("PubMed, careers, Gale, Mendeley and other databases")
        ' Each job item gets only its caption here. It is stored straight into its WithEvents
        ' field, which is the step that wires up any Click handler declared with Handles.
        mnuWbNamesCountry = New System.Windows.Forms.MenuItem("Names of a country, or share of names by percentile, from a name-country table...")
        mnuWbCountryMentions = New System.Windows.Forms.MenuItem("Country mentions by author nationality...")
        mnuWbMesh = New System.Windows.Forms.MenuItem("MeSH: superheadings from an RDF file, tree lookup, annotate articles with nested headings...")
        mnuWbConsortia = New System.Windows.Forms.MenuItem("Consortia: cluster articles by shared author IDs, or summarise the clusters' journals and years...")
        mnuWbAverageByType = New System.Windows.Forms.MenuItem("Average columns by type, subtype and year...")
        mnuWbAlphabetical = New System.Windows.Forms.MenuItem("Alphabetical order of authors in each paper...")
        mnuWbDataAvailability = New System.Windows.Forms.MenuItem("Classify data availability statements...")
        mnuWbEmailWos = New System.Windows.Forms.MenuItem("Extract e-mail addresses from Web of Science files...")
        mnuWbMatchingRefs = New System.Windows.Forms.MenuItem("Copy the cited references that contain a text (Scopus export)...")
        mnuWbOclc = New System.Windows.Forms.MenuItem("Get DDC and LCC classes for ISBNs (OCLC Classify)...")
        mnuWbGbsMatches = New System.Windows.Forms.MenuItem("Merge filtered Google Books matches into results...")
        mnuWbFieldNames = New System.Windows.Forms.MenuItem("Replace Scopus field codes by field names...")
        ' AddRange sets the order in which the items appear on screen. An item created above but
        ' left out of its array would still be wired to handlers and would never be shown.
        mnuNames.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {mnuWbNamesCountry, mnuWbCountryMentions, mnuWbMesh, mnuWbConsortia, mnuWbAverageByType, mnuWbAlphabetical, mnuWbDataAvailability, mnuWbEmailWos, mnuWbMatchingRefs, mnuWbOclc, mnuWbGbsMatches, mnuWbFieldNames})
        mnuWbIndicatorCI = New System.Windows.Forms.MenuItem("Indicator with 95% confidence intervals by field and year from MNLCS reports...")
        mnuWbCovFiles = New System.Windows.Forms.MenuItem("MNLCS averages and sample sizes from regression files...")
        mnuWbCovRepair = New System.Windows.Forms.MenuItem("Add gender covariates to regression files...")
        mnuWbCountArticles = New System.Windows.Forms.MenuItem("Count articles per year, per field or per journal...")
        mnuWbFirstAuthorCountry = New System.Windows.Forms.MenuItem("Count articles by first author country and year...")
        mnuWbJournalsByYear = New System.Windows.Forms.MenuItem("Count or list journals by year...")
        mnuWbGeomean = New System.Windows.Forms.MenuItem("Geometric mean citations per year...")
        mnuWbSplitYears = New System.Windows.Forms.MenuItem("Split a merged multi-year Scopus file by year...")
        mnuWbMnlcsFolders = New System.Windows.Forms.MenuItem("Calculate MNLCS for each field folder...")
        mnuWbAuthorsByJournal = New System.Windows.Forms.MenuItem("Mean authors per journal...")
        mnuWbAuthorshipIncrease = New System.Windows.Forms.MenuItem("Authorship increase per field...")
        mnuWbAiFriendly = New System.Windows.Forms.MenuItem("Convert Scopus API files to AI-friendly files...")
        mnuWbNlcsCols = New System.Windows.Forms.MenuItem("Add NLCS, journal MNLCS and quantile columns, or recalculate quantiles...")
        mnuWbLibsvm = New System.Windows.Forms.MenuItem("Make libsvm n-gram feature files, or remove negative values from them...")
        mnuWbChisq = New System.Windows.Forms.MenuItem("Chi-square of libsvm features, or summarise the top N chi-square terms...")
        mnuWbAuthorMnlcs = New System.Windows.Forms.MenuItem("Author MNLCS and outputs by year, or add author statistics columns...")
        mnuWbBroadFields = New System.Windows.Forms.MenuItem("Make broad field files (from narrow field files or by Scopus IDs)...")
        mnuWbIdLookups = New System.Windows.Forms.MenuItem("Scopus ID lookups (field codes, page counts), or add a lookup column...")
        mnuWbYearRange = New System.Windows.Forms.MenuItem("Keep only the records of a range of years...")
        mnuWbJifs = New System.Windows.Forms.MenuItem("Journal impact (JIF) files and columns...")
        mnuWbExtraCols = New System.Windows.Forms.MenuItem("Add extra (readability) columns...")
        mnuWbGenders = New System.Windows.Forms.MenuItem("Annotate first names with genders...")
        mnuWbSampleJournals = New System.Windows.Forms.MenuItem("Sample journals or articles in unique broad fields...")
        mnuWbIndex = New System.Windows.Forms.MenuItem("Scopus term index: build, rebuild field tables, or merge indexes...")
        mnuWbSplitChisq = New System.Windows.Forms.MenuItem("Split a field or journal chi-square file into one file each...")
        mnuWbJournalFieldSimilarity = New System.Windows.Forms.MenuItem("Journal and field text similarity, and categorise journals...")
        mnuWbFieldSimilarity = New System.Windows.Forms.MenuItem("Field by field text similarity matrix...")
        mnuWbSql = New System.Windows.Forms.MenuItem("Convert Scopus API files to MySQL or SQLite import files...")
        ' This is the largest group, at twenty-eight entries. Its order follows the field
        ' declarations from mnuWbIndicatorCI to mnuWbSql.
        mnuApi.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {mnuWbIndicatorCI, mnuWbCovFiles, mnuWbCovRepair, mnuWbCountArticles, mnuWbFirstAuthorCountry, mnuWbJournalsByYear, mnuWbGeomean, mnuWbSplitYears, mnuWbMnlcsFolders, mnuWbAuthorsByJournal, mnuWbAuthorshipIncrease, mnuWbAiFriendly, mnuWbNlcsCols, mnuWbLibsvm, mnuWbChisq, mnuWbAuthorMnlcs, mnuWbBroadFields, mnuWbIdLookups, mnuWbYearRange, mnuWbJifs, mnuWbExtraCols, mnuWbGenders, mnuWbSampleJournals, mnuWbIndex, mnuWbSplitChisq, mnuWbJournalFieldSimilarity, mnuWbFieldSimilarity, mnuWbSql})
        mnuWbPredictions = New System.Windows.Forms.MenuItem("Join predictions to Scopus records...")
        mnuWbProbabilities = New System.Windows.Forms.MenuItem("Prediction probabilities, or accuracy against probabilities...")
        mnuWbActualVsPredicted = New System.Windows.Forms.MenuItem("Actual against predicted scores by gender, institution, career stage...")
        mnuWbCountrySummaries = New System.Windows.Forms.MenuItem("Country, institution and gender summaries of predictions...")
        mnuWbRefAcrossSets = New System.Windows.Forms.MenuItem("REF: summarise career stage, gender and institution predictions across sets of files...")
        mnuWbPythonAccuracy = New System.Windows.Forms.MenuItem("Machine learning accuracy summaries...")
        mnuWbRefCheck = New System.Windows.Forms.MenuItem("REF: check the data format...")
        mnuWbRefMerge = New System.Windows.Forms.MenuItem("REF: merge outputs with Scopus records by title or DOI...")
        mnuWbRefSplit = New System.Windows.Forms.MenuItem("REF: split the data file by unit of assessment or panel and year...")
        mnuWbRefMainPanels = New System.Windows.Forms.MenuItem("REF: merge unit of assessment files into main panel files...")
        mnuWbRefAgreement = New System.Windows.Forms.MenuItem("REF: journal and article score agreement...")
        mnuWbRefWeightedGpa = New System.Windows.Forms.MenuItem("REF: institution GPA against author-weighted GPA...")
        mnuWbRefPartial = New System.Windows.Forms.MenuItem("REF: simulate partial (sampled) scoring...")
        mnuWbRefHeiSizes = New System.Windows.Forms.MenuItem("REF: add institution sizes to institution prediction files...")
        mnuWbRefBias = New System.Windows.Forms.MenuItem("REF: bibliometric bias by institution and gender over time...")
        mnuWbRefGpaByHei = New System.Windows.Forms.MenuItem("REF: actual against predicted GPA and research power by institution...")
        mnuWbMostAccurate = New System.Windows.Forms.MenuItem("Most accurate largest training set per unit of assessment...")
        mnuWbRefByJournal = New System.Windows.Forms.MenuItem("REF: score minus prediction by journal and institution...")
        mnuWbRefScoreCor = New System.Windows.Forms.MenuItem("REF: score against indicators by broad field...")
        mnuWbRefPages = New System.Windows.Forms.MenuItem("REF: outputs by unit of assessment, pages and score...")
        mnuWbActiveLearning = New System.Windows.Forms.MenuItem("Active learning results summary...")
        mnuWbAuthorsVsScore = New System.Windows.Forms.MenuItem("Authors against score correlation for each file...")
        mnuWbScoreVsPrediction = New System.Windows.Forms.MenuItem("Score against prediction by method and data set...")
        mnuWbBiasMeans = New System.Windows.Forms.MenuItem("Bias results: means and ranges...")
        mnuWbCovidScores = New System.Windows.Forms.MenuItem("REF: scores by year, unit of assessment and covid marker...")
        mnuWbFunding = New System.Windows.Forms.MenuItem("Funding: university funder column, funded share per journal, funding against score...")
        ' The AI and REF entries are added as one array of twenty-six items, in declaration order
        ' from mnuWbPredictions to mnuWbFunding.
        mnuAi.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {mnuWbPredictions, mnuWbProbabilities, mnuWbActualVsPredicted, mnuWbCountrySummaries, mnuWbRefAcrossSets, mnuWbPythonAccuracy, mnuWbRefCheck, mnuWbRefMerge, mnuWbRefSplit, mnuWbRefMainPanels, mnuWbRefAgreement, mnuWbRefWeightedGpa, mnuWbRefPartial, mnuWbRefHeiSizes, mnuWbRefBias, mnuWbRefGpaByHei, mnuWbMostAccurate, mnuWbRefByJournal, mnuWbRefScoreCor, mnuWbRefPages, mnuWbActiveLearning, mnuWbAuthorsVsScore, mnuWbScoreVsPrediction, mnuWbBiasMeans, mnuWbCovidScores, mnuWbFunding})
        mnuWbPubMed = New System.Windows.Forms.MenuItem("PubMed MEDLINE export to a tab-separated table...")
        mnuWbPmcPages = New System.Windows.Forms.MenuItem("Dates from saved PMC article pages...")
        mnuWbPmcXml = New System.Windows.Forms.MenuItem("Dates and countries from PMC XML...")
        mnuWbGenderWords = New System.Windows.Forms.MenuItem("Split a Scopus file by women, men and people words in titles and abstracts...")
        mnuWbQueryYear = New System.Windows.Forms.MenuItem("Count Scopus articles by query and year...")
        mnuWbDois = New System.Windows.Forms.MenuItem("List the unique DOIs of a folder, or count DOIs by publisher prefix...")
        mnuWbDimensions = New System.Windows.Forms.MenuItem("Make Dimensions queries from DOIs...")
        mnuWbCareers = New System.Windows.Forms.MenuItem("Careers: author samples from careers files...")
        mnuWbCareersEmails = New System.Windows.Forms.MenuItem("Careers: add corresponding author e-mails from Scopus web files...")
        mnuWbGaleQueries = New System.Windows.Forms.MenuItem("Gale: make Scopus queries from a book list...")
        mnuWbAffiliationIds = New System.Windows.Forms.MenuItem("List Scopus affiliation IDs (one file or a folder)...")
        mnuWbMatchUniversities = New System.Windows.Forms.MenuItem("Match university names with Scopus affiliation IDs...")
        mnuWbQueryByAffiliation = New System.Windows.Forms.MenuItem("Count query matches by affiliation...")
        mnuWbGaleStatus = New System.Windows.Forms.MenuItem("Gale: count Scopus results by subscriber status...")
        mnuWbPiNames = New System.Windows.Forms.MenuItem("Match principal investigators with Scopus authors...")
        mnuWbMendeleyReaders = New System.Windows.Forms.MenuItem("Mendeley: reader data for a list of IDs...")
        mnuWbMendeleyQueries = New System.Windows.Forms.MenuItem("Mendeley: queries from Web of Science files...")
        mnuWbMendeleyOverTime = New System.Windows.Forms.MenuItem("Mendeley: compare results or readers over time...")
        mnuWbConsolidate = New System.Windows.Forms.MenuItem("Citations over time: merge records with the same ID or in press, or average by volume and issue...")
        mnuWbScopusVsMendeley = New System.Windows.Forms.MenuItem("Scopus citations against Mendeley readers...")
        mnuWbMendeleyCrawl = New System.Windows.Forms.MenuItem("Mendeley crawl: sitemap URLs, author or publication information from pages...")
        mnuWbCrossRef = New System.Windows.Forms.MenuItem("CrossRef JSON files to a tab-separated table...")
        mnuWbWorldCat = New System.Windows.Forms.MenuItem("WorldCat: book information or library holdings for ISBNs...")
        ' The last group takes twenty-three items, from mnuWbPubMed to mnuWbWorldCat, in
        ' declaration order.
        mnuOther.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {mnuWbPubMed, mnuWbPmcPages, mnuWbPmcXml, mnuWbGenderWords, mnuWbQueryYear, mnuWbDois, mnuWbDimensions, mnuWbCareers, mnuWbCareersEmails, mnuWbGaleQueries, mnuWbAffiliationIds, mnuWbMatchUniversities, mnuWbQueryByAffiliation, mnuWbGaleStatus, mnuWbPiNames, mnuWbMendeleyReaders, mnuWbMendeleyQueries, mnuWbMendeleyOverTime, mnuWbConsolidate, mnuWbScopusVsMendeley, mnuWbMendeleyCrawl, mnuWbCrossRef, mnuWbWorldCat})
        ' The four groups appear under the top item in this order: names, API files, AI and REF
        ' files, then other databases.
        mnuWoSandScopusB.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {mnuNames, mnuApi, mnuAi, mnuOther})
        ' Add appends, so this menu's place in the menu bar depends on when this sub runs relative
        ' to the other subs that add to mnuMainMenu. mnuMainMenu must already hold a menu, or this
        ' line throws NullReferenceException. A second call would add a second copy of the menu,
        ' and the WithEvents fields would then point only at the second copy's items.
        mnuMainMenu.MenuItems.Add(mnuWoSandScopusB)
    End Sub

    ''' <summary>Asks for a whole number.</summary>
    Private Function i_WbNum(ByVal sPrompt As String, Optional ByVal sDefault As String = "0") As Integer
        ' InputBox returns an empty string on Cancel or a blank entry, and Val of that is 0, so
        ' cancelling gives the same result as the default. Val reads only the leading number: "12
        ' papers" gives 12, "abc" gives 0, and "3.7" gives 3.7, which CInt rounds to 4. CInt
        ' rounds halves to even, so "2.5" gives 2. An entry beyond the Integer range, such as
        ' "3000000000", makes CInt throw OverflowException. The title argument is left out, so the
        ' dialog shows the default title.
        Return CInt(Val(InputBox(sPrompt, , sDefault)))
    End Function

    ''' <summary>Asks for a column, 0 for the first (the count that these jobs use).</summary>
    Private Function i_WbCol(ByVal sPrompt As String, Optional ByVal sDefault As String = "0") As Integer
        ' The parsing is the same as in i_WbNum, but the added suffix tells the user that the
        ' count is zero-based, so typing 2 picks the third column. Cancel or a blank entry gives
        ' 0, which cannot be told apart from choosing the first column. A negative entry such as
        ' "-1" is passed back unchanged.
        Return CInt(Val(InputBox(sPrompt & " (0 = first column)", "Column", sDefault)))
    End Function

End Class
