''' <summary>
''' Handlers of the "Scopus AI and REF files" and "PubMed, careers, Gale, Mendeley and other databases"
''' menus (Search.WoSandScopusB.vb).
''' </summary>
Partial Public Class Search

    ''' <summary>
    ''' Each prompt is answered in turn, and an empty answer from any dialog ends the handler before
    ''' any work starts. The three input folders and the output folder all go to one WoSandScopus
    ''' call, and FrFinished reports the output folder afterwards.
    ''' </summary>
    Private Sub mnuWbPredictions_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbPredictions.Click
        Dim sPred As String = s_FrFolder("Folder of prediction files (*_pred.txt)") : If sPred = "" Then Exit Sub
        Dim sIds As String = s_FrFolder("Folder of libsvm Scopus ID files (*_ScopusIDs.txt)") : If sIds = "" Then Exit Sub
        Dim sApi As String = s_FrFolder("Scopus API root folder (with year folders)") : If sApi = "" Then Exit Sub
        ' The output folder box opens with the prediction folder already filled in, so pressing OK
        ' saves the joined files next to the predictions. Cancelling or clearing the box returns
        ' an empty string, which stops the handler.
        Dim sOut As String = InputBox("Folder to save the joined files in", , sPred) : If sOut = "" Then Exit Sub
        ' Me is passed so that the called routine gets this form as well as the four folders. The
        ' four folder arguments go in the same order as the prompts above.
        WoSandScopus.MatchPredictionsWithScopusIdsAndFullScopusFiles_AllFiles(sPred, sIds, sApi, sOut, Me)
        FrFinished("Joined files saved in " & sOut)
    End Sub

    ''' <summary>
    ''' Only one folder is asked for, and a single yes/no question then picks one of two
    ''' WoSandScopus routines. Both take the folder and this form, and both report to the same
    ''' folder.
    ''' </summary>
    Private Sub mnuWbProbabilities_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbProbabilities.Click
        Dim sFolder As String = s_FrFolder("Folder of document probability files (with subfolders)") : If sFolder = "" Then Exit Sub
        ' Yes runs the probability summary and No runs the accuracy-against-probability analysis.
        ' Either way exactly one routine runs, and the same finishing message follows.
        If b_FrYes("Summarise the prediction probabilities (Yes) or accuracy against probabilities (No)?") Then
            WoSandScopus.ScopusApiSummarisePredictionProbabilitiesAllFilesAndSubfolders(sFolder, Me)
        Else
            WoSandScopus.ScopusApiAccuracyVsDocumentClassProbabilitiesAllFilesAndSubfolders(sFolder, Me)
        End If
        FrFinished("Summaries saved in " & sFolder)
    End Sub

    ''' <summary>
    ''' The folder must be chosen, but the file name pattern is asked inline as an argument and is
    ''' not checked. A cancelled pattern box therefore passes an empty string on.
    ''' </summary>
    Private Sub mnuWbActualVsPredicted_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbActualVsPredicted.Click
        Dim sFolder As String = s_FrFolder("Folder of joined prediction files") : If sFolder = "" Then Exit Sub
        ' The pattern box defaults to "*_predIdsScop.txt". The constant True is always passed for
        ' the third argument, so this menu offers no way to change it.
        WoSandScopus.ScopusAiActualVsPredicted(sFolder, InputBox("File name pattern", , "*_predIdsScop.txt"), True, Me)
        FrFinished("Comparisons saved in " & sFolder)
    End Sub

    Private Sub mnuWbCountrySummaries_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbCountrySummaries.Click
        Dim sFolder As String = s_FrFolder("Folder of prediction files by country, institution and gender") : If sFolder = "" Then Exit Sub
        WoSandScopus.ScopusAiSummariseCountryInstitutionAllFilesAndSubfolders(sFolder, Me)
        FrFinished("Summaries saved in " & sFolder)
    End Sub

    ''' <summary>
    ''' The answer to the type prompt picks among three calls to two routine names. Because the
    ''' blank answer is a real choice here, cancelling the InputBox does not stop the handler.
    ''' </summary>
    Private Sub mnuWbRefAcrossSets_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbRefAcrossSets.Click
        Dim sFolder As String = s_FrFolder("Folder of REF prediction files") : If sFolder = "" Then Exit Sub
        ' A cancelled box also yields an empty string, which runs the all-types summary. The
        ' comparison with "OLD" is case-sensitive under VB's default Option Compare Binary, so
        ' "old" falls through to the typed overload.
        Dim sType As String = InputBox("Type of files: Ecr, G or I (blank for all, OLD for the old layout)")
        If sType = "OLD" Then
            WoSandScopus.ScopusRutraAiSummariseEcrInstitutionActualVsPredictedAcrossSetsOfFiles_OLD(sFolder, Me)
        ElseIf sType = "" Then
            ' The overload without a type argument handles every file type together.
            WoSandScopus.ScopusRutraAiSummariseEcrInstitutionActualVsPredictedAcrossSetsOfFiles(sFolder, Me)
        Else
            ' Any text other than "" or "OLD" is passed through unchecked as the type, for example
            ' "Ecr", "G" or "I". Only the prompt lists which values are meant.
            WoSandScopus.ScopusRutraAiSummariseEcrInstitutionActualVsPredictedAcrossSetsOfFiles(sFolder, sType, Me)
        End If
        FrFinished("Summaries saved in " & sFolder)
    End Sub

    ''' <summary>
    ''' The mode and both yes/no answers are collected first, and then a Select dispatches to one of
    ''' three routines. All three routines take the same folder, REF flag, subfolder flag and form.
    ''' </summary>
    Private Sub mnuWbPythonAccuracy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbPythonAccuracy.Click
        Dim sFolder As String = s_FrFolder("Folder of accuracy files (All files and methods *.txt)") : If sFolder = "" Then Exit Sub
        ' The mode defaults to "1". Any answer other than "2" or "3", including blank, a cancel or
        ' "1", reaches Case Else and runs the features and training-size summary.
        Dim sWay As String = InputBox("1 = summarise by features and training set size, 2 = find the top ones, 3 = compile the accuracy files", , "1")
        ' Both questions are always asked, whatever the mode is. Their two answers are then passed
        ' unchanged to whichever routine the Select picks.
        Dim bRef As Boolean = b_FrYes("Are they REF files?"), bSub As Boolean = b_FrYes("Also subfolders?")
        Select Case sWay
            Case "2" : WoSandScopus.PythonScopusAiAccuracyFindTopByDataSetAndMethodFromFilesInFolderAndSubfolders(sFolder, bRef, bSub, Me)
            Case "3" : WoSandScopus.AnalysePythonScopusAiAccuracyFilesInFolderAndSubfolders(sFolder, bRef, bSub, Me)
            Case Else : WoSandScopus.PythonScopusAiAccuracySummariseFeaturesAndTrainsizeByDataSetAndMethodFromFilesInFolderAndSubfolders(sFolder, bRef, bSub, Me)
        End Select
        FrFinished("Summaries saved in " & sFolder)
    End Sub

    Private Sub mnuWbRefCheck_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbRefCheck.Click
        ' The file is checked in place and no output path is requested. FrFinished simply echoes
        ' the input path.
        Dim sIn As String = s_FrOpen("REF data file") : If sIn = "" Then Exit Sub
        ' The yes/no question about Scopus columns is asked as an argument, after the file has
        ' been chosen. Its answer tells the checker which column layout to expect.
        WoSandScopus.CheckRutraDataFormat(sIn, b_FrYes("Does it include the Scopus columns?"))
        FrFinished("Checked " & sIn)
    End Sub

    ''' <summary>
    ''' The title-or-DOI choice is made first because it decides both column prompts and which merge
    ''' function runs. Both merge functions return the number of matches, which the finishing
    ''' message shows.
    ''' </summary>
    Private Sub mnuWbRefMerge_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbRefMerge.Click
        Dim sIn As String = s_FrOpen("REF data file") : If sIn = "" Then Exit Sub
        Dim bTitle As Boolean = b_FrYes("Match by title (Yes) or by DOI (No)?")
        ' The prompt label follows bTitle, so the same variable holds either the title column or
        ' the DOI column of the REF file.
        Dim iCol As Integer = i_WbCol(If(bTitle, "REF title column", "REF DOI column"))
        ' This folder prompt comes after the first column prompt. Cancelling here throws away the
        ' column already chosen and ends the handler.
        Dim sApi As String = s_FrFolder("Scopus API root folder") : If sApi = "" Then Exit Sub
        Dim iScopusCol As Integer = i_WbCol(If(bTitle, "Scopus title column", "Scopus DOI column"))
        ' VB's If operator evaluates only the chosen branch, so exactly one merge runs. For
        ' example, answering No calls only i_MergeRutraWithScopusByDoi with the DOI columns picked
        ' above.
        Dim iMatches As Integer = If(bTitle, WoSandScopus.i_MergeRutraWithScopusByTitle(sIn, iCol, sApi, iScopusCol, Me), WoSandScopus.i_MergeRutraWithScopusByDoi(sIn, iCol, sApi, iScopusCol, Me))
        FrFinished(iMatches & " matches saved beside " & sIn)
    End Sub

    Private Sub mnuWbRefSplit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbRefSplit.Click
        Dim sIn As String = s_FrOpen("REF data file") : If sIn = "" Then Exit Sub
        ' The duplicate strategy is a number with a default of "0". It is passed through
        ' unchanged, and its meaning is left to RutraSplitRawDataFileByYearAndPanel.
        Dim iDup As Integer = i_WbNum("Duplicates: strategy number", "0")
        ' Four column numbers are asked in a fixed order: ID, year, UoA and score. They are passed
        ' to the split routine in that same order.
        Dim iId As Integer = i_WbCol("Scopus ID column"), iYear As Integer = i_WbCol("Year column"), iUoA As Integer = i_WbCol("UoA column"), iScore As Integer = i_WbCol("Score column")
        ' The default output folder is the input file's own directory. For example,
        ' "C:\ref\data.txt" offers "C:\ref".
        Dim sFolder As String = InputBox("Folder to save the files in", , System.IO.Path.GetDirectoryName(sIn)) : If sFolder = "" Then Exit Sub
        WoSandScopus.RutraSplitRawDataFileByYearAndPanel(sIn, iDup, iId, iYear, iUoA, iScore, sFolder, Me)
        FrFinished("Files saved in " & sFolder)
    End Sub

    Private Sub mnuWbRefMainPanels_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbRefMainPanels.Click
        Dim sFolder As String = s_FrFolder("Folder of unit of assessment files") : If sFolder = "" Then Exit Sub
        ' Only a folder is needed, and the merged main panel files are written back into it.
        WoSandScopus.RutraMergeMainPanelFiles(sFolder, Me)
        FrFinished("Main panel files saved in " & sFolder)
    End Sub

    Private Sub mnuWbRefAgreement_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbRefAgreement.Click
        Dim sIn As String = s_FrOpen("REF data file") : If sIn = "" Then Exit Sub
        ' Both scoring options are asked before any output path. They are passed as two separate
        ' flags, so zero-score handling and the merging of scores 1 and 2 can be combined freely.
        Dim bZeros As Boolean = b_FrYes("Ignore zero scores?"), bMerge As Boolean = b_FrYes("Merge scores 1 and 2?")
        ' Default output names append a suffix to the whole input path, so "ref.txt" becomes
        ' "ref.txt.journals.txt". The second dialog below does the same with ".articles.txt".
        Dim sJournal As String = s_FrSave("Save the journal results as", sIn & ".journals.txt") : If sJournal = "" Then Exit Sub
        Dim sArticle As String = s_FrSave("Save the article results as", sIn & ".articles.txt") : If sArticle = "" Then Exit Sub
        ' Both output paths must be chosen before the analysis runs. Cancelling the second dialog
        ' ends the handler without writing either file.
        WoSandScopus.RutraCheckJournalAndArticleScoreAgreement(sIn, bZeros, bMerge, sJournal, sArticle, Me)
        FrFinished("Saved " & sJournal & " and " & sArticle)
    End Sub

    Private Sub mnuWbRefWeightedGpa_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbRefWeightedGpa.Click
        Dim sIn As String = s_FrOpen("REF data file") : If sIn = "" Then Exit Sub
        ' The single output path defaults to the input path plus ".gpa.txt".
        Dim sOut As String = s_FrSave("Save the results as", sIn & ".gpa.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.TaraWeightedGpaVsGpa(sIn, sOut, Me)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbRefPartial_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbRefPartial.Click
        Dim sIn As String = s_FrOpen("REF data file") : If sIn = "" Then Exit Sub
        ' Only the input file is asked for. The finishing message says the simulations are saved
        ' beside it, so the output names come from inside RutraSimulatePartialScoring.
        WoSandScopus.RutraSimulatePartialScoring(sIn, Me)
        FrFinished("Simulations saved beside " & sIn)
    End Sub

    Private Sub mnuWbRefHeiSizes_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbRefHeiSizes.Click
        ' The frequency file and the folder are required. The two file name patterns are asked
        ' inline as arguments, with the defaults "*I.txt" and "*Hei.txt".
        Dim sFreq As String = s_FrOpen("Institution frequency file") : If sFreq = "" Then Exit Sub
        Dim sFolder As String = s_FrFolder("Folder of institution prediction files") : If sFolder = "" Then Exit Sub
        ' The arguments are evaluated left to right, so the first pattern box appears before the
        ' second. Neither pattern is checked for blank.
        WoSandScopus.ScopusAiRutraAnnotateInstitutionSizesOnInstitutionFiles(sFreq, sFolder, InputBox("File name pattern", , "*I.txt"), InputBox("Second file name pattern", , "*Hei.txt"), Me)
        FrFinished("Files saved in " & sFolder)
    End Sub

    Private Sub mnuWbRefBias_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbRefBias.Click
        ' The prompts run in this order: folder, pattern, year range, two name files, then the
        ' output. Only the folder, the name files and the output end the handler when left empty.
        Dim sFolder As String = s_FrFolder("Folder of Scopus API files") : If sFolder = "" Then Exit Sub
        Dim sPattern As String = InputBox("File name pattern", , "*_ScopusResults.txt")
        ' The year range defaults to 2014 to 2020. The handler does not check that the first year
        ' is not later than the last.
        Dim iFirst As Integer = i_WbNum("First year", "2014"), iLast As Integer = i_WbNum("Last year", "2020")
        ' The female and male name files are separate required inputs. They are passed in that
        ' order, female then male.
        Dim sFemale As String = s_FrOpen("Female first names file") : If sFemale = "" Then Exit Sub
        Dim sMale As String = s_FrOpen("Male first names file") : If sMale = "" Then Exit Sub
        ' The default output is "bias.txt" inside the chosen folder. The backslash is added
        ' explicitly because sFolder is used as given.
        Dim sOut As String = s_FrSave("Save the results as", sFolder & "\bias.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.RutraBiasFromBibliometricsByHeiEtc(sFolder, sPattern, iFirst, iLast, sFemale, sMale, sOut, Me)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbRefGpaByHei_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbRefGpaByHei.Click
        ' The eight report paths are not asked for. They are built from fixed names inside the
        ' prediction folder, so running this handler again writes over earlier reports.
        Dim sFolder As String = s_FrFolder("Folder of prediction files") : If sFolder = "" Then Exit Sub
        Dim sProfile As String = s_FrOpen("REF2021 output profile file") : If sProfile = "" Then Exit Sub
        ' s is the folder with a trailing backslash, for example "C:\pred\", so every report name
        ' below becomes a full path such as "C:\pred\Predicted GPA.txt".
        Dim s As String = sFolder & "\"
        ' The paths come in predicted and overall pairs for GPA, research power, GPA rank and
        ' research power rank. Those four pairs make the eight reports named in the finishing
        ' message.
        WoSandScopus.RutraCompareActualAndPredictedScoreByHeiWithAllOutputs(sFolder, sProfile, s & "Predicted GPA.txt", s & "Overall GPA.txt", s & "Predicted research power.txt", s & "Overall research power.txt", _
            s & "Predicted GPA rank.txt", s & "Overall GPA rank.txt", s & "Predicted research power rank.txt", s & "Overall research power rank.txt", Me)
        FrFinished("Eight reports saved in " & sFolder)
    End Sub

    Private Sub mnuWbMostAccurate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbMostAccurate.Click
        ' The output defaults to the input path plus ".best.txt". No form is passed to this
        ' routine, unlike most calls in this file.
        Dim sIn As String = s_FrOpen("Accuracy summary file") : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the results as", sIn & ".best.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.ReportMostAccurateLargestInputSetPerUoA(sIn, sOut)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbRefByJournal_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbRefByJournal.Click
        ' Only a folder is passed. The finishing message lists the three output suffixes that the
        ' routine writes there: Jnl, Hei and HeiRanks.
        Dim sFolder As String = s_FrFolder("Folder of joined prediction files") : If sFolder = "" Then Exit Sub
        WoSandScopus.RutraCompareActualAndPredictedScoreByJournalJifEtc(sFolder)
        FrFinished("Results saved in " & sFolder & ": by journal *Jnl.txt, by institution *Hei.txt, institution ranks *HeiRanks.txt")
    End Sub

    Private Sub mnuWbRefScoreCor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbRefScoreCor.Click
        ' Two files are required, the REF data with its Scopus columns and a lookup from Scopus ID
        ' to field. The correlations are written next to the first file.
        Dim sIn As String = s_FrOpen("REF data file with Scopus columns") : If sIn = "" Then Exit Sub
        Dim sLookup As String = s_FrOpen("Scopus ID to field lookup file") : If sLookup = "" Then Exit Sub
        WoSandScopus.RutraScoreCorrelations(sIn, sLookup, Me)
        FrFinished("Correlations saved beside " & sIn)
    End Sub

    Private Sub mnuWbRefPages_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbRefPages.Click
        Dim sIn As String = s_FrOpen("Tab-separated file of outputs") : If sIn = "" Then Exit Sub
        ' The three column numbers are asked in the order score, pages, UoA. That differs from the
        ' order of the output name but matches the call's arguments.
        Dim iScore As Integer = i_WbCol("Score column"), iPages As Integer = i_WbCol("Pages column"), iUoA As Integer = i_WbCol("UoA column")
        Dim sOut As String = s_FrSave("Save the table as", sIn & ".pages.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.RutraUoAByPagesByScore(sIn, iScore, iPages, iUoA, sOut, Me)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbActiveLearning_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbActiveLearning.Click
        Dim sFolder As String = s_FrFolder("Folder of active learning files") : If sFolder = "" Then Exit Sub
        ' Only a folder is needed, and the summaries are written into it.
        WoSandScopus.ActiveLearningResultsSummarise(sFolder, Me)
        FrFinished("Summaries saved in " & sFolder)
    End Sub

    Private Sub mnuWbAuthorsVsScore_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbAuthorsVsScore.Click
        ' The pattern defaults to "*.txt" and is not checked. The year column, the year range, the
        ' authors column and the score column are asked in that order, before the output path.
        Dim sFolder As String = s_FrFolder("Folder of files") : If sFolder = "" Then Exit Sub
        Dim sPattern As String = InputBox("File name pattern", , "*.txt")
        ' The year column may hold either a date or a year, as the prompt says. The range defaults
        ' to 2014 to 2020.
        Dim iYearCol As Integer = i_WbCol("Date or year column"), iFirst As Integer = i_WbNum("First year", "2014"), iLast As Integer = i_WbNum("Last year", "2020")
        Dim iAuthors As Integer = i_WbCol("Authors column"), iScores As Integer = i_WbCol("Score column")
        Dim sOut As String = s_FrSave("Save the correlations as", sFolder & "\authors vs score.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.AuthorsVsScoreCorrelateByFile(sFolder, sPattern, iYearCol, iFirst, iLast, iAuthors, iScores, sOut, Me)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbScoreVsPrediction_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbScoreVsPrediction.Click
        Dim sFolder As String = s_FrFolder("Folder of prediction files") : If sFolder = "" Then Exit Sub
        ' The pattern defaults to "*predIdsScop.txt", without the leading underscore used by
        ' mnuWbActualVsPredicted. That also matches names that lack the underscore.
        Dim sPattern As String = InputBox("File name pattern", , "*predIdsScop.txt")
        Dim sOut As String = s_FrSave("Save the correlations as", sFolder & "\score vs prediction.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.RutraCorrelateScoreVsPredictionByMethodAndDataset(sFolder, sPattern, sOut, Me)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbBiasMeans_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbBiasMeans.Click
        Dim sFolder As String = s_FrFolder("Folder of bias results files") : If sFolder = "" Then Exit Sub
        ' Split on "|" always gives at least one element. The default "Predict" gives {"Predict"},
        ' while a cancelled box gives {""}, a single empty text that is still passed to
        ' RutraBiasMeansAndRanges.
        Dim sStrings() As String = InputBox("Texts that the names of the files to process contain, separated by |", , "Predict").Split("|"c)
        WoSandScopus.RutraBiasMeansAndRanges(sFolder, sStrings, Me)
        FrFinished("Summaries saved in " & sFolder)
    End Sub

    Private Sub mnuWbCovidScores_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbCovidScores.Click
        ' The prompt states the fixed zero-based columns the routine expects: UoA 1, covid marker
        ' 16, year 28 and score 54. The handler asks no column numbers, so the file must already
        ' follow that layout.
        Dim sIn As String = s_FrOpen("REF outputs file with a covid marker (UoA, covid marker, year and score in columns 1, 16, 28 and 54, 0 = first)") : If sIn = "" Then Exit Sub
        WoSandScopus.DraneliaSummariseScoresByYear(sIn)
        FrFinished("Scores by year, unit of assessment and covid marker saved beside " & sIn)
    End Sub

    Private Sub mnuWbFunding_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbFunding.Click
        ' The mode defaults to "1". Anything other than "2" or "3" runs Case Else, which adds the
        ' university funder column to one file.
        Dim sWay As String = InputBox("1 = add a university funder column, 2 = funded share per journal (all files of a folder), 3 = funding against score", , "1")
        Select Case sWay
            Case "2"
                ' Each Case block has its own scope in VB, so sFolder, sOut and the other names
                ' can be declared again in each branch. Exit Sub inside a branch ends the whole
                ' handler, so FrFinished is skipped.
                Dim sFolder As String = s_FrFolder("Folder of Scopus files") : If sFolder = "" Then Exit Sub
                ' The two column prompts run as arguments, funder before journal, after the folder
                ' has been chosen.
                WoSandScopus.FundingPercentByJournalAllFiles(sFolder, i_WbCol("Funder column"), i_WbCol("Journal column"), Me)
                FrFinished("Shares saved in " & sFolder)
            Case "3"
                Dim sFolder As String = s_FrFolder("Folder of Scopus files") : If sFolder = "" Then Exit Sub
                Dim bUni As Boolean = b_FrYes("Use a list of universities?")
                ' The university list is optional here. When bUni is False, no file dialog opens
                ' and "" is passed along with bUni = False, so the routine gets the flag as well
                ' as the path.
                Dim sUni As String = If(bUni, s_FrOpen("University list"), "")
                ' Four column numbers are needed for this analysis: funder, score, NLCS and log
                ' authors. They are passed in that order after the university arguments.
                Dim iFunder As Integer = i_WbCol("Funder column"), iScore As Integer = i_WbCol("Score column"), iNlcs As Integer = i_WbCol("NLCS column"), iAuthors As Integer = i_WbCol("Log authors column")
                Dim sOut As String = s_FrSave("Save the results as", sFolder & "\funding.txt") : If sOut = "" Then Exit Sub
                WoSandScopus.ScopusApiFunding(sFolder, sUni, bUni, iFunder, iScore, iNlcs, iAuthors, sOut, Me)
                FrFinished("Saved " & sOut)
            Case Else
                Dim sIn As String = s_FrOpen("Scopus file") : If sIn = "" Then Exit Sub
                ' Unlike mode 3, this mode requires the university list, and an empty answer ends
                ' the handler.
                Dim sUni As String = s_FrOpen("University list") : If sUni = "" Then Exit Sub
                Dim iFunder As Integer = i_WbCol("Funder column")
                Dim sOut As String = s_FrSave("Save as", sIn & ".uni.txt") : If sOut = "" Then Exit Sub
                WoSandScopus.ScopusFundingColumnIfUni(sIn, sUni, iFunder, sOut)
                FrFinished("Saved " & sOut)
        End Select
    End Sub

    Private Sub mnuWbPubMed_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbPubMed.Click
        ' The input may be a .nbib or a .txt MEDLINE export. The table is saved by default at the
        ' input path plus ".tab.txt".
        Dim sIn As String = s_FrOpen("PubMed MEDLINE export (.nbib or .txt)") : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the table as", sIn & ".tab.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.ConvertPubMedMetadataToTabDelimited(sIn, sOut, Me)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbPmcPages_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbPmcPages.Click
        ' The output defaults to "dates.txt" inside the page folder. The folder is passed whole to
        ' ExtractDatesFromHtmlJsonFolder.
        Dim sFolder As String = s_FrFolder("Folder of saved PMC article pages") : If sFolder = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the dates as", sFolder & "\dates.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.ExtractDatesFromHtmlJsonFolder(sFolder, sOut, Me)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbPmcXml_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbPmcXml.Click
        ' One PMC XML file goes in, and its dates are saved by default at the input path plus
        ' ".dates.txt".
        Dim sIn As String = s_FrOpen("PMC XML file") : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the dates as", sIn & ".dates.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.PmcExtractPublicationDatesFromXML(sIn, sOut, Me)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbGenderWords_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbGenderWords.Click
        ' Only the Scopus export is asked for. The output files are written beside it under names
        ' chosen inside CopyScopusFileByMetadataTermMatch.
        Dim sIn As String = s_FrOpen("Scopus export") : If sIn = "" Then Exit Sub
        WoSandScopus.CopyScopusFileByMetadataTermMatch(sIn, Me)
        FrFinished("Files saved beside " & sIn)
    End Sub

    Private Sub mnuWbQueryYear_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbQueryYear.Click
        Dim sIn As String = s_FrOpen("Scopus file with a query column") : If sIn = "" Then Exit Sub
        ' The date column is asked before the query column, and both come before the output path.
        Dim iDate As Integer = i_WbCol("Date column"), iQuery As Integer = i_WbCol("Query column")
        Dim sOut As String = s_FrSave("Save the counts as", sIn & ".years.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.CountScopusArticlesByQueryAndYear(sIn, iDate, iQuery, sOut)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbDois_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbDois.Click
        ' The yes/no answer splits the handler into two independent paths. Yes scans a folder tree
        ' for unique DOIs, and No tallies a single DOI list by publisher prefix.
        If b_FrYes("List the unique DOIs of a folder (Yes) or count DOIs by publisher prefix (No)?") Then
            Dim sFolder As String = s_FrFolder("Folder (with subfolders)") : If sFolder = "" Then Exit Sub
            ' The pattern defaults to "*.txt" and the DOI column is asked right after it. Neither
            ' answer ends the handler.
            Dim sPattern As String = InputBox("File name pattern", , "*.txt"), iCol As Integer = i_WbCol("DOI column")
            Dim sOut As String = s_FrSave("Save the DOIs as", sFolder & "\dois.txt") : If sOut = "" Then Exit Sub
            ' The listing runs while the finishing message is built, and its returned count is
            ' joined into the text. For example, 512 gives "512 DOIs saved in ...".
            FrFinished(WoSandScopus.i_DoiListUniqueDoisInFolderAndSubfolders(sFolder, sPattern, iCol, sOut, Me) & " DOIs saved in " & sOut)
        Else
            Dim sIn As String = s_FrOpen("DOI list") : If sIn = "" Then Exit Sub
            Dim sOut As String = s_FrSave("Save the counts as", sIn & ".publishers.txt") : If sOut = "" Then Exit Sub
            ' This path asks no columns, so the whole DOI list file is handed to
            ' DoiTallyArticlesByPublisher.
            WoSandScopus.DoiTallyArticlesByPublisher(sIn, sOut)
            FrFinished("Saved " & sOut)
        End If
    End Sub

    Private Sub mnuWbDimensions_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbDimensions.Click
        ' The prompt notes that the file has a header line followed by one DOI per line. The
        ' handler itself passes the path on without reading it.
        Dim sIn As String = s_FrOpen("DOI list (header line, one DOI a line)") : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the queries as", sIn & ".queries.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.MakeDimensionsDoiQueries(sIn, sOut)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbCareers_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbCareers.Click
        ' The mode is chosen first, and the careers file is then required for every mode, because
        ' all three routines read it.
        Dim sWay As String = InputBox("1 = samples from careers, fields and affiliations files, 2 = filter a careers file by year and country, 3 = subsample of authors with their fields", , "1")
        Dim sCareers As String = s_FrOpen("Careers file") : If sCareers = "" Then Exit Sub
        Select Case sWay
            Case "2"
                ' Mode 2 needs only a latest first publication year, defaulting to 2010, and a
                ' country, defaulting to "UK". The country box is not checked for blank.
                Dim iYear As Integer = i_WbNum("Latest first publication year", "2010"), sCountry As String = InputBox("Country", , "UK")
                Dim sOut As String = s_FrSave("Save the sample as", sCareers & ".sample.txt") : If sOut = "" Then Exit Sub
                ' The returned author count is shown in the finishing message.
                FrFinished(WoSandScopus.i_CreateAuthorSampleFromCareerFileFilter(sCareers, iYear, sCountry, sOut, Me) & " authors saved in " & sOut)
            Case "3"
                Dim sFolder As String = s_FrFolder("Folder of Scopus API files") : If sFolder = "" Then Exit Sub
                ' Split on commas keeps any spaces typed after the commas. For example, "1000,
                ' 1200" yields "1000" and " 1200", and these are passed to the routine exactly as
                ' written.
                Dim sFields() As String = InputBox("Field codes, separated by commas", , "1000").Split(","c)
                Dim sOut As String = s_FrSave("Save the subsample as", sCareers & ".subsample.txt") : If sOut = "" Then Exit Sub
                FrFinished(WoSandScopus.i_CreateSubsampleOfCareerFileAuthors(sCareers, sFolder, sFields, sOut, Me) & " authors saved in " & sOut)
            Case Else
                ' Mode 1 also needs the fields file and the affiliations file. All the numeric
                ' limits and flags below are then passed to
                ' CareersCreateAuthorSamplesFromCareersFiles.
                Dim sFields As String = s_FrOpen("Author fields file") : If sFields = "" Then Exit Sub
                Dim sAffil As String = s_FrOpen("Author affiliations file") : If sAffil = "" Then Exit Sub
                ' Both maximums default to 1, which limits the sample to authors with a single
                ' affiliation and a single country unless the limits are raised.
                Dim iAffil As Integer = i_WbNum("Maximum affiliations", "1"), iCountries As Integer = i_WbNum("Maximum countries", "1")
                Dim iPubMin As Integer = i_WbNum("Minimum publications", "1"), iPubMax As Integer = i_WbNum("Maximum publications", "1000")
                ' The first publication year window defaults to 2000 to 2010. The minimum and
                ' maximum publication counts above default to 1 and 1000.
                Dim iStart As Integer = i_WbNum("Earliest first publication year", "2000"), iEnd As Integer = i_WbNum("Latest first publication year", "2010")
                Dim bUnique As Boolean = b_FrYes("Name and affiliation combination unique?"), bMain As Boolean = b_FrYes("Single main field?"), bName As Boolean = b_FrYes("Single name?")
                ' The countries are passed as one comma-separated text, not split here, unlike the
                ' field codes in mode 3.
                Dim sCountries As String = InputBox("Countries, separated by commas", , "UK")
                Dim sOut As String = s_FrSave("Save the samples as", sCareers & ".samples.txt") : If sOut = "" Then Exit Sub
                WoSandScopus.CareersCreateAuthorSamplesFromCareersFiles(sCareers, sFields, sAffil, iAffil, iCountries, iPubMin, iPubMax, iStart, iEnd, bUnique, bMain, bName, sCountries, sOut, Me)
                FrFinished("Saved " & sOut)
        End Select
    End Sub

    Private Sub mnuWbCareersEmails_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbCareersEmails.Click
        Dim sIn As String = s_FrOpen("Author file") : If sIn = "" Then Exit Sub
        ' The author ID column refers to the author file. The two columns asked after the folder
        ' refer to the Scopus web CSV files.
        Dim iId As Integer = i_WbCol("Author ID column")
        Dim sFolder As String = s_FrFolder("Folder of Scopus web CSV files") : If sFolder = "" Then Exit Sub
        Dim iCorr As Integer = i_WbCol("Corresponding author column of the CSV files"), iIds As Integer = i_WbCol("Author names and IDs column of the CSV files")
        Dim sOut As String = s_FrSave("Save the author e-mails as", sIn & ".emails.txt") : If sOut = "" Then Exit Sub
        ' The routine returns the number of e-mails found, and the message shows it.
        FrFinished(WoSandScopus.i_CareersAddCorrespondingEmailsFromScopusWebToAuthorFile(sIn, iId, sFolder, iCorr, iIds, sOut, Me) & " e-mails saved in " & sOut)
    End Sub

    Private Sub mnuWbGaleQueries_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbGaleQueries.Click
        Dim sIn As String = s_FrOpen("Gale book list (tab-separated)") : If sIn = "" Then Exit Sub
        ' Three columns are needed: author, title and volume. The title length limits that follow
        ' default to 10 and 200 characters.
        Dim iAuthor As Integer = i_WbCol("Author column"), iTitle As Integer = i_WbCol("Title column"), iVolume As Integer = i_WbCol("Volume column")
        Dim iMin As Integer = i_WbNum("Minimum title characters", "10"), iMax As Integer = i_WbNum("Maximum title characters", "200")
        Dim sOut As String = s_FrSave("Save the queries as", sIn & ".queries.txt") : If sOut = "" Then Exit Sub
        ' The routine returns a text that becomes the whole finishing message.
        FrFinished(WoSandScopus.s_MakeScopusQueriesForGale(sIn, iAuthor, iTitle, iVolume, iMin, iMax, sOut))
    End Sub

    Private Sub mnuWbAffiliationIds_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbAffiliationIds.Click
        ' The answer picks a folder dialog or a file dialog. Either result is kept in the same
        ' variable sIn and checked for cancel in the same way.
        Dim bFolder As Boolean = b_FrYes("All Scopus results files of a folder (Yes) or one file (No)?")
        Dim sIn As String = If(bFolder, s_FrFolder("Folder of Scopus results files"), s_FrOpen("Scopus API file")) : If sIn = "" Then Exit Sub
        ' The default adds ".institutions.txt" to sIn even when it is a folder, so "C:\scopus"
        ' offers "C:\scopus.institutions.txt" beside the folder rather than inside it.
        Dim sOut As String = s_FrSave("Save the institution key file as", sIn & ".institutions.txt") : If sOut = "" Then Exit Sub
        FrFinished(If(bFolder, WoSandScopus.s_ListScopusAffiliationIDsAllFiles(sIn, sOut, Me), WoSandScopus.s_ListScopusAffiliationIDs(sIn, sOut)))
    End Sub

    Private Sub mnuWbMatchUniversities_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbMatchUniversities.Click
        Dim sNames As String = s_FrOpen("University name and country file") : If sNames = "" Then Exit Sub
        ' The second argument of i_WbCol supplies a default column. Here the country column
        ' defaults to "1", and the name column has none.
        Dim iName As Integer = i_WbCol("Name column"), iCountry As Integer = i_WbCol("Country column", "1")
        Dim sIds As String = s_FrOpen("Affiliation ID, name and country file") : If sIds = "" Then Exit Sub
        ' In the affiliation file the name column defaults to "1" and the country column to "2",
        ' while the ID column has no default.
        Dim iIdCol As Integer = i_WbCol("ID column"), iIdName As Integer = i_WbCol("Name column", "1"), iIdCountry As Integer = i_WbCol("Country column", "2")
        Dim sOut As String = s_FrSave("Save the matches as", sNames & ".ids.txt") : If sOut = "" Then Exit Sub
        ' The routine's returned text is not used. The handler shows its own fixed message
        ' instead.
        WoSandScopus.s_ScopusApiMatchUniversityNamesWithScopusIDs(sNames, iName, iCountry, sIds, iIdCol, iIdName, iIdCountry, sOut, Me)
        FrFinished("University names matched with affiliation IDs: saved " & sOut)
    End Sub

    Private Sub mnuWbQueryByAffiliation_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbQueryByAffiliation.Click
        Dim sIn As String = s_FrOpen("Scopus API file with a query column") : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the affiliation list as", sIn & ".affiliations.txt") : If sOut = "" Then Exit Sub
        ' The returned text, not a fixed message, is what FrFinished displays.
        FrFinished(WoSandScopus.s_ScopusApiCountQueryMatchesByAffiliation(sIn, sOut))
    End Sub

    Private Sub mnuWbGaleStatus_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbGaleStatus.Click
        Dim sIn As String = s_FrOpen("Scopus API results file") : If sIn = "" Then Exit Sub
        ' Only records from this year onward are meant to count, and the default is 2000. The year
        ' is asked before the subscriber file is chosen.
        Dim iYear As Integer = i_WbNum("Earliest year", "2000")
        Dim sSubs As String = s_FrOpen("Institution ID and subscriber file") : If sSubs = "" Then Exit Sub
        ' The subscriber column defaults to "1", and the ID column has no default.
        Dim iId As Integer = i_WbCol("Institution ID column"), iSub As Integer = i_WbCol("Subscriber column", "1")
        Dim sOut As String = s_FrSave("Save the counts as", sIn & ".gale.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.CountScopusResultsByGaleStatus(sIn, iYear, sSubs, iId, iSub, sOut)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbPiNames_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbPiNames.Click
        Dim sIn As String = s_FrOpen("Combined file of principal investigators and Scopus records") : If sIn = "" Then Exit Sub
        ' The answer must hold at least six comma-separated integers, in the order the prompt
        ' lists. The default "0,1,2,3,4,5" uses the first six columns.
        Dim sCols() As String = InputBox("Columns (0 = first): PI first name, PI last name, PI ORCID, Scopus author names, Scopus author name information, Scopus correspondence address", , "0,1,2,3,4,5").Split(","c)
        Dim sOut As String = s_FrSave("Save the matches as", sIn & ".pi.txt") : If sOut = "" Then Exit Sub
        ' Each part goes through CInt, so text that is not a number raises a conversion error, and
        ' a list with fewer than six parts fails at the index, all before
        ' MatchPiNameWithScopusAuthorInCombinedFile runs.
        WoSandScopus.MatchPiNameWithScopusAuthorInCombinedFile(sIn, CInt(sCols(0)), CInt(sCols(1)), CInt(sCols(2)), CInt(sCols(3)), CInt(sCols(4)), CInt(sCols(5)), sOut)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbMendeleyReaders_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbMendeleyReaders.Click
        Dim sIn As String = s_FrOpen("List of IDs, one a line") : If sIn = "" Then Exit Sub
        ' The ID type defaults to 1 (DOI). It is passed last, after the form, as GetPaperInfo
        ' expects.
        Dim iType As Integer = i_WbNum("IDs: 0 = Mendeley, 1 = DOI, 2 = PubMed", "1")
        Dim sOut As String = s_FrSave("Save the reader data as", sIn & ".mendeley.txt") : If sOut = "" Then Exit Sub
        Mendeley.GetPaperInfo(sIn, sOut, Me, iType)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbMendeleyQueries_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbMendeleyQueries.Click
        Dim sFolder As String = s_FrFolder("Folder of Web of Science files") : If sFolder = "" Then Exit Sub
        ' These prompts use i_FrCol instead of i_WbCol, with the defaults 2 for authors, 45 for
        ' year and 9 for title.
        Dim iAuthors As Integer = i_FrCol("Authors column", "2"), iYear As Integer = i_FrCol("Year column", "45"), iTitle As Integer = i_FrCol("Title column", "9")
        Dim sOut As String = s_FrSave("Save the queries as", sFolder & "\mendeley queries.txt") : If sOut = "" Then Exit Sub
        Mendeley.ConvertWoSToMendeleyQueriesAllFiles(sFolder, iAuthors, iYear, iTitle, sOut)
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbMendeleyOverTime_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbMendeleyOverTime.Click
        Dim sFolder As String = s_FrFolder("Folder of Mendeley results files") : If sFolder = "" Then Exit Sub
        ' Yes compares reader counts across the result files. No compares query results and needs
        ' ten column positions.
        If b_FrYes("Compare readers over time (Yes) or compare query results over time (No)?") Then
            Dim iReader As Integer = i_WbCol("Readers column"), iId As Integer = i_WbCol("ID column")
            Dim sOut As String = s_FrSave("Save the reader matrix as", sFolder & "\readers over time.txt") : If sOut = "" Then Exit Sub
            Mendeley.CompareMendeleyOverTime(sFolder, iReader, iId, sOut)
            FrFinished("Saved " & sOut)
        Else
            ' Ten zero-based columns are needed, and CInt converts each one. The default
            ' "0,1,2,3,4,5,6,7,8,9" takes them in prompt order, and fewer than ten parts or a
            ' non-number fails before the comparison runs.
            Dim sCols() As String = InputBox("Columns (0 = first): query, Mendeley ID, title, outlet, year, volume, part, subtype, Mendeley URL, readers", , "0,1,2,3,4,5,6,7,8,9").Split(","c)
            Dim bScopus As Boolean = b_FrYes("Do the files include Scopus citations?")
            Dim sPattern As String = InputBox("File name pattern", , "*.txt")
            ' The root name defaults to "over time" inside the folder. The finishing message
            ' assumes the routine writes the root plus " all.txt".
            Dim sRoot As String = InputBox("Root name of the files to save", , sFolder & "\over time") : If sRoot = "" Then Exit Sub
            ' The Boolean result of b_CompareMendeleyQueriesOverTime is ignored, so the finishing
            ' message appears whatever it returns.
            Mendeley.b_CompareMendeleyQueriesOverTime(sFolder, CInt(sCols(0)), CInt(sCols(1)), CInt(sCols(2)), CInt(sCols(3)), CInt(sCols(4)), CInt(sCols(5)), CInt(sCols(6)), CInt(sCols(7)), CInt(sCols(8)), CInt(sCols(9)), bScopus, sPattern, sRoot, Me)
            FrFinished("Saved " & sRoot & " all.txt")
        End If
    End Sub

    Private Sub mnuWbConsolidate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbConsolidate.Click
        ' The mode is asked first, then the input and output paths. The column prompts for each
        ' mode run as call arguments, left to right.
        Dim sWay As String = InputBox("1 = merge records with the same ID, 2 = merge in-press records with their publications, 3 = average citations by volume and issue", , "1")
        Dim sIn As String = s_FrOpen("Citations over time file") : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save as", sIn & ".merged.txt") : If sOut = "" Then Exit Sub
        Select Case sWay
            ' In mode 2 the column prompts appear in the order title, Mendeley ID, type, first
            ' data column.
            Case "2" : Mendeley.ConsolidateInPressAndOtherPublications(sIn, i_WbCol("Title column"), i_WbCol("Mendeley ID column"), i_WbCol("Type column"), i_WbCol("First data column"), sOut)
            ' Mode 3 mixes prompts in argument order: the type column, the type text (default
            ' "Article"), journal, volume, issue and first data column, then the geometric-mean
            ' question.
            Case "3" : Mendeley.AverageCitationsByPublicationVolumeAndIssue(sIn, i_WbCol("Article type column"), InputBox("Article type", , "Article"), i_WbCol("Journal column"), i_WbCol("Volume column"), i_WbCol("Issue column"), i_WbCol("First data column"), b_FrYes("Use geometric means?"), sOut)
            ' Mode 1 uses i_FrCol for the ID column. The number of information columns defaults to
            ' 1 and the missing value code to -1.
            Case Else : Mendeley.ConsolidateRecordsWithTheSameID(sIn, i_FrCol("ID column"), i_WbNum("Number of information columns", "1"), i_WbNum("Missing value code", "-1"), sOut)
        End Select
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbScopusVsMendeley_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbScopusVsMendeley.Click
        Dim sFolder As String = s_FrFolder("Folder of merged Scopus and Mendeley files") : If sFolder = "" Then Exit Sub
        Dim iYear As Integer = i_WbNum("Year", "2010")
        ' The default "Year|Readers|||Cited by" splits into five names, and the third and fourth
        ' are empty. That means no reader columns are subtracted unless they are filled in.
        Dim sNames() As String = InputBox("Column names: year, readers, readers to subtract, second readers to subtract, cited by", , "Year|Readers|||Cited by").Split("|"c)
        ' A cancelled box gives "", which splits into one element. That answer, or any answer with
        ' fewer than four "|" signs, ends the handler here instead of failing at sNames(4).
        If sNames.Length < 5 Then Exit Sub
        Dim sOut As String = s_FrSave("Save the correlations as", sFolder & "\scopus vs mendeley.txt") : If sOut = "" Then Exit Sub
        Mendeley.CompareScopusAndMendeleyFolder(sFolder, iYear, sNames(0), sNames(1), sNames(2), sNames(3), sNames(4), sOut, Me)
        ' The message names two files, because CompareScopusAndMendeleyFolder is expected to write
        ' a second file named after sOut plus "_table.txt".
        FrFinished("Saved " & sOut & " and " & sOut & "_table.txt")
    End Sub

    Private Sub mnuWbMendeleyCrawl_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbMendeleyCrawl.Click
        Dim sWay As String = InputBox("1 = URLs from sitemap files, 2 = author information from crawled pages, 3 = publication information from crawled pages", , "1")
        ' The folder prompt's wording follows the chosen mode. The output defaults to "mendeley
        ' crawl.txt" in that folder for all three modes.
        Dim sFolder As String = s_FrFolder(If(sWay = "1", "Folder of sitemap XML files", "Root folder of the crawl")) : If sFolder = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the results as", sFolder & "\mendeley crawl.txt") : If sOut = "" Then Exit Sub
        Select Case sWay
            Case "2" : Mendeley.ExtractMendeleySocSciBotCrawlAuthorInfoFromSocSciBotCrawl(sFolder, sOut, Me)
            ' Mode 3 asks for the marker text inline, with no default and no check for blank.
            Case "3" : Mendeley.ExtractMendeleySocSciBotCrawlPublicationInfo(sFolder, InputBox("Text that marks a publication page"), sOut, Me)
            Case Else : Mendeley.ExtractURLsFromMendeleySitemaps(sFolder, sOut, Me)
        End Select
        FrFinished("Saved " & sOut)
    End Sub

    Private Sub mnuWbCrossRef_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbCrossRef.Click
        Dim sFolder As String = s_FrFolder("Folder of CrossRef JSON files") : If sFolder = "" Then Exit Sub
        ' The pattern defaults to "*.json". The query text has no default and may be left blank,
        ' because it is only recorded with the records.
        Dim sPattern As String = InputBox("File name pattern", , "*.json"), sQuery As String = InputBox("Query text to record")
        Dim sOut As String = s_FrSave("Save the table as", sFolder & "\crossref.txt") : If sOut = "" Then Exit Sub
        ' The record count returned by the conversion is joined into the finishing message.
        FrFinished(CrossRef.i_CrossRefJsonConvertFolderToText(sFolder, sPattern, sQuery, sOut, Me) & " records saved in " & sOut)
    End Sub

    Private Sub mnuWbWorldCat_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWbWorldCat.Click
        Dim sIn As String = s_FrOpen("ISBN list") : If sIn = "" Then Exit Sub
        Dim bInfo As Boolean = b_FrYes("Book information (Yes) or library holdings (No)?")
        ' The key prompt's wording depends on the chosen service. The key is not checked for
        ' blank.
        Dim sKey As String = InputBox(If(bInfo, "xISBN user ID", "WorldCat web service key"))
        ' The dialog says "Add the results to", so an existing file may be chosen as the target,
        ' not only a new one.
        Dim sOut As String = s_FrSave("Add the results to", sIn & ".worldcat.txt") : If sOut = "" Then Exit Sub
        ' This one-line If...Then...Else runs exactly one call. The header question is asked only
        ' in the book information branch, and the holdings call takes no header flag.
        If bInfo Then WorldCat.WorldCatBookInfoFromISBN(sIn, b_FrYes("Does the list have a header line?"), sKey, sOut, Me) Else WorldCat.WorldCatBookHoldingsFromISBN(sIn, sKey, sOut, Me)
        FrFinished("Saved " & sOut & " and its log")
    End Sub

End Class
