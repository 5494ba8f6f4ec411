' Turns tab-separated text files into summary tables. One routine counts articles by UoA, score
' and page count, and another turns a DOI list into one query line per DOI. The active-learning
' routines read result rows into arrays indexed from 1, order them through an index array, and
' write one row per year with a mean and 95% bar distances for each features value. The
' authors-versus-score and prediction routines take a folder and file pattern, call a per-file
' routine for each match with writers they own, and close those writers once every file is done.
Option Strict Off
Option Explicit On

Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports VB = Microsoft.VisualBasic

Partial Module WoSandScopus


    ''' <summary>
    ''' The input's first line is a header and is skipped. Each row adds one to a cell chosen by its
    ''' UoA, score and page values, and the table for each UoA is written with pages down the side
    ''' and scores across the top.
    ''' </summary>
    Public Sub RutraUoAByPagesByScore(ByRef sInputFile As String, _
                                      ByVal iScoreCol As Integer, _
                                      ByVal iPagesCol As Integer, _
                                      ByVal iUoACol As Integer, _
                                      ByRef sSaveFile As String, _
                                      ByRef frmSearch As Search)

        'Aim: to count journal articles by UoA by number of pages (0 to 20, then 21+) and by iScore

        Dim iMaxPages As Integer = 20
        ' The cells run over UoA 0 to 34, score 0 to 4 and pages 0 to 21, so input values must
        ' stay in those ranges or the increment throws.
        Dim iCount(34, 4, iMaxPages + 1) As Integer
        Dim iUoA, iScore, iPages As Integer
        Dim i As Integer
        Dim srRead As StreamReader
        Dim srWrite As StreamWriter
        Dim s, ss() As String


        srRead = New StreamReader(sInputFile)
        ' The first ReadLine takes the header and the second takes the first data row, so a file
        ' holding only a header ends the loop at once.
        s = srRead.ReadLine
        If Not s Is Nothing Then
            s = srRead.ReadLine
        End If

        Do Until s Is Nothing
            ss = s.Split(Chr(9))
            ' Rows with fewer than two tab-separated fields are skipped; Val turns a non-numeric
            ' field into 0, so such rows count under 0.
            If VB.UBound(ss) >= 1 Then
                iUoA = Val(ss(iUoACol))
                iScore = Val(ss(iScoreCol))
                iPages = Val(ss(iPagesCol))

                ' Long articles share the last slot: 37 pages becomes 21, the "21+" row.
                If iPages > iMaxPages Then
                    iPages = iMaxPages + 1
                End If
                ' Negative page counts are dropped without being counted.
                If iPages >= 0 Then
                    iCount(iUoA, iScore, iPages) += 1
                End If
            End If
            s = srRead.ReadLine
        Loop
        srRead.Close()

        srWrite = New StreamWriter(sSaveFile)
        srWrite.WriteLine()
        ' Only UoAs 1 to 34 are written, so rows counted under UoA 0 never appear in the output.
        For iUoA = 1 To 34
            srWrite.WriteLine("UoA " & iUoA)
            srWrite.Write("Pages")
            For iScore = 0 To 4
                srWrite.Write(Chr(9) & iScore)
            Next iScore
            srWrite.WriteLine()
            For iPages = 0 To iMaxPages + 1
                srWrite.Write(iPages)
                For iScore = 0 To 4
                    srWrite.Write(Chr(9) & iCount(iUoA, iScore, iPages))
                Next iScore
                srWrite.WriteLine()
            Next iPages
            srWrite.WriteLine()
        Next iUoA
        srWrite.Close()
    End Sub

    ''' <summary>
    ''' The header line is copied with " queries" appended, and each later line is trimmed, wrapped
    ''' in double quotes and placed inside a fixed search template.
    ''' </summary>
    Public Sub MakeDimensionsDoiQueries(ByRef sInputFile As String, _
                                      ByRef sSaveFile As String)

        'Aim: to convert list of dois to list of queries to search digital science dimensions databases

        Dim srWrite As StreamWriter
        Dim srRead As StreamReader
        Dim s As String

        srWrite = New StreamWriter(sSaveFile)
        srRead = New StreamReader(sInputFile)

        s = srRead.ReadLine
        If Not s Is Nothing Then
            srWrite.WriteLine(s & " queries")
            s = srRead.ReadLine
        End If
        Do Until s Is Nothing
            ' The trimmed text is placed between the quotes exactly as read, so any blank line
            ' still produces a query with empty quotes.
            srWrite.WriteLine("search publications where doi = [" & Chr(34) & s.Trim & Chr(34) & "]" & " return publications[basics+extras+categories]")
            s = srRead.ReadLine
        Loop
        srRead.Close()
        srWrite.Close()

    End Sub

    ''' <summary>
    ''' Finds every matching file in the folder and passes each to
    ''' ActiveLearningResultsSummariseFile, writing each summary next to its input under a name
    ''' built by s_FilenameNewEnding.
    ''' </summary>
    Public Sub ActiveLearningResultsSummarise(ByRef sSourceFolder As String, _
                                             ByRef frmSearch As Search)

        'Aim: to summarise accuracy and absolute error (MAD) from the Active Learning program
        '   What we want is a summary in special columns to compare against other AI/ML approaches
        'Factors: source method (repeated for 5, 15, etc features and 1, 3, 5, 10, 20 iterations
        '   by data set: year finishing with first not included

        Dim sSourceActiveLearningFiles() As String
        Dim sSourceActiveLearningFile, sSaveActiveLearningSummaryFile As String
        Dim sSaveActiveLearningSummaryFiles() As String
        Dim i, L As Integer


        sSourceActiveLearningFiles = Directory.GetFiles(sSourceFolder, "Active learning*.txt")
        If VB.UBound(sSourceActiveLearningFiles) < 0 Then
            MsgBox("Files should be named Active learning*.txt in " & sSourceFolder)
            Exit Sub
        End If
        ' All summary names are built before the loop so the check inside it can compare each
        ' input against the summary name of every other input.
        ReDim sSaveActiveLearningSummaryFiles(VB.UBound(sSourceActiveLearningFiles))
        For L = 0 To VB.UBound(sSourceActiveLearningFiles)
            sSaveActiveLearningSummaryFiles(L) = modSiteNameExtractionAndSiteADMs.s_FilenameNewEnding(sSourceActiveLearningFiles(L), "sum.txt")
        Next L
        For i = 0 To VB.UBound(sSourceActiveLearningFiles)
            sSourceActiveLearningFile = sSourceActiveLearningFiles(i)
            sSaveActiveLearningSummaryFile = sSaveActiveLearningSummaryFiles(i)
            ' A file that is the summary of another input in the folder is not summarised.
            If Array.IndexOf(sSaveActiveLearningSummaryFiles, sSourceActiveLearningFile) < 0 Then
                Call ActiveLearningResultsSummariseFile(sSourceActiveLearningFile, sSaveActiveLearningSummaryFile)
            End If
            ' Called after every file, including ones that were passed over.
            modBasicFileOperations.LookBusyDoingArray(i, sSourceActiveLearningFiles, frmSearch)
        Next i

    End Sub

    ''' <summary>
    ''' Reads one result file into arrays indexed from 1, orders the rows, and writes one line for
    ''' each year. Each line holds, for every features value from 0 to iTrains, the accuracy and MAD
    ''' means with their 95% bar distances and the means of two integer columns.
    ''' </summary>
    Public Sub ActiveLearningResultsSummariseFile(ByRef sSourceActiveLearningFile As String, _
                                             ByRef sSaveActiveLearningSummaryFile As String)
        'Aim take a specific file, summarise it

        Dim sFile As String
        Dim iFileLength As Integer
        Dim sUoA(), sYear() As String
        Dim iIterations(), iTestSize(), iFeatures(), iOrderSum() As Integer
        Dim iOrder() As Integer
        Dim i, L As Integer
        Dim srRead As StreamReader
        Dim srWrite As StreamWriter
        Dim iLoop, iLastLoop As Integer
        Dim s, ss() As String
        Dim fAccuracy(), fAccuracyBaseline() As Double
        Dim fMAD(), fMADBaseline() As Double
        Dim j As Integer
        Dim sName, sMax As String
        Dim fMaxAccuracy(100) As Single
        Dim iTrains As Integer
        Dim iMethod As Integer
        Dim fAccuracyMean(), fMADMean() As Double
        Dim fAccuracySE As Double
        Dim iFeaturesCurrent As Integer
        Dim sUoACurrent, sYearCurrent As String
        Dim fAccuracyMeanU95Bar(), fAccuracyMeanL95Bar() As Double
        Dim fMADL95Bar_Overall(), fMadU95Bar_Overall() As Double
        Dim iAccuracyMeanTrainMethod() As Integer
        Dim iMadMeanTrainMethod() As Integer
        Dim iIterationsCurrent, iEntriesInAverage As Integer


        ' The line count sets the array sizes, so the arrays always have room for every data row
        ' stored from index 1.
        iFileLength = modBasicFileOperations.i_CountLinesInFile(sSourceActiveLearningFile, False)
        ReDim sUoA(iFileLength), sYear(iFileLength)
        ReDim iIterations(iFileLength), iTestSize(iFileLength), iFeatures(iFileLength), iOrderSum(iFileLength)
        ReDim fAccuracyBaseline(iFileLength), fAccuracy(iFileLength), fMADBaseline(iFileLength), fMAD(iFileLength)


        srRead = New StreamReader(sSourceActiveLearningFile)
        s = srRead.ReadLine
        'Get title line so that we can find out how many features methods were used for
        If Not s Is Nothing Then
            ' Header fields from index 13 onward become running totals: header values 0.1, 0.1 and
            ' 0.1 give fMaxAccuracy(1 to 3) = 0.1, 0.2 and 0.3, with iTrains = 3. fMaxAccuracy has
            ' 101 slots, so the header can carry at most 100 such fields.
            ss = s.Split(Chr(9)) '13 first features
            If VB.UBound(ss) >= 13 Then
                For j = 13 To VB.UBound(ss)
                    fMaxAccuracy(j - 12) = Val(ss(j)) + fMaxAccuracy(j - 13)
                Next j
                iTrains = VB.UBound(ss) - 12
            End If
            s = srRead.ReadLine
        End If
        'Read remaining lines
        Do Until s Is Nothing
            ss = s.Split(Chr(9))
            If VB.UBound(ss) >= 1 Then
                iLoop += 1
                ' The first data row supplies the folder label written on every output line, and
                ' its column 3 is added to each running total: 0.5 turns 0.1, 0.2 and 0.3 into
                ' 0.6, 0.7 and 0.8, with fMaxAccuracy(0) = 0.5.
                If iLoop = 1 Then
                    sMax = ss(0)
                    fMaxAccuracy(0) = Val(ss(3))
                    For j = 1 To iTrains
                        fMaxAccuracy(j) = fMaxAccuracy(j) + fMaxAccuracy(0)
                    Next j
                End If
                ' Each kept row must have at least 13 fields, because columns up to 12 are read
                ' without a check.
                sUoA(iLoop) = ss(1)
                iIterations(iLoop) = Val(ss(2))
                sYear(iLoop) = ss(5)
                iFeatures(iLoop) = Val(ss(6))
                iTestSize(iLoop) = Val(ss(7))
                iOrderSum(iLoop) = Val(ss(8))
                fAccuracyBaseline(iLoop) = Val(ss(9))
                fAccuracy(iLoop) = Val(ss(10))
                fMADBaseline(iLoop) = Val(ss(11))
                fMAD(iLoop) = Val(ss(12))
            End If
            s = srRead.ReadLine
        Loop
        srRead.Close()

        ' iOrder starts as 1 to iLoop and is then reordered by the sort over sUoA, sYear and
        ' iFeatures. The grouping below relies on rows with the same year and features value lying
        ' next to each other in that order.
        ReDim iOrder(iLoop)
        For j = 1 To iLoop
            iOrder(j) = j
        Next j
        Call Sort.QuickSort2Strings1IntegerViaIndex(sUoA, sYear, iFeatures, iOrder, 1, iLoop)

        srWrite = New StreamWriter(sSaveActiveLearningSummaryFile)
        ' The column labels are built from the running totals, so the header depends on the first
        ' data row as well as on the header line.
        srWrite.Write("Folder" & Chr(9) & "File" & Chr(9) & "UoA" & Chr(9) & "Year" & Chr(9) _
                      & "Features" & Chr(9) & "Iterations" & Chr(9) & "Method")
        For i = 0 To iTrains
            srWrite.Write(Chr(9) & Format(fMaxAccuracy(i), "0.00") & " accuracy")
        Next i
        srWrite.Write(Chr(9) & "Accuracy baseline")
        For i = 0 To iTrains
            srWrite.Write(Chr(9) & Format(fMaxAccuracy(i), "0.00") & " accuracy L95 bar ")
        Next i
        For i = 0 To iTrains
            srWrite.Write(Chr(9) & Format(fMaxAccuracy(i), "0.00") & " accuracy U95 bar ")
        Next i
        For i = 0 To iTrains
            srWrite.Write(Chr(9) & Format(fMaxAccuracy(i), "0.00") & " MAD")
        Next i
        srWrite.Write(Chr(9) & "Mad baseline")
        For i = 0 To iTrains
            srWrite.Write(Chr(9) & Format(fMaxAccuracy(i), "0.00") & " Mad L95 bar")
        Next i
        For i = 0 To iTrains
            srWrite.Write(Chr(9) & Format(fMaxAccuracy(i), "0.00") & " Mad U95 bar")
        Next i
        For i = 0 To iTrains
            srWrite.Write(Chr(9) & Format(fMaxAccuracy(i), "0.00") & " train " & i)
        Next i
        For i = 0 To iTrains
            ' The test labels use the complement of each total, so 0.70 is labelled 0.30.
            srWrite.Write(Chr(9) & Format(1 - fMaxAccuracy(i), "0.00") & " test " & i)
        Next i
        srWrite.WriteLine()


        ' These arrays are indexed by the features value of a group, so every features value in
        ' the file must lie between 0 and iTrains.
        ReDim fAccuracyMean(iTrains), fMADMean(iTrains)
        ReDim fMADL95Bar_Overall(iTrains), fMadU95Bar_Overall(iTrains)
        ReDim fAccuracyMeanL95Bar(iTrains), fAccuracyMeanU95Bar(iTrains)
        ReDim iAccuracyMeanTrainMethod(iTrains), iMadMeanTrainMethod(iTrains)
        ' iLastLoop marks the sorted position where the group now being gathered begins.
        iLastLoop = 1
        For L = 1 To iLoop

            ' OrElse skips the L + 1 lookups on the last row, where iOrder(L + 1) would lie past
            ' the end of iOrder. A group closes when the features value or the year changes between
            ' adjacent sorted rows.
            If L = iLoop OrElse iFeatures(iOrder(L)) <> iFeatures(iOrder(L + 1)) _
                OrElse sYear(iOrder(L)) <> sYear(iOrder(L + 1)) Then
                ' The closed group spans sorted positions iLastLoop to L. Its statistics go into
                ' the slot for its features value, and the next group starts at L + 1.
                iFeaturesCurrent = iFeatures(iOrder(L))
                ' The means of the test-size column and the order-sum column are stored in Integer
                ' arrays, so both are rounded to whole numbers.
                iAccuracyMeanTrainMethod(iFeaturesCurrent) = Stats.f_SampleMean(iTestSize, iOrder, iLastLoop, L)
                iMadMeanTrainMethod(iFeaturesCurrent) = Stats.f_SampleMean(iOrderSum, iOrder, iLastLoop, L)
                ' The SE output is shared with the MAD call that follows and is never written, so
                ' only the mean and the two 95% limits are kept for each group.
                Stats.ConfidenceInterval(fAccuracy, iOrder, iLastLoop, L, fAccuracyMean(iFeaturesCurrent), fAccuracySE, fAccuracyMeanL95Bar(iFeaturesCurrent), fAccuracyMeanU95Bar(iFeaturesCurrent))
                Stats.ConfidenceInterval(fMAD, iOrder, iLastLoop, L, fMADMean(iFeaturesCurrent), fAccuracySE, fMADL95Bar_Overall(iFeaturesCurrent), fMadU95Bar_Overall(iFeaturesCurrent))
                ' The count of the group closed last is the one written on the year line, under
                ' the sixth column.
                iEntriesInAverage = L - iLastLoop + 1
                iLastLoop = L + 1
            End If

            ' The year line is written after the group test above, because a year change also
            ' closes the last features group of that year, and its results must be stored first.
            If L = iLoop OrElse sYear(iOrder(L)) <> sYear(iOrder(L + 1)) Then
                ' The column 1 text of the row is split on its hyphens to fill the third and
                ' fourth output columns.
                Call RutraFilenamesUoaAndYear(sUoA(iOrder(L)), sUoACurrent, sYearCurrent)
                srWrite.Write(sMax & Chr(9) & sUoA(iOrder(L)) & Chr(9) & sUoACurrent & Chr(9) & sYearCurrent _
                              & Chr(9) & iIterations(iOrder(L)) & Chr(9) & iEntriesInAverage & Chr(9) & sYear(iOrder(L)))

                For i = 0 To iTrains
                    srWrite.Write(Chr(9) & Format(fAccuracyMean(i), "0.000000"))
                Next i
                ' The baseline figures come from the last sorted row of the year, not from a mean.
                srWrite.Write(Chr(9) & Format(fAccuracyBaseline(iOrder(L)), "0.000000"))

                For i = 0 To iTrains
                    ' The bars are written as distances from the mean: a mean of 0.70 with limits
                    ' 0.65 and 0.74 gives 0.050000 and 0.040000.
                    srWrite.Write(Chr(9) & Format(fAccuracyMean(i) - fAccuracyMeanL95Bar(i), "0.000000"))
                Next i
                For i = 0 To iTrains
                    srWrite.Write(Chr(9) & Format(fAccuracyMeanU95Bar(i) - fAccuracyMean(i), "0.000000"))
                Next i

                For i = 0 To iTrains
                    srWrite.Write(Chr(9) & Format(fMADMean(i), "0.000000"))
                Next i
                srWrite.Write(Chr(9) & Format(fMADBaseline(iOrder(L)), "0.000000"))

                For i = 0 To iTrains
                    srWrite.Write(Chr(9) & Format(fMADMean(i) - fMADL95Bar_Overall(i), "0.000000"))
                Next i
                For i = 0 To iTrains
                    srWrite.Write(Chr(9) & Format(fMadU95Bar_Overall(i) - fMADMean(i), "0.000000"))
                Next i

                For i = 0 To iTrains
                    srWrite.Write(Chr(9) & iAccuracyMeanTrainMethod(i))
                Next i
                For i = 0 To iTrains
                    srWrite.Write(Chr(9) & iMadMeanTrainMethod(i))
                Next i

                srWrite.WriteLine()
            End If

        Next L

        srWrite.Close()

    End Sub

    ''' <summary>
    ''' The text between the first and second hyphens becomes the UoA and everything after the
    ''' second hyphen becomes the year. "Pages-12-2014" gives hyphens at 5 and 8, so the UoA is "12"
    ''' and the year is "2014".
    ''' </summary>
    Private Sub RutraFilenamesUoaAndYear(ByRef sFilename As String, _
                                    ByRef sUoA As String, _
                                    ByRef sYear As String)
        'Aim: to extract uoa and year from filenames with structure Pages-UoA-year

        Dim iI1, iI2 As Integer

        iI1 = sFilename.IndexOf("-")
        ' A hyphen within the last two characters is treated like a missing one, and both outputs
        ' are set empty.
        If iI1 < 0 OrElse iI1 >= (VB.Len(sFilename) - 2) Then
            sUoA = ""
            sYear = ""
            Exit Sub
        End If
        iI2 = sFilename.IndexOf("-", iI1 + 1)
        If iI2 < 0 OrElse iI2 >= (VB.Len(sFilename) - 2) Then
            sUoA = ""
            sYear = ""
            Exit Sub
        End If

        sUoA = sFilename.Substring(iI1 + 1, iI2 - iI1 - 1)
        sYear = sFilename.Substring(iI2 + 1)

    End Sub

    ''' <summary>
    ''' Returns "" when "Pages-" or the hyphen after it is missing; otherwise it returns the text
    ''' between them.
    ''' </summary>
    Public Function s_UoaOrPanelOfRutraFile(ByRef sFilename As String) As String
        'Aim given "Pages-3-14-REF-2008-MF200903.txt" to extract "03"

        Dim i1, i2 As Integer
        Dim s, st As String


        i1 = sFilename.IndexOf("Pages-")
        If i1 < 0 Then
            Return ""
        End If

        ' Moves past the six characters of "Pages-" so the search for the next hyphen starts at
        ' the code itself.
        i1 = i1 + 6

        i2 = sFilename.IndexOf("-", i1)
        If i2 < 0 Then
            Return ""
        End If

        s = sFilename.Substring(i1, i2 - i1)
        If s.Length > 1 Then
            Return s
        Else
            ' A single character from "1" to "9" gets a leading zero, so the codes sort as text in
            ' number order ("03" before "12"); "0" and other single characters stay as they are.
            Select Case s
                Case "1" To "9"
                    Return "0" & s
                Case Else
                    Return s
            End Select
        End If

    End Function

    ''' <summary>
    ''' Matching files are processed in order of the code taken from each filename. Every file adds
    ''' one correlation row to sSaveFile and a distribution block to a second file whose name is
    ''' built with "Distr.txt".
    ''' </summary>
    Public Sub AuthorsVsScoreCorrelateByFile(ByRef sFolder As String, _
                                           ByRef sPattern As String, _
                                           ByVal iScopusDateOrYearCol As Integer, _
                                           ByVal iFirstYear As Integer, _
                                           ByVal iLastYear As Integer, _
                                           ByVal iAuthorsCol As Integer, _
                                           ByVal iScoresCol As Integer, _
                                           ByRef sSaveFile As String, _
                                           ByRef frmSearch As Search)

        Dim sFiles() As String
        Dim i, iOrder() As Integer
        Dim sUoA() As String
        Dim srWrite, srWriteFull As StreamWriter


        sFiles = Directory.GetFiles(sFolder, sPattern)
        If VB.UBound(sFiles) < 0 Then
            Exit Sub
        End If

        srWrite = New StreamWriter(sSaveFile)
        ' Both writers stay open across all the files and are handed to
        ' AuthorsVsScoreCorrelateForFile, which writes into them.
        srWriteFull = New StreamWriter(modSiteNameExtractionAndSiteADMs.s_FilenameNewEnding(sSaveFile, "Distr.txt"))
        srWrite.WriteLine("File" & Chr(9) & "Articles" & Chr(9) & "Spearman" & Chr(9) & _
                          "SpearmanL95Bar" & Chr(9) & "SpearmanU95Bar" & Chr(9) & _
                          "Pearson" & Chr(9) & "PearsonL95Bar" & Chr(9) & "PearsonU95Bar")

        ReDim iOrder(VB.UBound(sFiles)), sUoA(VB.UBound(sFiles))
        For i = 0 To VB.UBound(sFiles)
            iOrder(i) = i
            sUoA(i) = s_UoaOrPanelOfRutraFile(sFiles(i))
        Next i

        ' Sorting only happens when the first file yields a code; otherwise the files keep their
        ' GetFiles order.
        If sUoA(0) <> "" Then
            Call Sort.QuickSortStringsViaIndex(sUoA, iOrder, 0, VB.UBound(sFiles))
        End If

        For i = 0 To VB.UBound(sFiles)
            ' The search pattern is passed as the folder label written above each distribution
            ' block.
            Call AuthorsVsScoreCorrelateForFile(sFiles(iOrder(i)), iScopusDateOrYearCol, iFirstYear, iLastYear, iAuthorsCol, iScoresCol, sPattern, srWrite, srWriteFull)
            modBasicFileOperations.LookBusyDoingArray(i, sFiles, frmSearch)
        Next i

        srWrite.Close()
        srWriteFull.Close()

    End Sub
    ''' <summary>
    ''' Reads the author-count and score columns of the rows whose year falls in range, writes
    ''' Spearman and Pearson correlations with 95% bar distances to swOut, and then writes the
    ''' grouped distribution to swOutFull.
    ''' </summary>
    Public Sub AuthorsVsScoreCorrelateForFile(ByRef sFile As String, _
                                           ByVal iScopusDateOrYearCol As Integer, _
                                           ByVal iFirstYear As Integer, _
                                           ByVal iLastYear As Integer, _
                                           ByVal iAuthorsCol As Integer, _
                                           ByVal iScoresCol As Integer, _
                                           ByRef sFolderInfo As String, _
                                           ByRef swOut As StreamWriter, _
                                           ByRef swOutFull As StreamWriter)

        Dim [iN], i, iYear, iLength As Integer
        Dim fAuthors(), fScores() As Double
        Dim srRead As StreamReader
        Dim sLine() As String
        Dim s, sAuthorsName, sScoresName As String
        Dim fSpearman, fSpearmanL95Bar, fSpearmanU95Bar As Double
        Dim fPearson, fPearsonL95Bar, fPearsonU95Bar As Double


        iLength = modBasicFileOperations.i_CountLinesInFile(sFile, False)
        ' Files with fewer than three lines (a header and two rows) are skipped and write nothing
        ' to either output.
        If iLength < 3 Then
            Exit Sub
        End If
        ReDim fAuthors(iLength), fScores(iLength)

        srRead = New StreamReader(sFile)
        s = srRead.ReadLine
        If Not s Is Nothing Then
            sLine = s.Split(Chr(9))
            ' The header row names the two columns, and those names label the distribution block.
            sAuthorsName = sLine(iAuthorsCol)
            sScoresName = sLine(iScoresCol)
            s = srRead.ReadLine
        End If
        Do Until s Is Nothing
            sLine = s.Split(Chr(9))
            ' Only the score column is checked against the field count, so the year and author
            ' columns must lie at or before it.
            If VB.UBound(sLine) >= iScoresCol Then
                iYear = i_GetYearOrScopusYear(sLine(iScopusDateOrYearCol))
                ' An iLastYear of 0 means there is no upper year limit; iFirstYear is always
                ' applied.
                If iYear >= iFirstYear AndAlso (iYear <= iLastYear OrElse iLastYear = 0) Then
                    [iN] += 1
                    fAuthors([iN]) = Val(sLine(iAuthorsCol))
                    fScores([iN]) = Val(sLine(iScoresCol))
                End If
            End If
            s = srRead.ReadLine
        Loop
        srRead.Close()

        ' With fewer than two rows in range, the file gets no line in either output.
        If [iN] < 2 Then
            Exit Sub
        End If

        Call Stats.SpearmanCorrelationCI(fAuthors, fScores, [iN], fSpearman, fSpearmanL95Bar, fSpearmanU95Bar)
        Call Stats.PearsonCorrelationCI(fAuthors, fScores, [iN], fPearson, fPearsonL95Bar, fPearsonU95Bar)

        ' The bars are written as distances below and above each coefficient, so they are positive
        ' when the limits lie around it.
        swOut.WriteLine(sFile & Chr(9) & [iN] & Chr(9) & Format(fSpearman, "0.000") & Chr(9) & _
                        Format(fSpearman - fSpearmanL95Bar, "0.000") & Chr(9) & _
                        Format(fSpearmanU95Bar - fSpearman, "0.000") & Chr(9) & _
                        Format(fPearson, "0.000") & Chr(9) & _
                        Format(fPearson - fPearsonL95Bar, "0.000") & Chr(9) & _
                        Format(fPearsonU95Bar - fPearson, "0.000"))
        ' The values passed occupy indices 1 to iN of the arrays.
        Call SummariseCitationOrScoreDistribution(fAuthors, fScores, 1, [iN], sAuthorsName, sScoresName, sFolderInfo & ": " & sFile, swOutFull)

    End Sub

    ''' <summary>
    ''' Groups the rows in iFirst to iLast by equal fValue and writes three tables. The first gives
    ''' each distinct value with its mean score and count. The second stops at the first group with
    ''' fewer than 4 articles and pools everything after it. The third merges neighbouring groups so
    ''' that each holds at least iMinN articles.
    ''' </summary>
    Public Sub SummariseCitationOrScoreDistribution(ByRef fValue() As Double, _
                                                    ByRef fScore() As Double, _
                                                    ByVal iFirst As Integer, _
                                                    ByVal iLast As Integer, _
                                                    ByRef sValueName As String, _
                                                    ByRef sScoreName As String, _
                                                    ByRef sInfo As String, _
                                                    ByRef swOut As StreamWriter)

        'Aim: take a score and a value, do things like group scores by value
        '(e.g., articles vs times cited, get average times cited of
        '0 articles, of 1 article, 2 articles, ....
        '   Then if group size gets small enough average
        'e.g., average time cited of all articles with 10 or more cites

        Dim i, iEntries, iOrder(), iMinN, [iN], iTotN As Integer
        Dim fValueAv(), fScoreAv(), fScoreAvMain, fScoreAvNext As Double
        Dim iWrite, iMainStart, iMainEnd, iNextStart, iNextEnd As Integer
        Dim fScoreMainSum, fScoreNextSum As Double
        Dim iTempFreq() As Integer
        Dim sTempName() As String

        swOut.WriteLine(sInfo)
        ' A range of one row writes only the info line.
        If iFirst = iLast Then
            Exit Sub
        End If

        ' iOrder is sized to iLast, so the sort only reorders the slots from iFirst to iLast.
        ReDim iOrder(iLast)
        For i = iFirst To iLast
            iOrder(i) = i
        Next i
        ReDim fValueAv(iLast), fScoreAv(iLast), iTempFreq(iLast)
        Call Sort.QuickSortDoubleViaIndex(fValue, iOrder, iFirst, iLast)
        ' Runs of equal values become entries from 1 upward. fScoreAv holds score sums and is
        ' divided by the count when written: values 1, 1 and 2 with scores 3, 5 and 4 give value 1
        ' with count 2 and mean 4, and value 2 with count 1 and mean 4.
        For i = iFirst To iLast
            If i = iFirst OrElse fValue(iOrder(i)) <> fValue(iOrder(i - 1)) Then
                iEntries += 1
                iTempFreq(iEntries) = 1
                fValueAv(iEntries) = fValue(iOrder(i))
                fScoreAv(iEntries) = fScore(iOrder(i))
            Else
                iTempFreq(iEntries) += 1
                fScoreAv(iEntries) += fScore(iOrder(i))
            End If
        Next i
        ' When the first distinct author value is below 1, the values are treated as ln(1 + n) and
        ' turned back into whole counts: 0.693 becomes exp(0.693) − 1 ≈ 1.
        If sValueName = "Authors" AndAlso fValueAv(1) < 1 Then
            For i = 1 To iEntries
                fValueAv(i) = Math.Round(Math.Exp(fValueAv(i)) - 1)
            Next i
        End If


        swOut.Write(sValueName)
        For i = 1 To iEntries
            swOut.Write(Chr(9) & Format(fValueAv(i), "0.000"))
        Next i
        swOut.WriteLine()

        swOut.Write("Mean " & sScoreName)
        For i = 1 To iEntries
            swOut.Write(Chr(9) & Format(fScoreAv(i) / iTempFreq(i), "0.000"))
        Next i
        swOut.WriteLine()
        swOut.Write("Articles")
        For i = 1 To iEntries
            swOut.Write(Chr(9) & iTempFreq(i))
        Next i
        swOut.WriteLine()
        swOut.WriteLine()


        'Now continue: we have a nice distribution: e.g.: times cited - number of articles with that number of times cited, average score
        'Now group until at least iMinN in each group

        For i = 1 To iEntries
            ' iWrite records the first entry with fewer than 4 articles. That entry and every
            ' later one are pooled into a single sum and count: counts 30, 10, 3 and 2 give iWrite
            ' = 3 and a pooled count of 5.
            If iWrite > 0 Then
                fScoreMainSum += fScoreAv(i)
                iTotN += iTempFreq(i)
            Else
                If iTempFreq(i) < 4 Then
                    iWrite = i
                    fScoreMainSum = fScoreAv(i)
                    iTotN = iTempFreq(i)
                End If
            End If
        Next i


        ' When no entry has fewer than 4 articles, iWrite stays 0 and neither grouped table is
        ' written.
        If iWrite <> 0 Then

            ReDim sTempName(iEntries)
            iMainStart = 1
            iMinN = 25


            swOut.Write(sValueName)
            For i = 1 To iWrite - 1
                swOut.Write(Chr(9) & Format(fValueAv(i), "0.000"))
            Next i
            swOut.WriteLine(Chr(9) & Format(fValueAv(iWrite), "0.000") & "+")
            swOut.Write("Mean " & sScoreName & " truncated at first below " & iMinN)
            For i = 1 To iWrite - 1
                swOut.Write(Chr(9) & Format(fScoreAv(i) / iTempFreq(i), "0.000"))
            Next i
            swOut.WriteLine(Chr(9) & Format(fScoreMainSum / iTotN, "0.000"))
            swOut.Write("Articles")
            For i = 1 To iWrite - 1
                swOut.Write(Chr(9) & iTempFreq(i))
            Next i
            swOut.WriteLine(Chr(9) & iTotN)
            swOut.WriteLine()


            ' Forward pass: the group that starts at iMainStart absorbs the following entries
            ' until it reaches iMinN, and absorbed entries are set to 0. Counts 10, 10, 10, 30 and
            ' 5 become 30, 0, 0, 30 and 5.
            For i = 2 To iEntries
                If iTempFreq(iMainStart) < iMinN Then
                    iTempFreq(iMainStart) += iTempFreq(i)
                    fScoreAv(iMainStart) += fScoreAv(i)
                    iTempFreq(i) = 0
                Else
                    iMainStart = i
                End If
            Next i

            ' Backward pass: trailing entries still under iMinN are gathered from the end and
            ' added to the nearest earlier entry that reaches iMinN with them. In the example the
            ' 5 joins the 30, leaving 30 and 35.
            For i = iEntries To 1 Step -1
                If iTempFreq(i) + iNextEnd >= iMinN Then
                    iTempFreq(i) += iNextEnd
                    fScoreAv(i) += fScoreNextSum
                    Exit For
                Else
                    If iTempFreq(i) > 0 Then
                        iNextEnd += iTempFreq(i)
                        iTempFreq(i) = 0
                        fScoreNextSum += fScoreAv(i)
                    End If
                End If
            Next i

            ' Only non-zero entries are written, and each merged group is labelled with the value
            ' of its first entry.
            swOut.Write(sValueName)
            For i = 1 To iEntries
                If iTempFreq(i) > 0 Then
                    swOut.Write(Chr(9) & Format(fValueAv(i), "0.000"))
                End If
            Next i
            swOut.WriteLine()
            swOut.Write("Mean " & sScoreName & " grouped so that each freq is at least " & iMinN)
            For i = 1 To iEntries
                If iTempFreq(i) > 0 Then
                    swOut.Write(Chr(9) & Format(fScoreAv(i) / iTempFreq(i), "0.000"))
                End If
            Next i
            swOut.WriteLine()
            swOut.Write("Articles")
            For i = 1 To iEntries
                If iTempFreq(i) > 0 Then
                    swOut.Write(Chr(9) & iTempFreq(i))
                End If
            Next i
            swOut.WriteLine()
            swOut.WriteLine()

        End If


    End Sub

    ''' <summary>
    ''' Writes a header and then one row for each matching file in GetFiles order, each row built by
    ''' RutraCorrelateScoreVsPrediction.
    ''' </summary>
    Public Sub RutraCorrelateScoreVsPredictionByMethodAndDataset(ByRef sFolder As String, _
                                ByRef sFilenamePattern As String, _
                                ByRef sSaveFile As String, _
                                ByRef frmSearch As Search)
        'Aim: to correlate actual scores to predicted scores by method and dataset

        Dim sFiles() As String
        Dim i As Integer
        Dim sw As StreamWriter
        sFiles = Directory.GetFiles(sFolder, sFilenamePattern)
        If VB.UBound(sFiles) < 0 Then
            Exit Sub
        End If

        sw = New StreamWriter(sSaveFile)
        sw.WriteLine("File" & Chr(9) & "Method" & Chr(9) & "Years" & Chr(9) & "UoAOrPanel" & Chr(9) _
                     & "TrainsetSize" & Chr(9) & "Features" & Chr(9) & "Iteration" & Chr(9) _
                     & "Articles" & Chr(9) & "Articles80" & Chr(9) & "Articles85" & Chr(9) _
                     & "Articles90" & Chr(9) & "Articles95" & Chr(9) & "Correlation" & Chr(9) _
                     & "Correlation80" & Chr(9) & "Correlation85" & Chr(9) & "Correlation90" & Chr(9) _
                     & "Correlation95")

        For i = 0 To VB.UBound(sFiles)
            Call RutraCorrelateScoreVsPrediction(sFiles(i), sw)
            modBasicFileOperations.LookBusyDoingArray(i, sFiles, frmSearch)
        Next i

        sw.Close()

    End Sub
    ''' <summary>
    ''' Reads columns 1 and 2 of each data row, takes the largest of columns 3 to 5 as its overall
    ''' value, and correlates columns 1 and 2 over all rows and over the rows whose overall value
    ''' reaches 0.8, 0.85, 0.9 and 0.95.
    ''' </summary>
    Private Sub RutraCorrelateScoreVsPrediction(ByRef sFile As String, _
                                                ByRef swOut As StreamWriter)
        Dim iLength, i, L As Integer
        Dim iFeatures(), iIteration() As Integer
        Dim fLevenberg, fTrainAndGradient, fBayesian As Double
        Dim fOverall() As Double
        Dim srRead As StreamReader
        Dim sLine() As String
        Dim s As String
        Dim fCorrelation, fCorrelation80, fCorrelation85, fCorrelation90, fCorrelation95 As Double
        Dim iCount80, iCount85, iCount90, iCount95 As Integer
        Dim bTemp() As Boolean
        Dim sMethod, sYears, sUoA, sTrain As String
        Dim iFeaturesOnly, iIterationOnly, iA As Integer


        iLength = modBasicFileOperations.i_CountLinesInFile(sFile, False)
        ' A file with fewer than two lines has no data row and writes no output row.
        If iLength < 2 Then
            Exit Sub
        End If
        ReDim iFeatures(iLength), iIteration(iLength), fOverall(iLength)

        srRead = New StreamReader(sFile)
        ' From here on iLength counts the data rows kept; the header is read and dropped by the
        ' first ReadLine.
        iLength = 0
        s = srRead.ReadLine
        s = srRead.ReadLine
        Do Until s Is Nothing
            sLine = s.Split(Chr(9))
            ' Rows need at least six fields, because columns 1 to 5 are read.
            If VB.UBound(sLine) >= 5 Then
                iLength += 1
                iFeatures(iLength) = Val(sLine(1))
                iIteration(iLength) = Val(sLine(2))
                fLevenberg = Val(sLine(3))
                fTrainAndGradient = Val(sLine(4))
                fBayesian = Val(sLine(5))
                fOverall(iLength) = Math.Max(Math.Max(fLevenberg, fTrainAndGradient), fBayesian)
            End If
            s = srRead.ReadLine
        Loop
        srRead.Close()

        fCorrelation = Stats.f_PearsonCorrelation(iFeatures, 1, iLength, iIteration, 1, iLength)

        ' bTemp is only ever cleared after this pass, and the thresholds rise, so each selection
        ' holds exactly the rows at or above its own threshold. Overall values of 0.82, 0.88 and
        ' 0.97 give counts of 3, 2, 1 and 1.
        ReDim bTemp(iLength)
        For i = 1 To iLength
            If fOverall(i) >= 0.8 Then
                bTemp(i) = True
                iCount80 += 1
            Else
                bTemp(i) = False
            End If
        Next i
        fCorrelation80 = Stats.f_PearsonCorrelationSelected(iFeatures, iIteration, 1, iLength, bTemp)
        For i = 1 To iLength
            If fOverall(i) >= 0.85 Then
                iCount85 += 1
            Else
                bTemp(i) = False
            End If
        Next i
        fCorrelation85 = Stats.f_PearsonCorrelationSelected(iFeatures, iIteration, 1, iLength, bTemp)
        For i = 1 To iLength
            If fOverall(i) >= 0.9 Then
                iCount90 += 1
            Else
                bTemp(i) = False
            End If
        Next i
        fCorrelation90 = Stats.f_PearsonCorrelationSelected(iFeatures, iIteration, 1, iLength, bTemp)
        For i = 1 To iLength
            If fOverall(i) >= 0.95 Then
                iCount95 += 1
            Else
                bTemp(i) = False
            End If
        Next i
        fCorrelation95 = Stats.f_PearsonCorrelationSelected(iFeatures, iIteration, 1, iLength, bTemp)

        ' The method, years, UoA and three numbers parsed from the filename fill the descriptive
        ' columns in header order.
        Call RutraFilenameExtractInfo(sFile, sMethod, sYears, sUoA, iFeaturesOnly, iIterationOnly, iA)

        swOut.WriteLine(sFile & Chr(9) & sMethod & Chr(9) & sYears & Chr(9) & sUoA & Chr(9) _
                        & iFeaturesOnly & Chr(9) & iIterationOnly & Chr(9) & iA & Chr(9) _
                        & iLength & Chr(9) & iCount80 & Chr(9) & iCount85 & Chr(9) _
                        & iCount90 & Chr(9) & iCount95 & Chr(9) & Format(fCorrelation, "0.000000") & Chr(9) _
                        & Format(fCorrelation80, "0.000000") & Chr(9) & Format(fCorrelation85, "0.000000") & Chr(9) _
                        & Format(fCorrelation90, "0.000000") & Chr(9) & Format(fCorrelation95, "0.000000"))

    End Sub

End Module
