''' <summary>
''' Handlers of the "Names, MeSH, e-mails and articles" and "Scopus API files" menus
''' (Search.WoSandScopusB.vb).
''' </summary>
Partial Public Class Search

    ''' <summary>
    ''' Every handler in this class keeps the same order: ask for paths and options, end with Exit
    ''' Sub as soon as a path prompt gives an empty string, call one worker, then pass a message to
    ''' FrFinished. Here the input path is asked first, so an empty path ends the handler before the
    ''' country question appears.
    ''' </summary>
    Private Sub mnuWbNamesCountry_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbNamesCountry.Click
        Dim sIn As String = s_FrOpen("Name and country table (first names in column 1, countries in the header)") : If sIn = "" Then Exit Sub
        Dim sCountry As String = InputBox("Country for its names (blank for the share of names by percentile for all countries)")
        ' The suggested output name appends to the full input name, so "names.tsv" gives
        ' "names.tsv.names.txt".
        Dim sOut As String = s_FrSave("Save the results as", sIn & ".names.txt") : If sOut = "" Then Exit Sub
        ' In this single-line If...Else only one worker runs. A blank country selects the
        ' percentile share across all countries, and any other text lists the names tied to that
        ' country. Both write to the same chosen path.
        If sCountry = "" Then WoSandScopus.ProportionOfNamesByPercentile(sIn, sOut) Else WoSandScopus.ListNamesAssociatingWithCountry(sIn, sCountry, sOut)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbCountryMentions_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbCountryMentions.Click
        ' All four answers are required: the general table, the mention file, a country and a save
        ' name. An empty answer to any of them ends the handler before the worker is called.
        Dim sGeneral As String = s_FrOpen("Name and country table") : If sGeneral = "" Then Exit Sub
        Dim sMentions As String = s_FrOpen("Country mention file") : If sMentions = "" Then Exit Sub
        Dim sCountry As String = InputBox("Country") : If sCountry = "" Then Exit Sub
        ' The worker builds two files from this one base name. The suffixes are appended after a
        ' space, so a base "m.txt.nationality" yields "m.txt.nationality 100f.txt" and
        ' "m.txt.nationality 10f.txt", as the finishing message shows.
        Dim sOut As String = s_FrSave("Save the results as (<name> 100f.txt and <name> 10f.txt)", sMentions & ".nationality") : If sOut = "" Then Exit Sub
        WoSandScopus.SummariseCountryMentionsByAuthorNationality(sGeneral, sMentions, sCountry, sOut)
        FrFinished("Saved " & sOut & " 100f.txt and " & sOut & " 10f.txt")
    End Sub

    Private Sub mnuWbIndicatorCI_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbIndicatorCI.Click
        Dim sRoot As String = s_FrFolder("Scopus API root folder (with year folders)") : If sRoot = "" Then Exit Sub
        ' The chosen column is the indicator itself, and its two 95% limits follow it, which is
        ' why the listed choices 4, 7 and 10 sit three apart. The default 7 picks the mean of
        ' ln(1+citations).
        Dim iCol As Integer = i_WbCol("Indicator column of the reports, followed by its 95% limits: 4 = proportion non-zero, 7 = mean of ln(1+citations), 10 = geometric mean", "7")
        Dim iFirst As Integer = i_WbNum("First year", "2010") : Dim iLast As Integer = i_WbNum("Last year", "2020")
        ' The default output lives inside the chosen root, so "D:\Scopus" gives
        ' "D:\Scopus\indicators.txt". The year answers are already read by then, so cancelling
        ' here discards them.
        Dim sOut As String = s_FrSave("Save the indicators as", sRoot & "\indicators.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.MakeFileOfResultsFileIndicatorsFromFoldersOfScopusApiFiles(iCol, sRoot, iFirst, iLast, sOut, Me)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbMesh_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbMesh.Click
        ' Only "1" and "2" have their own branches, and each leaves with Exit Sub. Any other
        ' answer, blank included, drops through to the annotation branch that asks for the
        ' headings column.
        Dim sWay As String = InputBox("1 = superheadings from a MeSH N-Triples (.nt) file, 2 = tree lookup from a superheadings file, 3 = annotate articles with nested headings", , "1")
        ' The nested If operators choose the open prompt from the same way code, so the file asked
        ' for matches the branch that follows.
        Dim sIn As String = s_FrOpen(If(sWay = "1", "MeSH N-Triples file", If(sWay = "2", "Superheadings file", "Articles file with MeSH headings"))) : If sIn = "" Then Exit Sub
        If sWay = "1" Then
            Dim sOut As String = s_FrSave("Save the superheadings as", sIn & ".superheadings.txt") : If sOut = "" Then Exit Sub
            WoSandScopus.MeshSummariseHeadingsAboveTerms(sIn, sOut, Me)
            FrFinished("Saved " & sOut) : Exit Sub
        End If
        If sWay = "2" Then
            ' These three prompts have defaults 0, 3 and 7. They equal the ID, descriptor and tree
            ' positions in the default column list of the annotation branch, so both branches
            ' assume the same layout unless changed.
            Dim iId As Integer = i_WbCol("MeSH ID column", "0"), iDesc As Integer = i_WbCol("Descriptor column", "3"), iTree As Integer = i_WbCol("Tree column", "7")
            Dim sOut As String = s_FrSave("Save the tree lookup as", sIn & ".tree.txt") : If sOut = "" Then Exit Sub
            WoSandScopus.MeshMakeTreeLookup(sIn, iId, iDesc, iTree, sOut, Me)
            FrFinished("Saved " & sOut) : Exit Sub
        End If
        ' This point is reached for every way other than "1" and "2". The headings column is asked
        ' before the superheadings file, so a cancelled file prompt discards it.
        Dim iHeadings As Integer = i_WbCol("Article MeSH headings column")
        Dim sSuper As String = s_FrOpen("Superheadings file") : If sSuper = "" Then Exit Sub
        ' The answer must hold at least eight comma-separated pieces, each convertible by CInt, in
        ' the order the prompt names, counting from 0. Only the first eight are used. The default
        ' "0,1,2,3,4,5,6,7" means the columns appear in exactly that order.
        Dim sCols() As String = InputBox("Superheadings file columns (0 = first): ID, type, active, descriptor, broader IDs, broader ID descriptors, nested broader IDs, tree", , "0,1,2,3,4,5,6,7").Split(","c)
        Dim sSave As String = s_FrSave("Save the annotated articles as", sIn & ".mesh.txt") : If sSave = "" Then Exit Sub
        WoSandScopus.MeshAnnotateHeadingsWithNestedDescriptors(sIn, iHeadings, sSuper, CInt(sCols(0)), CInt(sCols(1)), CInt(sCols(2)), CInt(sCols(3)), CInt(sCols(4)), CInt(sCols(5)), CInt(sCols(6)), CInt(sCols(7)), sSave, Me)
        FrFinished("Saved " & sSave)
    End Sub

    Private Sub mnuWbConsortia_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbConsortia.Click
        ' Yes clusters articles from a folder of results files. No summarises an existing cluster
        ' file. The two branches ask for different inputs and share no variables.
        If b_FrYes("Cluster articles by shared author IDs (Yes) or summarise a cluster file (No)?") Then
            Dim sFolder As String = s_FrFolder("Folder of Scopus results files") : If sFolder = "" Then Exit Sub
            Dim iMinAuthors As Integer = i_WbNum("Minimum authors", "10")
            ' Val reads only the leading number of the answer. So "0.5" and "0.5 overlap" both
            ' give 0.5, and text with no leading number gives 0. The value goes to the worker as
            ' it is.
            Dim fOverlap As Double = Val(InputBox("Minimum author overlap (0 to 1)", , "0.5"))
            Dim iMinArticles As Integer = i_WbNum("Minimum articles", "2")
            ' The default output sits inside the chosen folder, so "D:\res" gives
            ' "D:\res\clusters.txt".
            Dim sOut As String = s_FrSave("Save the clusters as", sFolder & "\clusters.txt") : If sOut = "" Then Exit Sub
            WoSandScopus.ClusterScopusAuthorIDs(sFolder, iMinAuthors, fOverlap, iMinArticles, sOut, Me)
            FrFinished("Saved " & sOut)
        Else
            Dim sIn As String = s_FrOpen("Cluster file") : If sIn = "" Then Exit Sub
            Dim sOut As String = s_FrSave("Save the summary as", sIn & ".summary.txt") : If sOut = "" Then Exit Sub
            WoSandScopus.ConsortiaSummariseJournalsAndYears(sIn, sOut)
            FrFinished("Saved " & sOut)
        End If
    End Sub

    Private Sub mnuWbAverageByType_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbAverageByType.Click
        ' The input is expected to be sorted by type, subtype and year already, as the prompt
        ' says. This handler passes the file unchanged.
        Dim sIn As String = s_FrOpen("Tab-separated file sorted by type, subtype and year") : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the averages as", sIn & ".averages.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.AverageColumnsByTypeAndYear(sIn, sOut)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbAlphabetical_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbAlphabetical.Click
        ' Several files may be chosen, and an empty array ends the handler. The suggested output
        ' name comes from the first file only, so "a.txt" gives "a.txt.alphabetical.txt".
        Dim sFiles() As String = s_FrOpenMany("Tab-separated files of papers") : If sFiles.Length = 0 Then Exit Sub
        Dim iCol As Integer = i_WbCol("Authors column")
        Dim sOut As String = s_FrSave("Save the results as", sFiles(0) & ".alphabetical.txt") : If sOut = "" Then Exit Sub
        ' One authors column index is passed for the whole set, so every chosen file is read with
        ' the same column.
        WoSandScopus.AlphabeticalOrderOfAuthorPairsByPaper(sFiles, iCol, sOut, Me)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbDataAvailability_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbDataAvailability.Click
        Dim sIn As String = s_FrOpen("Tab-separated file with data availability statements") : If sIn = "" Then Exit Sub
        Dim iCol As Integer = i_WbCol("Statement column")
        Dim sOut As String = s_FrSave("Save the classified file as", sIn & ".classified.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.DataAvailabilityStatementClassification(sIn, iCol, sOut)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbCovFiles_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbCovFiles.Click
        ' The six numeric options all carry defaults: years 2010 to 2020, at most 1 country and
        ' 100 authors, gender and category options 0, and batches of 1 year. They are read before
        ' the save prompt, so cancelling the save discards them.
        Dim sFiles() As String = s_FrOpenMany("Regression files (*_cov.txt)") : If sFiles.Length = 0 Then Exit Sub
        Dim iFirst As Integer = i_WbNum("First year", "2010"), iLast As Integer = i_WbNum("Last year", "2020")
        Dim iCountries As Integer = i_WbNum("Maximum countries", "1"), iAuthors As Integer = i_WbNum("Maximum authors", "100")
        Dim iGender As Integer = i_WbNum("Gender options", "0"), iBy As Integer = i_WbNum("Categorise by", "0"), iBatch As Integer = i_WbNum("Group years into batches of", "1")
        Dim sOut As String = s_FrSave("Save the averages as", sFiles(0) & ".averages.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.AverageMNLCSandReportSampleSizesFromCovFiles(sFiles, iFirst, iLast, iCountries, iAuthors, iGender, iBy, iBatch, sOut, Me)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbCovRepair_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbCovRepair.Click
        Dim sFiles() As String = s_FrOpenMany("Regression files (M, F and B in their names)") : If sFiles.Length = 0 Then Exit Sub
        ' There is no save prompt here. The worker receives only the chosen files, and the message
        ' reports the join without naming an output path.
        WoSandScopus.MatchArticlesWithScopusAPIFilesAddRegressionCovariates(sFiles)
        FrFinished("Regression files joined")
    End Sub

    Private Sub mnuWbEmailWos_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbEmailWos.Click
        Dim sFolder As String = s_FrFolder("Folder of Web of Science files") : If sFolder = "" Then Exit Sub
        Dim iCol As Integer = i_WbCol("E-mail column")
        ' The default target is "emails.txt" inside the chosen folder, for example
        ' "D:\wos\emails.txt".
        Dim sOut As String = s_FrSave("Add the e-mail addresses to", sFolder & "\emails.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.EmailWosExtract(sFolder, iCol, sOut)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbMatchingRefs_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbMatchingRefs.Click
        ' The search column is not asked for. The call below passes column 0 as a fixed value.
        Dim sIn As String = s_FrOpen("Scopus export (every semicolon-separated piece of each line is searched)") : If sIn = "" Then Exit Sub
        Dim sText As String = InputBox("Text that the references contain (each line's matching pieces are copied to one line)") : If sText = "" Then Exit Sub
        Dim bLower As Boolean = b_FrYes("Ignore case?")
        Dim sOut As String = s_FrSave("Save the references as", sIn & ".refs.txt") : If sOut = "" Then Exit Sub
        ' When case is ignored, the search text is lowered here, before the call, and the flag is
        ' passed as well. The worker therefore always receives lower-case text in that mode.
        If bLower Then sText = sText.ToLower
        WoSandScopus.ExtractMatchingReferencesFromScopus(sIn, 0, sText, bLower, sOut)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbOclc_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbOclc.Click
        Dim sIn As String = s_FrOpen("Tab-separated file with a header line and ISBNs") : If sIn = "" Then Exit Sub
        ' This is the only handler here that reads its column with i_FrCol instead of i_WbCol.
        Dim iCol As Integer = i_FrCol("ISBN column")
        Dim sOut As String = s_FrSave("Save the classes as", sIn & ".classes.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.GetCategoriesForISBNFromOCLC(sIn, iCol, sOut, Me)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbGbsMatches_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbGbsMatches.Click
        Dim sRes As String = s_FrOpen("Results file (key in column 1)") : If sRes = "" Then Exit Sub
        Dim sMatches As String = s_FrOpen("Filtered matches file") : If sMatches = "" Then Exit Sub
        Dim bAggressive As Boolean = b_FrYes("Aggressive matching?")
        Dim sOut As String = s_FrSave("Save the extended results as", sRes & ".extended.txt") : If sOut = "" Then Exit Sub
        ' The message shown is the string the worker returns, not a fixed "Saved" text.
        FrFinished(WoSandScopus.s_AddGBSFilteredMatchesToOriginalResults1(sRes, sMatches, bAggressive, sOut))
    End Sub

    Private Sub mnuWbFieldNames_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbFieldNames.Click
        Dim sIn As String = s_FrOpen("Tab-separated file with Scopus field codes") : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save as", sIn & ".names.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.ScopusReplaceFieldCodesWithNamesInTabFile(sIn, sOut)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbCountArticles_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbCountArticles.Click
        Dim sRoot As String = s_FrFolder("Scopus API root folder") : If sRoot = "" Then Exit Sub
        ' Case Else catches "1", a blank answer and anything else, and counts unique articles per
        ' year. The year and length prompts sit inside the argument lists, so they appear after
        ' the save prompt and only for the way chosen.
        Dim sWay As String = InputBox("Count: 1 = unique articles per year, 2 = articles by field and year, 3 = articles by field and journal and year", , "1")
        Dim sOut As String = s_FrSave("Save the counts as", sRoot & "\counts.txt") : If sOut = "" Then Exit Sub
        Select Case sWay
            Case "2" : WoSandScopus.ScopusApiCountArticlesByFieldAndYear(sRoot, i_WbNum("First year", "2010"), i_WbNum("Last year", "2020"), sOut, Me)
            Case "3"
                ' The journal counts file defaults to the counts path with "_journals.txt"
                ' appended, so "R\counts.txt" gives "R\counts.txt_journals.txt". Cancelling it
                ' ends the handler before any counting.
                Dim sJournals As String = s_FrSave("Save the journal counts as", sOut & "_journals.txt") : If sJournals = "" Then Exit Sub
                WoSandScopus.ScopusApiCountFieldJournalArticlesByYear(sRoot, i_WbNum("Minimum abstract length (characters)", "0"), sOut, sJournals, Me)
            Case Else : WoSandScopus.ScopusApiCountUniqueArticlesPerYear(sRoot, sOut, Me)
        End Select
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbFirstAuthorCountry_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbFirstAuthorCountry.Click
        Dim sRoot As String = s_FrFolder("Scopus API root folder") : If sRoot = "" Then Exit Sub
        Dim bNoDup As Boolean = b_FrYes("Exclude duplicates?")
        Dim iMin As Integer = i_WbNum("Minimum abstract length (characters)", "0")
        Dim sOut As String = s_FrSave("Save the counts as", sRoot & "\countries.txt") : If sOut = "" Then Exit Sub
        ' The duplicate flag and minimum length are read before the save prompt and passed
        ' unchanged. A length of 0 is the default.
        WoSandScopus.ScopusApiCountArticlesByFirstAuthorCountryByYear(sRoot, bNoDup, iMin, sOut, Me)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbJournalsByYear_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbJournalsByYear.Click
        Dim sRoot As String = s_FrFolder("Scopus API root folder") : If sRoot = "" Then Exit Sub
        ' The mode is asked before the save prompt. The options each mode needs are asked
        ' afterwards, inside the argument lists.
        Dim bCount As Boolean = b_FrYes("Count the journals of each year (Yes) or list the journals of one field by year (No)?")
        Dim sOut As String = s_FrSave("Save the journals as", sRoot & "\journals.txt") : If sOut = "" Then Exit Sub
        If bCount Then
            WoSandScopus.ScopusApiCountUniqueJournalsByYear(sRoot, i_WbNum("Minimum abstract length (characters)", "0"), sOut, Me)
        Else
            ' VB evaluates arguments left to right, so the prompts come in the order field code,
            ' first year, last year. Field code 1000 is the default.
            WoSandScopus.ScopusApiListJournalsByYear(sRoot, i_WbNum("Field code", "1000"), i_WbNum("First year", "2010"), i_WbNum("Last year", "2020"), sOut, Me)
        End If
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbGeomean_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbGeomean.Click
        Dim sRoot As String = s_FrFolder("Scopus API root folder") : If sRoot = "" Then Exit Sub
        ' The ID and citation lists are made before the save prompt. Cancelling the save therefore
        ' still leaves those lists written and skips only the geometric-mean step.
        WoSandScopus.ScopusApiListUniqueIdsAndCitationCountsByYear(sRoot, b_FrYes("Overwrite the lists of IDs and citations made before?"), Me)
        Dim sOut As String = s_FrSave("Save the geometric means as", sRoot & "\geomeans.txt") : If sOut = "" Then Exit Sub
        ' Arguments run left to right, so "Count each article once?" is asked before the minimum
        ' abstract length. Both are asked after the output path is chosen.
        WoSandScopus.ScopusApiGeomeanCitationsPerYear(sRoot, b_FrYes("Count each article once?"), i_WbNum("Minimum abstract length (characters)", "0"), sOut, Me)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbSplitYears_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbSplitYears.Click
        Dim sIn As String = s_FrOpen("Merged Scopus file") : If sIn = "" Then Exit Sub
        ' The root defaults to the folder holding the merged file, via Path.GetDirectoryName. Note
        ' that the worker takes the root first and the file second.
        Dim sRoot As String = InputBox("Root folder for the year folders", , System.IO.Path.GetDirectoryName(sIn)) : If sRoot = "" Then Exit Sub
        WoSandScopus.ExtractMultiyearScopusFileIntoSeparateYears(sRoot, sIn, Me)
        FrFinished("Years saved under " & sRoot)
    End Sub

    Private Sub mnuWbMnlcsFolders_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbMnlcsFolders.Click
        Dim sRoot As String = s_FrFolder("Root folder of field folders") : If sRoot = "" Then Exit Sub
        WoSandScopus.ScopusApiFilesInfoldersCalculateMNLCS(sRoot, b_FrYes("Overwrite MNLCS reports made before?"), Me)
        FrFinished("AllData.txt and Report.txt saved in each field folder of " & sRoot)
    End Sub

    Private Sub mnuWbAuthorsByJournal_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbAuthorsByJournal.Click
        Dim sIn As String = s_FrOpen("Scopus API results file (<field>_ScopusResults.txt)") : If sIn = "" Then Exit Sub
        ' The worker writes two outputs. The finishing message derives the second name by passing
        ' the chosen path through s_ChopFileNameExtension and appending "Table.txt".
        Dim sOut As String = s_FrSave("Save the records with an Authors column as (the table of journals is saved as <name>Table.txt)", sIn & ".authors.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.ScopusApiCountAuthorsByJournalForFile(sIn, sOut)
        FrFinished("Saved " & sOut & " and " & s_ChopFileNameExtension(sOut) & "Table.txt")
    End Sub

    Private Sub mnuWbAuthorshipIncrease_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbAuthorshipIncrease.Click
        Dim sIn As String = s_FrOpen("Mean authors file (fields in columns, years in rows)") : If sIn = "" Then Exit Sub
        ' The If operator evaluates only the chosen branch, so the article counts file is asked
        ' for only after Yes; No gives "". An empty result from either route selects the
        ' calculation that uses the mean-authors file alone.
        Dim sArticles As String = If(b_FrYes("Also use a file of article counts?"), s_FrOpen("Article counts file (fields in columns, years in rows)"), "")
        Dim sOut As String = s_FrSave("Save the results as", sIn & ".increase.txt") : If sOut = "" Then Exit Sub
        If sArticles = "" Then WoSandScopus.AuthorshipIncreaseCalculations(sIn, sOut) Else WoSandScopus.AuthorshipIncreaseCalculationsWithAuthors(sIn, sArticles, sOut)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbAiFriendly_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbAiFriendly.Click
        Dim sRoot As String = s_FrFolder("Scopus API root folder") : If sRoot = "" Then Exit Sub
        Dim iFirst As Integer = i_WbNum("First year", "2010"), iLast As Integer = i_WbNum("Last year", "2020")
        Dim bOverwrite As Boolean = b_FrYes("Overwrite files made before?"), bAscii As Boolean = b_FrYes("ASCII characters only?")
        ' The target defaults to the root path with " AI" added, so "D:\Scopus" gives "D:\Scopus
        ' AI", a sibling folder rather than a subfolder.
        Dim sTarget As String = InputBox("Folder for the AI-friendly files", , sRoot & " AI") : If sTarget = "" Then Exit Sub
        WoSandScopus.ScopusApiConvertToAiFriendly(sRoot, iFirst, iLast, bOverwrite, bAscii, sTarget, Me)
        FrFinished("Saved under " & sTarget)
    End Sub

    Private Sub mnuWbNlcsCols_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbNlcsCols.Click
        Dim sFolder As String = s_FrFolder("Folder of AI files (with subfolders)") : If sFolder = "" Then Exit Sub
        ' A "*" is put before the typed ending to form a file pattern. "_ScopusResults.txt"
        ' becomes "*_ScopusResults.txt", and a blank answer becomes "*".
        Dim sPattern As String = "*" & InputBox("File name ending", , "_ScopusResults.txt")
        Dim bAdd As Boolean = b_FrYes("Add NLCS and journal MNLCS columns (Yes) or only recalculate quantiles (No)?")
        Dim iIdCol As Integer, iJournalCol As Integer
        ' In a single-line If, every colon-separated statement belongs to Then. Both column
        ' prompts therefore appear only when columns are added. Otherwise iIdCol and iJournalCol
        ' stay 0 and are not passed anywhere.
        If bAdd Then iIdCol = i_WbCol("Scopus ID column") : iJournalCol = i_WbCol("Journal name column")
        ' These four columns and the quantile count are asked before branching because both
        ' workers take them.
        Dim iNlcs As Integer = i_WbCol("NLCS column"), iJif As Integer = i_WbCol("JIF column"), iNlcsQ As Integer = i_WbCol("NLCS quantile column"), iJifQ As Integer = i_WbCol("JIF quantile column")
        Dim iQuantiles As Integer = i_WbNum("Quantiles", "3")
        If bAdd Then
            ' The API folder is asked after all the column answers, so cancelling here discards
            ' them. The year prompts then run inside the argument list.
            Dim sApi As String = s_FrFolder("Scopus API root folder (with publicationNlcsAll.txt)") : If sApi = "" Then Exit Sub
            WoSandScopus.ScopusApiAddNlcsColAndMnlcsJif(sFolder, sPattern, iIdCol, iJournalCol, iNlcs, iJif, iNlcsQ, iJifQ, iQuantiles, sApi, i_WbNum("First year", "2010"), i_WbNum("Last year", "2020"), Me)
        Else
            WoSandScopus.ScopusApiRecalculateQuantiles(sFolder, sPattern, iNlcs, iJif, iNlcsQ, iJifQ, iQuantiles, Me)
        End If
        FrFinished("Files of " & sFolder & " rewritten")
    End Sub

    Private Sub mnuWbLibsvm_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbLibsvm.Click
        Dim sFolder As String = s_FrFolder("Folder of AI files (with subfolders)") : If sFolder = "" Then Exit Sub
        ' No selects the negative-value repair. It shows the worker's returned count followed by "
        ' files fixed" and leaves before any of the feature prompts.
        If Not b_FrYes("Make libsvm feature files (Yes) or remove negative values from libsvm files (No)?") Then
            FrFinished(WoSandScopus.i_RemoveNegativesFromLibsvmFiles(sFolder, InputBox("File name pattern", , "*Libsvm.txt"), Me) & " files fixed")
            Exit Sub
        End If
        Dim sEnding As String = "*" & InputBox("File name ending", , "_ScopusResults.txt")
        Dim iMin As Integer = i_WbNum("Minimum abstract length (characters)", "0")
        ' Each comma-separated piece later goes through Val and then CInt. So "0, 5,7" gives class
        ' column 0 and other columns 5 and 7. A blank answer splits into one empty piece that Val
        ' turns into 0.
        Dim sCols() As String = InputBox("Class column, then other columns (0 = first), separated by commas", , "0").Split(","c)
        ' With upper bound Length - 1, the array holds exactly one slot per piece, matching the
        ' loop that fills it.
        Dim iCols(sCols.Length - 1) As Integer
        For i As Integer = 0 To sCols.Length - 1 : iCols(i) = CInt(Val(sCols(i))) : Next
        ' The remaining prompts run left to right within the call: longest n-gram, minimum word
        ' frequency, journal names, then REF classes.
        WoSandScopus.ScopusApiConvertScopusFolderAndSubfoldersToLibsvm(sFolder, sEnding, iMin, iCols, i_WbNum("Longest n-gram", "1"), i_WbNum("Minimum word frequency", "1"), b_FrYes("Include journal names as features?"), b_FrYes("Convert REF scores to three classes?"), Me)
        FrFinished("libsvm files saved under " & sFolder)
    End Sub

    Private Sub mnuWbChisq_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbChisq.Click
        Dim sFolder As String = s_FrFolder("Folder (with subfolders)") : If sFolder = "" Then Exit Sub
        ' Each branch asks for its own file pattern, with defaults "*Libsvm.txt" and
        ' "*chisq.text". The pattern is asked before the quantile or top-N number.
        If b_FrYes("Calculate chi-square for libsvm files (Yes) or summarise the top N terms of chi-square files (No)?") Then
            WoSandScopus.ScopusApiAiCalculateChisquareForLibsvm(sFolder, InputBox("File name pattern", , "*Libsvm.txt"), i_WbNum("Quantiles", "3"), Me)
        Else
            WoSandScopus.ScopusApiSummariseTopNChisquareFilesInFolderAndAllSubfolders(sFolder, InputBox("File name pattern", , "*chisq.text"), i_WbNum("Top N terms", "10"), Me)
        End If
        FrFinished("Chi-square files saved under " & sFolder)
    End Sub

    Private Sub mnuWbAuthorMnlcs_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbAuthorMnlcs.Click
        Dim sApi As String = s_FrFolder("Scopus API root folder (with publicationNlcsAll.txt)") : If sApi = "" Then Exit Sub
        If b_FrYes("Calculate author MNLCS and outputs by year (Yes) or add author statistics columns to files (No)?") Then
            WoSandScopus.ScopusApiCalculateAuthorMnlcsAndPubsByYear(sApi, Me)
            FrFinished("AuthorMnlcs.txt saved in each year folder of " & sApi)
        Else
            Dim iFirst As Integer = i_WbNum("First year", "2010"), iLast As Integer = i_WbNum("Last year", "2020")
            Dim sFiles As String = s_FrFolder("Folder of files to add the columns to") : If sFiles = "" Then Exit Sub
            ' The worker returns a count of rows whose first author was unknown, and the message
            ' reports that count. The year range is read before the files folder is chosen.
            Dim iUnknown As Integer = WoSandScopus.i_ScopusApiAddAuthorStatsColsToEndOfFiles(sApi, iFirst, iLast, sFiles, Me)
            FrFinished("Author statistics columns added to the Scopus files of " & sFiles & " and its subfolders; " & iUnknown & " rows with an unknown first author got 1s")
        End If
    End Sub

    Private Sub mnuWbBroadFields_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbBroadFields.Click
        If b_FrYes("From narrow field files named with their codes (Yes) or from one file by Scopus IDs (No)?") Then
            Dim sFolder As String = s_FrFolder("Folder of narrow field files") : If sFolder = "" Then Exit Sub
            ' The prompts run in the order pattern, country (default "UK"), columns to keep.
            ' Columns here count from 1, whereas the column lists of the MeSH and libsvm handlers
            ' count from 0. The returned article count leads the message.
            FrFinished(WoSandScopus.i_MakeBroadFieldFilesFromStandardNamedNarrowFiles(sFolder, InputBox("File name pattern", , "*.txt"), InputBox("Country", , "UK"), _
                InputBox("Columns to keep (1 = first), separated by commas", , "1"), 0, 0, False, Me) & " articles with all authors from the country written to the broad field files <country>0.txt to <country>26.txt beside them")
        Else
            Dim sIn As String = s_FrOpen("File with Scopus IDs") : If sIn = "" Then Exit Sub
            Dim sLookup As String = s_FrOpen("Scopus ID to field lookup file") : If sLookup = "" Then Exit Sub
            FrFinished(WoSandScopus.i_MakeBroadFieldFilesFromSingleFileByScopusIds(sIn, sLookup, Me) & " articles written to the broad field files beside " & sIn)
        End If
    End Sub

    Private Sub mnuWbIdLookups_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbIdLookups.Click
        ' Way "3" needs no root folder and leaves early. Any answer other than "2" or "3", blank
        ' included, makes the field-code lookup.
        Dim sWay As String = InputBox("1 = field codes of each Scopus ID, 2 = page counts of each Scopus ID, 3 = add a lookup column to a file", , "1")
        If sWay = "3" Then
            Dim sIn As String = s_FrOpen("File with Scopus IDs in column 1") : If sIn = "" Then Exit Sub
            Dim sLookup As String = s_FrOpen("Scopus ID lookup file") : If sLookup = "" Then Exit Sub
            ' The default name ends in ".pages.txt" whatever the lookup file holds.
            Dim sSave As String = s_FrSave("Save as", sIn & ".pages.txt") : If sSave = "" Then Exit Sub
            WoSandScopus.ScopusIdAddInfoColMatchingScopusReverseId(sIn, sLookup, sSave, Me)
            FrFinished("Saved " & sSave) : Exit Sub
        End If
        Dim sRoot As String = s_FrFolder("Scopus API root folder") : If sRoot = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the lookup as", sRoot & "\lookup.txt") : If sOut = "" Then Exit Sub
        If sWay = "2" Then
            WoSandScopus.ScopusApiPageCountsListForEachScopusId(sRoot, i_WbNum("First year", "2010"), i_WbNum("Last year", "2020"), sOut, Me)
        Else
            WoSandScopus.ListFieldCodesForEachScopusId(sRoot, sOut, Me)
        End If
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbYearRange_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbYearRange.Click
        Dim sFolder As String = s_FrFolder("Folder of Scopus API files") : If sFolder = "" Then Exit Sub
        WoSandScopus.CopyLinesOfFilesInFolderByScopusYears(sFolder, i_WbNum("First year", "2010"), i_WbNum("Last year", "2020"), Me)
        FrFinished("Copies saved beside the files of " & sFolder)
    End Sub

    Private Sub mnuWbJifs_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbJifs.Click
        ' The folder is asked before any way-specific input. Only "2" needs a JIF file and only
        ' "3" asks how many recent years to replace; "1" and any other answer make JIF files.
        Dim sWay As String = InputBox("1 = make JIF files for Scopus API files, 2 = add a JIF column to all files, 3 = replace recent years' JIFs by one year older", , "1")
        Dim sFolder As String = s_FrFolder("Folder (with year subfolders)") : If sFolder = "" Then Exit Sub
        Select Case sWay
            Case "2"
                Dim sJif As String = s_FrOpen("JIF file") : If sJif = "" Then Exit Sub
                WoSandScopus.ScopusAddJifColumnToFileEndsAllFilesInFolderAndSubfolders(sJif, sFolder, Me)
            Case "3" : WoSandScopus.JifsForRecentYearsReplaceWithOneYearOlderJifs(sFolder, i_WbNum("Recent years to replace", "1"), Me)
            Case Else : WoSandScopus.MakeJifsForScopusApiFiles(sFolder, Me)
        End Select
        FrFinished("JIFs done in " & sFolder)
    End Sub

    Private Sub mnuWbExtraCols_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbExtraCols.Click
        Dim sFolder As String = s_FrFolder("Folder of AI files (with subfolders and <file>.extra files)") : If sFolder = "" Then Exit Sub
        WoSandScopus.ScopusApiAddExtraColumnsToScopusAiFilesInFolderAndSubfolder(sFolder, InputBox("File name pattern of the extra column files (<file>.extra)", , "*.extra"), Me)
        FrFinished("Extra columns added in " & sFolder)
    End Sub

    Private Sub mnuWbGenders_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbGenders.Click
        Dim sFolder As String = s_FrFolder("Folder of AI files (with subfolders)") : If sFolder = "" Then Exit Sub
        Dim sPattern As String = InputBox("File name pattern", , "*_ScopusResults.txt")
        Dim sGender As String = s_FrFolder("Folder of gender name lists") : If sGender = "" Then Exit Sub
        WoSandScopus.ScopusApiAnnotateFirstNamesWithGendersAllFilesInFolderAndSubfolder(sFolder, sPattern, sGender, i_WbCol("Country column"), i_WbCol("Author first name column"), Me)
        FrFinished("Genders added in " & sFolder)
    End Sub

    Private Sub mnuWbSampleJournals_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbSampleJournals.Click
        If b_FrYes("Sample journals from a Scopus API root folder (Yes) or sample articles from the selected journals (No)?") Then
            Dim sRoot As String = s_FrFolder("Scopus API root folder") : If sRoot = "" Then Exit Sub
            ' The years are passed as text pieces split on commas, so "2019,2020" gives the two
            ' pieces "2019" and "2020".
            Dim sYears() As String = InputBox("Years, separated by commas", , "2019,2020").Split(","c)
            Dim sSave As String = InputBox("Folder to save the sample in", , sRoot & "\sample") : If sSave = "" Then Exit Sub
            ' Directory.CreateDirectory makes the folder and any missing parents and does nothing
            ' if it already exists. The sample folder is therefore present before the worker runs.
            System.IO.Directory.CreateDirectory(sSave)
            WoSandScopus.SampleJournalsInUniqueBroadFieldsInSetOfYears(sRoot, sYears, sSave, Me)
            FrFinished("Sample saved in " & sSave)
        Else
            Dim sFolder As String = s_FrFolder("Folder of the selected journals' files") : If sFolder = "" Then Exit Sub
            ' The five limits are asked inside the argument list in this order: articles per broad
            ' field, minimum and maximum abstract length, then minimum and maximum articles per
            ' journal.
            WoSandScopus.SampleJournalsInUniqueBroadFieldsInSetOfYearsContinued(sFolder, InputBox("File name pattern", , "*.txt"), i_WbNum("Articles per broad field", "100"), _
                i_WbNum("Minimum abstract length", "0"), i_WbNum("Maximum abstract length", "100000"), i_WbNum("Minimum articles per journal", "1"), i_WbNum("Maximum articles per journal", "10"), Me)
            FrFinished("Samples saved in " & sFolder)
        End If
    End Sub

    Private Sub mnuWbIndex_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbIndex.Click
        Dim sWay As String = InputBox("1 = build a term index from a folder of field files, 2 = reload an index and make its field tables again, 3 = merge the indexes of a folder", , "1")
        ' The folder prompt text follows the way code: "2" asks for the saved index's folder, and
        ' other answers ask for a folder of files.
        Dim sFolder As String = s_FrFolder(If(sWay = "2", "Folder of the saved index", "Folder of files")) : If sFolder = "" Then Exit Sub
        Select Case sWay
            Case "2"
                Dim sBase As String = InputBox("Base name of the saved index", , sFolder & "\index") : If sBase = "" Then Exit Sub
                Dim oIndex As New ScopusApiIndex
                ' The saved data must be loaded into the new instance before the tables are
                ' remade. The three names come from the base, so "D:\f\index" gives
                ' "D:\f\index_journal_term_freq.txt", "D:\f\index_field_term_freq.txt" and
                ' "D:\f\index_field_term_chisq.txt".
                oIndex.InitialiseClassWithSavedData(sBase, Me)
                oIndex.MakeFieldTermFrequencyTableAgain(sBase & "_journal_term_freq.txt", sBase & "_field_term_freq.txt", sBase & "_field_term_chisq.txt", Me)
                FrFinished("Field tables saved beside " & sBase)
            Case "3"
                Dim sSave As String = InputBox("Base name of the merged index", , sFolder & "\merged") : If sSave = "" Then Exit Sub
                ' MergeIndexes is called on the class itself, so no instance is created for
                ' merging.
                ScopusApiIndex.MergeIndexes(sFolder, sSave, Me)
                FrFinished("Merged index saved as " & sSave)
            Case Else
                Dim sSave As String = InputBox("Base name to save the index as", , sFolder & "\index") : If sSave = "" Then Exit Sub
                Dim oIndex As New ScopusApiIndex
                ' Building uses a fresh instance. Its four option prompts (plurals, stopwords,
                ' single-journal terms, longest n-gram) run left to right inside the call, after
                ' the save base is chosen.
                oIndex.InitialiseClassWithFolderAndAllSubfolders(sFolder, b_FrYes("Remove plurals?"), b_FrYes("Remove academic stopwords?"), b_FrYes("Ignore terms found in one journal only?"), i_WbNum("Longest n-gram", "1"), sSave, Me)
                FrFinished("Index saved as " & sSave)
        End Select
    End Sub

    Private Sub mnuWbSplitChisq_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbSplitChisq.Click
        Dim sIn As String = s_FrOpen("Field (_field_term_chisq.txt) or journal (_journal_term_chisq.txt) chi-square file") : If sIn = "" Then Exit Sub
        If b_FrYes("Is it a field chi-square file (Yes) or a journal one (No)?") Then
            ScopusApiIndex.SplitFieldChisquareFileIntoFieldFiles(sIn, Me)
        Else
            ' Only the journal split asks for a field code, with default 1000.
            ScopusApiIndex.SplitJournalChisquareFileIntoJournalFiles(sIn, i_WbNum("Field code", "1000"), Me)
        End If
        FrFinished("Split files saved beside " & sIn)
    End Sub

    Private Sub mnuWbJournalFieldSimilarity_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbJournalFieldSimilarity.Click
        Dim sWay As String = InputBox("1 = journal and field similarities, 2 = report the calculations for chosen fields and journals, 3 = top fields of each journal from a similarity file, 4 = categorise the journals of each field", , "1")
        ' Ways "3" and "4" each read one file and share the ".top.txt" default name. Only way "4"
        ' asks for a minimum article count, inside its argument list.
        If sWay = "3" Or sWay = "4" Then
            Dim sIn As String = s_FrOpen(If(sWay = "3", "Cosine similarity file", "Journal field similarity file")) : If sIn = "" Then Exit Sub
            Dim sOut As String = s_FrSave("Save as", sIn & ".top.txt") : If sOut = "" Then Exit Sub
            If sWay = "3" Then ScopusApiIndex.CompareSelectedJournalFieldsWithFieldTextSimilarityFile(sIn, sOut, Me) Else ScopusApiIndex.CategoriseJournalsInEachField(sIn, i_WbNum("Minimum articles to use a journal", "10"), sOut)
            FrFinished("Saved " & sOut) : Exit Sub
        End If
        ' The term file is asked only for way "2". Otherwise sTerms stays "" and goes unused,
        ' since only the report call takes it.
        Dim sTerms As String = If(sWay = "2", s_FrOpen("Term file"), "")
        Dim sFields As String = s_FrFolder("Folder of field term files") : If sFields = "" Then Exit Sub
        Dim sJournalTerms As String = s_FrOpen("Journal term ID file") : If sJournalTerms = "" Then Exit Sub
        Dim sJournals As String = s_FrOpen("Journal name and field list") : If sJournals = "" Then Exit Sub
        Dim bRemove As Boolean = b_FrYes("Remove each journal from its own fields?")
        ' The default output name builds on the journal list file, so "j.txt" gives
        ' "j.txt.cosines.txt".
        Dim sSave As String = s_FrSave("Save as", sJournals & ".cosines.txt") : If sSave = "" Then Exit Sub
        If sWay = "2" Then
            ' Field codes typed with commas are turned into bar-separated text to match the
            ' journal list, so "1000,1100" becomes "1000|1100". Both code prompts run after the
            ' save prompt.
            ScopusApiIndex.ReportCosineSimilarityCalculationsBetweenJournalsAndFields(sTerms, sFields, sJournalTerms, sJournals, bRemove, InputBox("Field codes, separated by commas").Replace(",", "|"), InputBox("Journals, separated by |"), sSave, Me)
        Else
            ScopusApiIndex.CalculateSimilarityBetweenJournalsAndFields(sFields, sJournalTerms, sJournals, bRemove, sSave, Me)
        End If
        FrFinished("Saved " & sSave)
    End Sub

    Private Sub mnuWbFieldSimilarity_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbFieldSimilarity.Click
        Dim sFolder As String = s_FrFolder("Folder of field term frequency files") : If sFolder = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the matrix as", sFolder & "\field similarity.txt") : If sOut = "" Then Exit Sub
        ScopusApiIndex.CalculateSimilarityBetweenFields(sFolder, sOut, Me)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbSql_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbSql.Click
        Dim sFolder As String = s_FrFolder("Scopus API folder") : If sFolder = "" Then Exit Sub
        Dim bTree As Boolean = b_FrYes("Is it a root folder of <year>\Scopus folders (Yes) or a folder of files (No)?")
        Dim bErase As Boolean = b_FrYes("Leave the abstracts out?"), bClean As Boolean = b_FrYes("Clean the abstracts?")
        ' The data year defaults to the current year. CStr turns it into text like the other
        ' string defaults passed to i_WbNum.
        Dim iDataYear As Integer = i_WbNum("Year of the data", CStr(Now.Year))
        Dim iType As Integer = i_WbNum("Database: 1 = MySQL, 2 = SQLite", "1")
        ' The import folder default ends in a backslash, so "D:\s" gives "D:\s\".
        Dim sImport As String = InputBox("Folder that the database will load the files from", , sFolder & "\")
        ' One converter instance serves whichever branch runs.
        Dim oConvert As New ConvertToMySql
        If bTree Then
            Dim sName As String = InputBox("Database name", , "scopus")
            Dim sSave As String = InputBox("Folder to save the files in", , sFolder & "\sql\") : If sSave = "" Then Exit Sub
            ' The save folder is created, with any missing parents, before conversion. An existing
            ' folder is left as it is.
            System.IO.Directory.CreateDirectory(sSave)
            oConvert.ConvertScopusApiFolderStructureToSQL(sFolder, i_WbNum("First year", "2010"), bErase, bClean, iDataYear, iType, sName, sImport, sSave, Me)
            FrFinished("Files saved in " & sSave)
        Else
            Dim sBase As String = s_FrSave("Base name of the table files", sFolder & "\scopus") : If sBase = "" Then Exit Sub
            ' The six table file names are formed by appending suffixes to the base, from
            ' "D:\s\scopus_journals.txt" through "D:\s\scopus_about.txt". The base itself is also
            ' passed, and "Also subfolders?" is asked while the arguments are evaluated.
            oConvert.ConvertScopusApiFoldersAndSubFoldersToMySQL(sBase & "_journals.txt", sBase & "_issn.txt", sBase & "_journalfield.txt", sBase & "_authors.txt", sBase & "_institutions.txt", sBase & "_about.txt", _
                sFolder, b_FrYes("Also subfolders?"), bErase, bClean, iDataYear, iType, sBase, sImport, Me)
            FrFinished("Files saved beside " & sBase)
        End If
    End Sub

End Class
