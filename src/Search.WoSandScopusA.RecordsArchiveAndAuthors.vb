''' <summary>
''' Handlers of the bibliometrics menu (record files, the Scopus API archive, countries, authors,
''' gender and careers): each asks for what its WoSandScopus job needs, runs it with
''' this form as frmSearch and says when it has finished.
''' </summary>
Partial Public Class Search

    Private Sub mnuWaMatchRecords_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaMatchRecords.Click
        Dim sFile1 As String = s_FrOpen("First tab-separated file") : If sFile1 = "" Then Exit Sub
        Dim sFile2 As String = s_FrOpen("Second tab-separated file") : If sFile2 = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the matches as", sFile1 & ".matches.txt") : If sOut = "" Then Exit Sub
        Dim iRecords, iUnmatched, iDoi, iTitle As Integer
        ' The three file dialogs come first, and any one returning "" stops the handler before a
        ' column is asked. The ten column prompts then run in argument order, all five for file 1
        ' before the five for file 2. Their numbers go to MatchTitleAuthorYearJournalBetweenFiles
        ' as typed, with no -1.
        WoSandScopus.MatchTitleAuthorYearJournalBetweenFiles(sFile1, i_FrCol("File 1 DOI column"), i_FrCol("File 1 title column"), i_FrCol("File 1 author column"), i_FrCol("File 1 year column"), i_FrCol("File 1 journal column"), _
            sFile2, i_FrCol("File 2 DOI column"), i_FrCol("File 2 title column"), i_FrCol("File 2 author column"), i_FrCol("File 2 year column"), i_FrCol("File 2 journal column"), sOut, iRecords, iUnmatched, iDoi, iTitle)
        ' iRecords, iUnmatched, iDoi and iTitle start at 0 and are only read here, after the call,
        ' to build the message.
        FrFinished(iRecords & " records, " & iDoi & " DOI matches, " & iTitle & " title matches, " & iUnmatched & " unmatched; saved in " & sOut)
    End Sub

    Private Sub mnuWaCitedRefDois_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaCitedRefDois.Click
        Dim sCited As String = s_FrOpen("Tab-separated file of the cited papers") : If sCited = "" Then Exit Sub
        ' The typed column number is shifted by -1, so column 1 becomes index 0. Each column
        ' prompt follows the file it belongs to, so the cited papers' DOI column is asked before
        ' the citing export is chosen.
        Dim iCitedCol As Integer = i_FrCol("DOI column of the cited papers") - 1
        Dim sRefs As String = s_FrOpen("Web of Science tab-separated export of the citing papers") : If sRefs = "" Then Exit Sub
        Dim iRefCol As Integer = i_FrCol("Cited references column") - 1
        Dim sOut As String = s_FrSave("Save the cited papers with their citations as", sCited & ".cited.txt") : If sOut = "" Then Exit Sub
        Dim iMissing As Integer
        ' iMissing starts at 0 and is read only for the final message; the handler does no
        ' counting of its own.
        WoSandScopus.MatchDOIsOfPapersWithDOIsOfReferences(sCited, iCitedCol, sRefs, iRefCol, sOut, iMissing)
        FrFinished("Saved in " & sOut & "; " & iMissing & " cited references without a matching paper")
    End Sub

    Private Sub mnuWaEmails_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaEmails.Click
        Dim sIn As String = s_FrOpen("Web of Science tab-separated export") : If sIn = "" Then Exit Sub
        Dim iCol As Integer = i_FrCol("E-mail column")
        ' Both answers use the same column number as typed and the same output path. The Yes/No
        ' choice only decides which of the two extractors runs on the next line.
        Dim bDistinct As Boolean = b_FrYes("List each distinct e-mail with its first row (Yes), or cut the e-mail column to after ""email: "" (No)?")
        Dim sOut As String = s_FrSave("Save as", sIn & ".emails.txt") : If sOut = "" Then Exit Sub
        If bDistinct Then WoSandScopus.ExtractEmailsFromFile(sIn, iCol, sOut) Else WoSandScopus.ExtractEmailsFromColumn(sIn, iCol, sOut)
        FrFinished("E-mails saved in " & sOut)
    End Sub

    Private Sub mnuWaEmailDomains_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaEmailDomains.Click
        Dim sIn As String = s_FrOpen("Web of Science tab-separated export") : If sIn = "" Then Exit Sub
        Dim iCol As Integer = i_FrCol("E-mail column")
        ' Val reads leading digits and gives 0 for text without any. A cancelled InputBox gives
        ' "", so a cancel here yields level 0 instead of stopping. CInt rounds, so "1.6" becomes
        ' 2.
        Dim iLevel As Integer = CInt(Val(InputBox("Group by 1 = e-mail domain, 2 = top level domain", , "1")))
        Dim sOut As String = s_FrSave("Save the group sizes as", sIn & ".groups.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.AnalyseAuthorshipInWosData(sIn, iCol, iLevel, sOut)
        FrFinished("Group sizes saved in " & sOut)
    End Sub

    Private Sub mnuWaDoiPmidDuplicates_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaDoiPmidDuplicates.Click
        Dim sIn As String = s_FrOpen("Scopus or Embase tab-separated file") : If sIn = "" Then Exit Sub
        ' Both column numbers go to FilterOutDOIandPubmedDuplicatesFromScopus as typed, and the
        ' DOI prompt is asked before the PubMed one.
        Dim iDoi As Integer = i_FrCol("DOI column"), iPmid As Integer = i_FrCol("PubMed ID column")
        Dim sOut As String = s_FrSave("Save the records without duplicates as", sIn & ".nodup.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.FilterOutDOIandPubmedDuplicatesFromScopus(sIn, iDoi, iPmid, sOut)
        ' The message names a second file, built from s_ChopFileNameExtension(sOut) plus
        ' "_noInfo.txt". The handler itself writes nothing, so this text must stay in step with
        ' the file the filter creates.
        FrFinished("Saved in " & sOut & " (records without a DOI or PubMed ID in " & s_ChopFileNameExtension(sOut) & "_noInfo.txt)")
    End Sub

    Private Sub mnuWaFilterCitations_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaFilterCitations.Click
        Dim sIn As String = s_FrOpen("Scopus tab-separated file") : If sIn = "" Then Exit Sub
        ' The branch is chosen before the citations column is asked, and that single column answer
        ' serves both branches.
        Dim bArticles As Boolean = b_FrYes("Remove articles with few citations (Yes) or journals with a low share of cited articles (No)?")
        Dim iCite As Integer = i_FrCol("Citations column")
        If bArticles Then
            ' With the default "1", an article needs at least one citation to be kept; a cancelled
            ' box passes 0.
            Dim iMin As Integer = CInt(Val(InputBox("Minimum citations to keep an article", , "1")))
            Dim sOut As String = s_FrSave("Save the articles kept as", sIn & ".cited.txt") : If sOut = "" Then Exit Sub
            ' RemoveScopusUncited receives iCite as typed, while the journal branch below passes
            ' iCite - 1 together with an already shifted journal column.
            WoSandScopus.RemoveScopusUncited(sIn, iCite, iMin, sOut)
            FrFinished("Saved in " & sOut)
        Else
            Dim iJournal As Integer = i_FrCol("Journal column") - 1
            ' fShare stays a Double from Val, so "0.5" is passed as 0.5 and not rounded. A
            ' cancelled box passes 0.
            Dim fShare As Double = Val(InputBox("Minimum share of cited articles to keep a journal", , "0.5"))
            Dim sOut As String = s_FrSave("Save the articles kept as", sIn & ".cited.txt") : If sOut = "" Then Exit Sub
            WoSandScopus.RemoveLowCitedJournalsFromScopusData(sIn, iCite - 1, iJournal, fShare, sOut)
            ' The log name in the message is only text built from s_ChopFileNameExtension(sOut)
            ' and ".log"; this handler does not check that the file exists.
            FrFinished("Saved in " & sOut & " (journal table in " & s_ChopFileNameExtension(sOut) & ".log)")
        End If
    End Sub

    Private Sub mnuWaAuthorMatches_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaAuthorMatches.Click
        Dim sIn As String = s_FrOpen("Scopus tab-separated file with the queries") : If sIn = "" Then Exit Sub
        Dim iQuery As Integer = i_FrCol("Query column") - 1, iAuthor As Integer = i_FrCol("Authors column") - 1
        Dim iAffil As Integer = i_FrCol("Affiliations column") - 1
        ' No save dialog is shown: all four output paths are the input path plus a suffix. For
        ' example, "q.txt" gives "q.txt.match.txt", "q.txt.nomatch.txt", "q.txt.unknown.txt" and
        ' "q.txt.probability.txt".
        Dim sMatch As String = sIn & ".match.txt", sNomatch As String = sIn & ".nomatch.txt", sUnknown As String = sIn & ".unknown.txt", sProb As String = sIn & ".probability.txt"
        ' The literal -1 in fourth place fills an argument between the authors and affiliations
        ' columns that this menu never asks for.
        WoSandScopus.ScopusRemoveNonmatchingAuthors(sIn, iQuery, iAuthor, -1, iAffil, sMatch, sNomatch, sUnknown, sProb)
        FrFinished("Saved in " & sMatch & ", " & sNomatch & ", " & sUnknown & " and " & sProb)
    End Sub

    Private Sub mnuWaPubMed_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaPubMed.Click
        Dim sIn As String = s_FrOpen("Tab-separated list of articles") : If sIn = "" Then Exit Sub
        ' The default answer 0 becomes -1 after the shift, and -1 is what reaches the PubMed calls
        ' when the file lacks that column. A real column 3 becomes index 2.
        Dim iDoi As Integer = i_FrCol("DOI column (0 if none)", "0") - 1
        Dim iId As Integer = i_FrCol("PubMed or PMC ID column (0 if none)", "0") - 1
        ' Only a blank database name stops the run; any other text, not just "pubmed" or "pmc", is
        ' passed on unchecked. The e-mail prompt behaves the same way.
        Dim sDb As String = InputBox("Database: pubmed or pmc", , "pubmed") : If sDb = "" Then Exit Sub
        Dim sEmail As String = InputBox("Your e-mail address (NCBI asks for it)") : If sEmail = "" Then Exit Sub
        ' Both branches receive the same input, database, DOI and ID columns and e-mail. They
        ' differ only in writing one XML file per article into a folder or one metadata table.
        If b_FrYes("Save each article's XML in a folder (Yes) or a table of metadata (No)?") Then
            ' The folder defaults to the directory of the input list, and a blank answer cancels
            ' the run.
            Dim sFolder As String = InputBox("Folder to save the XML files in", , System.IO.Path.GetDirectoryName(sIn)) : If sFolder = "" Then Exit Sub
            WoSandScopus.PubMedGetArticleXml(sIn, sDb, iDoi, iId, sEmail, sFolder, Me)
            FrFinished("XML files saved in " & sFolder)
        Else
            Dim sOut As String = s_FrSave("Save the metadata as", sIn & ".pubmed.txt") : If sOut = "" Then Exit Sub
            WoSandScopus.PubMedGetArticleMetadata(sIn, sDb, iDoi, iId, sEmail, sOut, Me)
            FrFinished("Metadata saved in " & sOut)
        End If
    End Sub

    Private Sub mnuWaArXiv_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaArXiv.Click
        ' Answering No reads one saved response offline through TestArXivExtract and returns
        ' early. Yes falls through to live harvesting from a URL.
        If Not b_FrYes("Harvest from an OAI-PMH endpoint (Yes) or read one saved response XML file (No)?") Then
            Dim sXml As String = s_FrOpen("Saved OAI-PMH response XML file") : If sXml = "" Then Exit Sub
            Dim sSave As String = s_FrSave("Save the records table as", sXml & ".txt") : If sSave = "" Then Exit Sub
            WoSandScopus.TestArXivExtract(sXml, sSave)
            FrFinished("Records saved in " & sSave) : Exit Sub
        End If
        ' The default start URL asks the arXiv OAI-PMH endpoint for ListRecords in its arXivRaw
        ' metadata format. A blank URL stops the handler.
        Dim sUrl As String = InputBox("OAI-PMH ListRecords start URL", , "http://export.arxiv.org/oai2?verb=ListRecords&metadataPrefix=arXivRaw") : If sUrl = "" Then Exit Sub
        ' A blank resumption token is allowed and passed on as "", unlike the URL, where a blank
        ' stops the handler.
        Dim sToken As String = InputBox("Resumption token to continue from (blank to start)")
        Dim sOut As String = s_FrSave("Save the records table as", "arXiv.txt") : If sOut = "" Then Exit Sub
        ' The folder argument is always the directory of the chosen records table, never a
        ' separate choice.
        Dim sFolder As String = System.IO.Path.GetDirectoryName(sOut)
        WoSandScopus.DownloadArXiV(sUrl, sToken, sOut, sFolder, Me)
        FrFinished("Records saved in " & sOut)
    End Sub

    Private Sub mnuWaSavedJournal_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaSavedJournal.Click
        Dim sFolder As String = s_FrFolder("Root folder of the saved journal pages") : If sFolder = "" Then Exit Sub
        ' The default output path sits inside the chosen root folder, built by appending
        ' "\references.txt" to it.
        Dim sOut As String = s_FrSave("Save the citations and references as", sFolder & "\references.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.ExtractCitationAndReferencesFromSocSciBotSavedOnlineJournal(sFolder, sOut)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaCorrespondingAuthors_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaCorrespondingAuthors.Click
        Dim sIn As String = s_FrOpen("Web of Science tab-separated export") : If sIn = "" Then Exit Sub
        ' bAll is asked before the column prompts, and both columns are shifted by -1 after being
        ' typed.
        Dim bAll As Boolean = b_FrYes("Process all files in its folder?")
        Dim iAuthor As Integer = i_FrCol("Authors column") - 1, iReprint As Integer = i_FrCol("Reprint address column") - 1
        ' The country defaults to "England". A cancelled box passes "" instead of stopping,
        ' because only the file dialogs are checked.
        Dim sCountry As String = InputBox("Country", , "England")
        Dim sOut As String = s_FrSave("Save the positions as", sIn & ".corresponding.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.CountCorrespondingAuthorsByAuthorshipPosition(sIn, bAll, iAuthor, iReprint, sCountry, sOut, Me)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaAlphabetical_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaAlphabetical.Click
        Dim sFolder As String = s_FrFolder("Folder of Scopus tab-separated files") : If sFolder = "" Then Exit Sub
        Dim iAuthor As Integer = i_FrCol("Authors column") - 1
        Dim sOut As String = s_FrSave("Save the alphabetical order statistics as", sFolder & "\alphabetical.log") : If sOut = "" Then Exit Sub
        ' One writer serves the whole loop. The header is written once, each *.txt file in the
        ' folder then adds its rows through the same writer, and Close flushes everything after
        ' the last file. The output file is created here, before GetFiles runs. If it were saved
        ' under a .txt name in the same folder, it would be listed among the inputs; the default
        ' ".log" name avoids that.
        Dim swOut As New System.IO.StreamWriter(sOut)
        swOut.WriteLine("File" & vbTab & "Articles" & vbTab & "Per author count: papers, alphabetical papers, articles, alphabetical articles, alphabetical authors")
        For Each sFile As String In System.IO.Directory.GetFiles(sFolder, "*.txt")
            WoSandScopus.CountAuthorsPerPaperAndAlphabeticalFile(sFile, iAuthor, swOut)
        Next
        swOut.Close()
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaReferenceIndex_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaReferenceIndex.Click
        Dim sIn As String = s_FrOpen("Scopus tab-separated file") : If sIn = "" Then Exit Sub
        Dim bAll As Boolean = b_FrYes("Process all files in its folder?")
        Dim iRefs As Integer = i_FrCol("References column") - 1
        Dim sOut As String = s_FrSave("Save the reference frequencies as", sIn & ".references.txt") : If sOut = "" Then Exit Sub
        ' The count returned by the conversion is shown in the message. The column is shifted by
        ' -1 like the other Scopus columns.
        Dim iCount As Integer = WoSandScopus.i_ConvertScopusReferenceListToCitationIndex(sIn, bAll, iRefs, sOut, Me)
        FrFinished(iCount & " saved in " & sOut)
    End Sub

    Private Sub mnuWaMakeScopusQueries_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaMakeScopusQueries.Click
        ' The extra query and the exclusion choice are asked for every way, before the way itself
        ' is chosen.
        Dim sQuery As String = InputBox("Query to add to each field", , "DOCTYPE(ar)")
        Dim bExclude As Boolean = b_FrYes("Exclude the generic (miscellaneous) fields?")
        Dim sWay As String = InputBox("1 = one file per field for a range of codes, 2 = one file per field for all codes, 3 = all fields in one file", , "2")
        ' Way "3" writes one file and returns before the folder and years are asked. "1" adds a
        ' field code range. Any other answer, including "2", a blank or a cancel, falls through to
        ' MakeAllScopusQueries.
        If sWay = "3" Then
            Dim sOut As String = s_FrSave("Save the queries as", "Scopus queries.txt") : If sOut = "" Then Exit Sub
            WoSandScopus.MakeScopusQueriesInSingleFile(bExclude, sQuery, sOut)
            FrFinished("Queries saved in " & sOut) : Exit Sub
        End If
        Dim sFolder As String = s_FrFolder("Folder to save the query files in") : If sFolder = "" Then Exit Sub
        ' Both years default to "2015", so by default a single year is covered. A cancelled box
        ' gives year 0 through Val.
        Dim iFirstYear As Integer = CInt(Val(InputBox("First year", , "2015"))), iLastYear As Integer = CInt(Val(InputBox("Last year", , "2015")))
        Dim bMulti As Boolean = b_FrYes("Include the multidisciplinary field?")
        If sWay = "1" Then
            ' The field code range prompts run inside the argument list, after the years and the
            ' multidisciplinary question. Their defaults are 1000 to 3699. The folder gets a
            ' trailing "\" so the callee receives a directory prefix.
            WoSandScopus.MakeScopusQueries(CInt(Val(InputBox("First field code", , "1000"))), CInt(Val(InputBox("Last field code", , "3699"))), iFirstYear, iLastYear, bExclude, bMulti, sQuery, sFolder & "\")
        Else
            WoSandScopus.MakeAllScopusQueries(iFirstYear, iLastYear, bExclude, bMulti, sQuery, sFolder & "\")
        End If
        FrFinished("Query files saved in " & sFolder)
    End Sub

    Private Sub mnuWaRunScopusQueries_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaRunScopusQueries.Click
        Dim sIn As String = s_FrOpen("Scopus query file") : If sIn = "" Then Exit Sub
        Dim sKey As String = "", bForget As Boolean
        ' A False return from b_ScopusParametersGet cancels the run before any other question is
        ' asked. sKey and bForget are declared just above so that they can be handed on to the
        ' query runner.
        If Not WoSandScopus.b_ScopusParametersGet(sKey, bForget, False) Then Exit Sub
        Dim bOnePage As Boolean = b_FrYes("Get only the first page of results for each query?")
        Dim bCursors As Boolean = b_FrYes("Use cursors (for more than 5000 results)?")
        Dim bHeader As Boolean = b_FrYes("Does the query file start with a header line?")
        Dim sOut As String = s_FrSave("Save the results table as", sIn & "_ScopusResults.txt") : If sOut = "" Then Exit Sub
        Dim sMessage As String = ""
        ' The raw results path is the table path plus ".json"; with the default name, "q.txt"
        ' gives "q.txt_ScopusResults.txt.json". sMessage starts empty and is appended to the final
        ' message after the call. The integer the runner returns is not used.
        WoSandScopus.i_RunScopusQueriesAndSaveResults(sIn, sKey, bForget, bOnePage, sOut & ".json", sOut, bHeader, bCursors, Me, sMessage)
        FrFinished("Results saved in " & sOut & " " & sMessage)
    End Sub

    Private Sub mnuWaWholeIssues_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaWholeIssues.Click
        ' An empty array means the dialog was cancelled. Checking it first guarantees that
        ' sFiles(0), used for the issues folder default, exists.
        Dim sFiles() As String = s_FrOpenMany("Scopus results file(s) to check") : If sFiles.Length = 0 Then Exit Sub
        Dim iSource As Integer = i_FrCol("Source column") - 1, iVol As Integer = i_FrCol("Volume column") - 1, iIssue As Integer = i_FrCol("Issue column") - 1
        Dim iDate As Integer = i_FrCol("Date column") - 1, iCited As Integer = i_FrCol("Cited-by column") - 1, iAuthors As Integer = i_FrCol("Authors column") - 1, iTitle As Integer = i_FrCol("Title column") - 1
        ' The API key is asked directly here, not through b_ScopusParametersGet as in the query
        ' runner, so no stored key is offered.
        Dim sKey As String = InputBox("Scopus API key") : If sKey = "" Then Exit Sub
        Dim sFolder As String = InputBox("Folder for the whole issues", , System.IO.Path.GetDirectoryName(sFiles(0)) & "\issues") : If sFolder = "" Then Exit Sub
        ' An empty array is passed for the files without headers, so this menu never marks any
        ' input as headerless.
        Dim sNoHeaders() As String = {}
        ' The returned count is reported as newly downloaded issues. The message names
        ' "_stats.txt" files beside the inputs, which this handler does not write itself.
        Dim iCount As Integer = WoSandScopus.i_CompareScopusResultsWithWholeIssue(sFiles, iSource, iVol, iIssue, iDate, iCited, iAuthors, iTitle, sKey, sFolder, sNoHeaders, Me)
        FrFinished(iCount & " new issues downloaded; statistics saved beside the results files (_stats.txt)")
    End Sub

    Private Sub mnuWaSummariseLogs_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaSummariseLogs.Click
        Dim sFolder As String = s_FrFolder("Folder of Scopus download summaries") : If sFolder = "" Then Exit Sub
        ' The default summary file is placed inside the folder being summarised.
        Dim sOut As String = s_FrSave("Save the summary as", sFolder & "\AllLogSummaries.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.SummariseScopusSummaryFiles(sFolder, sOut)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaYearCounts_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaYearCounts.Click
        Dim sFolder As String = s_FrFolder("Folder of saved Scopus pages") : If sFolder = "" Then Exit Sub
        ' The year table defaults to "years.tab" inside the folder of saved pages.
        Dim sOut As String = s_FrSave("Save the year table as", sFolder & "\years.tab") : If sOut = "" Then Exit Sub
        WoSandScopus.ExtractYearsAndPublicationCountsFromScopusHTML(sFolder, sOut)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaMergeNarrowFields_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaMergeNarrowFields.Click
        Dim sFolder As String = s_FrFolder("Folder of narrow field files") : If sFolder = "" Then Exit Sub
        ' The target defaults to a "broad" subfolder of the source, and a blank answer stops the
        ' run.
        Dim sTarget As String = InputBox("Folder for the broad field files", , sFolder & "\broad") : If sTarget = "" Then Exit Sub
        WoSandScopus.MergeScopusNarrowFields(sFolder, sTarget, Me)
        FrFinished("Broad field files saved in " & sTarget)
    End Sub

    Private Sub mnuWaCopyByCode_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaCopyByCode.Click
        Dim sArchive As String = InputBox("Scopus API archive folder") : If sArchive = "" Then Exit Sub
        ' Splitting on "|" turns the default "12|33" into {"12", "33"}. A blank or cancelled
        ' answer gives {""}, which is passed on without a check.
        Dim sCodes() As String = InputBox("Field code starts, separated by |", , "12|33").Split("|"c)
        ' Both years come through Val and CInt, so non-numeric text becomes year 0 instead of
        ' stopping the run.
        Dim iFirst As Integer = CInt(Val(InputBox("First year", , "2015"))), iLast As Integer = CInt(Val(InputBox("Last year", , "2015")))
        ' The copy target defaults to the archive path plus " copy", a sibling folder. A blank
        ' answer cancels.
        Dim sTarget As String = InputBox("Folder to copy to", , sArchive & " copy") : If sTarget = "" Then Exit Sub
        WoSandScopus.ScopusApiCopyFilesMatchingCodesToNewFolder(sArchive, sCodes, iFirst, iLast, sTarget, Me)
        FrFinished("Copied to " & sTarget)
    End Sub

    Private Sub mnuWaVosViewer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaVosViewer.Click
        Dim sIn As String = s_FrOpen("Scopus API table") : If sIn = "" Then Exit Sub
        ' The CSV defaults to the input path plus ".csv", e.g. "t.txt" gives "t.txt.csv".
        Dim sOut As String = s_FrSave("Save the VOSviewer CSV as", sIn & ".csv") : If sOut = "" Then Exit Sub
        WoSandScopus.ConvertScopusAPItoVoSViewer(sIn, sOut)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaDropUncitedJournals_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaDropUncitedJournals.Click
        Dim sArchive As String = InputBox("Scopus API archive root folder") : If sArchive = "" Then Exit Sub
        ' Journals with fewer articles than iMin are not weighed for exclusion. fShare stays a
        ' Double, so the default "0.5" means a half share of uncited articles.
        Dim iMin As Integer = CInt(Val(InputBox("Minimum articles in a journal to consider excluding it", , "50")))
        Dim fShare As Double = Val(InputBox("Share of uncited articles that excludes a journal", , "0.5"))
        ' The new archive defaults to a sibling folder named after the source plus " filtered".
        Dim sTarget As String = InputBox("New archive root folder", , sArchive & " filtered") : If sTarget = "" Then Exit Sub
        WoSandScopus.RemoveJournalsWithTooManyUncitedArticlesAndMakeNewScopusApiFileset(sArchive, iMin, fShare, sTarget, Me)
        FrFinished("New archive saved in " & sTarget)
    End Sub

    Private Sub mnuWaNlcsFiles_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaNlcsFiles.Click
        Dim sArchive As String = InputBox("Scopus API archive root folder") : If sArchive = "" Then Exit Sub
        ' No output path is asked: the NLCS files go into the archive root itself, as the message
        ' states.
        WoSandScopus.ScopusApiMakeArticleIdTabNlcsFiles(sArchive, Me)
        FrFinished("NLCS files saved in " & sArchive)
    End Sub

    Private Sub mnuWaMatchArchive_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaMatchArchive.Click
        ' The way is asked before anything else. "3" handles several files and returns early. "2"
        ' saves the matching lines. Any other answer, including a blank, matches by title.
        Dim sWay As String = InputBox("1 = match titles (add fields and NLCS), 2 = save each matching record (by DOI or bare numeric Scopus ID, e.g. 1401), 3 = save matching records for several files by Scopus ID (with the prefix, e.g. SCOPUS_ID:1401)", , "1")
        Dim sArchive As String = InputBox("Scopus API archive root folder") : If sArchive = "" Then Exit Sub
        Dim iFirst As Integer = CInt(Val(InputBox("First year", , "2015"))), iLast As Integer = CInt(Val(InputBox("Last year", , "2015")))
        If sWay = "3" Then
            Dim sFiles() As String = s_FrOpenMany("Files with a Scopus ID column") : If sFiles.Length = 0 Then Exit Sub
            ' The Scopus ID column prompt runs inside the argument list, after the files are
            ' chosen, and is shifted by -1 like the others.
            WoSandScopus.MatchArticlesWithScopusAPIFilesSaveLine_Allfiles(sFiles, i_FrCol("Scopus ID column") - 1, sArchive, iFirst, iLast, Me)
            FrFinished("Records saved beside the input files") : Exit Sub
        End If
        Dim sIn As String = s_FrOpen("Tab-separated list of articles") : If sIn = "" Then Exit Sub
        Dim iMatch As Integer = i_FrCol("Column to match (title, Scopus ID or DOI)") - 1
        ' The DOI question is asked for ways "1" and "2", and its answer goes to both calls below.
        Dim bDoi As Boolean = b_FrYes("Is that column a DOI?")
        Dim sOut As String = s_FrSave("Save the matches as", sIn & ".matched.txt") : If sOut = "" Then Exit Sub
        If sWay = "2" Then
            WoSandScopus.MatchArticlesWithScopusAPIFilesSaveLine(sIn, iMatch, sArchive, iFirst, iLast, bDoi, sOut, Me)
        Else
            ' The title way asks three more columns, in argument order and after the save dialog.
            ' These are year, then journal, then authors, each shifted by -1.
            WoSandScopus.MatchArticlesWithScopusAPIFilesByTitle(sIn, iMatch, i_FrCol("Year column") - 1, i_FrCol("Journal column") - 1, i_FrCol("Authors column") - 1, sArchive, iFirst, iLast, bDoi, sOut, Me)
        End If
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaCovariates_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaCovariates.Click
        Dim sFiles() As String = s_FrOpenMany("Files with a Scopus ID column") : If sFiles.Length = 0 Then Exit Sub
        Dim iId As Integer = i_FrCol("Scopus ID column") - 1
        Dim sArchive As String = InputBox("Scopus API archive root folder") : If sArchive = "" Then Exit Sub
        Dim iFirst As Integer = CInt(Val(InputBox("First year", , "2015"))), iLast As Integer = CInt(Val(InputBox("Last year", , "2015")))
        ' Female names are asked before male ones, and they are passed in that order as sF then
        ' sM.
        Dim sF As String = s_FrOpen("Female first names list") : If sF = "" Then Exit Sub
        Dim sM As String = s_FrOpen("Male first names list") : If sM = "" Then Exit Sub
        WoSandScopus.MatchArticlesWithScopusAPIFilesAddRegressionCovariates(sFiles, iId, sArchive, iFirst, iLast, sF, sM, Me)
        FrFinished("Covariates saved beside the input files (_cov.txt)")
    End Sub

    Private Sub mnuWaFindByGender_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaFindByGender.Click
        ' Neither country nor gender is checked, so a blank or cancelled box passes "" to the
        ' search.
        Dim sCountry As String = InputBox("Country", , "United Kingdom")
        Dim sGender As String = InputBox("Gender: F or M", , "F")
        Dim sF As String = s_FrOpen("Female first names list") : If sF = "" Then Exit Sub
        Dim sM As String = s_FrOpen("Male first names list") : If sM = "" Then Exit Sub
        ' The field code defaults to 1000 and is converted with Val and CInt, so non-numeric text
        ' gives 0.
        Dim iField As Integer = CInt(Val(InputBox("Field code", , "1000")))
        Dim sQuery As String = InputBox("Query")
        Dim sArchive As String = InputBox("Scopus API archive root folder") : If sArchive = "" Then Exit Sub
        Dim iFirst As Integer = CInt(Val(InputBox("First year", , "2015"))), iLast As Integer = CInt(Val(InputBox("Last year", , "2015")))
        Dim sOut As String = s_FrSave("Save the first names of the matching articles' first authors as", "firstnames.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.FindArticlesWithinScopusAPIFilesFirstNames(sCountry, sGender, sF, sM, iField, sQuery, sArchive, iFirst, iLast, sOut, Me)
        ' The frequency file in the message is built from s_ChopFileNameExtension(sOut) plus
        ' "_freq.txt" and is only named here.
        FrFinished("Saved in " & sOut & " (name frequencies in " & s_ChopFileNameExtension(sOut) & "_freq.txt)")
    End Sub

    Private Sub mnuWaCountsByField_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaCountsByField.Click
        ' The minimum abstract length defaults to 0. All the optional filters below accept a blank
        ' answer without stopping.
        Dim iMinAbstract As Integer = CInt(Val(InputBox("Minimum characters in the abstract", , "0")))
        Dim sCountry As String = InputBox("Country (blank for all)")
        Dim bAllSame As Boolean = b_FrYes("Must all authors be from that country?")
        Dim bFirst As Boolean = b_FrYes("Must the first author be from that country?")
        Dim sGender As String = InputBox("Gender (F, M or blank)")
        Dim sF As String = "", sM As String = ""
        ' Both name list dialogs sit inside the single-line If, so they only appear when a gender
        ' is typed. Otherwise sF and sM stay "". A cancelled list dialog also leaves "", because
        ' neither result is checked.
        If sGender <> "" Then sF = s_FrOpen("Female first names list") : sM = s_FrOpen("Male first names list")
        Dim sJournals As String = InputBox("Journals, separated by | (blank for all)")
        Dim sQuery As String = InputBox("Query (blank for none)")
        Dim sIndicators As String = InputBox("Title, abstract or keyword texts to count, separated by | (blank for none)")
        Dim sArchive As String = InputBox("Scopus API archive root folder") : If sArchive = "" Then Exit Sub
        Dim iFirst As Integer = CInt(Val(InputBox("First year", , "2015"))), iLast As Integer = CInt(Val(InputBox("Last year", , "2015")))
        ' sOut is used as a stem, not a full file name. The message expects "Narrow.txt" and
        ' "Broad.txt" to be appended, so the default "counts" leads to "countsNarrow.txt" and
        ' "countsBroad.txt".
        Dim sOut As String = s_FrSave("Save the tables as (Narrow and Broad are added)", "counts") : If sOut = "" Then Exit Sub
        WoSandScopus.ScopusApiCountAuthorsCountriesInstitutionsCitationsPerYearByField(iMinAbstract, sCountry, bAllSame, bFirst, sGender, sF, sM, sJournals, sQuery, sIndicators, sArchive, iFirst, iLast, sOut, Me)
        FrFinished("Saved in " & sOut & "Narrow.txt and " & sOut & "Broad.txt")
    End Sub

    Private Sub mnuWaCountryMnlcs_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaCountryMnlcs.Click
        Dim sArchive As String = InputBox("Scopus API archive root folder") : If sArchive = "" Then Exit Sub
        Dim iFirst As Integer = CInt(Val(InputBox("First year", , "2015"))), iLast As Integer = CInt(Val(InputBox("Last year", , "2015")))
        Dim sOut As String = s_FrSave("Save the country MNLCS table as", "CountryMnlcs.txt") : If sOut = "" Then Exit Sub
        ' The output defaults to "CountryMnlcs.txt" with no folder, so where it lands depends on
        ' the save dialog.
        WoSandScopus.ScopusApiCalculateCountryMnlcs(sArchive, iFirst, iLast, sOut, Me)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaDuplicateTitles_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaDuplicateTitles.Click
        Dim sArchive As String = InputBox("Scopus API archive root folder") : If sArchive = "" Then Exit Sub
        Dim iFirst As Integer = CInt(Val(InputBox("First year", , "2015"))), iLast As Integer = CInt(Val(InputBox("Last year", , "2015")))
        ' Titles with fewer words than iWords, 3 by default, are meant to be left out. Non-numeric
        ' text gives 0.
        Dim iWords As Integer = CInt(Val(InputBox("Minimum words in a title", , "3")))
        Dim sOut As String = s_FrSave("Save the duplicate titles as", "DuplicateTitles.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.ScopusApiListDuplicateTitles(sArchive, iFirst, iLast, iWords, sOut, Me)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaNamesByCountry_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaNamesByCountry.Click
        ' The countries text is passed whole, still joined by "|", so splitting is left to
        ' CountAuthorNamesByCountry.
        Dim sCountries As String = InputBox("Countries and their match texts, separated by |", , "United Kingdom|Germany")
        ' The three Yes/No questions run left to right: first authors, then last names, then
        ' repeat counting.
        Dim bFirst As Boolean = b_FrYes("First authors only?"), bLast As Boolean = b_FrYes("Last names only?"), bMulti As Boolean = b_FrYes("Count an author ID more than once?")
        Dim sMatch As String = InputBox("Text that the records must contain (blank for all)")
        Dim sArchive As String = InputBox("Scopus API archive root folder") : If sArchive = "" Then Exit Sub
        Dim iFirst As Integer = CInt(Val(InputBox("First year", , "2015"))), iLast As Integer = CInt(Val(InputBox("Last year", , "2015")))
        Dim sOut1 As String = s_FrSave("Save the first names table as", "FirstNames.txt") : If sOut1 = "" Then Exit Sub
        ' Two save dialogs follow each other, and cancelling either one stops the run before any
        ' counting.
        Dim sOut2 As String = s_FrSave("Save the last names table as", "LastNames.txt") : If sOut2 = "" Then Exit Sub
        WoSandScopus.CountAuthorNamesByCountry(sCountries, bFirst, bLast, bMulti, sMatch, sArchive, iFirst, iLast, sOut1, sOut2, Me)
        FrFinished("Saved in " & sOut1 & " and " & sOut2)
    End Sub

    Private Sub mnuWaRInput_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaRInput.Click
        Dim sFolder As String = s_FrFolder("Folder of _ScopusResults.txt files") : If sFolder = "" Then Exit Sub
        ' Val returns a Double that is passed without CInt, so a minimum such as "0.25" keeps its
        ' fraction. A cancel passes 0.
        WoSandScopus.ScopusApiConvertToRInputAllFiles(sFolder, Val(InputBox("Minimum fractional count", , "0")), Me)
        FrFinished("R files saved in " & sFolder)
    End Sub

    Private Sub mnuWaSplitByCountry_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaSplitByCountry.Click
        Dim sFolder As String = s_FrFolder("Folder of Scopus API tables") : If sFolder = "" Then Exit Sub
        ' bSeparate is the only option asked; the country splitting itself needs no column prompt
        ' here.
        Dim bSeparate As Boolean = b_FrYes("Put each country in its own folder?")
        WoSandScopus.SplitScopusRecordsByFirstAuthorCountry(sFolder, bSeparate, Me)
        FrFinished("Country files saved in " & sFolder)
    End Sub

    Private Sub mnuWaCopyRecords_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaCopyRecords.Click
        Dim sFolder As String = s_FrFolder("Folder of Scopus files") : If sFolder = "" Then Exit Sub
        ' "1" copies by author count and returns before any country prompt. "3" adds a list of
        ' allowed first names. Any other answer, including "2", a blank or a cancel, runs the
        ' single-country copy.
        Dim sWay As String = InputBox("Copy records: 1 = with N authors, 2 = with authors from a country, 3 = from a country with allowed first names", , "2")
        If sWay = "1" Then
            ' Three prompts run inside the argument list: author IDs column, author names column,
            ' then the number of authors, which defaults to 1.
            WoSandScopus.CopyFilesWithMatchingAuthorCounts(sFolder, i_FrCol("Author IDs column") - 1, i_FrCol("Author names column") - 1, CInt(Val(InputBox("Number of authors", , "1"))), Me)
            FrFinished("Copies saved in " & sFolder) : Exit Sub
        End If
        Dim iCountry As Integer = i_FrCol("Countries column") - 1
        Dim sCountry As String = InputBox("Country", , "United Kingdom") : If sCountry = "" Then Exit Sub
        Dim bAll As Boolean = b_FrYes("Must all authors be from the country (Yes) or any (No)?")
        Dim bExact As Boolean = b_FrYes("Exact country match only?")
        If sWay = "3" Then
            ' Split always returns at least one element, so sNames(0) below always exists even
            ' though And evaluates both sides. A blank answer gives {""} and a False flag;
            ' "Anna|Maria" gives two names and True.
            Dim sNames() As String = InputBox("Allowed first names, separated by |").Split("|"c)
            ' The first-author question is asked at call time, after the names, because it sits in
            ' the argument list.
            WoSandScopus.CopyFilesWithMatchingCountryAffiliationsMultiple(sFolder, sCountry, bAll, b_FrYes("First author from the country only?"), bExact, sNames.Length > 0 And sNames(0) <> "", iCountry, sNames, Me)
        Else
            WoSandScopus.CopyFilesWithMatchingCountryAffiliations(sFolder, sCountry, bAll, bExact, iCountry, Me)
        End If
        FrFinished("Copies saved in " & sFolder)
    End Sub

    Private Sub mnuWaFractionalCountries_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaFractionalCountries.Click
        Dim sFolder As String = s_FrFolder("Folder of Scopus files") : If sFolder = "" Then Exit Sub
        ' The countries column prompt runs inside the call, after the folder is chosen, and its
        ' number is shifted by -1.
        WoSandScopus.CountFractionalAffiliationsAllFilesInFolder(sFolder, i_FrCol("Countries column") - 1, Me)
        FrFinished("Country counts saved in " & sFolder)
    End Sub

    Private Sub mnuWaMatchesByCountry_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaMatchesByCountry.Click
        Dim sFolder As String = s_FrFolder("Folder of match files") : If sFolder = "" Then Exit Sub
        Dim sPattern As String = InputBox("File name pattern", , "*.txt")
        ' Both column numbers go on as typed, without the -1 used by the neighbouring handlers.
        ' The file pattern defaults to "*.txt", and a blank pattern is passed on.
        Dim iAffil As Integer = i_FrCol("Affiliation column"), iMatch As Integer = i_FrCol("Match column")
        Dim sOut As String = s_FrSave("Save the table as", sFolder & "\MatchesByCountry.log") : If sOut = "" Then Exit Sub
        WoSandScopus.SummariseMatchesByFirstAuthorCountry(sFolder, sPattern, iAffil, iMatch, sOut)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaCoAffiliations_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaCoAffiliations.Click
        Dim sIn As String = s_FrOpen("Scopus file") : If sIn = "" Then Exit Sub
        Dim bAll As Boolean = b_FrYes("Process all files in its folder?")
        Dim iCountry As Integer = i_FrCol("Countries column") - 1
        ' The If operator evaluates only the chosen branch, so the save dialog appears only for a
        ' single file. With bAll, sOut is "" and passes the exit test because Not bAll is False.
        Dim sOut As String = If(bAll, "", s_FrSave("Save the matrix as", sIn & "_countryMat.txt")) : If sOut = "" And Not bAll Then Exit Sub
        Dim iCount As Integer = WoSandScopus.i_MakeMatrixOfCountryCoAffiliations(sIn, bAll, iCountry, sOut, Me)
        FrFinished(iCount & " records in the matrix")
    End Sub

    Private Sub mnuWaCountryMoves_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaCountryMoves.Click
        Dim sFrom As String = s_FrOpen("Authors at the start") : If sFrom = "" Then Exit Sub
        Dim sTo As String = s_FrOpen("Authors at the end") : If sTo = "" Then Exit Sub
        Dim iId As Integer = i_FrCol("Author ID column") - 1, iCountry As Integer = i_FrCol("Country column") - 1
        Dim sOut As String = s_FrSave("Save the mobility matrix as", sFrom & ".moves.txt") : If sOut = "" Then Exit Sub
        ' The moved and stayed lists are named from the chosen matrix path, e.g. "m.txt.moved.txt"
        ' and "m.txt.stayed.txt". Their count is returned for the message.
        Dim iCount As Integer = WoSandScopus.i_MakeMatrixOfCountryMoves(sFrom, sTo, iId, iCountry, sOut, sOut & ".moved.txt", sOut & ".stayed.txt", Me)
        FrFinished(iCount & " authors; saved in " & sOut)
    End Sub

    Private Sub mnuWaAuthorIdsToPapers_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaAuthorIdsToPapers.Click
        Dim sIds As String = s_FrOpen("Author ID file") : If sIds = "" Then Exit Sub
        Dim iIdCol As Integer = i_FrCol("Author ID column") - 1
        Dim sIn As String = s_FrOpen("Scopus file") : If sIn = "" Then Exit Sub
        Dim iPaperCol As Integer = i_FrCol("Author IDs column of the Scopus file") - 1
        ' The separator defaults to "|". A blank answer is passed as "" and does not stop the run.
        Dim sSep As String = InputBox("Separator between author IDs", , "|")
        Dim bAll As Boolean = b_FrYes("Process all files in its folder?")
        Dim sOut As String = s_FrSave("Save the links as", sIds & ".papers.txt") : If sOut = "" Then Exit Sub
        Dim iCount As Integer = WoSandScopus.i_MatchScopusAuthorIDsToPapers(sIds, iIdCol, sIn, iPaperCol, sSep, bAll, sOut, Me)
        FrFinished(iCount & " links saved in " & sOut)
    End Sub

    Private Sub mnuWaAuthorList_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaAuthorList.Click
        Dim sIn As String = s_FrOpen("Scopus file") : If sIn = "" Then Exit Sub
        Dim bAll As Boolean = b_FrYes("Process all files in its folder?")
        Dim sOut As String = s_FrSave("Save the author list as", sIn & ".authors.txt") : If sOut = "" Then Exit Sub
        ' Six column prompts run inside the argument list, in order, after the save dialog. Each
        ' one is shifted by -1.
        Dim iCount As Integer = WoSandScopus.i_ListAuthorInformation(sIn, bAll, i_FrCol("Author ID column") - 1, i_FrCol("Last name column") - 1, i_FrCol("First name column") - 1, _
            i_FrCol("Affiliation ID column") - 1, i_FrCol("Affiliation name column") - 1, i_FrCol("Affiliation country column") - 1, sOut, Me)
        FrFinished(iCount & " authors saved in " & sOut)
    End Sub

    Private Sub mnuWaFractionalAuthors_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaFractionalAuthors.Click
        ' Yes averages existing Stats files and returns early. No goes on to list authors from a
        ' single table or from its folder.
        If b_FrYes("Average the *Stats.txt files of a folder (Yes) or list authors and fractional contributions (No)?") Then
            Dim sFolder As String = s_FrFolder("Folder of author Stats files") : If sFolder = "" Then Exit Sub
            WoSandScopus.ListAuthorsAndFractionalContributionsByAuthorIdAverages(sFolder, Me)
            FrFinished("Averages saved in " & sFolder) : Exit Sub
        End If
        ' The prompt shows the fixed author IDs column as a 1-based number. Because + binds
        ' tighter than &, a stored index of 12 appears as column 13.
        Dim sIn As String = s_FrOpen("Scopus API table with a score column (author IDs in column " & WoSandScopus.igScopusApiAuthorIdsCol + 1 & ")") : If sIn = "" Then Exit Sub
        Dim bFirst As Boolean = b_FrYes("First authors only?"), bAll As Boolean = b_FrYes("Process all files in its folder?")
        ' The author IDs column is passed as the stored 0-based value and never asked. The
        ' trailing -1 fills an argument that no prompt supplies, and the remaining column prompts
        ' run in argument order.
        Dim iCount As Integer = WoSandScopus.i_ListAuthorsAndFractionalContributionsByAuthorIdFolder(sIn, bFirst, bAll, i_FrCol("Scopus ID column") - 1, WoSandScopus.igScopusApiAuthorIdsCol, _
            i_FrCol("First names column") - 1, i_FrCol("Last names column") - 1, i_FrCol("Affiliation names column") - 1, i_FrCol("Affiliation countries column") - 1, _
            i_FrCol("Score column") - 1, i_FrCol("Additional authors column") - 1, -1, Me)
        FrFinished(iCount & " authors; saved beside the input (AuthorStats.txt)")
    End Sub

    Private Sub mnuWaFirstNames_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaFirstNames.Click
        Dim sFiles() As String = s_FrOpenMany("Scopus or Mendeley files") : If sFiles.Length = 0 Then Exit Sub
        ' Both columns are shifted by -1, and the first names prompt comes before the affiliations
        ' prompt.
        Dim iName As Integer = i_FrCol("First names column") - 1, iAffil As Integer = i_FrCol("Affiliations column") - 1
        ' The country defaults to "United Kingdom" and is not checked, so a cancel passes "".
        Dim sCountry As String = InputBox("Country", , "United Kingdom")
        Dim sOut As String = s_FrSave("Save the first names as", "FirstNames.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.ExtractFirstAuthorFirstNamesFromAllScopusOrMendeleyFilesInfolder(sFiles, iName, iAffil, sCountry, sOut)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaGenderColumn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaGenderColumn.Click
        ' A folder of Female/Male names files is chosen here, instead of the two single lists the
        ' other gender handlers ask for.
        Dim sNames As String = s_FrFolder("Folder of the Female/Male names files") : If sNames = "" Then Exit Sub
        Dim sIn As String = s_FrOpen("Author file") : If sIn = "" Then Exit Sub
        Dim iName As Integer = i_FrCol("First name column") - 1
        Dim bLastFirst As Boolean = b_FrYes("Does the name start with the last name?")
        ' The country column prompt runs inside the call, after the last-name-first question. The
        ' gender column is added to the input file itself, as the message says.
        WoSandScopus.AddAuthorGenderColToEndOfFileByCountryAndFirstName(sNames, sIn, iName, bLastFirst, i_FrCol("Country column") - 1, Me)
        FrFinished("Gender column added to " & sIn)
    End Sub

    Private Sub mnuWaGenderPositions_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaGenderPositions.Click
        Dim sIn As String = s_FrOpen("Scopus file") : If sIn = "" Then Exit Sub
        Dim bAll As Boolean = b_FrYes("Process all files in its folder?")
        Dim iName As Integer = i_FrCol("First names column") - 1
        Dim sF As String = s_FrOpen("Female first names list") : If sF = "" Then Exit Sub
        Dim sM As String = s_FrOpen("Male first names list") : If sM = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the table as", sIn & ".genders.txt") : If sOut = "" Then Exit Sub
        ' Only the Yes branch asks for a country column and a country, and the country box runs
        ' inside the argument list. The No branch names its second output by adding
        ' ".ungendered.txt" to sOut.
        If b_FrYes("Count genders by authorship position (Yes) or list the names with no gender (No)?") Then
            Dim iCountry As Integer = i_FrCol("Country column") - 1
            WoSandScopus.CountAuthorGendersByAuthorshipPosition(sIn, bAll, iName, sF, sM, iCountry, InputBox("Country", , "United Kingdom"), sOut, Me)
        Else
            WoSandScopus.CountAuthorsWithInitialsAndListUngenderedAuthors(sIn, bAll, iName, sF, sM, sOut, sOut & ".ungendered.txt", Me)
        End If
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaCareerLinks_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaCareerLinks.Click
        Dim sIn As String = s_FrOpen("_ScopusResults.txt file") : If sIn = "" Then Exit Sub
        Dim bSummary As Boolean = b_FrYes("Make a career summary (Yes) or the author-paper link files (No)?")
        ' AndAlso skips the subfolder question when bAll is False, so bTree can only be True when
        ' a whole folder is processed.
        Dim bFirst As Boolean = b_FrYes("First authors only?"), bAll As Boolean = b_FrYes("Process all files in its folder?"), bTree As Boolean = bAll AndAlso b_FrYes("And its subfolders?")
        Dim iScopus As Integer = i_FrCol("Scopus ID column") - 1, iAuthor As Integer = i_FrCol("Author IDs column") - 1, iFirstName As Integer = i_FrCol("First names column") - 1
        ' The full names column is asked only for a summary. Otherwise iFull is 0 and is not
        ' passed to the link-file call.
        Dim iFull As Integer = If(bSummary, i_FrCol("Full names column") - 1, 0)
        Dim iCountry As Integer = i_FrCol("Affiliation countries column") - 1, iDate As Integer = i_FrCol("Date column") - 1, iQuery As Integer = i_FrCol("Query column") - 1
        ' The default output is the input path plus ".careers"; both branches write to it and
        ' return a count for the message.
        Dim sOut As String = s_FrSave("Save as", sIn & ".careers") : If sOut = "" Then Exit Sub
        Dim iCount As Integer
        If bSummary Then
            iCount = WoSandScopus.i_CareersSummarise(sIn, bFirst, bAll, iScopus, iAuthor, iFirstName, iFull, iCountry, iDate, iQuery, sOut, Me, bTree)
        Else
            iCount = WoSandScopus.i_CareersListPapersByAuthors(sIn, bFirst, bAll, iScopus, iAuthor, iFirstName, iCountry, iDate, iQuery, sOut, Me, bTree)
        End If
        FrFinished(iCount & " records; saved in " & sOut)
    End Sub

    Private Sub mnuWaCareerPatterns_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaCareerPatterns.Click
        Dim sFolder As String = s_FrFolder("Folder of AuthPaperDetails files") : If sFolder = "" Then Exit Sub
        ' sOut is a stem to which years and countries are added, which is why the message only
        ' says the output is saved beside it.
        Dim sOut As String = s_FrSave("Save the patterns as (years and countries are added)", sFolder & "\careers") : If sOut = "" Then Exit Sub
        WoSandScopus.AnalyseCareers(sFolder, sOut, Me)
        FrFinished("Saved beside " & sOut)
    End Sub

    Private Sub mnuWaTrajectories_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaTrajectories.Click
        If b_FrYes("Average saved trajectories by gender (Yes) or select authors and calculate trajectories (No)?") Then
            Dim sTraj As String = s_FrOpen("Career trajectory file") : If sTraj = "" Then Exit Sub
            ' Here the male list is asked before the female one, matching the sM, sF order of
            ' CareersAverageTrajectoriesSelectAndStats.
            Dim sM As String = s_FrOpen("Male first names list") : If sM = "" Then Exit Sub
            Dim sF As String = s_FrOpen("Female first names list") : If sF = "" Then Exit Sub
            Dim sStats As String = s_FrSave("Save the statistics as", sTraj & "Stats.txt") : If sStats = "" Then Exit Sub
            ' The minimum and maximum publication prompts run inside the argument list, after the
            ' statistics file is chosen. Their defaults are 5 and 100.
            WoSandScopus.CareersAverageTrajectoriesSelectAndStats(sTraj, CInt(Val(InputBox("Minimum publications", , "5"))), CInt(Val(InputBox("Maximum publications", , "100"))), sM, sF, sStats)
            FrFinished("Saved in " & sStats) : Exit Sub
        End If
        Dim sIn As String = s_FrOpen("Author file") : If sIn = "" Then Exit Sub
        Dim sArchive As String = InputBox("Scopus API archive root folder") : If sArchive = "" Then Exit Sub
        Dim sCountry As String = InputBox("Country", , "United Kingdom")
        Dim bOnly As Boolean = b_FrYes("Only authors who stayed in that country?")
        ' iLastMin is a lower bound on an author's last year unless bExact, asked next, requires
        ' it to equal that year exactly.
        Dim iFirst As Integer = CInt(Val(InputBox("First year", , "2001"))), iLastMin As Integer = CInt(Val(InputBox("Last year (at least)", , "2015")))
        Dim bExact As Boolean = b_FrYes("Must the last year be exactly that?")
        ' The defaults are at least 5 publications and at most 10 authors per paper; Val turns
        ' non-numeric text into 0.
        Dim iMinPubs As Integer = CInt(Val(InputBox("Minimum publications", , "5"))), iMaxAuthors As Integer = CInt(Val(InputBox("Maximum authors per paper", , "10")))
        Dim sOut As String = s_FrSave("Save the trajectories as", sIn & ".trajectories.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.CareerTrajectoriesSelectAndCalculate(sIn, sArchive, sCountry, bOnly, iFirst, iLastMin, bExact, iMinPubs, iMaxAuthors, sOut, Me)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaCareerFields_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaCareerFields.Click
        Dim sArchive As String = InputBox("Scopus API archive root folder") : If sArchive = "" Then Exit Sub
        Dim bFields As Boolean = b_FrYes("List fields (Yes) or affiliations (No)?")
        ' The default file name follows the fields-or-affiliations choice. The single-line If on
        ' the next line then runs only the matching list call.
        Dim sOut As String = s_FrSave("Save the list as", If(bFields, "AuthorFields.txt", "AuthorAffiliations.txt")) : If sOut = "" Then Exit Sub
        If bFields Then WoSandScopus.CareersListFields(sArchive, sOut, Me) Else WoSandScopus.CareersListAffiliations(sArchive, sOut, Me)
        FrFinished("Saved in " & sOut)
    End Sub

End Class
