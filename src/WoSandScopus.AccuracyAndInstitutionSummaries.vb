' Measures how prediction accuracy falls as less confident predictions are included, and builds
' per-country and per-institution score summaries from prediction result files. For the accuracy
' side, ScopusApiAccuracyVsDocumentClassProbabilitiesSelectedFiles reads each selected file with
' ReadDocumentClassProbabilities, ranks its documents and accumulates accuracy with
' CalculateDocumentClassProbabilitiesByThreshold, then writes two tab-separated tables through the
' ByDoc and ByPercent savers. The reader and the calculator share arrays that are reused for every
' file and enlarged in place, so they must run in that order for each file. For the summaries,
' ScopusAiSummariseCountryInstitutionAllFiles runs the gender, country and institution steps for
' one folder, and the recursive entry point applies it to a folder tree. Country and institution
' totals are held in parallel arrays whose slots come from name-keyed trie lookups.
Partial Module WoSandScopus
    Private Sub ScopusApiAccuracyVsDocumentClassProbabilitiesSelectedFiles(ByRef sScopusDocumentProbabilityFolder As String, ByRef sSelectedFiles() As String, ByRef sAlgorithmName As String, ByRef frmSearch As Search)
        'Called by ScopusModelClassificationsAccuracyNoParametersLoop, _
        'runs through each file, reading document classes and probabilities, and calculating the prediction accuracy against top ranked and lower ranked documents

        Dim iDocMax As Integer = 100000
        ' Every document array is used from index 1 to iDocCount and is shared by all files; only
        ' the first iDocCount entries are current for the file just read.
        Dim iTrue(iDocMax) As Integer, iPredicted(iDocMax) As Integer, i As Integer, iFieldMax As Integer, iFieldCount As Integer
        ' Row 1 to 3 of the first dimension hold a document's three log-probabilities; row 0 is
        ' not used by the code below.
        Dim fLogProb(3, iDocMax) As Double, iDocCount As Integer
        Dim iFilesMax As Integer, iFileDocCount() As Integer
        Dim fCorrectPredictionByPercentageOfArticles(,) As Double
        Dim fCorrectPredictionByNumberOfArticles(,) As Double, iFile As Integer
        Dim iFileDocCountMax As Integer

        ' One slot per selected file, plus one spare at the top because ReDim bounds are
        ' inclusive.
        iFilesMax = UBound(sSelectedFiles) + 1
        iFieldMax = 40
        ReDim iFileDocCount(iFilesMax)
        ReDim fCorrectPredictionByNumberOfArticles(iFilesMax, iDocMax)
        ' 1001 columns, 0 to 1000, one per 0.001 step of the fraction of ranked documents.
        ReDim fCorrectPredictionByPercentageOfArticles(iFilesMax, 1000)

        For iFile = 0 To UBound(sSelectedFiles)
            ' iDocMax is passed by reference, so if a file holds more documents than the arrays
            ' allow, the reader enlarges the arrays and the new size carries over to the next
            ' file.
            ReadDocumentClassProbabilities(sSelectedFiles(iFile), iTrue, iPredicted, fLogProb, iDocCount, iDocMax, fCorrectPredictionByNumberOfArticles, iFilesMax)
            ' Lets the Windows Forms message loop run between files so the interface keeps
            ' responding during long runs.
            Application.DoEvents()
            iFileDocCount(iFile) = iDocCount
            ' The largest document count over all files sets how many rows the by-document table
            ' gets.
            If iDocCount > iFileDocCountMax Then iFileDocCountMax = iDocCount
            CalculateDocumentClassProbabilitiesByThreshold(iFile, iTrue, iPredicted, fLogProb, iDocCount, fCorrectPredictionByNumberOfArticles, fCorrectPredictionByPercentageOfArticles)
        Next iFile

        ' Only files with at least 100 documents get a column in either table.
        SaveScopusApiAccuracyVsDocumentClassProbabilitiesByDoc(sSelectedFiles, iFileDocCount, iFileDocCountMax, fCorrectPredictionByNumberOfArticles, 100, sScopusDocumentProbabilityFolder & "\DocLogProb " & sAlgorithmName & " PredVsAccuracyByDoc.txt")
        SaveScopusApiAccuracyVsDocumentClassProbabilitiesByPercent(sSelectedFiles, iFileDocCount, fCorrectPredictionByPercentageOfArticles, 100, sScopusDocumentProbabilityFolder & "\DocLogProb " & sAlgorithmName & " PredVsAccuracyByPercent.txt")


    End Sub
    ''' <summary>
    ''' Works like SaveScopusApiAccuracyVsDocumentClassProbabilitiesByDoc, but picks files through
    ''' iFileIndex for positions iFirstFile to iLastFile, while the accuracy array is numbered from
    ''' zero relative to iFirstFile, so column iFile of the output reads row iFile - iFirstFile.
    ''' </summary>
    Private Sub SaveScopusApiAccuracyVsDocumentClassProbabilitiesByDocIndexed(ByVal sFiles() As String, ByRef iFileIndex() As Integer, ByVal iFirstFile As Integer, ByVal iLastFile As Integer, _
                                                                              ByRef iFileDocCount() As Integer, ByRef iDocCountMax As Integer, ByRef fCorrectPredictionByNumberOfArticlesNotIndexed(,) As Double, _
                                                                              ByVal iDocCountMinToInclude As Integer, ByRef sSaveFileByDoc As String)
        'Called by ReportAccuracyVsProbabilityForEachFilesAndAlgorithmIndexed, saves the accuracy score for each document in each file found in iFileIndex()

        Dim iFile As Integer, iDoc As Integer
        Dim resultsfile_stream As New System.IO.StreamWriter(sSaveFileByDoc)

        resultsfile_stream.Write("Full file")
        For iFile = iFirstFile To iLastFile
            ' Both heading rows here print the full file name taken through iFileIndex.
            If iFileDocCount(iFileIndex(iFile)) >= iDocCountMinToInclude Then resultsfile_stream.Write(Chr(9) & sFiles(iFileIndex(iFile)))
        Next iFile
        resultsfile_stream.WriteLine()
        resultsfile_stream.Write("Documents\File")
        For iFile = iFirstFile To iLastFile
            If iFileDocCount(iFileIndex(iFile)) >= iDocCountMinToInclude Then resultsfile_stream.Write(Chr(9) & sFiles(iFileIndex(iFile)))
        Next iFile
        resultsfile_stream.WriteLine()
        ' One row per rank position; iDocCountMax should be at least the largest count among the
        ' included files so no rank is left out.
        For iDoc = 1 To iDocCountMax
            resultsfile_stream.Write(iDoc)
            For iFile = iFirstFile To iLastFile
                If iFileDocCount(iFileIndex(iFile)) >= iDocCountMinToInclude Then
                    ' A file with fewer documents than this rank gets an empty cell, so later
                    ' columns keep their alignment.
                    If iDoc <= iFileDocCount(iFileIndex(iFile)) Then
                        ' The value is the cumulative share of correct predictions among the top
                        ' iDoc ranked documents, e.g. 0.95000 when 95 of the first 100 are right.
                        resultsfile_stream.Write(Chr(9) & Format(fCorrectPredictionByNumberOfArticlesNotIndexed(iFile - iFirstFile, iDoc), "0.00000"))
                    Else
                        resultsfile_stream.Write(Chr(9))
                    End If
                End If
            Next iFile
            resultsfile_stream.WriteLine()
        Next iDoc

        ' The closing row gives each included file's document count, which tells a reader where
        ' its column ends.
        resultsfile_stream.Write("Documents predicted")
        For iFile = iFirstFile To iLastFile
            If iFileDocCount(iFileIndex(iFile)) >= iDocCountMinToInclude Then resultsfile_stream.Write(Chr(9) & iFileDocCount(iFileIndex(iFile)))
        Next iFile
        resultsfile_stream.WriteLine()
        resultsfile_stream.Close()
    End Sub
    ''' <summary>
    ''' Writes a tab-separated table with one column per file that meets iDocCountMinToInclude and
    ''' one row per rank position, holding the cumulative accuracy up to that rank.
    ''' </summary>
    Private Sub SaveScopusApiAccuracyVsDocumentClassProbabilitiesByDoc(ByVal sFiles() As String, ByRef iFileDocCount() As Integer, ByRef iDocCountMax As Integer, ByRef fCorrectPredictionByNumberOfArticles(,) As Double, _
                                                                              ByVal iDocCountMinToInclude As Integer, ByRef sSaveFileByDoc As String)
        'Called by ScopusApiAccuracyVsDocumentClassProbabilities, saves the accuracy score for each document in each file

        Dim iFile As Integer, iDoc As Integer
        Dim resultsfile_stream As New System.IO.StreamWriter(sSaveFileByDoc)

        resultsfile_stream.Write("Full file")
        For iFile = 0 To UBound(sFiles)
            ' The same inclusion test is applied in every row, so headings, values and the closing
            ' count row always cover the same set of files.
            If iFileDocCount(iFile) >= iDocCountMinToInclude Then resultsfile_stream.Write(Chr(9) & sFiles(iFile))
        Next iFile
        resultsfile_stream.WriteLine()
        resultsfile_stream.Write("Documents\File")
        For iFile = 0 To UBound(sFiles)
            ' The second heading row holds the label that s_ScopusAiFieldNameFromFilename derives
            ' from each file name, rather than the full path.
            If iFileDocCount(iFile) >= iDocCountMinToInclude Then resultsfile_stream.Write(Chr(9) & s_ScopusAiFieldNameFromFilename(sFiles(iFile)))
        Next iFile
        resultsfile_stream.WriteLine()
        For iDoc = 1 To iDocCountMax
            resultsfile_stream.Write(iDoc)
            For iFile = 0 To UBound(sFiles)
                If iFileDocCount(iFile) >= iDocCountMinToInclude Then
                    If iDoc <= iFileDocCount(iFile) Then
                        ' Rows are numbered from 1, matching the 1-based ranks written by
                        ' CalculateDocumentClassProbabilitiesByThreshold.
                        resultsfile_stream.Write(Chr(9) & Format(fCorrectPredictionByNumberOfArticles(iFile, iDoc), "0.00000"))
                    Else
                        resultsfile_stream.Write(Chr(9))
                    End If
                End If
            Next iFile
            resultsfile_stream.WriteLine()
        Next iDoc

        resultsfile_stream.Write("Documents predicted")
        For iFile = 0 To UBound(sFiles)
            If iFileDocCount(iFile) >= iDocCountMinToInclude Then resultsfile_stream.Write(Chr(9) & iFileDocCount(iFile))
        Next iFile
        resultsfile_stream.WriteLine()
        resultsfile_stream.Close()
    End Sub
    ''' <summary>
    ''' Indexed form of the percentage table; files are chosen through iFileIndex, and the values
    ''' come from a zero-based array numbered relative to iFirstFile.
    ''' </summary>
    Private Sub SaveScopusApiAccuracyVsDocumentClassProbabilitiesByPercentIndexed(ByVal sFiles() As String, ByRef iFileIndex() As Integer, ByVal iFirstFile As Integer, ByVal iLastFile As Integer, _
                                                                              ByRef iFileDocCount() As Integer, ByRef fCorrectPredictionByNumberOfArticlesNotIndexed(,) As Double, _
                                                                              ByVal iDocCountMinToInclude As Integer, ByRef sSaveFileByPercent As String)
        'Called by ReportAccuracyVsProbabilityForEachFilesAndAlgorithmIndexed, saves the accuracy score for each 0.001 percent of documents in each file found in iFileIndex()

        Dim iFile As Integer
        Dim iPercent As Integer
        Dim resultsfile_stream As New System.IO.StreamWriter(sSaveFileByPercent)

        resultsfile_stream.Write("Full file")
        For iFile = iFirstFile To iLastFile
            If iFileDocCount(iFileIndex(iFile)) >= iDocCountMinToInclude Then resultsfile_stream.Write(Chr(9) & sFiles(iFileIndex(iFile)))
        Next iFile
        resultsfile_stream.WriteLine()
        resultsfile_stream.Write("Percent\File")
        For iFile = iFirstFile To iLastFile
            If iFileDocCount(iFileIndex(iFile)) >= iDocCountMinToInclude Then resultsfile_stream.Write(Chr(9) & s_ScopusAiFieldNameFromFilename(sFiles(iFileIndex(iFile))))
        Next iFile
        resultsfile_stream.WriteLine()
        iPercent = 0
        Do
            ' The row label is the fraction of ranked documents, running from 0.000 to 1.000 in
            ' steps of 0.001.
            resultsfile_stream.Write(Format(iPercent / 1000, "0.000"))
            For iFile = iFirstFile To iLastFile
                ' Every included file has a value in every one of the 1001 rows, so no empty cells
                ' are needed here, unlike the by-document table.
                If iFileDocCount(iFileIndex(iFile)) >= iDocCountMinToInclude Then resultsfile_stream.Write(Chr(9) & Format(fCorrectPredictionByNumberOfArticlesNotIndexed(iFile - iFirstFile, iPercent), "0.00000"))
            Next iFile
            resultsfile_stream.WriteLine()
            iPercent += 1
        Loop Until iPercent > 1000

        resultsfile_stream.Write("Documents predicted")
        For iFile = iFirstFile To iLastFile
            If iFileDocCount(iFileIndex(iFile)) >= iDocCountMinToInclude Then resultsfile_stream.Write(Chr(9) & iFileDocCount(iFileIndex(iFile)))
        Next iFile
        resultsfile_stream.WriteLine()
        resultsfile_stream.Close()
    End Sub
    ''' <summary>
    ''' Writes one row for each 0.001 step of the ranked documents, giving each included file's
    ''' accuracy among its most confident documents up to that fraction.
    ''' </summary>
    Private Sub SaveScopusApiAccuracyVsDocumentClassProbabilitiesByPercent(ByVal sFiles() As String, ByRef iFileDocCount() As Integer, ByRef fCorrectPredictionByPercentageOfArticles(,) As Double, _
                                                                              ByVal iDocCountMinToInclude As Integer, ByRef sSaveFileByPercent As String)
        'Called by ScopusApiAccuracyVsDocumentClassProbabilities, saves the accuracy score for each 0.001 percent of each file

        Dim iFile As Integer, iPercent As Integer
        Dim resultsfile_stream As New System.IO.StreamWriter(sSaveFileByPercent)

        resultsfile_stream.Write("Full file")
        For iFile = 0 To UBound(sFiles)
            If iFileDocCount(iFile) >= iDocCountMinToInclude Then resultsfile_stream.Write(Chr(9) & sFiles(iFile))
        Next iFile
        resultsfile_stream.WriteLine()
        resultsfile_stream.Write("Percent\File")
        For iFile = 0 To UBound(sFiles)
            If iFileDocCount(iFile) >= iDocCountMinToInclude Then resultsfile_stream.Write(Chr(9) & s_ScopusAiFieldNameFromFilename(sFiles(iFile)))
        Next iFile
        resultsfile_stream.WriteLine()
        iPercent = 0
        ' A post-tested loop over iPercent 0 to 1000, matching the 1001 columns filled by
        ' CalculateDocumentClassProbabilitiesByThreshold.
        Do
            resultsfile_stream.Write(Format(iPercent / 1000, "0.000"))
            For iFile = 0 To UBound(sFiles)
                ' Files with fewer than 2 documents are skipped by the calculator and keep zeros
                ' here, but the minimum count normally leaves them out.
                If iFileDocCount(iFile) >= iDocCountMinToInclude Then resultsfile_stream.Write(Chr(9) & Format(fCorrectPredictionByPercentageOfArticles(iFile, iPercent), "0.00000"))
            Next iFile
            resultsfile_stream.WriteLine()
            iPercent += 1
        Loop Until iPercent > 1000

        resultsfile_stream.Write("Documents predicted")
        For iFile = 0 To UBound(sFiles)
            ' The final row lets a reader see how many documents each percentage column was based
            ' on.
            If iFileDocCount(iFile) >= iDocCountMinToInclude Then resultsfile_stream.Write(Chr(9) & iFileDocCount(iFile))
        Next iFile
        resultsfile_stream.WriteLine()
        resultsfile_stream.Close()
    End Sub
    ''' <summary>
    ''' Ranks one file's documents by how clearly the top class beats the runner-up, then records
    ''' the running accuracy at each rank and sampled at 1001 evenly spaced fractions of the
    ''' ranking.
    ''' </summary>
    Private Sub CalculateDocumentClassProbabilitiesByThreshold(ByVal iFile As Integer, ByRef iTrue() As Integer, ByRef iPredicted() As Integer, ByRef fLogProb(,) As Double, _
                                                                  ByRef iDocCount As Integer, ByRef fCorrectPredictionByNumberOfArticles(,) As Double, ByRef fCorrectPredictionByPercentageOfArticles(,) As Double)
        'Called by ScopusApiAccuracyVsDocumentClassProbabilities, calculates and saves the accuracy score for the file of each document ranked according to the biggest difference in log-Probability 
        'between the most likely and next most likely selection 
        'also the second and third most likely.
        'Then estimates the accuracy at each Percentage level between 0 and 100.0

        Dim iDocIndex() As Integer, i As Integer, iCorrect As Integer, fDiffLogProb() As Double, fDiff1 As Double, fDiff2 As Double, fDiff3 As Double, iPercent As Integer, iDoc As Integer

        ' At least two documents are needed, since the percentage mapping below spreads 1001 steps
        ' over iDocCount - 1 gaps.
        If iDocCount < 2 Then Exit Sub
        ReDim iDocIndex(iDocCount)
        ReDim fDiffLogProb(iDocCount)
        For i = 1 To iDocCount
            iDocIndex(i) = i
            ' The three pairwise maxima of the log-probabilities a, b and c are taken together.
            fDiff1 = Math.Max(fLogProb(1, i), fLogProb(2, i))
            fDiff2 = Math.Max(fLogProb(1, i), fLogProb(3, i))
            fDiff3 = Math.Max(fLogProb(2, i), fLogProb(3, i))
            ' The largest pairwise maximum is the top log-probability, and the smallest pairwise
            ' maximum is the second highest, so this gives the margin between the best and next
            ' best class; for -1, -3 and -5 the maxima are -1, -1 and -3, so the margin is 2.
            fDiffLogProb(i) = Math.Max(fDiff1, fDiff2) - Math.Min(Math.Min(fDiff1, fDiff2), fDiff3)
        Next i
        ' Sorts the margins from largest to smallest and reorders iDocIndex to match, so
        ' iDocIndex(1) is the document with the clearest prediction.
        Sort.QuickSortDoubleViaIndexDescending(fDiffLogProb, iDocIndex, 1, iDocCount)

        For i = 1 To iDocCount
            ' iCorrect runs across the whole ranking, so each entry covers all documents at or
            ' above that rank.
            If iTrue(iDocIndex(i)) = iPredicted(iDocIndex(i)) Then iCorrect += 1
            ' If the first three ranked documents are correct, correct and wrong, the entries for
            ' ranks 1 to 3 are 1.0, 1.0 and about 0.667.
            fCorrectPredictionByNumberOfArticles(iFile, i) = iCorrect / i
        Next i

        If iDocCount > 0 Then
            For iPercent = 0 To 1000
                ' Maps each 0.001 step onto a rank from 1 to iDocCount; with 201 documents, step
                ' 500 gives 1 + Round(100) = 101. Math.Round rounds halves to the even number, so
                ' with 101 documents step 5 gives Round(0.5) = 0, which is rank 1.
                iDoc = 1 + System.Math.Round(iPercent * (iDocCount - 1) / 1000)
                fCorrectPredictionByPercentageOfArticles(iFile, iPercent) = fCorrectPredictionByNumberOfArticles(iFile, iDoc)
            Next iPercent
        End If
    End Sub
    ''' <summary>
    ''' Loads one tab-separated prediction file into the shared arrays, numbering documents from 1,
    ''' and leaves the number read in iDocCount.
    ''' </summary>
    Private Sub ReadDocumentClassProbabilities(ByRef sFile As String, ByRef iTrue() As Integer, ByRef iPredicted() As Integer, ByRef fLogProb(,) As Double, _
                                                                  ByRef iDocCount As Integer, ByRef iDocMax As Integer, ByRef fCorrectPredictionByNumberOfArticles(,) As Double, ByVal iFilesMax As Integer)
        'Called by ScopusApiAccuracyVsDocumentClassProbabilities, reads a file of true and predicted group with log probabilities and saves into arrays

        Dim resultsfile_stream As New System.IO.StreamReader(sFile)
        Dim sLine As String, sWords() As String

        ' Resetting the count means stale entries from the previous file beyond the new count are
        ' ignored by later steps.
        iDocCount = 0
        sLine = resultsfile_stream.ReadLine()
        ' The first line is a heading and is read past before the loop starts; an empty file
        ' leaves iDocCount at 0.
        If Not sLine Is Nothing Then sLine = resultsfile_stream.ReadLine()
        Do While Not sLine Is Nothing
            sWords = sLine.Split(Chr(9))
            ' Only lines with at least six fields count as documents; shorter lines, such as a
            ' blank trailing line, are skipped without taking a slot.
            If UBound(sWords) >= 5 Then
                iDocCount += 1
                ' Grows all document arrays, including the caller's accuracy-by-rank array, before
                ' a slot is written. ReDim Preserve can change only the last dimension, which is
                ' why document number is the last dimension of every two-dimensional array here.
                If iDocCount >= iDocMax Then
                    iDocMax = 2 * iDocMax
                    ReDim Preserve iTrue(iDocMax), iPredicted(iDocMax), fLogProb(3, iDocMax), fCorrectPredictionByNumberOfArticles(iFilesMax, iDocMax)
                End If
                ' Field 1 is the true class and field 2 the predicted class; the calculator
                ' compares them as whole numbers.
                iTrue(iDocCount) = CInt(Val(sWords(1)))
                iPredicted(iDocCount) = CInt(Val(sWords(2)))
                Try
                    ' Fields 3 to 5 are the three class log-probabilities; if reading one throws,
                    ' -1000 stands in as a very low log-probability for that class.
                    fLogProb(1, iDocCount) = Val(sWords(3))
                Catch ex As Exception
                    fLogProb(1, iDocCount) = -1000.0
                End Try
                Try
                    fLogProb(2, iDocCount) = Val(sWords(4))
                Catch ex As Exception
                    fLogProb(2, iDocCount) = -1000.0
                End Try
                Try
                    fLogProb(3, iDocCount) = Val(sWords(5))
                Catch ex As Exception
                    fLogProb(3, iDocCount) = -1000.0
                End Try
            End If
            sLine = resultsfile_stream.ReadLine()
        Loop
        resultsfile_stream.Close()
    End Sub
    ''' <summary>
    ''' Walks a folder tree depth first, summarising each folder's own files before moving into each
    ''' of its subfolders in the order returned by Directory.GetDirectories.
    ''' </summary>
    Public Sub ScopusAiSummariseCountryInstitutionAllFilesAndSubfolders(ByRef sScopusMergedPredictionFolderInclSubfolders As String, ByRef frmSearch As Search)
        'Called by bScopusAiSummariseCountryInstitutionAllFilesAndSubfolders_Click

        Dim sSubFolders() As String, iFolder As Integer

        ScopusAiSummariseCountryInstitutionAllFiles(sScopusMergedPredictionFolderInclSubfolders, frmSearch)
        ' Showing the folder in the form title shows which folder was just finished.
        frmSearch.Text = sScopusMergedPredictionFolderInclSubfolders
        Application.DoEvents()

        sSubFolders = System.IO.Directory.GetDirectories(sScopusMergedPredictionFolderInclSubfolders)
        ' A folder with no subfolders ends the recursion.
        If UBound(sSubFolders) < 0 Then Exit Sub
        For iFolder = 0 To UBound(sSubFolders)
            ScopusAiSummariseCountryInstitutionAllFilesAndSubfolders(sSubFolders(iFolder), frmSearch)
        Next iFolder


    End Sub
    ''' <summary>
    ''' The three summary steps run in a fixed order for one folder, each followed by a status
    ''' message through LookBusyAgain that names the folder and the finished step.
    ''' </summary>
    Public Sub ScopusAiSummariseCountryInstitutionAllFiles(ByRef sScopusMergedPredictionFolderInclSubfolders As String, ByRef frmSearch As Search)
        'Reads all files in sScopusMergedPredictionFolder for those that end _predIdsScopByC and
        'creates summary statistics for countries and institutions
        'Then creates files for the gender and name gaps

        ScopusAiSummariseCountryInstitutionAllFiles_Gender(sScopusMergedPredictionFolderInclSubfolders)
        LookBusyAgain(sScopusMergedPredictionFolderInclSubfolders & " gender done", frmSearch, 0, 0)

        ScopusAiSummariseCountryInstitutionAllFiles_Country(sScopusMergedPredictionFolderInclSubfolders)
        LookBusyAgain(sScopusMergedPredictionFolderInclSubfolders & " countries done", frmSearch, 0, 0)

        ScopusAiSummariseCountryInstitutionAllFiles_Institution(sScopusMergedPredictionFolderInclSubfolders, frmSearch)
        LookBusyAgain(sScopusMergedPredictionFolderInclSubfolders & " institutions done", frmSearch, 0, 0)
    End Sub

    ''' <summary>
    ''' Builds the list of countries found in the country summary files, then writes one institution
    ''' summary per country from the institution files in the same folder.
    ''' </summary>
    Public Sub ScopusAiSummariseCountryInstitutionAllFiles_Institution(ByRef sScopusMergedPredictionFolderInclSubfolders As String, ByRef frmSearch As Search)
        'institution summary files, one for each country

        Dim sCountrySummaryFiles() As String
        Dim iCountrySummaryFiles As Integer
        Dim iCountry As Integer
        Dim iCountryCount As Integer
        Dim iCountryCountMax As Integer
        Dim sCountries() As String
        Dim iCountryLessPtr() As Integer
        Dim iCountryMorePtr() As Integer
        Dim iAiMethodCount As Integer
        Dim iAiMethodsMax As Integer
        Dim sAiMethods() As String
        Dim iAiMethodLessPtr() As Integer
        Dim iAiMethodMorePtr() As Integer
        Dim fScorePredicted(,) As Double, fScoreActual(,) As Double
        Dim iArticles(,) As Integer
        Dim iFieldAdvantages(,) As Integer

        sCountrySummaryFiles = System.IO.Directory.GetFiles(sScopusMergedPredictionFolderInclSubfolders, "*_predIdsScopByC.txt")
        ' UBound is 0 for a single match, so this step does nothing unless at least two country
        ' files are found.
        If UBound(sCountrySummaryFiles) <= 0 Then Exit Sub
        iCountrySummaryFiles = UBound(sCountrySummaryFiles) + 1
        iCountryCountMax = 300
        iAiMethodsMax = 40
        ' Slots hold country names and the less and more pointers the trie lookup uses to place
        ' each name; the same layout is used for method names.
        ReDim sCountries(iCountryCountMax), iCountryLessPtr(iCountryCountMax), iCountryMorePtr(iCountryCountMax)
        ReDim sAiMethods(iAiMethodsMax), iAiMethodLessPtr(iAiMethodsMax), iAiMethodMorePtr(iAiMethodsMax)
        ReDim fScorePredicted(iCountryCountMax, iAiMethodsMax), fScoreActual(iCountryCountMax, iAiMethodsMax)
        ReDim iArticles(iCountryCountMax, iAiMethodsMax), iFieldAdvantages(iCountryCountMax, iAiMethodsMax)

        For iCountrySummaryFiles = 0 To UBound(sCountrySummaryFiles)
            ' Only the country list is used afterwards; the score totals gathered here are
            ' discarded once the list is built.
            ScopusAiSummariseCountryInstitutionAllFiles_CountryReadScores(sCountrySummaryFiles(iCountrySummaryFiles), sCountries, iCountryLessPtr, iCountryMorePtr, iCountryCount, iCountryCountMax, _
                                                                      sAiMethods, iAiMethodLessPtr, iAiMethodMorePtr, iAiMethodCount, iAiMethodsMax, _
                                                                      fScorePredicted, fScoreActual, iArticles, iFieldAdvantages)
        Next iCountrySummaryFiles

        ' Countries are numbered from 1, matching the 1-based trie positions used by the score
        ' readers.
        For iCountry = 1 To iCountryCount
            ' Each country causes a fresh scan of every institution file in the folder, so the
            ' work grows with countries times files.
            ScopusAiSummariseCountryInstitutionAllFiles_InstitutionByCountry(sScopusMergedPredictionFolderInclSubfolders, sCountries(iCountry))
            LookBusyAgain(iCountry & "/" & iCountryCount & ": " & sScopusMergedPredictionFolderInclSubfolders & " institutions in " & sCountries(iCountry), frmSearch, 0, 0)
        Next iCountry


    End Sub
    ''' <summary>
    ''' Writes "&lt;country&gt; InstitutionSum.txt" with one row per institution and method for one
    ''' country, built from every institution file in the folder. The country-named arrays here hold
    ''' institutions.
    ''' </summary>
    Private Sub ScopusAiSummariseCountryInstitutionAllFiles_InstitutionByCountry(ByRef sScopusMergedPredictionFolderInclSubfolders As String, ByRef sCountry As String)
        'institution summary file for one country

        Dim sCountrySummaryFiles() As String
        Dim iCountrySummaryFiles As Integer
        Dim iCountry As Integer
        Dim iCountryCount As Integer
        Dim iCountryCountMax As Integer
        Dim sCountries() As String
        Dim iCountryLessPtr() As Integer
        Dim iCountryMorePtr() As Integer
        Dim iAiMethodCount As Integer
        Dim iAiMethodsMax As Integer
        Dim sAiMethods() As String
        Dim iAiMethodLessPtr() As Integer
        Dim iAiMethodMorePtr() As Integer
        Dim fScorePredicted(,) As Double, fScoreActual(,) As Double
        Dim iArticles(,) As Integer
        Dim iFieldAdvantages(,) As Integer
        Dim resultsfile_stream As System.IO.StreamWriter
        Dim iMethod As Integer


        sCountrySummaryFiles = System.IO.Directory.GetFiles(sScopusMergedPredictionFolderInclSubfolders, "*_predIdsScopByI.txt")
        ' As with the country files, fewer than two institution files means no summary is written.
        If UBound(sCountrySummaryFiles) <= 0 Then Exit Sub
        iCountrySummaryFiles = UBound(sCountrySummaryFiles) + 1
        iCountryCountMax = 300
        iAiMethodsMax = 40
        ReDim sCountries(iCountryCountMax), iCountryLessPtr(iCountryCountMax), iCountryMorePtr(iCountryCountMax)
        ReDim sAiMethods(iAiMethodsMax), iAiMethodLessPtr(iAiMethodsMax), iAiMethodMorePtr(iAiMethodsMax)
        ' Arrays are sized method first and institution second, the reverse of the country
        ' summary, because the reader grows them with ReDim Preserve, which can only change the
        ' last dimension.
        ReDim fScorePredicted(iAiMethodsMax, iCountryCountMax), fScoreActual(iAiMethodsMax, iCountryCountMax)
        ReDim iArticles(iAiMethodsMax, iCountryCountMax), iFieldAdvantages(iAiMethodsMax, iCountryCountMax)

        For iCountrySummaryFiles = 0 To UBound(sCountrySummaryFiles)
            ' Each file adds its rows for sCountry to the running totals, under that file's method
            ' index.
            ScopusAiSummariseCountryInstitutionAllFiles_InstitutionByCountryReadScores(sCountrySummaryFiles(iCountrySummaryFiles), sCountry, sCountries, iCountryLessPtr, iCountryMorePtr, iCountryCount, iCountryCountMax, _
                                                                      sAiMethods, iAiMethodLessPtr, iAiMethodMorePtr, iAiMethodCount, iAiMethodsMax, _
                                                                      fScorePredicted, fScoreActual, iArticles, iFieldAdvantages)
        Next iCountrySummaryFiles

        resultsfile_stream = New System.IO.StreamWriter(sScopusMergedPredictionFolderInclSubfolders & "\" & sCountry & " InstitutionSum.txt")
        resultsfile_stream.WriteLine("Institution" & Chr(9) & "Method" & Chr(9) & "Articles" & Chr(9) & "Av actual score" & Chr(9) & "Av predicted score" & Chr(9) & "Prediction av gain" & Chr(9) & "Number of gain fields")
        ' Institutions and methods both start at index 1, matching the positions given by the trie
        ' lookups.
        For iCountry = 1 To iCountryCount
            For iMethod = 1 To iAiMethodCount
                ' Turns the summed scores into averages per article by dividing by the summed
                ' article count for that institution and method.
                fScoreActual(iMethod, iCountry) = fScoreActual(iMethod, iCountry) / iArticles(iMethod, iCountry)
                fScorePredicted(iMethod, iCountry) = fScorePredicted(iMethod, iCountry) / iArticles(iMethod, iCountry)
                ' The gain column is the average predicted score minus the average actual score,
                ' and the last column is the net count of fields with a positive rather than
                ' negative advantage.
                resultsfile_stream.WriteLine(sCountries(iCountry) & Chr(9) & sAiMethods(iMethod) & Chr(9) & iArticles(iMethod, iCountry) & Chr(9) & Format(fScoreActual(iMethod, iCountry), "0.000") & Chr(9) & Format(fScorePredicted(iMethod, iCountry), "0.000") & Chr(9) & Format(fScorePredicted(iMethod, iCountry) - fScoreActual(iMethod, iCountry), "0.000") & Chr(9) & iFieldAdvantages(iMethod, iCountry))
            Next iMethod
        Next iCountry
        resultsfile_stream.Close()

    End Sub
    ''' <summary>
    ''' Adds one institution file's rows for one country to totals indexed by the file's method and
    ''' the institution's trie position.
    ''' </summary>
    Private Sub ScopusAiSummariseCountryInstitutionAllFiles_InstitutionByCountryReadScores(ByRef sInstitutionSummaryFile As String, ByRef sCountry As String, ByRef sInstitution() As String, ByRef iInstitutionLessPtr() As Integer, ByRef iInstitutionMorePtr() As Integer, ByRef iInstitutionCount As Integer, ByRef iInstitutionsMax As Integer, _
                                      ByRef sAiMethod() As String, ByRef iAiMethodLessPtr() As Integer, ByRef iAiMethodMorePtr() As Integer, ByRef iAiMethodCount As Integer, ByRef iAiMethodsMax As Integer, _
                                      ByRef fScorePredicted(,) As Double, ByRef fScoreActual(,) As Double, ByRef iArticles(,) As Integer, ByRef iFieldAdvantages(,) As Integer)
        'Called by ScopusAiSummariseCountryInstitutionAllFiles_InstitutionByCountry, reads a _predIdsScopByI.txt file
        'and summarises by institution for one country

        Dim resultsfile_stream As System.IO.StreamReader
        Dim sLine As String
        Dim sWords() As String
        Dim iMethod As Integer
        Dim fAdvantage As Double
        Dim iInstitution As Integer

        ' All rows of the file go under one method index, which i_AiMethodOfFile takes from the
        ' file name and the shared method table.
        iMethod = i_AiMethodOfFile(sInstitutionSummaryFile, sAiMethod, iAiMethodLessPtr, iAiMethodMorePtr, iAiMethodCount, iAiMethodsMax)

        resultsfile_stream = New System.IO.StreamReader(sInstitutionSummaryFile)
        'drop headings
        sLine = resultsfile_stream.ReadLine()
        ' The first line is a heading and is skipped; an empty file adds nothing.
        If Not sLine Is Nothing Then sLine = resultsfile_stream.ReadLine()
        Do While Not sLine Is Nothing
            sWords = sLine.Split(Chr(9))
            ' Rows need at least nine fields because the advantage is read from field 8.
            If UBound(sWords) >= 8 Then
                ' Field 1 must match the country exactly, with case and spacing counted.
                If sWords(1) = sCountry Then
                    ' Field 0 is the institution name; the lookup returns its slot and keeps
                    ' iInstitutionCount up to date for both new and repeated names.
                    iInstitution = Trie.i_GetTriePositionForString(sWords(0), sInstitution, iInstitutionLessPtr, iInstitutionMorePtr, iInstitutionCount, False)
                    ' Doubling once the count reaches the size keeps the next new slot inside the
                    ' arrays, and keeps the caller's arrays and maximum in step because all of
                    ' them are passed by reference.
                    If iInstitutionCount = iInstitutionsMax Then
                        'double the size of all variables
                        iInstitutionsMax = iInstitutionsMax * 2
                        ReDim Preserve sInstitution(iInstitutionsMax), iInstitutionLessPtr(iInstitutionsMax), iInstitutionMorePtr(iInstitutionsMax), _
                            fScorePredicted(iAiMethodsMax, iInstitutionsMax), fScoreActual(iAiMethodsMax, iInstitutionsMax), _
                            iArticles(iAiMethodsMax, iInstitutionsMax), iFieldAdvantages(iAiMethodsMax, iInstitutionsMax)
                    End If
                    ' Field 4 is the predicted score, field 3 the actual score and field 2 the
                    ' article count, all summed so the caller can divide them later.
                    fScorePredicted(iMethod, iInstitution) += Val(sWords(4))
                    fScoreActual(iMethod, iInstitution) += Val(sWords(3))
                    ' Val gives a Double, which is converted to a whole number when added to the
                    ' Integer article total.
                    iArticles(iMethod, iInstitution) += Val(sWords(2))
                    fAdvantage = Val(sWords(8))
                    ' Each row counts +1 for a positive advantage and -1 for a negative one, with
                    ' zero leaving the count alone; advantages of 0.2, -0.1 and 0.3 give a net 1.
                    If fAdvantage > 0 Then iFieldAdvantages(iMethod, iInstitution) += 1 Else If fAdvantage < 0 Then iFieldAdvantages(iMethod, iInstitution) -= 1
                End If
            End If
            sLine = resultsfile_stream.ReadLine()
        Loop
        resultsfile_stream.Close()
    End Sub

    ''' <summary>
    ''' Adds the country rows from every country summary file in the folder and writes
    ''' CountrySum.txt with one row per country and method.
    ''' </summary>
    Public Sub ScopusAiSummariseCountryInstitutionAllFiles_Country(ByRef sScopusMergedPredictionFolderInclSubfolders As String)
        'Summarises all files that end _predIdsScopByC.txt in sScopusMergedPredictionFolderInclSubfolders

        Dim sCountrySummaryFiles() As String
        Dim iCountrySummaryFiles As Integer
        Dim iCountry As Integer
        Dim iCountryCount As Integer
        Dim iCountryCountMax As Integer
        Dim sCountries() As String
        Dim iCountryLessPtr() As Integer
        Dim iCountryMorePtr() As Integer
        Dim iAiMethodCount As Integer
        Dim iAiMethodsMax As Integer
        Dim sAiMethods() As String
        Dim iAiMethodLessPtr() As Integer
        Dim iAiMethodMorePtr() As Integer
        Dim fScorePredicted(,) As Double, fScoreActual(,) As Double
        Dim iArticles(,) As Integer
        Dim iFieldAdvantages(,) As Integer
        Dim resultsfile_stream As System.IO.StreamWriter
        Dim iMethod As Integer

        sCountrySummaryFiles = System.IO.Directory.GetFiles(sScopusMergedPredictionFolderInclSubfolders, "*_predIdsScopByC.txt")
        ' A single matching file gives UBound 0, so at least two files are needed before anything
        ' is written.
        If UBound(sCountrySummaryFiles) <= 0 Then Exit Sub
        iCountrySummaryFiles = UBound(sCountrySummaryFiles) + 1
        iCountryCountMax = 300
        iAiMethodsMax = 40
        ReDim sCountries(iCountryCountMax), iCountryLessPtr(iCountryCountMax), iCountryMorePtr(iCountryCountMax)
        ReDim sAiMethods(iAiMethodsMax), iAiMethodLessPtr(iAiMethodsMax), iAiMethodMorePtr(iAiMethodsMax)
        ' Arrays here are sized country first and method second, the orientation the
        ' CountryReadScores routine fills, and the opposite of the institution summary.
        ReDim fScorePredicted(iCountryCountMax, iAiMethodsMax), fScoreActual(iCountryCountMax, iAiMethodsMax)
        ReDim iArticles(iCountryCountMax, iAiMethodsMax), iFieldAdvantages(iCountryCountMax, iAiMethodsMax)

        For iCountrySummaryFiles = 0 To UBound(sCountrySummaryFiles)
            ' The shared trie and method tables let the same country or method found in different
            ' files add into the same slot.
            ScopusAiSummariseCountryInstitutionAllFiles_CountryReadScores(sCountrySummaryFiles(iCountrySummaryFiles), sCountries, iCountryLessPtr, iCountryMorePtr, iCountryCount, iCountryCountMax, _
                                                                      sAiMethods, iAiMethodLessPtr, iAiMethodMorePtr, iAiMethodCount, iAiMethodsMax, _
                                                                      fScorePredicted, fScoreActual, iArticles, iFieldAdvantages)
        Next iCountrySummaryFiles

        resultsfile_stream = New System.IO.StreamWriter(sScopusMergedPredictionFolderInclSubfolders & "\CountrySum.txt")
        resultsfile_stream.WriteLine("Country" & Chr(9) & "Method" & Chr(9) & "Articles" & Chr(9) & "Av actual score" & Chr(9) & "Av predicted score" & Chr(9) & "Prediction av gain" & Chr(9) & "Number of gain fields")
        For iCountry = 1 To iCountryCount
            For iMethod = 1 To iAiMethodCount
                ' Divides the summed actual and predicted scores by the summed article count to
                ' give per-article averages.
                fScoreActual(iCountry, iMethod) = fScoreActual(iCountry, iMethod) / iArticles(iCountry, iMethod)
                fScorePredicted(iCountry, iMethod) = fScorePredicted(iCountry, iMethod) / iArticles(iCountry, iMethod)
                ' Columns match the institution summary: averages, their difference as the gain,
                ' and the net count of fields with a positive advantage.
                resultsfile_stream.WriteLine(sCountries(iCountry) & Chr(9) & sAiMethods(iMethod) & Chr(9) & iArticles(iCountry, iMethod) & Chr(9) & Format(fScoreActual(iCountry, iMethod), "0.000") & Chr(9) & Format(fScorePredicted(iCountry, iMethod), "0.000") & Chr(9) & Format(fScorePredicted(iCountry, iMethod) - fScoreActual(iCountry, iMethod), "0.000") & Chr(9) & iFieldAdvantages(iCountry, iMethod))
            Next iMethod
        Next iCountry
        resultsfile_stream.Close()
    End Sub
End Module
