''' <summary>
''' The classic interface's menu of the Scopus API, REF, PubMed, Mendeley, CrossRef, WorldCat and
''' database-file jobs (WoSandScopus.45 to .88, ScopusApiIndex, Mendeley, CrossRef, WorldCat,
''' ConvertToMySql). Each handler asks for what its job needs, runs it with this form as frmSearch
''' and says when it has finished. Columns are asked in the count that each job uses, as the prompt says.
''' </summary>
Partial Public Class Search

    Friend WithEvents mnuWoSandScopusB As System.Windows.Forms.MenuItem

    ''' <summary>
    ''' Builds the menu of this part's jobs and adds it to the main menu.
    ''' </summary>
    Private Sub AddWoSandScopusBMenu()
        mnuWoSandScopusB = New System.Windows.Forms.MenuItem("&Scopus, REF and Mendeley")
        Dim mnuNames As New System.Windows.Forms.MenuItem("Names, MeSH, e-mails and articles")
        Dim mnuApi As New System.Windows.Forms.MenuItem("Scopus API files")
        Dim mnuAi As New System.Windows.Forms.MenuItem("Scopus AI and REF files")
        Dim mnuOther As New System.Windows.Forms.MenuItem("PubMed, careers, Gale, Mendeley and other databases")
        mnuNames.MenuItems.AddRange(New System.Windows.Forms.MenuItem() { _
            WbItem("Names of a country, or share of names by percentile, from a name-country table...", AddressOf mnuWbNamesCountry_Click), _
            WbItem("Country mentions by author nationality...", AddressOf mnuWbCountryMentions_Click), _
            WbItem("MeSH: superheadings from an RDF file, tree lookup, annotate articles with nested headings...", AddressOf mnuWbMesh_Click), _
            WbItem("Consortia: cluster articles by shared author IDs, or summarise the clusters' journals and years...", AddressOf mnuWbConsortia_Click), _
            WbItem("Average columns by type, subtype and year...", AddressOf mnuWbAverageByType_Click), _
            WbItem("Alphabetical order of authors in each paper...", AddressOf mnuWbAlphabetical_Click), _
            WbItem("Classify data availability statements...", AddressOf mnuWbDataAvailability_Click), _
            WbItem("Extract e-mail addresses from Web of Science files...", AddressOf mnuWbEmailWos_Click), _
            WbItem("Copy the cited references that contain a text (Scopus export)...", AddressOf mnuWbMatchingRefs_Click), _
            WbItem("Get DDC and LCC classes for ISBNs (OCLC Classify)...", AddressOf mnuWbOclc_Click), _
            WbItem("Merge filtered Google Books matches into results...", AddressOf mnuWbGbsMatches_Click), _
            WbItem("Replace Scopus field codes by field names...", AddressOf mnuWbFieldNames_Click)})
        mnuApi.MenuItems.AddRange(New System.Windows.Forms.MenuItem() { _
            WbItem("Indicator with 95% confidence intervals by field and year from MNLCS reports...", AddressOf mnuWbIndicatorCI_Click), _
            WbItem("MNLCS averages and sample sizes from regression files...", AddressOf mnuWbCovFiles_Click), _
            WbItem("Add gender covariates to regression files...", AddressOf mnuWbCovRepair_Click), _
            WbItem("Count articles per year, per field or per journal...", AddressOf mnuWbCountArticles_Click), _
            WbItem("Count articles by first author country and year...", AddressOf mnuWbFirstAuthorCountry_Click), _
            WbItem("Count or list journals by year...", AddressOf mnuWbJournalsByYear_Click), _
            WbItem("Geometric mean citations per year...", AddressOf mnuWbGeomean_Click), _
            WbItem("Split a merged multi-year Scopus file by year...", AddressOf mnuWbSplitYears_Click), _
            WbItem("Calculate MNLCS for each field folder...", AddressOf mnuWbMnlcsFolders_Click), _
            WbItem("Mean authors per journal...", AddressOf mnuWbAuthorsByJournal_Click), _
            WbItem("Authorship increase per field...", AddressOf mnuWbAuthorshipIncrease_Click), _
            WbItem("Convert Scopus API files to AI-friendly files...", AddressOf mnuWbAiFriendly_Click), _
            WbItem("Add NLCS, journal MNLCS and quantile columns, or recalculate quantiles...", AddressOf mnuWbNlcsCols_Click), _
            WbItem("Make libsvm n-gram feature files, or remove negative values from them...", AddressOf mnuWbLibsvm_Click), _
            WbItem("Chi-square of libsvm features, or summarise the top N chi-square terms...", AddressOf mnuWbChisq_Click), _
            WbItem("Author MNLCS and outputs by year, or add author statistics columns...", AddressOf mnuWbAuthorMnlcs_Click), _
            WbItem("Make broad field files (from narrow field files or by Scopus IDs)...", AddressOf mnuWbBroadFields_Click), _
            WbItem("Scopus ID lookups (field codes, page counts), or add a lookup column...", AddressOf mnuWbIdLookups_Click), _
            WbItem("Keep only the records of a range of years...", AddressOf mnuWbYearRange_Click), _
            WbItem("Journal impact (JIF) files and columns...", AddressOf mnuWbJifs_Click), _
            WbItem("Add extra (readability) columns...", AddressOf mnuWbExtraCols_Click), _
            WbItem("Annotate first names with genders...", AddressOf mnuWbGenders_Click), _
            WbItem("Sample journals or articles in unique broad fields...", AddressOf mnuWbSampleJournals_Click), _
            WbItem("Scopus term index: build, rebuild field tables, or merge indexes...", AddressOf mnuWbIndex_Click), _
            WbItem("Split a field or journal chi-square file into one file each...", AddressOf mnuWbSplitChisq_Click), _
            WbItem("Journal and field text similarity, and categorise journals...", AddressOf mnuWbJournalFieldSimilarity_Click), _
            WbItem("Field by field text similarity matrix...", AddressOf mnuWbFieldSimilarity_Click), _
            WbItem("Convert Scopus API files to MySQL or SQLite import files...", AddressOf mnuWbSql_Click)})
        mnuAi.MenuItems.AddRange(New System.Windows.Forms.MenuItem() { _
            WbItem("Join predictions to Scopus records...", AddressOf mnuWbPredictions_Click), _
            WbItem("Prediction probabilities, or accuracy against probabilities...", AddressOf mnuWbProbabilities_Click), _
            WbItem("Actual against predicted scores by gender, institution, career stage...", AddressOf mnuWbActualVsPredicted_Click), _
            WbItem("Country, institution and gender summaries of predictions...", AddressOf mnuWbCountrySummaries_Click), _
            WbItem("REF: summarise career stage, gender and institution predictions across sets of files...", AddressOf mnuWbRefAcrossSets_Click), _
            WbItem("Machine learning accuracy summaries...", AddressOf mnuWbPythonAccuracy_Click), _
            WbItem("REF: check the data format...", AddressOf mnuWbRefCheck_Click), _
            WbItem("REF: merge outputs with Scopus records by title or DOI...", AddressOf mnuWbRefMerge_Click), _
            WbItem("REF: split the data file by unit of assessment or panel and year...", AddressOf mnuWbRefSplit_Click), _
            WbItem("REF: merge unit of assessment files into main panel files...", AddressOf mnuWbRefMainPanels_Click), _
            WbItem("REF: journal and article score agreement...", AddressOf mnuWbRefAgreement_Click), _
            WbItem("REF: institution GPA against author-weighted GPA...", AddressOf mnuWbRefWeightedGpa_Click), _
            WbItem("REF: simulate partial (sampled) scoring...", AddressOf mnuWbRefPartial_Click), _
            WbItem("REF: add institution sizes to institution prediction files...", AddressOf mnuWbRefHeiSizes_Click), _
            WbItem("REF: bibliometric bias by institution and gender over time...", AddressOf mnuWbRefBias_Click), _
            WbItem("REF: actual against predicted GPA and research power by institution...", AddressOf mnuWbRefGpaByHei_Click), _
            WbItem("Most accurate largest training set per unit of assessment...", AddressOf mnuWbMostAccurate_Click), _
            WbItem("REF: score minus prediction by journal and institution...", AddressOf mnuWbRefByJournal_Click), _
            WbItem("REF: score against indicators by broad field...", AddressOf mnuWbRefScoreCor_Click), _
            WbItem("REF: outputs by unit of assessment, pages and score...", AddressOf mnuWbRefPages_Click), _
            WbItem("Active learning results summary...", AddressOf mnuWbActiveLearning_Click), _
            WbItem("Authors against score correlation for each file...", AddressOf mnuWbAuthorsVsScore_Click), _
            WbItem("Score against prediction by method and data set...", AddressOf mnuWbScoreVsPrediction_Click), _
            WbItem("Bias results: means and ranges...", AddressOf mnuWbBiasMeans_Click), _
            WbItem("REF: scores by year, unit of assessment and covid marker...", AddressOf mnuWbCovidScores_Click), _
            WbItem("Funding: university funder column, funded share per journal, funding against score...", AddressOf mnuWbFunding_Click)})
        mnuOther.MenuItems.AddRange(New System.Windows.Forms.MenuItem() { _
            WbItem("PubMed MEDLINE export to a tab-separated table...", AddressOf mnuWbPubMed_Click), _
            WbItem("Dates from saved PMC article pages...", AddressOf mnuWbPmcPages_Click), _
            WbItem("Dates and countries from PMC XML...", AddressOf mnuWbPmcXml_Click), _
            WbItem("Split a Scopus file by women, men and people words in titles and abstracts...", AddressOf mnuWbGenderWords_Click), _
            WbItem("Count Scopus articles by query and year...", AddressOf mnuWbQueryYear_Click), _
            WbItem("List the unique DOIs of a folder, or count DOIs by publisher prefix...", AddressOf mnuWbDois_Click), _
            WbItem("Make Dimensions queries from DOIs...", AddressOf mnuWbDimensions_Click), _
            WbItem("Careers: author samples from careers files...", AddressOf mnuWbCareers_Click), _
            WbItem("Careers: add corresponding author e-mails from Scopus web files...", AddressOf mnuWbCareersEmails_Click), _
            WbItem("Gale: make Scopus queries from a book list...", AddressOf mnuWbGaleQueries_Click), _
            WbItem("List Scopus affiliation IDs (one file or a folder)...", AddressOf mnuWbAffiliationIds_Click), _
            WbItem("Match university names with Scopus affiliation IDs...", AddressOf mnuWbMatchUniversities_Click), _
            WbItem("Count query matches by affiliation...", AddressOf mnuWbQueryByAffiliation_Click), _
            WbItem("Gale: count Scopus results by subscriber status...", AddressOf mnuWbGaleStatus_Click), _
            WbItem("Match principal investigators with Scopus authors...", AddressOf mnuWbPiNames_Click), _
            WbItem("Mendeley: reader data for a list of IDs...", AddressOf mnuWbMendeleyReaders_Click), _
            WbItem("Mendeley: queries from Web of Science files...", AddressOf mnuWbMendeleyQueries_Click), _
            WbItem("Mendeley: compare results or readers over time...", AddressOf mnuWbMendeleyOverTime_Click), _
            WbItem("Citations over time: merge records with the same ID or in press, or average by volume and issue...", AddressOf mnuWbConsolidate_Click), _
            WbItem("Scopus citations against Mendeley readers...", AddressOf mnuWbScopusVsMendeley_Click), _
            WbItem("Mendeley crawl: sitemap URLs, author or publication information from pages...", AddressOf mnuWbMendeleyCrawl_Click), _
            WbItem("CrossRef JSON files to a tab-separated table...", AddressOf mnuWbCrossRef_Click), _
            WbItem("WorldCat: book information or library holdings for ISBNs...", AddressOf mnuWbWorldCat_Click)})
        mnuWoSandScopusB.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {mnuNames, mnuApi, mnuAi, mnuOther})
        mnuMainMenu.MenuItems.Add(mnuWoSandScopusB)
    End Sub

    Private Function WbItem(ByVal sCaption As String, ByVal oHandler As EventHandler) As System.Windows.Forms.MenuItem
        Return New System.Windows.Forms.MenuItem(sCaption, oHandler)
    End Function

    ''' <summary>Asks for a whole number.</summary>
    Private Function i_WbNum(ByVal sPrompt As String, Optional ByVal sDefault As String = "0") As Integer
        Return CInt(Val(InputBox(sPrompt, , sDefault)))
    End Function

    ''' <summary>Asks for a column, 0 for the first (the count that these jobs use).</summary>
    Private Function i_WbCol(ByVal sPrompt As String, Optional ByVal sDefault As String = "0") As Integer
        Return CInt(Val(InputBox(sPrompt & " (0 = first column)", "Column", sDefault)))
    End Function

End Class
