''' <summary>
''' Handlers of the bibliometrics menu (indicators, altmetrics, DOIs, conversions and PubMed Central).
''' </summary>
Partial Public Class Search

    ''' <summary>
    ''' Asks for an export, lets the module choose the citation, year, journal and type columns,
    ''' then writes impact factors to a chosen file. An empty path from either dialog ends the
    ''' handler before any work is done.
    ''' </summary>
    Private Sub mnuWaJifs_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaJifs.Click
        Dim sIn As String = s_FrOpen("Web of Science, Scopus or Mendeley tab-separated export") : If sIn = "" Then Exit Sub
        ' These start at zero and an empty string and are handed to ChooseCalculateJIFColumns.
        ' Whatever they hold after that call is what CalculateJIFs receives.
        Dim iCite, iYear, iJournal, iType As Integer, sType As String = ""
        WoSandScopus.ChooseCalculateJIFColumns(sIn, iCite, iYear, iJournal, iType, sType)
        Dim sOut As String = s_FrSave("Save the impact factors as", sIn & ".jif.txt") : If sOut = "" Then Exit Sub
        ' The journal and year arguments swap places compared with the call above. Each call must
        ' follow its own callee's parameter order, not the order of the other call.
        WoSandScopus.CalculateJIFs(sIn, iCite, iJournal, iYear, iType, sType, sOut, Me)
        FrFinished("Saved in " & sOut)
    End Sub

    ''' <summary>
    ''' All five columns, the type filter and the zeros question are asked before the save dialog.
    ''' Cancelling the save therefore throws all those answers away.
    ''' </summary>
    Private Sub mnuWaCorrelations_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaCorrelations.Click
        Dim sIn As String = s_FrOpen("Tab-separated file") : If sIn = "" Then Exit Sub
        Dim iCite As Integer = i_FrCol("Citations column"), iAlt As Integer = i_FrCol("Altmetric column"), iJournal As Integer = i_FrCol("Journal column")
        Dim iYear As Integer = i_FrCol("Year column"), iType As Integer = i_FrCol("Document type column")
        ' Several types are typed as one string joined by |, for example "Article|Review". The
        ' string is passed whole.
        Dim sType As String = InputBox("Document types, separated by |", , "Article")
        Dim bZeros As Boolean = b_FrYes("Count missing readers as zeros?")
        Dim sOut As String = s_FrSave("Save the correlations as", sIn & ".correlations.txt") : If sOut = "" Then Exit Sub
        ' The log is opened at the output path plus ".log" and handed to the callee. This handler
        ' owns the writer and closes it only after the calculation returns.
        Dim swLog As New System.IO.StreamWriter(sOut & ".log")
        WoSandScopus.CalculateMultiYearCorrelations(sIn, iCite, iAlt, iJournal, iYear, iType, sType, bZeros, sOut, swLog, Me)
        swLog.Close()
        FrFinished("Saved in " & sOut)
    End Sub

    ''' <summary>
    ''' Builds geometric mean time series for one or more count columns. The number of |-separated
    ''' entries typed decides between the single-column routine and the multi-column routine.
    ''' </summary>
    Private Sub mnuWaGeomeanSeries_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaGeomeanSeries.Click
        Dim sIn As String = s_FrOpen("Tab-separated file with full dates") : If sIn = "" Then Exit Sub
        ' Split always returns at least one element. A single answer such as "3", or a blank from
        ' a cancelled prompt, gives a one-element array and takes the first branch.
        Dim sCols() As String = InputBox("Count column(s), separated by | (1 = first column)", , "1").Split("|"c)
        Dim iJournal As Integer = i_FrCol("Journal column"), iYear As Integer = i_FrCol("Date column"), iType As Integer = i_FrCol("Document type column")
        Dim sType As String = InputBox("Document types, separated by |", , "Article")
        ' Val turns a blank or non-numeric answer into 0. A cancelled period prompt therefore
        ' means daily periods, not the yearly default.
        Dim iPeriod As Integer = CInt(Val(InputBox("Per 0 = day, 1 = month, 2 = year", , "2")))
        Dim sOut As String = s_FrSave("Save the time series as", sIn & ".geomean.txt") : If sOut = "" Then Exit Sub
        If sCols.Length = 1 Then
            ' On this path the typed column number is passed exactly as entered.
            WoSandScopus.CalculateGeometricMeanTimeSeries(sIn, CInt(Val(sCols(0))), iJournal, iYear, iType, sType, sOut, iPeriod, Me)
        Else
            Dim iCols(UBound(sCols)) As Integer
            ' Each entry is shifted down by one to a zero-based index, so "2|5|7" becomes 1, 4 and
            ' 6. An entry that is not a number becomes -1.
            For i As Integer = 0 To UBound(sCols) : iCols(i) = CInt(Val(sCols(i))) - 1 : Next
            ' Arguments are evaluated left to right. The journal question is asked before the
            ' minimum-count prompt, and both come after the output file has been chosen.
            WoSandScopus.CalculateMultipleGeometricMeanTimeSeries(sIn, iCols, iJournal, iYear, iType, sType, b_FrYes("Separately by journal?"), CInt(Val(InputBox("Minimum count to use", , "0"))), sOut, iPeriod, Me)
        End If
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaGmncs_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaGmncs.Click
        Dim sIn As String = s_FrOpen("Scopus tab-separated file") : If sIn = "" Then Exit Sub
        ' The three columns are passed as returned by i_FrCol, without the shift by one used in
        ' some later handlers. The prompt says any non-empty cell in the selection column marks
        ' its row as selected.
        Dim iDate As Integer = i_FrCol("Date column"), iCited As Integer = i_FrCol("Cited-by column"), iSel As Integer = i_FrCol("Selected column (not empty = selected)")
        Dim sOut As String = s_FrSave("Save the gMNCS as", sIn & ".gmncs.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.CalculateMeanNormalisedCitationArticles(sIn, iDate, iCited, iSel, sOut, Me)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaMncs_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaMncs.Click
        ' Yes adds MNCS values to a single AllData file; No bootstraps every AllData file in a
        ' folder. Each branch has its own cancel checks and its own finish message.
        If b_FrYes("Add MNCS values to one AllData file (Yes) or bootstrap the AllData files of a folder (No)?") Then
            Dim sIn As String = s_FrOpen("AllData file") : If sIn = "" Then Exit Sub
            Dim sOut As String = s_FrSave("Save as", sIn & ".mncs.txt") : If sOut = "" Then Exit Sub
            WoSandScopus.AddMNCSValuesToAllDataFile(sIn, sOut)
            FrFinished("Saved in " & sOut)
        Else
            Dim sFolder As String = s_FrFolder("Folder of AllData files") : If sFolder = "" Then Exit Sub
            ' The default output name puts bootstrap.log inside the chosen folder.
            Dim sOut As String = s_FrSave("Save the bootstrap intervals as", sFolder & "\bootstrap.log") : If sOut = "" Then Exit Sub
            WoSandScopus.CalculateMNCSBootstrap(sFolder, sOut)
            FrFinished("Saved in " & sOut)
        End If
    End Sub

    Private Sub mnuWaSeriesStability_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaSeriesStability.Click
        If b_FrYes("Test the AllData files of a folder (Yes) or the journal-year rows of one results table (No)?") Then
            Dim sFolder As String = s_FrFolder("Folder of AllData files") : If sFolder = "" Then Exit Sub
            ' Both yes/no answers are collected before the save dialog and passed with the folder.
            Dim bZero As Boolean = b_FrYes("Test when the first share is zero?"), bPred As Boolean = b_FrYes("Use prediction intervals?")
            Dim sOut As String = s_FrSave("Save the tests as", sFolder & "\stability.log") : If sOut = "" Then Exit Sub
            WoSandScopus.TestConfidenceIntervalInPublicationsTimeSeriesAllFiles(sFolder, bZero, bPred, sOut, Me)
            ' Exit Sub stops the single-table prompts below from running after the folder tests.
            FrFinished("Saved in " & sOut) : Exit Sub
        End If
        ' Reached only when the first question was answered No.
        Dim sIn As String = s_FrOpen("Results table") : If sIn = "" Then Exit Sub
        Dim sCol As String = InputBox("Column name", , "Geomean")
        ' Val reads only the leading number. "2015a" gives 2015, and a blank gives 0.
        Dim iLast As Integer = CInt(Val(InputBox("Last year to process", , "2015")))
        Dim sOut2 As String = s_FrSave("Save the tests as", sIn & ".stability.txt") : If sOut2 = "" Then Exit Sub
        ' The writer is created here and closed right after the call. The callee writes through it
        ' instead of opening sOut2 itself.
        Dim swOut As New System.IO.StreamWriter(sOut2)
        WoSandScopus.ConfidenceIntervalInCitationTimeSeries(sIn, sCol, iLast, swOut)
        swOut.Close()
        FrFinished("Saved in " & sOut2)
    End Sub

    Private Sub mnuWaSplitHalf_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaSplitHalf.Click
        Dim sFolder As String = s_FrFolder("Folder of AllData files") : If sFolder = "" Then Exit Sub
        ' Val makes a non-numeric or cancelled answer 0. The fraction is passed unchanged, with no
        ' range check here.
        Dim fShare As Double = Val(InputBox("Share of the articles in the first split", , "0.5"))
        Dim sOut As String = s_FrSave("Save the checks as", sFolder & "\splits.log") : If sOut = "" Then Exit Sub
        WoSandScopus.CalculateAndAssessMNLCSsplitsAllFiles(sFolder, fShare, sOut, Me)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaColumnFromFiles_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaColumnFromFiles.Click
        Dim sFolder As String = s_FrFolder("Folder of tab-separated files") : If sFolder = "" Then Exit Sub
        ' Both prompts have defaults. Here the column is named by its heading text rather than
        ' picked by number as in most other handlers.
        Dim sPattern As String = InputBox("File name pattern", , "*.txt"), sHeading As String = InputBox("Column heading", , "Cited by")
        Dim sOut As String = s_FrSave("Save the table as", sFolder & "\columns.log") : If sOut = "" Then Exit Sub
        WoSandScopus.ExtractCitationsFromAllFilesInFolder(sFolder, sPattern, sHeading, sOut, Me)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaAltmetricVsCitations_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaAltmetricVsCitations.Click
        ' The prompt asks for input already sorted by journal. Nothing is sorted here, so that
        ' order must already hold in the file.
        Dim sIn As String = s_FrOpen("Tab-separated file sorted by journal") : If sIn = "" Then Exit Sub
        ' The three columns go to the callee unshifted, in the order journal, Altmetric,
        ' citations, which matches the call below.
        Dim iJournal As Integer = i_FrCol("Journal column"), iAlt As Integer = i_FrCol("Altmetric column"), iCite As Integer = i_FrCol("Citations column")
        Dim bHeader As Boolean = b_FrYes("Does the file start with a header line?")
        Dim sOut As String = s_FrSave("Save the summary as", sIn & ".journals.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.SummariseAltmetricVsCitations(sIn, iJournal, iAlt, iCite, bHeader, sOut)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaAltmetricJoin_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaAltmetricJoin.Click
        Dim sScopus As String = s_FrOpen("Scopus file") : If sScopus = "" Then Exit Sub
        ' The two files are chosen in turn, and cancelling either one ends the handler before any
        ' column is asked.
        Dim sAlt As String = s_FrOpen("Altmetric export") : If sAlt = "" Then Exit Sub
        ' The Altmetric DOI column is asked first and passed first, ahead of the Scopus DOI
        ' column.
        Dim iAltDoi As Integer = i_FrCol("DOI column of the Altmetric export"), iDoi As Integer = i_FrCol("DOI column of the Scopus file")
        Dim sOut As String = s_FrSave("Save the joined file as", sScopus & ".altmetric.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.AddAltmetricToScopus(sScopus, sAlt, iAltDoi, iDoi, sOut, Me)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaAltmetricApi_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaAltmetricApi.Click
        Dim sIn As String = s_FrOpen("Tab-separated file of IDs") : If sIn = "" Then Exit Sub
        ' A blank or non-numeric answer gives 0, which matches none of the four listed ID types.
        ' The default is 2, DOI.
        Dim iType As Integer = CInt(Val(InputBox("ID type: 1 = arXiv ID, 2 = DOI, 3 = PubMed ID, 4 = Altmetric ID", , "2")))
        ' An empty key ends the handler, so cancelling the key prompt cancels the whole run.
        Dim sKey As String = InputBox("Altmetric API key") : If sKey = "" Then Exit Sub
        ' One is subtracted, so column 1 reaches the callee as 0.
        Dim iCol As Integer = i_FrCol("ID column") - 1
        Dim bHeader As Boolean = b_FrYes("Does the file start with a header line?")
        Dim sOut As String = s_FrSave("Save the Altmetric data as", sIn & ".altmetric.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.GetAltmetricInfoForFileOfIDs(sIn, iType, sKey, iCol, bHeader, sOut, Me)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaMendeleyCountries_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaMendeleyCountries.Click
        ' An empty array from the multi-file dialog means cancel. Otherwise the first chosen file
        ' gives the default output name.
        Dim sFiles() As String = s_FrOpenMany("Tab-separated files with Mendeley reader country columns") : If sFiles.Length = 0 Then Exit Sub
        Dim sWay As String = InputBox("1 = total readers by country, 2 = self-readership rates, 3 = author country by reader country matrix", , "1")
        Dim iCite As Integer = i_FrCol("Citations column"), iAlt As Integer = i_FrCol("Mendeley readers column"), iYear As Integer = i_FrCol("Year column")
        Dim sYear As String = InputBox("Year", , "2014")
        Dim iAuthor As Integer = i_FrCol("Authors column"), iCountry As Integer = i_FrCol("Author countries column"), iType As Integer = i_FrCol("Document type column")
        Dim sType As String = InputBox("Document type", , "Article")
        Dim sOut As String = s_FrSave("Save as", sFiles(0) & ".readers.txt") : If sOut = "" Then Exit Sub
        ' Any answer other than "2" or "3", including a blank from a cancelled prompt, runs the
        ' total-readers count.
        Select Case sWay
            Case "2" : WoSandScopus.CalculateSelfReadershipRatesForCountries(sFiles, iCite, iAlt, iYear, sYear, iAuthor, iCountry, iType, sType, sOut, Me)
            Case "3" : WoSandScopus.MakeNationalityReadershipAuthorshipMatrix(sFiles, iCite, iAlt, iYear, sYear, iAuthor, iCountry, iType, sType, sOut, Me)
            Case Else : WoSandScopus.CalculateTotalMendeleyReadersFromCountries(sFiles, iCite, iAlt, iYear, sYear, iAuthor, iCountry, iType, sType, sOut, Me)
        End Select
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaCountryShares_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaCountryShares.Click
        Dim sFiles() As String = s_FrOpenMany("Tab-separated files") : If sFiles.Length = 0 Then Exit Sub
        Dim bShares As Boolean = b_FrYes("Authorship shares (Yes) or normalised impact (No)?")
        ' The ID column is asked only for authorship shares. Otherwise iId stays 0 and is never
        ' passed on.
        Dim iId As Integer = If(bShares, i_FrCol("ID column"), 0)
        Dim iCite As Integer = i_FrCol("Citations column"), iAlt As Integer = i_FrCol("Mendeley readers column"), iYear As Integer = i_FrCol("Year column")
        Dim sYear As String = InputBox("Year", , "2014")
        Dim iAuthor As Integer = i_FrCol("Authors column"), iCountry As Integer = i_FrCol("Author countries column"), iType As Integer = i_FrCol("Document type column")
        Dim sType As String = InputBox("Document type", , "Article")
        If bShares Then
            ' No save dialog is shown and an empty output path is passed. The finish message
            ' reports the _NatShar.txt files written beside each input instead.
            WoSandScopus.CalculateAuthorshipSharesForCountries(sFiles, iId, iCite, iAlt, iYear, sYear, iAuthor, iCountry, iType, sType, "", Me)
            FrFinished("Shares saved beside each file, its name ending _NatShar.txt") : Exit Sub
        End If
        ' Reached only for normalised impact, which writes one combined file named after the first
        ' input by default.
        Dim sOut As String = s_FrSave("Save as", sFiles(0) & ".countries.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.CalculateNormalisedImpactForCountries(sFiles, iCite, iAlt, iYear, sYear, iAuthor, iCountry, iType, sType, sOut, Me)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaDoiLookup_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaDoiLookup.Click
        ' The mode string chooses both the file prompt and the routine. "1" and any unlisted
        ' answer fall to Case Else, which builds the queries.
        Dim sWay As String = InputBox("1 = make DOI queries from references, 2 = look up DOIs for queries, 3 = mark incorrect matches", , "1")
        ' The nested If operators pick the description: "1" is a reference table, "2" a query
        ' file, and anything else look-up results.
        Dim sIn As String = s_FrOpen(If(sWay = "1", "Author-per-row reference table", If(sWay = "2", "Query file", "DOI look-up results"))) : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save as", sIn & ".doi.txt") : If sOut = "" Then Exit Sub
        Select Case sWay
            Case "2" : WoSandScopus.DoiLookup(sIn, sOut, Me)
            Case "3"
                ' The nine column prompts appear in argument order, left to right, after the save
                ' dialog. Each number is passed unshifted.
                WoSandScopus.DoiFilterIncorrectMatches(sIn, i_FrCol("Match year column"), i_FrCol("Match citation column"), i_FrCol("Match similarity column"), i_FrCol("Title column"), _
                    i_FrCol("Source column"), i_FrCol("Year column"), i_FrCol("Volume column"), i_FrCol("Issue column"), sOut)
            Case Else
                ' The four column prompts come first, then the title-word limit. A blank or
                ' non-numeric limit becomes 0, since Val returns 0 for it.
                WoSandScopus.s_MakeDoiLookupSearches(sIn, i_FrCol("Author column"), i_FrCol("Title column"), i_FrCol("Source column"), i_FrCol("Year column"), CInt(Val(InputBox("Maximum title words", , "10"))), sOut)
        End Select
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaCrossrefDates_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaCrossrefDates.Click
        Dim sIn As String = s_FrOpen("DOI list or tab-separated file") : If sIn = "" Then Exit Sub
        ' Shifted to zero-based, so column 1 reaches the callee as 0.
        Dim iCol As Integer = i_FrCol("DOI column") - 1
        Dim sOut As String = s_FrSave("Save the dates as", sIn & ".dates.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.CrossrefGetDoiInfo(sIn, iCol, sOut, Me)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaDoiYear_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaDoiYear.Click
        Dim sIn As String = s_FrOpen("File with DOIs in the first column") : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save as", sIn & ".years.txt") : If sOut = "" Then Exit Sub
        ' The routine returns text, which is placed in front of the saved-in message.
        FrFinished(WoSandScopus.s_ExtractDOIYear(sIn, sOut) & " Saved in " & sOut)
    End Sub

    Private Sub mnuWaDimensionsSearches_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaDimensionsSearches.Click
        ' A blank base URL ends the handler. The user name and password are not checked for blanks
        ' here.
        Dim sBase As String = InputBox("Dimensions API base URL", , "https://app.dimensions.ai/") : If sBase = "" Then Exit Sub
        Dim sUser As String = InputBox("Dimensions user name"), sPassword As String = InputBox("Dimensions password")
        Dim sQueries As String = s_FrOpen("Query file") : If sQueries = "" Then Exit Sub
        ' A blank or non-numeric answer gives 0, a single run.
        Dim iRepeat As Integer = CInt(Val(InputBox("Repeat: 0 = run once, 1 = daily, 2 = weekly, 3 = monthly", , "0")))
        Dim bOne As Boolean = b_FrYes("Only one result per query?"), bAlt As Boolean = b_FrYes("Also get Altmetric data?")
        ' The Altmetric key is asked only when Altmetric data is wanted; otherwise an empty key is
        ' passed.
        Dim sKey As String = If(bAlt, InputBox("Altmetric API key"), "")
        Dim bMendeley As Boolean = b_FrYes("Also get Mendeley readers?")
        ' The answer is a base name, and the results files are written beside it, as the finish
        ' message says.
        Dim sOut As String = s_FrSave("Base name of the results files", sQueries & " Dimensions") : If sOut = "" Then Exit Sub
        WoSandScopus.DimensionsRunSearchesRepeatedly(sBase, sUser, sPassword, sQueries, iRepeat, bOne, bAlt, sKey, bMendeley, sOut, Me)
        FrFinished("Saved beside " & sOut)
    End Sub

    Private Sub mnuWaDimensionsJson_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaDimensionsJson.Click
        Dim sWay As String = InputBox("1 = search results JSON, 2 = one bulk file, 3 = all bulk files of a folder and its subfolders", , "1")
        ' Mode 3 asks for a folder, and every other answer asks for one file. The If operator
        ' evaluates only the chosen branch, so only one dialog appears.
        Dim sIn As String = If(sWay = "3", s_FrFolder("Folder of bulk files"), s_FrOpen("Dimensions JSON file")) : If sIn = "" Then Exit Sub
        ' The default output is the chosen path plus ".txt". For a folder such as D:\bulk, that
        ' gives D:\bulk.txt beside it.
        Dim sOut As String = s_FrSave("Save the table as", sIn & ".txt") : If sOut = "" Then Exit Sub
        Select Case sWay
            Case "2" : WoSandScopus.DimensionsConvertJsonToTabDelimitedBulk(sIn, sOut, Me)
            Case "3" : WoSandScopus.DimensionsConvertJsonToTabDelimitedBulkAllFilesInFolderAndSubfolders(sIn, sOut, Me)
            ' The query text and the one-result question are asked only for search-result JSON,
            ' and only after the save dialog.
            Case Else : WoSandScopus.DimensionsConvertJsonToTabDelimited(sIn, InputBox("Query"), sOut, b_FrYes("Only one result per query?"), Me)
        End Select
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaRis_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaRis.Click
        Dim sIn As String = s_FrOpen("RIS file") : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the table as", sIn & ".txt") : If sOut = "" Then Exit Sub
        WoSandScopus.ConvertRisToTabDelimited(sIn, sOut)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaProquest_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaProquest.Click
        Dim sIn As String = s_FrOpen("ProQuest theses text export") : If sIn = "" Then Exit Sub
        ' The flag is passed along with the chosen file, and that file still names the default
        ' output.
        Dim bAll As Boolean = b_FrYes("Process all .txt files in its folder?")
        Dim sOut As String = s_FrSave("Save the table as", sIn & ".tab.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.ProquestThesesToTabDelimited(sIn, bAll, sOut, Me)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaJournalCategory_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaJournalCategory.Click
        Dim sIn As String = s_FrOpen("List of journal and category names") : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save as", sIn & ".split.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.SplitJournalAndCategory(sIn, sOut)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaJournalClasses_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaJournalClasses.Click
        Dim sClasses As String = s_FrOpen("Journal classification file") : If sClasses = "" Then Exit Sub
        ' Both classification columns are shifted to zero-based. Both branches below share them.
        Dim iJ As Integer = i_FrCol("Journal column of the classification") - 1, iC As Integer = i_FrCol("Class column of the classification") - 1
        If b_FrYes("Add a class column to a data file (Yes) or split data files by class (No)?") Then
            Dim sIn As String = s_FrOpen("Data file") : If sIn = "" Then Exit Sub
            Dim iDataJ As Integer = i_FrCol("Journal column of the data file") - 1
            Dim sOut As String = s_FrSave("Save as", sIn & ".classes.txt") : If sOut = "" Then Exit Sub
            ' The data file and its journal column come first, then the classification file with
            ' its two columns.
            WoSandScopus.ScienceMetrixAddColumn(sIn, iDataJ, sClasses, iJ, iC, sOut)
            FrFinished("Saved in " & sOut)
        Else
            Dim sFiles() As String = s_FrOpenMany("Data files to split") : If sFiles.Length = 0 Then Exit Sub
            Dim iDataJ As Integer = i_FrCol("Journal column of the data files") - 1
            ' The default folder is the first data file's folder plus "\classes", so D:\work\a.txt
            ' gives D:\work\classes. A blank answer ends the handler.
            Dim sFolder As String = InputBox("Folder for the class files", , System.IO.Path.GetDirectoryName(sFiles(0)) & "\classes") : If sFolder = "" Then Exit Sub
            WoSandScopus.SplitBibliometricDataByJournal(sClasses, iJ, iC, sFiles, iDataJ, sFolder, Me)
            FrFinished("Saved in " & sFolder)
        End If
    End Sub

    Private Sub mnuWaRepec_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaRepec.Click
        Dim sCited As String = s_FrOpen("RePEc iscited file") : If sCited = "" Then Exit Sub
        Dim sFolder As String = s_FrFolder("Folder of RePEc .rdf files") : If sFolder = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the table as", sCited & ".pubs.txt") : If sOut = "" Then Exit Sub
        ' Three selections are made, each checked for cancel, before the match runs.
        WoSandScopus.RePEcMatchPubAndCitationInformation(sCited, sFolder, sOut, Me)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaMallet_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaMallet.Click
        Dim sIn As String = s_FrOpen("Document ID and date file") : If sIn = "" Then Exit Sub
        ' The ID and date columns are passed as returned by i_FrCol, not shifted.
        Dim iId As Integer = i_FrCol("Document ID column"), iDate As Integer = i_FrCol("Date column")
        Dim sTopics As String = s_FrOpen("Mallet document topics file") : If sTopics = "" Then Exit Sub
        ' The default output sits beside the topics file, not the ID file.
        Dim sOut As String = s_FrSave("Save the time series as", sTopics & ".years.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.ConvertMalletTopicModelIntoTimeSeries(sIn, iId, iDate, sTopics, sOut)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaNamesBySubject_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaNamesBySubject.Click
        Dim sList As String = s_FrOpen("ID and subject list") : If sList = "" Then Exit Sub
        Dim sTable As String = s_FrOpen("Tab-separated table of names") : If sTable = "" Then Exit Sub
        ' No save dialog appears here. The finish message tells the user the subject files are
        ' written beside the table of names.
        WoSandScopus.ReadNameSubjectPairsSplitFileBySubject(sList, sTable)
        FrFinished("Subject files saved beside " & sTable)
    End Sub

    Private Sub mnuWaPmcExtract_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaPmcExtract.Click
        Dim sFolder As String = s_FrFolder("PMC folder tree") : If sFolder = "" Then Exit Sub
        ' The chosen document types are checked for emptiness like a path. An empty choice stops
        ' the handler before the output dialog.
        Dim sTypes As String = WoSandScopus.s_PmcChooseTypes() : If sTypes = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the results as", sFolder & "\pmc.log") : If sOut = "" Then Exit Sub
        ' Yes runs the dedicated data-sharing extraction with no further prompts. No asks for a
        ' mode, search texts and a search scope.
        If b_FrYes("Extract data sharing statements (Yes) or choose what to extract (No)?") Then
            WoSandScopus.PmcDataSharingStatementsExtractFromAllXmlFilesInFolderAndSubfolders(sFolder, sTypes, sOut, Me)
        Else
            ' A blank or non-numeric answer gives 0, e-mails, not the default of 1.
            Dim iMode As Integer = CInt(Val(InputBox("What to extract: 0 = e-mails, 1 = references, 2 = references by section, 3 = section summaries, 4 = which texts each article holds, 5 = citation index, 6 = citation index and references by section, 7 = data sharing statements, 8 = contexts of the texts, 9 = publication dates", , "1")))
            Dim sSearch As String = InputBox("Texts to search for, separated by | (blank for none)")
            Dim iWhere As Integer = CInt(Val(InputBox("Where to search for the texts: 0 = the body, 1 = the whole file, 2 = the reference list, 3 = the body without tags, 4 = the same in lower case", , "4")))
            ' A second output path is derived by appending ".jinfo.txt", so pmc.log gives
            ' pmc.log.jinfo.txt.
            WoSandScopus.PmcExtractSpecifiedInfoFromAllXmlFilesInFolderAndSubfolders(sFolder, iMode, sOut, sOut & ".jinfo.txt", sSearch, sTypes, iWhere, Me)
        End If
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaPmcRecords_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaPmcRecords.Click
        Dim sIn As String = s_FrOpen("PubMed or PMC .nxml file") : If sIn = "" Then Exit Sub
        ' Both yes/no answers come before the type choice. An empty type choice ends the handler.
        Dim bAll As Boolean = b_FrYes("Process all files in its folder and direct subfolders?"), bRefs As Boolean = b_FrYes("Include reference DOIs?")
        Dim sTypes As String = WoSandScopus.s_PmcChooseTypes() : If sTypes = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the table as", sIn & ".records.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.PublicationRecordsFromPubMed(sIn, bAll, bRefs, sTypes, sOut, Me)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaCitationContexts_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaCitationContexts.Click
        Dim sIn As String = s_FrOpen("Full text file (.nxml or text)") : If sIn = "" Then Exit Sub
        Dim bAll As Boolean = b_FrYes("Process all files in its folder?"), bName As Boolean = b_FrYes("Include the file name?"), bMeta As Boolean = b_FrYes("Include the metadata?")
        Dim bXml As Boolean = b_FrYes("Are the files PMC XML?")
        ' Only one of the next two answers is asked for. XML input asks for document types, other
        ' input asks for a journal abbreviations list, and the one not asked for is an empty
        ' string.
        Dim sTypes As String = If(bXml, WoSandScopus.s_PmcChooseTypes(), "")
        Dim sAbbr As String = If(bXml, "", s_FrOpen("Journal abbreviations list"))
        Dim sOut As String = s_FrSave("Save the citation contexts as", sIn & ".contexts.txt") : If sOut = "" Then Exit Sub
        WoSandScopus.ExtractCitationContexts(sIn, bAll, bName, bMeta, bXml, sTypes, sAbbr, sOut, Me)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaPmcSections_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaPmcSections.Click
        Dim sWay As String = InputBox("1 = section headings by journal, 2 = section headings by category, 3 = article types by journal (PMC tree)", , "1")
        ' Mode 3 reads a PMC folder tree, and every other mode reads a single section summary
        ' file.
        Dim sIn As String = If(sWay = "3", s_FrFolder("PMC folder tree"), s_FrOpen("Section summary file")) : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save as", sIn & ".sections.txt") : If sOut = "" Then Exit Sub
        Select Case sWay
            ' The category column is shifted to zero-based and then turned into text, so column 4
            ' reaches the callee as "3". The minimum frequency defaults to 10.
            Case "2" : WoSandScopus.PmcSectionsByCategory(sIn, CStr(i_FrCol("Category column") - 1), CInt(Val(InputBox("Minimum section frequency", , "10"))), sOut, Me)
            Case "3" : WoSandScopus.PmcSummariseTypesByJournal(sIn, sOut, Me)
            Case Else : WoSandScopus.PmcSectionsByJournal(sIn, sOut, Me)
        End Select
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaPmcSectionCitations_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaPmcSectionCitations.Click
        Dim sWay As String = InputBox("1 = average by section, 2 = correlations by section, 3 = distribution by section, 4 = average from section summaries, 5 = count DOI citations by section", , "1")
        ' Modes 1 and 5 read a single file. Every other mode reads a folder of extended files.
        Dim bFile As Boolean = sWay = "1" Or sWay = "5"
        ' The inner If picks the file description: references by section for 1, a reference DOI
        ' list for 5.
        Dim sIn As String = If(bFile, s_FrOpen(If(sWay = "1", "References by section file", "Reference DOI list")), s_FrFolder("Folder of extended files")) : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save as", sIn & ".bysection.txt") : If sOut = "" Then Exit Sub
        Select Case sWay
            ' The six section names are passed as one |-joined string, in the order the prompt
            ' asks for.
            Case "1" : WoSandScopus.PmcAverageCitationCountBySection(sIn, InputBox("Names of the six sections, in this order, separated by |", , "Introduction|Background|Methods|Results|Discussion|Conclusion"), sOut, Me)
            Case "5" : WoSandScopus.PmcCountDoiCitationsBySection(sIn, sOut, Me)
            ' This branch covers 2, 3, 4 and any unlisted answer. The two filters are asked for
            ' all of them.
            Case Else
                Dim bMax As Boolean = b_FrYes("Must the section have the most citations?")
                Dim iMin As Integer = CInt(Val(InputBox("Minimum citations in the section", , "1")))
                If sWay = "2" Then
                    WoSandScopus.PmcCorrelateCitationCountsBySection(sIn, bMax, iMin, sOut, Me)
                ElseIf sWay = "3" Then
                    WoSandScopus.PmcSummariseDistributionOfCitationCountsBySection(sIn, bMax, iMin, sOut, Me)
                Else
                    ' Anything other than 2 or 3 averages from the section summaries. The first
                    ' and last columns are shifted to zero-based and are asked only on this path.
                    WoSandScopus.PmcAverageCitationCountFromSectionSummarise(sIn, i_FrCol("First column") - 1, i_FrCol("Last column") - 1, bMax, iMin, sOut, Me)
                End If
        End Select
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaPmcPositions_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaPmcPositions.Click
        Dim sRefs As String = s_FrOpen("References by section file") : If sRefs = "" Then Exit Sub
        Dim sSections As String = InputBox("Sections, separated by |", , "Introduction")
        Dim sWay As String = InputBox("Citation counts from 1 = one extended file, 2 = a folder of extended files, 3 = the citation index", , "1")
        Dim sOut As String = s_FrSave("Save as", sRefs & ".positions.txt") : If sOut = "" Then Exit Sub
        Select Case sWay
            ' The second input is chosen inside the argument list, so its dialog appears after the
            ' save dialog.
            Case "2" : WoSandScopus.PmcAverageCitationCountByReferencePositionFolder(sRefs, s_FrFolder("Folder of extended files"), sSections, sOut, Me)
            Case "3" : WoSandScopus.PmcAverageCitationCountByReferencePosition_CitationIndex(sRefs, sSections, b_FrYes("Process all files in its folder?"), sOut)
            Case Else : WoSandScopus.PmcAverageCitationCountByReferencePosition(sRefs, s_FrOpen("Extended file"), sSections, sOut)
        End Select
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuWaPmcTextMatches_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaPmcTextMatches.Click
        ' Yes summarises a folder by year between a first and a last text column. No copies the
        ' rows with hits from one file, using only a first text column.
        If b_FrYes("Summarise a folder of text match files by year (Yes) or copy the rows with hits of one file (No)?") Then
            Dim sFolder As String = s_FrFolder("Folder of text match files") : If sFolder = "" Then Exit Sub
            ' Both columns are shifted to zero-based, so columns 5 and 9 reach the callee as 4 and
            ' 8.
            Dim iFirst As Integer = i_FrCol("First text column") - 1, iLast As Integer = i_FrCol("Last text column") - 1
            Dim sOut As String = s_FrSave("Save the year table as", sFolder & "\years.log") : If sOut = "" Then Exit Sub
            WoSandScopus.PmcCountFrequencyOfTextsInArticleBodiesSummariseByYear(sFolder, iFirst, iLast, sOut, Me)
            FrFinished("Saved in " & sOut)
        Else
            Dim sIn As String = s_FrOpen("Text match file") : If sIn = "" Then Exit Sub
            Dim iFirst As Integer = i_FrCol("First text column") - 1
            Dim sOut As String = s_FrSave("Save the rows with hits as", sIn & ".hits.txt") : If sOut = "" Then Exit Sub
            ' The routine returns the number of rows copied, and that number starts the finish
            ' message.
            FrFinished(WoSandScopus.i_PmcCopySearchMatchHits(sIn, iFirst, sOut, Me) & " rows saved in " & sOut)
        End If
    End Sub

    Private Sub mnuWaPmcIndexYears_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaPmcIndexYears.Click
        Dim sIndex As String = s_FrOpen("CitationIndex.txt") : If sIndex = "" Then Exit Sub
        Dim sRefs As String = s_FrOpen("References by section file") : If sRefs = "" Then Exit Sub
        Dim bAll As Boolean = b_FrYes("Process all files in its folder?")
        ' When all files are processed, no save dialog appears and an empty path is passed.
        ' Otherwise the default appends "Years.txt" straight onto the name, so refs.txt gives
        ' refs.txtYears.txt.
        Dim sOut As String = If(bAll, "", s_FrSave("Save as", sRefs & "Years.txt"))
        WoSandScopus.PmcCitationIndexConvertDocumentsToYears(sIndex, sRefs, bAll, sOut, Me)
        ' The message names no path because one or many files may have been written.
        FrFinished("Years saved")
    End Sub

    Private Sub mnuWaPmcAbbreviations_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWaPmcAbbreviations.Click
        Dim sIn As String = s_FrOpen("NLM journal list") : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the abbreviation table as", sIn & ".abbreviations.txt") : If sOut = "" Then Exit Sub
        ' Takes the journal list and the output path only, with no column choices.
        WoSandScopus.PmcMakeJournalAbbreviationLookupTable(sIn, sOut)
        FrFinished("Saved in " & sOut)
    End Sub

End Class
