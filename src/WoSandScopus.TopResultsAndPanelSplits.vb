' Builds year-by-year summary tables of model results and splits a raw tab-separated article file
' into smaller files by unit, panel and year. On the reading side, a folder tree is walked and
' every matching results file is fed into shared five-dimensional arrays indexed by dataset,
' method, year, feature set and training size. The table writer later scans those arrays for each
' method's best cell. On the splitting side, the raw file is read once, then re-sorted through a
' row index several times; each pass scans for group boundaries and hands every group to a writer
' that also thins repeated article IDs. The year merges overwrite the year array in place, so the
' single-year splits must run before them.
Option Strict On
Option Explicit On

Imports System.IO
Imports VB = Microsoft.VisualBasic
Imports System.Math

Partial Module WoSandScopus
    ''' <summary>
    ''' Writes one block per year index: a header row, then one row per dataset with its article
    ''' count, its baseline, one cell per method and the best method found with its feature and
    ''' training-size labels. sSaveType picks the family: accuracy keeps the highest value,
    ''' optionally relative to baseline via f_RelativeAccuracy, and MAD keeps the lowest, optionally
    ''' via f_RelativeMad.
    ''' </summary>
    Public Sub PythonScopusAiAccuracySaveTopResultsByDatasetAndMethod(ByRef sSaveType As String, ByVal iYearZero As Integer, ByVal iYearMax As Integer, ByRef sMethod() As String, ByRef iMethodLessPtr() As Integer, ByRef iMethodMorePtr() As Integer, ByRef iMethodCount As Integer, ByRef sDataset() As String, ByRef iDatasetLessPtr() As Integer, ByRef iDatasetMorePtr() As Integer, ByRef iDatasetCount As Integer, ByRef sFeatures() As String, ByRef sTrainSize() As String, ByVal iFeatureMax As Integer, ByVal iTrainMax As Integer, ByRef fAccuracy(,,,,) As Double, ByRef fAccuracySd(,,,,) As Double, ByRef fAccuracyL95(,,,,) As Double, ByRef fAccuracyU95(,,,,) As Double, ByRef fAccuracyL(,,,,) As Double, ByRef fAccuracyU(,,,,) As Double, ByRef fMad(,,,,) As Double, ByRef fMadSd(,,,,) As Double, ByRef fMadL95(,,,,) As Double, ByRef fMadU95(,,,,) As Double, ByRef fMadL(,,,,) As Double, ByRef fMadU(,,,,) As Double, ByRef fTime(,,,,) As Double, ByRef fDatasetBaselineAcc(,) As Double, ByRef fDatasetBaselineMad(,) As Double, ByRef iDatasetArticles(,) As Integer, ByRef sSaveFile As String)
        ' Creates or overwrites the output file; every line goes through this one writer, which is
        ' closed after the last year.
        Dim swFile As New StreamWriter(sSaveFile)
        Dim i As Integer, j As Integer 'counters
        Dim iMatrixTrainSize As Integer
        Dim iMatrixFeature As Integer
        Dim iMadTrainSize As Integer
        Dim iMadFeature As Integer
        Dim fBestAccuracy As Double
        Dim fBestMad As Double

        Dim iTopMethod As Integer
        Dim iTopFeature As Integer
        Dim iTopTrainSize As Integer

        Dim iCount As Integer
        Dim iZeros() As Integer

        swFile.WriteLine()
        Dim iMethodAccuracyDenominator(iMethodCount) As Integer
        For iYear As Integer = 1 To iYearMax
            For j = 1 To iMethodCount
                iMethodAccuracyDenominator(j) = 0
            Next
            swFile.WriteLine()
            ' Year indexes below 8 are labelled as calendar years by adding iYearZero, so
            ' iYearZero 2013 with iYear 3 gives 2016; index 8 and above all get the merged-range
            ' label.
            If iYear < 8 Then
                swFile.WriteLine(iYear + iYearZero)
            Else
                swFile.WriteLine("2014-18")
            End If

            swFile.Write("Dataset" & vbTab & "Articles" & vbTab & "Baseline")
            For j = 1 To iMethodCount
                swFile.Write(vbTab & sMethod(j))
            Next
            swFile.WriteLine(vbTab & "Top" & vbTab & "TopAi" & vbTab & "TopFeat" & vbTab & "TopTrain")

            For iDataSet = 1 To iDatasetCount
                swFile.Write(sDataset(iDataSet) & vbTab & CStr(iDatasetArticles(iDataSet, iYear)) & vbTab)
                Select Case sSaveType
                    ' Only the listed types fill the baseline column; any other sSaveType leaves
                    ' it empty after the tab already written.
                    Case "accuracy", "accuracy_prop_above_baseline", "accuracy L", "accuracy L95", "accuracy U", "accuracy U95"
                        swFile.Write(Format(fDatasetBaselineAcc(iDataSet, iYear), "0.000000"))
                    Case "mad", "mad L", "mad L95", "mad U", "mad U95", "mad_below_baseline"
                        swFile.Write(Format(fDatasetBaselineMad(iDataSet, iYear), "0.000000"))
                End Select
                ' Reset for each dataset: accuracy starts at -999, so any found value beats it,
                ' and MAD starts at 999, so any lower found value replaces it. If no method yields
                ' a cell, the Top columns report method 1 at feature and training-size index 0.
                iTopMethod = 1 : iTopFeature = 0 : iTopTrainSize = 0 : fBestAccuracy = -999 : fBestMad = 999
                For iMethod = 1 To iMethodCount
                    ' The helper hands back, through iMatrixFeature and iMatrixTrainSize, the cell
                    ' holding this method's highest accuracy; every check below treats a negative
                    ' index as no cell found.
                    Call PythonScopusAiHighestValueForDataSetAndMethod(fAccuracy, iDataSet, iMethod, iYear, iFeatureMax, iTrainMax, iMatrixFeature, iMatrixTrainSize)
                    ' The strict greater-than keeps the earlier method on ties: with method 2 at
                    ' 0.71 and method 3 also at 0.71, the top stays method 2.
                    If sSaveType.StartsWith("accuracy") AndAlso iMatrixTrainSize >= 0 AndAlso iMatrixFeature >= 0 AndAlso fAccuracy(iDataSet, iMethod, iYear, iMatrixFeature, iMatrixTrainSize) > fBestAccuracy Then fBestAccuracy = fAccuracy(iDataSet, iMethod, iYear, iMatrixFeature, iMatrixTrainSize) : iTopMethod = iMethod : iTopFeature = iMatrixFeature : iTopTrainSize = iMatrixTrainSize
                    ' Same search for the lowest MAD, returned through separate indices, so a
                    ' method's best MAD cell can sit at a different feature and training size than
                    ' its best accuracy.
                    Call PythonScopusAiLowestValueForDataSetAndMethod(fMad, iDataSet, iMethod, iYear, iFeatureMax, iTrainMax, iMadFeature, iMadTrainSize)
                    ' The MAD tables take their top from the MAD search and the accuracy tables
                    ' from the accuracy search.
                    If sSaveType.StartsWith("mad") AndAlso iMadTrainSize >= 0 AndAlso iMadFeature >= 0 AndAlso fMad(iDataSet, iMethod, iYear, iMadFeature, iMadTrainSize) < fBestMad Then fBestMad = fMad(iDataSet, iMethod, iYear, iMadFeature, iMadTrainSize) : iTopMethod = iMethod : iTopFeature = iMadFeature : iTopTrainSize = iMadTrainSize
                    ' A blank cell is written when no accuracy cell was found or the accuracy is
                    ' negative. This accuracy test also decides whether the MAD columns get a
                    ' value, and they also need a MAD cell to have been found.
                    If iMatrixTrainSize >= 0 AndAlso iMatrixFeature >= 0 AndAlso fAccuracy(iDataSet, iMethod, iYear, iMatrixFeature, iMatrixTrainSize) >= 0 AndAlso (sSaveType.StartsWith("accuracy") OrElse (iMadTrainSize >= 0 AndAlso iMadFeature >= 0)) Then
                        ' Each value follows a leading tab and is written with six decimals.
                        Select Case sSaveType
                            Case "accuracy"
                                swFile.Write(vbTab & Format(fAccuracy(iDataSet, iMethod, iYear, iMatrixFeature, iMatrixTrainSize), "0.000000"))
                            Case "accuracy_prop_above_baseline"
                                ' The relative form combines this method's best accuracy with the
                                ' dataset's baseline for the same year.
                                swFile.Write(vbTab & Format(f_RelativeAccuracy(fAccuracy(iDataSet, iMethod, iYear, iMatrixFeature, iMatrixTrainSize), fDatasetBaselineAcc(iDataSet, iYear)), "0.000000"))
                            Case "mad"
                                swFile.Write(vbTab & Format(fMad(iDataSet, iMethod, iYear, iMadFeature, iMadTrainSize), "0.000000"))
                            Case "mad_below_baseline"
                                swFile.Write(vbTab & Format(f_RelativeMad(fMad(iDataSet, iMethod, iYear, iMadFeature, iMadTrainSize), fDatasetBaselineMad(iDataSet, iYear)), "0.000000"))
                        End Select
                    Else
                        ' The bare tab keeps later cells under their method headers.
                        swFile.Write(vbTab)
                    End If
                Next iMethod
                ' Closes the row with the best cell across all methods, looked up again by the top
                ' indices. Because of the fallback above, sMethod, sFeatures and sTrainSize need
                ' entries at index 1, 0 and 0 respectively.
                Select Case sSaveType
                    Case "accuracy"
                        swFile.WriteLine(vbTab & Format(fAccuracy(iDataSet, iTopMethod, iYear, iTopFeature, iTopTrainSize), "0.000000") & vbTab & sMethod(iTopMethod) & vbTab & sFeatures(iTopFeature) & vbTab & sTrainSize(iTopTrainSize))
                    Case "accuracy_prop_above_baseline"
                        swFile.WriteLine(vbTab & Format(f_RelativeAccuracy(fAccuracy(iDataSet, iTopMethod, iYear, iTopFeature, iTopTrainSize), fDatasetBaselineAcc(iDataSet, iYear)), "0.000000") & vbTab & sMethod(iTopMethod) & vbTab & sFeatures(iTopFeature) & vbTab & sTrainSize(iTopTrainSize))
                    Case "mad"
                        swFile.WriteLine(vbTab & Format(fMad(iDataSet, iTopMethod, iYear, iTopFeature, iTopTrainSize), "0.000000") & vbTab & sMethod(iTopMethod) & vbTab & sFeatures(iTopFeature) & vbTab & sTrainSize(iTopTrainSize))
                    Case "mad_below_baseline"
                        swFile.WriteLine(vbTab & Format(f_RelativeMad(fMad(iDataSet, iTopMethod, iYear, iTopFeature, iTopTrainSize), fDatasetBaselineMad(iDataSet, iYear)), "0.000000") & vbTab & sMethod(iTopMethod) & vbTab & sFeatures(iTopFeature) & vbTab & sTrainSize(iTopTrainSize))
                End Select
            Next iDataSet
        Next iYear

        swFile.Close()
    End Sub
    ''' <summary>
    ''' Reads every file in sFolder matching the pattern, then, when bAlsoSubfolders is set,
    ''' recurses into each subfolder in turn, so a folder's own files are read before its
    ''' subfolders. All arrays and counts pass ByRef to the per-file reader, so every file's results
    ''' accumulate in the same structures.
    ''' </summary>
    Private Sub PythonScopusAiAccuracyReadFromFilesInFoldersAndSubfolders(ByRef sFolder As String, ByVal bIsRutra As Boolean, ByVal bAlsoSubfolders As Boolean, ByVal iYearZero As Integer, ByVal iYearMax As Integer, ByRef sMethod() As String, ByRef iMethodLessPtr() As Integer, ByRef iMethodMorePtr() As Integer, ByRef iMethodCount As Integer, ByRef sDataset() As String, ByRef iDatasetLessPtr() As Integer, ByRef iDatasetMorePtr() As Integer, ByRef iDatasetCount As Integer, ByRef sFeatures() As String, ByRef sTrainSize() As String, ByRef fAccuracy(,,,,) As Double, ByRef fAccuracySd(,,,,) As Double, ByRef fAccuracyL95(,,,,) As Double, ByRef fAccuracyU95(,,,,) As Double, ByRef fAccuracyL(,,,,) As Double, ByRef fAccuracyU(,,,,) As Double, ByRef fMad(,,,,) As Double, ByRef fMadSd(,,,,) As Double, ByRef fMadL95(,,,,) As Double, ByRef fMadU95(,,,,) As Double, ByRef fMadL(,,,,) As Double, ByRef fMadU(,,,,) As Double, ByRef fTime(,,,,) As Double, ByRef fDatasetBaselineAcc(,) As Double, ByRef fDatasetBaselineMad(,) As Double, ByRef iDatasetArticles(,) As Integer, ByRef frmSearch As Search)
        Dim sFolders() As String, sFiles() As String
        Dim i As Integer

        ' An empty match gives an upper bound of -1, so the loop body never runs.
        sFiles = Directory.GetFiles(sFolder, "All files and methods *.txt")
        For i = 0 To UBound(sFiles)
            ' Progress display for the file at position i.
            Call LookBusyDoingArray(i, sFiles, frmSearch)
            Call PythonScopusAiAccuracyReadFromFileIntoQuintupleArrays(sFiles(i), bIsRutra, iYearZero, iYearMax, sMethod, iMethodLessPtr, iMethodMorePtr, iMethodCount, sDataset, iDatasetLessPtr, iDatasetMorePtr, iDatasetCount, sFeatures, sTrainSize, fAccuracy, fAccuracySd, fAccuracyL95, fAccuracyU95, fAccuracyL, fAccuracyU, fMad, fMadSd, fMadL95, fMadU95, fMadL, fMadU, fTime, fDatasetBaselineAcc, fDatasetBaselineMad, iDatasetArticles, frmSearch)
        Next i
        If bAlsoSubfolders Then
            sFolders = Directory.GetDirectories(sFolder)
            For i = 0 To UBound(sFolders)
                Call PythonScopusAiAccuracyReadFromFilesInFoldersAndSubfolders(sFolders(i), bIsRutra, bAlsoSubfolders, iYearZero, iYearMax, sMethod, iMethodLessPtr, iMethodMorePtr, iMethodCount, sDataset, iDatasetLessPtr, iDatasetMorePtr, iDatasetCount, sFeatures, sTrainSize, fAccuracy, fAccuracySd, fAccuracyL95, fAccuracyU95, fAccuracyL, fAccuracyU, fMad, fMadSd, fMadL95, fMadU95, fMadL, fMadU, fTime, fDatasetBaselineAcc, fDatasetBaselineMad, iDatasetArticles, frmSearch)
            Next i
        End If
    End Sub
    ''' <summary>
    ''' Classifies a results file name by substring. The checks run in order and later matches
    ''' overwrite earlier ones, so the longest pattern wins: a name containing "accuracy least95"
    ''' also matches "accuracy " and "accuracy least" but ends as "accuracy least95". IndexOf &gt; 0
    ''' ignores a match at the very start of the name, and a name matching nothing returns Nothing.
    ''' </summary>
    Private Function s_PythonScopusAiAccuracyFiletype(ByRef sFilename As String) As String
        Dim sAns As String


        If sFilename.IndexOf("accuracy ") > 0 Then sAns = "accuracy"
        If sFilename.IndexOf("accuracy sd") > 0 Then sAns = "accuracy sd"
        If sFilename.IndexOf("accuracy least") > 0 Then sAns = "accuracy least"
        If sFilename.IndexOf("accuracy least95") > 0 Then sAns = "accuracy least95"
        If sFilename.IndexOf("accuracy most") > 0 Then sAns = "accuracy most"
        If sFilename.IndexOf("accuracy most95") > 0 Then sAns = "accuracy most95"

        ' sAns is Nothing until set, and VB's = treats Nothing as equal to "", so this fires only
        ' when no accuracy pattern matched.
        If sAns = "" AndAlso sFilename.IndexOf(" time ") > 0 Then sAns = "time"

        ' Bare "mad" applies only when nothing matched earlier, but the MAD variants below have no
        ' such guard and override any earlier result.
        If sAns = "" AndAlso sFilename.IndexOf(" mad") > 0 Then sAns = "mad"
        If sFilename.IndexOf("mad sd") > 0 Then sAns = "mad sd"
        If sFilename.IndexOf("mad least") > 0 Then sAns = "mad least"
        If sFilename.IndexOf("mad least95") > 0 Then sAns = "mad least95"
        If sFilename.IndexOf("mad most") > 0 Then sAns = "mad most"
        If sFilename.IndexOf("mad most95") > 0 Then sAns = "mad most95"

        Return sAns
    End Function
    ''' <summary>
    ''' Splits a raw tab-separated file of scored articles into files in sSaveFolder: by unit and
    ''' year, by main panel and year, by unit and by panel with years up to 2018 merged, and by unit
    ''' and by panel with all years merged. Each split rebuilds the index, sorts through it, and
    ''' passes each group's range to RutraSaveToMachingFile. Names are built from the input file
    ''' name with endings such as "-3-2016_ScopusResults.txt" or "-A-2016_ScopusResults.txt".
    ''' </summary>
    Public Sub RutraSplitRawDataFileByYearAndPanel(ByRef sRutraFile As String, ByVal iDuplicateSampleStrategy As Integer, ByVal iScopusIdCol As Integer, ByVal iYearCol As Integer, ByVal iUoACol As Integer, ByVal iScoreCol As Integer, ByVal sSaveFolder As String, ByRef frmSearch As Search)
        Dim iCount As Integer, i As Integer, j As Integer
        Dim sFileLines() As String, sFileScopusIdRev() As String
        Dim iFileYear() As Integer, iFileUoA() As Integer, iFileScore() As Integer
        Dim iFilelineIndex() As Integer, iFileCount As Integer, iFileYear1 As Integer
        Dim sFileName As String

        Call LookBusyAgain("Reading " & sRutraFile, frmSearch, 0, 0)
        ' Rows land in positions 1 to iFileCount with the header in slot 0; iFileCount is a local
        ' starting at 0, and the reader adds to it.
        Call ReadScopusFileAnd4Columns(sRutraFile, iScopusIdCol, iYearCol, iUoACol, iScoreCol, sFileLines, sFileScopusIdRev, iFileYear, iFileUoA, iFileScore, iFileCount)
        Call LookBusyAgain("Read " & CStr(iFileCount) & " records", frmSearch, 0, 0)
        ' The index starts as 1..iFileCount; the loops below read every array through it, so rows
        ' are visited in sorted order.
        ReDim iFilelineIndex(iFileCount)
        For i = 1 To iFileCount
            iFilelineIndex(i) = i
        Next
        ' The grouping loop needs rows of equal year and unit adjacent. The writer also needs
        ' equal reversed Scopus IDs adjacent within a group to detect duplicates.
        Call QuickSortIntIntStringIntViaIndex(iFileYear, iFileUoA, sFileScopusIdRev, iFileScore, iFilelineIndex, 1, iFileCount)
        If Not Directory.Exists(sSaveFolder) Then Directory.CreateDirectory(sSaveFolder)
        iFileYear1 = 1
        For j = 1 To iFileCount
            ' Row j closes a group when it is the last row or the next row differs in unit or
            ' year; OrElse short-circuits, so j + 1 is never read past the end. Example: sorted
            ' units 3, 3, 4 in one year close groups at j = 2 (rows 1–2) and j = 3 (row 3).
            If j = iFileCount OrElse iFileUoA(iFilelineIndex(j)) <> iFileUoA(iFilelineIndex(j + 1)) OrElse iFileYear(iFilelineIndex(j)) <> iFileYear(iFilelineIndex(j + 1)) Then
                sFileName = sSaveFolder & "\" & s_FilenameNewEnding(s_FileNameOfFile(sRutraFile), "-" & CStr(iFileUoA(iFilelineIndex(j))) & "-" & CStr(iFileYear(iFilelineIndex(j))) & "_ScopusResults.txt")
                Call LookBusyAgain(sFileName, frmSearch, 0, 0)
                Call RutraSaveToMachingFile(iFilelineIndex, iDuplicateSampleStrategy, sFileLines, sFileScopusIdRev, iFileYear, iFileUoA, iFileScore, iFileYear1, j, sFileName)
                ' The next group starts right after the row that closed this one.
                iFileYear1 = j + 1
            End If
        Next j
        'Main panels now
        Dim iPaneliArray(iFileCount) As Integer
        ' The panel array is filled by row position, like iFileUoA, so later sorts can use it as a
        ' key in place of the unit.
        Call LookBusyAgain("Main panels", frmSearch, 0, 0)
        For j = 1 To iFileCount
            ' Units 1–6 map to panel 1, 7–12 to 2, 13–24 to 3 and 25–34 to 4. Any other unit keeps
            ' panel 0, and because s_RefPanelLetter returns Nothing for it, its file name gets an
            ' empty letter.
            Select Case iFileUoA(j)
                Case 1 To 6 : iPaneliArray(j) = 1
                Case 7 To 12 : iPaneliArray(j) = 2
                Case 13 To 24 : iPaneliArray(j) = 3
                Case 25 To 34 : iPaneliArray(j) = 4
            End Select
        Next j
        ' Rebuilt before each sort so every split starts from the same row order.
        For i = 1 To iFileCount
            iFilelineIndex(i) = i
        Next
        Call QuickSortIntIntStringIntViaIndex(iFileYear, iPaneliArray, sFileScopusIdRev, iFileScore, iFilelineIndex, 1, iFileCount)
        iFileYear1 = 1
        For j = 1 To iFileCount
            If j = iFileCount OrElse iPaneliArray(iFilelineIndex(j)) <> iPaneliArray(iFilelineIndex(j + 1)) OrElse iFileYear(iFilelineIndex(j)) <> iFileYear(iFilelineIndex(j + 1)) Then
                ' The letter comes from the closing row's unit; all rows in the group share one
                ' panel, so any row would give the same letter.
                sFileName = sSaveFolder & "\" & s_FilenameNewEnding(s_FileNameOfFile(sRutraFile), "-" & s_RefPanelLetter(iFileUoA(iFilelineIndex(j))) & "-" & CStr(iFileYear(iFilelineIndex(j))) & "_ScopusResults.txt")
                Call LookBusyAgain(sFileName, frmSearch, 0, 0)
                Call RutraSaveToMachingFile(iFilelineIndex, iDuplicateSampleStrategy, sFileLines, sFileScopusIdRev, iFileYear, iFileUoA, iFileScore, iFileYear1, j, sFileName)
                iFileYear1 = j + 1
            End If
        Next j
        'Next year range - 5 years from 2014 to 2018
        For j = 1 To iFileCount
            ' Every year before 2019, including years before 2014, becomes 2014, while later years
            ' are kept. This in-place overwrite is why the single-year splits had to run first.
            If iFileYear(j) < 2019 Then iFileYear(j) = 2014
        Next j
        For i = 1 To iFileCount
            iFilelineIndex(i) = i
        Next
        Call QuickSortIntIntStringIntViaIndex(iFileYear, iFileUoA, sFileScopusIdRev, iFileScore, iFilelineIndex, 1, iFileCount)
        iFileYear1 = 1
        Call LookBusyAgain("UoAs 2014-18", frmSearch, 0, 0)
        For j = 1 To iFileCount
            If j = iFileCount OrElse iFileUoA(iFilelineIndex(j)) <> iFileUoA(iFilelineIndex(j + 1)) OrElse iFileYear(iFilelineIndex(j)) <> iFileYear(iFilelineIndex(j + 1)) Then
                sFileName = sSaveFolder & "\" & s_FilenameNewEnding(s_FileNameOfFile(sRutraFile), "-" & CStr(iFileUoA(iFilelineIndex(j))) & "-2014-18_ScopusResults.txt")
                Call RutraSaveToMachingFile(iFilelineIndex, iDuplicateSampleStrategy, sFileLines, sFileScopusIdRev, iFileYear, iFileUoA, iFileScore, iFileYear1, j, sFileName)
                Call LookBusyAgain(sFileName, frmSearch, 0, 0)
                iFileYear1 = j + 1
                ' Stops at the first boundary whose following row is not from the merged year.
                ' This relies on the merged 2014 rows sorting ahead of later years, so only merged
                ' groups are written under the 2014-18 name.
                If j = iFileCount OrElse iFileYear(iFilelineIndex(j + 1)) <> 2014 Then Exit For
            End If
        Next j
        'Main panels now
        For i = 1 To iFileCount
            iFilelineIndex(i) = i
        Next
        ' The panel array is still valid here because it was filled by row position, not by sorted
        ' position.
        Call QuickSortIntIntStringIntViaIndex(iFileYear, iPaneliArray, sFileScopusIdRev, iFileScore, iFilelineIndex, 1, iFileCount)
        iFileYear1 = 1
        Call LookBusyAgain("Main panels 2014-18", frmSearch, 0, 0)
        For j = 1 To iFileCount
            If j = iFileCount OrElse iPaneliArray(iFilelineIndex(j)) <> iPaneliArray(iFilelineIndex(j + 1)) OrElse iFileYear(iFilelineIndex(j)) <> iFileYear(iFilelineIndex(j + 1)) Then
                sFileName = sSaveFolder & "\" & s_FilenameNewEnding(s_FileNameOfFile(sRutraFile), "-" & s_RefPanelLetter(iFileUoA(iFilelineIndex(j))) & "-2014-18_ScopusResults.txt")
                Call RutraSaveToMachingFile(iFilelineIndex, iDuplicateSampleStrategy, sFileLines, sFileScopusIdRev, iFileYear, iFileUoA, iFileScore, iFileYear1, j, sFileName)
                Call LookBusyAgain(sFileName, frmSearch, 0, 0)
                iFileYear1 = j + 1
                If j = iFileCount OrElse iFileYear(iFilelineIndex(j + 1)) <> 2014 Then Exit For
            End If
        Next j
        'Next year range - 7 years from 2014 to 2020
        For j = 1 To iFileCount
            ' Every row now has one year, so the following splits group on unit or panel alone.
            iFileYear(j) = 2014
        Next j
        For i = 1 To iFileCount
            iFilelineIndex(i) = i
        Next
        Call QuickSortIntIntStringIntViaIndex(iFileYear, iFileUoA, sFileScopusIdRev, iFileScore, iFilelineIndex, 1, iFileCount)
        iFileYear1 = 1
        Call LookBusyAgain("UoAs 2014-20", frmSearch, 0, 0)
        For j = 1 To iFileCount
            ' No year test or early exit is needed, since all rows share the year.
            If j = iFileCount OrElse iFileUoA(iFilelineIndex(j)) <> iFileUoA(iFilelineIndex(j + 1)) Then
                sFileName = sSaveFolder & "\" & s_FilenameNewEnding(s_FileNameOfFile(sRutraFile), "-" & CStr(iFileUoA(iFilelineIndex(j))) & "-2014-20_ScopusResults.txt")
                Call RutraSaveToMachingFile(iFilelineIndex, iDuplicateSampleStrategy, sFileLines, sFileScopusIdRev, iFileYear, iFileUoA, iFileScore, iFileYear1, j, sFileName)
                Call LookBusyAgain(sFileName, frmSearch, 0, 0)
                iFileYear1 = j + 1
            End If
        Next j
        'Main panels now
        For i = 1 To iFileCount
            iFilelineIndex(i) = i
        Next
        Call QuickSortIntIntStringIntViaIndex(iFileYear, iPaneliArray, sFileScopusIdRev, iFileScore, iFilelineIndex, 1, iFileCount)
        iFileYear1 = 1
        Call LookBusyAgain("Main panels 2014-20", frmSearch, 0, 0)
        For j = 1 To iFileCount
            If j = iFileCount OrElse iPaneliArray(iFilelineIndex(j)) <> iPaneliArray(iFilelineIndex(j + 1)) Then
                sFileName = sSaveFolder & "\" & s_FilenameNewEnding(s_FileNameOfFile(sRutraFile), "-" & s_RefPanelLetter(iFileUoA(iFilelineIndex(j))) & "-2014-20_ScopusResults.txt")
                Call RutraSaveToMachingFile(iFilelineIndex, iDuplicateSampleStrategy, sFileLines, sFileScopusIdRev, iFileYear, iFileUoA, iFileScore, iFileYear1, j, sFileName)
                Call LookBusyAgain(sFileName, frmSearch, 0, 0)
                iFileYear1 = j + 1
            End If
        Next j

    End Sub
    ''' <summary>
    ''' Uses the same unit ranges as the panel array: 1–6 A, 7–12 B, 13–24 C, 25–34 D. Any other
    ''' value, 0 included, returns Nothing, which concatenates as an empty string.
    ''' </summary>
    Public Function s_RefPanelLetter(ByVal iUoA As Integer) As String
        Select Case iUoA
            Case 1 To 6 : Return "A"
            Case 7 To 12 : Return "B"
            Case 13 To 24 : Return "C"
            Case 25 To 34 : Return "D"
        End Select
        Return Nothing
    End Function
    ''' <summary>
    ''' Writes the header line, then index positions iFileFirst to iFileLast, treating a run of
    ''' adjacent rows with the same reversed Scopus ID as one article. Single rows are always
    ''' written. For a run, strategy 0 keeps every row, 1 keeps the row chosen by
    ''' i_RandomIntegerInRange and 2 the row from i_MiddleIntegerInRange; any other strategy writes
    ''' nothing for it. Example: positions 5–9 with IDs X, X, Y, Z, Z under strategy 1 write one of
    ''' 5–6, then 7, then one of 8–9.
    ''' </summary>
    Private Sub RutraSaveToMachingFile(ByRef iIndex() As Integer, ByVal iDuplicateSampleStrategy As Integer, ByRef sFileLine() As String, ByRef sFileScopusIdRev() As String, ByRef iFileYear() As Integer, ByRef iFileUoA() As Integer, ByRef iFileScore() As Integer, ByRef iFileFirst As Integer, ByRef iFileLast As Integer, ByRef sSaveFile As String)
        Static bIsShowAvecOrdre As Boolean = False
        Dim sAvecOrdre As String, i As Integer, iFilePrevPtr As Integer
        Dim bIsNewScore As Boolean
        Dim swFile As StreamWriter

        ' After the message, the new StreamWriter still overwrites the existing file.
        If File.Exists(sSaveFile) Then Call MsgBox("File exists! " & sSaveFile)
        swFile = New StreamWriter(sSaveFile)
        ' Every output file repeats the input's header from slot 0.
        swFile.WriteLine(sFileLine(0))
        iFilePrevPtr = iFileFirst
        For iFilePtr = iFileFirst To iFileLast
            ' A run ends at the range end or where the next row's reversed ID differs; OrElse
            ' keeps iFilePtr + 1 from being read at the last position.
            If iFilePtr = iFileLast OrElse sFileScopusIdRev(iIndex(iFilePtr)) <> sFileScopusIdRev(iIndex(iFilePtr + 1)) Then 'end of set
                If iFilePrevPtr = iFilePtr Then 'only one line from this file
                    swFile.WriteLine(sFileLine(iIndex(iFilePtr)))
                Else 'a set of duplicate lines from this file
                    Select Case iDuplicateSampleStrategy
                        Case 0 'save all lines fromm this file
                            For i = iFilePrevPtr To iFilePtr
                                swFile.WriteLine(sFileLine(iIndex(i)))
                            Next i
                        Case 1 'save a random line
                            swFile.WriteLine(sFileLine(iIndex(i_RandomIntegerInRange(iFilePrevPtr, iFilePtr))))
                        Case 2 'save the middle line of the set if there are an odd number of lines, otherwise the higher of the two middle lines
                            swFile.WriteLine(sFileLine(iIndex(i_MiddleIntegerInRange(iFilePrevPtr, iFilePtr))))
                            'test it
                            If bIsShowAvecOrdre Then
                                sAvecOrdre = CStr(iFileScore(iIndex(iFilePrevPtr)))
                                bIsNewScore = False
                                For i = iFilePrevPtr + 1 To iFilePtr
                                    If iFileScore(iIndex(i)) <> iFileScore(iIndex(i - 1)) Then bIsNewScore = True
                                    sAvecOrdre &= " " & CStr(iFileScore(iIndex(i)))
                                Next i
                                If bIsNewScore AndAlso MsgBox(sAvecOrdre & " is the ordered list of scores from " & CStr(iFilePrevPtr) & " to " & CStr(iFilePtr) & " returning " & CStr(i_MiddleIntegerInRange(iFilePrevPtr, iFilePtr)) & " Show again?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                                    bIsShowAvecOrdre = False
                                End If
                            End If
                    End Select
                End If
                ' The next run starts after the current one.
                iFilePrevPtr = iFilePtr + 1
            End If
        Next iFilePtr
        swFile.Close()
    End Sub
    Private Sub ReadScopusFileAnd4Columns(ByRef sRutraFile As String, ByVal iScopusIdCol As Integer, ByVal iYearCol As Integer, ByVal iUoACol As Integer, ByVal iScoreCol As Integer, ByRef sFileLine() As String, ByRef sFileScopusIdRev() As String, ByRef iFileYear() As Integer, ByRef iFileUoA() As Integer, ByRef iFileScore() As Integer, ByRef iFileCount As Integer)
        ' The arrays hold slots 0 to 140000, so at most 140000 data rows fit; one more raises an
        ' index-out-of-range error.
        Const iRutraMaxLines As Integer = 140000
        Dim swFile As StreamReader, sLine As String, sLines() As String
        ReDim sFileLine(iRutraMaxLines), sFileScopusIdRev(iRutraMaxLines), iFileYear(iRutraMaxLines), iFileUoA(iRutraMaxLines), iFileScore(iRutraMaxLines)
        swFile = New StreamReader(sRutraFile)
        ' The first line is kept as the header in slot 0 and is not parsed; an empty file leaves
        ' every count at zero.
        sLine = swFile.ReadLine()
        If sLine IsNot Nothing Then
            sFileLine(0) = sLine
            sLine = swFile.ReadLine()
        End If
        Do While sLine IsNot Nothing
            ' A line counts only if it has a tab after its first character; lines with no tab or a
            ' leading tab are skipped and not numbered.
            If sLine.IndexOf(vbTab) > 0 Then
                ' iFileCount is ByRef and grows from whatever value it arrives with, so the caller
                ' must pass 0.
                iFileCount += 1
                sFileLine(iFileCount) = sLine
                ' Column arguments are zero-based positions in this split; a line with fewer
                ' fields than the largest column raises an index error.
                sLines = sLine.Split(CChar(vbTab))
                sFileScopusIdRev(iFileCount) = s_ScopusIdReverse(sLines(iScopusIdCol))
                iFileYear(iFileCount) = i_YearofScopusDate(sLines(iYearCol))
                ' Val reads only a leading number and gives 0 otherwise, so such rows get unit 0,
                ' and therefore panel 0, or score 0.
                iFileUoA(iFileCount) = CInt(Val(sLines(iUoACol)))
                iFileScore(iFileCount) = CInt(Val(sLines(iScoreCol)))
            End If
            sLine = swFile.ReadLine()
        Loop
        swFile.Close()
    End Sub

End Module
