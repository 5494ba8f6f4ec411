' Compares institution scores built from actual output grades with scores built from predicted
' grades, per unit of assessment, and writes tab-separated summaries. The main routine first loads
' each institution's overall grade counts per unit from the output profile file. It then lists the
' prediction files in a folder and sorts them by unit, dataset, training set size and size label.
' Files with identical settings form a group: for each file it counts grades per institution and
' stores GPA-style and weighted top-grade scores and their ranks in one column, then at the
' group's end it writes mean, min and max predicted-minus-actual changes to eight files. Other
' routines pick, per unit, the most accurate method at the largest input size, and summarise
' prediction differences by journal field and institution.
Option Strict Off
Option Explicit On

Imports System.Web
Imports System.Math
Imports VB = Microsoft.VisualBasic

Partial Module WoSandScopus

    ''' <summary>
    ''' Builds the eight summary files; every string argument is a path. The GPA and research power
    ''' pairs give the score on the predicted outputs alone, or for the whole unit once those
    ''' outputs' actual grades are swapped for predicted ones, and the rank files give the same for
    ''' ranks. One data row per institution and group averages over all files sharing unit, dataset,
    ''' training set size and size label. A group's per-file results fill columns 1 up to iIteration
    ''' of the two-dimensional tables before being summarised.
    ''' </summary>
    Public Sub RutraCompareActualAndPredictedScoreByHeiWithAllOutputs(ByRef sFolder As String, ByRef sRef2021OutputProfileFile As String, ByRef sPredictedGpaSummaryFile As String, ByRef sOverallGpaSummaryFile As String, _
            ByRef sPredictedResearchPowerSummaryFile As String, ByRef sOverallResearchPowerSummaryFile As String, ByRef sPredictedGpaRankSummaryFile As String, ByRef sOverallGpaRankSummaryFile As String, ByRef sPredictedResearchPowerRankSummaryFile As String, ByRef sOverallResearchPowerRankSummaryFile As String, ByRef frmSearch As Global.PelneRel.Search)

        Dim sScopusPredictionFile As String
        Dim iResearcherId As Integer
        ' Upper bound for the institution tables filled by ReadRef2021OutputProfileFileIdTrie;
        ' institution indexes 1 to iHeiCount must stay within it.
        Dim i_StringLengthMax As Integer = 300
        ' Marker for an absent value, written into score and rank cells that have no data and
        ' passed to every averaging and ranking helper as the missing-value argument.
        Dim iMissing As Integer = -999999
        Dim sHeiId(i_StringLengthMax) As String
        Dim sHeiName(i_StringLengthMax) As String
        ' Less and more pointers of the string trie that maps an institution id in sHeiId to its
        ' index.
        Dim iHeiId_LessPtr(i_StringLengthMax) As Integer
        Dim iHeiId_MorePtr(i_StringLengthMax) As Integer
        Dim iHeiCount As Integer
        ' Overall grade counts per institution, unit (0 to 34) and grade index 0 to 4, where index
        ' g carries GPA weight g; iUoaHeiOutputGradeTotal holds the per-unit total that decides
        ' which institutions get a row.
        Dim iUoaHeiOutputGradeCount(i_StringLengthMax, 34, 4) As Integer
        Dim iUoaHeiOutputGradeTotal(i_StringLengthMax, 34) As Integer
        ' Everything later depends on these tables: the trie resolves institution ids in
        ' prediction files, and the grade counts give each whole-unit score, so this load must
        ' come before any prediction file is read.
        Call ReadRef2021OutputProfileFileIdTrie(sRef2021OutputProfileFile, sHeiName, sHeiId, iHeiId_LessPtr, iHeiId_MorePtr, iHeiCount, iUoaHeiOutputGradeCount, iUoaHeiOutputGradeTotal)
        Dim sDisplay As String
        Dim iAccuracyCount As Integer
        Dim iFileCount As Integer
        Dim iFile As Integer
        Dim iIteration As Integer
        ' Trie of dataset labels returned for each prediction file; a file's position in it acts
        ' as a sortable integer key and, through sDataset_Array, as the Method column text.
        Dim sDataset_Array() As String
        Dim iDataset_LessPtr() As Integer
        Dim iDataset_MorePtr() As Integer
        Dim iUoA_Array As Integer()
        Dim iFile_Array As Integer()
        Dim iFolderDate_Array() As Integer
        Dim iDatasetPosition_Array() As Integer
        Dim iTrainingSetSize_Array_Array() As Integer
        Dim sTrainingSetSize_Array_Array() As String
        Dim iSortIndex_Array() As Integer
        Dim iHeiPredictedGrades(,) As Integer
        Dim iHeiActualGrades(,) As Integer
        Dim iMaxIter As Integer
        ' Rows are institutions and columns are files of the current group: the subset score from
        ' actual and from predicted grades, and the whole-unit score from actual and from
        ' substituted grades; the research power and rank tables share this layout.
        Dim fUoaActualHeiGpa(,) As Double
        Dim fUoaPredictedHeiGpa(,) As Double
        Dim fOverallUoaActualHeiGpa(,) As Double
        Dim fOverallUoaPredictedHeiGpa(,) As Double
        Dim fAccuracy() As Double
        Dim fMeanAccuracy As Double
        Dim iUoaHeiSamplePredictedArticleCount(,) As Integer
        Dim fUoaActualHeiResearchPower(,) As Double
        Dim fUoaPredictedHeiResearchPower(,) As Double
        Dim fOverallUoaActualHeiResearchPower(,) As Double
        Dim fOverallUoaPredictedHeiResearchPower(,) As Double
        Dim fUoaActualHeiGpaRank(,) As Double
        Dim fUoaPredictedHeiGpaRank(,) As Double
        Dim fOverallUoaActualHeiGpaRank(,) As Double
        Dim fOverallUoaPredictedHeiGpaRank(,) As Double
        Dim fUoaActualHeiResearchPowerRank(,) As Double
        Dim fUoaPredictedHeiResearchPowerRank(,) As Double
        Dim fOverallUoaActualHeiResearchPowerRank(,) As Double
        Dim fOverallUoaPredictedHeiResearchPowerRank(,) As Double
        Dim iHeiIndex As Integer
        Dim fPredictedHeiGpaChangeMean() As Double
        Dim fPredictedHeiGpaChangeMin() As Double
        Dim fPredictedHeiGpaChangeMax() As Double
        Dim fOverallHeiGpaChangeMean() As Double
        Dim fOverallHeiGpaChangeMin() As Double
        Dim fOverallHeiGpaChangeMax() As Double
        Dim fPredictedHeiResearchPowerChangeMean() As Double
        Dim fPredictedHeiResearchPowerChangeMin() As Double
        Dim fPredictedHeiResearchPowerChangeMax() As Double
        Dim fOverallHeiResearchPowerChangeMean() As Double
        Dim fOverallHeiResearchPowerChangeMin() As Double
        Dim fOverallHeiResearchPowerChangeMax() As Double
        Dim fPredictedHeiGpaRankChangeMean() As Double
        Dim fPredictedHeiGpaRankChangeMin() As Double
        Dim fPredictedHeiGpaRankChangeMax() As Double
        Dim fOverallHeiGpaRankChangeMean() As Double
        Dim fOverallHeiGpaRankChangeMin() As Double
        Dim fOverallHeiGpaRankChangeMax() As Double
        Dim fPredictedHeiResearchPowerRankChangeMean() As Double
        Dim fPredictedHeiResearchPowerRankChangeMin() As Double
        Dim fPredictedHeiResearchPowerRankChangeMax() As Double
        Dim fOverallHeiResearchPowerRankChangeMean() As Double
        Dim fOverallHeiResearchPowerRankChangeMin() As Double
        Dim fOverallHeiResearchPowerRankChangeMax() As Double

        Dim sPredictedGpaLine As String

        Dim writerPredictedGpa As System.IO.StreamWriter
        Dim writerOverallGpa As System.IO.StreamWriter
        Dim writerPredictedResearchPower As System.IO.StreamWriter
        Dim writerOverallResearchPower As System.IO.StreamWriter

        Dim writerPredictedGpaRank As System.IO.StreamWriter
        Dim writerOverallGpaRank As System.IO.StreamWriter
        Dim writerPredictedResearchPowerRank As System.IO.StreamWriter
        Dim writerOverallResearchPowerRank As System.IO.StreamWriter
        Dim sFile_Array() As String
        Dim iNextIteration As Integer

        ' "Reading summary file"
        modBasicFileOperations.LookBusyAgain("Reading summary file", frmSearch, 0, 0)

        ' Shared leading header columns; the same variable is reused later as the per-group row
        ' prefix holding unit, training set size, method and mean accuracy.
        sPredictedGpaLine = "UoA" & vbTab & "Training Set Size" & vbTab & "Method" & vbTab & "Accuracy (mean)" & vbTab & "Hei" & vbTab & "Outputs" & vbTab & "Articles predicted" & vbTab

        ReDim sDataset_Array(100)
        ReDim iDataset_LessPtr(100)
        ReDim iDataset_MorePtr(100)

        ' All eight writers open before the loop, each replacing any existing file of that name,
        ' and stay open until every group has been written.
        writerPredictedResearchPower = New System.IO.StreamWriter(sPredictedResearchPowerSummaryFile)
        writerOverallResearchPower = New System.IO.StreamWriter(sOverallResearchPowerSummaryFile)
        writerPredictedGpa = New System.IO.StreamWriter(sPredictedGpaSummaryFile)
        writerOverallGpa = New System.IO.StreamWriter(sOverallGpaSummaryFile)

        writerPredictedResearchPowerRank = New System.IO.StreamWriter(sPredictedResearchPowerRankSummaryFile)
        writerOverallResearchPowerRank = New System.IO.StreamWriter(sOverallResearchPowerRankSummaryFile)
        writerPredictedGpaRank = New System.IO.StreamWriter(sPredictedGpaRankSummaryFile)
        writerOverallGpaRank = New System.IO.StreamWriter(sOverallGpaRankSummaryFile)

        writerPredictedResearchPower.WriteLine(sPredictedGpaLine & "Research Power on predicted sets" & vbTab & "Mean Predicted Research Power change on predicted sets" & vbTab & "Min Predicted Research Power change on predicted sets" & vbTab & "Max Predicted Research Power change on predicted sets")
        writerPredictedGpa.WriteLine(sPredictedGpaLine & "GPA on predicted sets" & vbTab & "Mean GPA change on predicted sets" & vbTab & "Min GPA change on predicted sets" & vbTab & "Max GPA change on predicted sets")
        writerOverallResearchPower.WriteLine(sPredictedGpaLine & "Overall Research Power without AI" & vbTab & "Mean Predicted Research Power change overall" & vbTab & "Min Predicted Research Power change overall" & vbTab & "Max Predicted Research Power change overall")
        writerOverallGpa.WriteLine(sPredictedGpaLine & "Overall GPA without AI" & vbTab & "Mean GPA change overall" & vbTab & "Min GPA change overall" & vbTab & "Max GPA change overall")

        writerPredictedResearchPowerRank.WriteLine(sPredictedGpaLine & "Mean Predicted Research Power Rank on predicted sets" & vbTab & "Mean Predicted Research Power Rank Change on predicted sets" & vbTab & "Min Predicted Research Power Rank Change on predicted sets" & vbTab & "Max Predicted Research Power Rank Change on predicted sets")
        writerPredictedGpaRank.WriteLine(sPredictedGpaLine & "Mean GPA Rank on predicted sets" & vbTab & "Mean GPA Rank Change" & vbTab & "L95 GPA Rank Change" & vbTab & "Max GPA Rank Change")
        writerOverallResearchPowerRank.WriteLine(sPredictedGpaLine & "Overall Research Power Rank" & vbTab & "Mean Predicted Research Power Rank Change overall" & vbTab & "Min Predicted Research Power Rank Change overall" & vbTab & "Max Predicted Research Power Rank Change overall")
        writerOverallGpaRank.WriteLine(sPredictedGpaLine & "Overall GPA Rank" & vbTab & "Mean GPA Rank Change overall" & vbTab & "Min GPA Rank Change overall" & vbTab & "Max GPA Rank Change overall")


        ' Iterate in order of UoA, training set size and method.
        sFile_Array = System.IO.Directory.GetFiles(sFolder, "*-2014-18_*predIdsScop.txt")

        ' UBound returns the last index, so iFileCount is one less than the number of files and is
        ' used as an inclusive bound for the arrays and the sort.
        iFileCount = UBound(sFile_Array)

        ReDim iUoA_Array(iFileCount)
        ReDim iFile_Array(iFileCount)
        ReDim iFolderDate_Array(iFileCount)
        ReDim iDatasetPosition_Array(iFileCount)
        ReDim iTrainingSetSize_Array_Array(iFileCount)
        ReDim sTrainingSetSize_Array_Array(iFileCount)
        ReDim iSortIndex_Array(iFileCount)

        For iFile = 0 To UBound(sFile_Array)

            ' Parses the file name into unit, folder date, training set size as a number and as a
            ' label, a file number, and the dataset label in sScopusPredictionFile; iResearcherId
            ' is overwritten for each file and not kept.
            Call Rutra201418OnlyPredIdsScopFilenameExtractAiInfo(sFile_Array(iFile), sScopusPredictionFile, iUoA_Array(iFile), iFolderDate_Array(iFile), iResearcherId, iTrainingSetSize_Array_Array(iFile), sTrainingSetSize_Array_Array(iFile), iFile_Array(iFile))

            ' Registers the dataset label in the trie and keeps its position, so the grouping test
            ' below can compare datasets as integers.
            iDatasetPosition_Array(iFile) = Trie.i_GetTriePositionForString(sScopusPredictionFile, sDataset_Array, iDataset_LessPtr, iDataset_MorePtr, iAccuracyCount, False)

            ' A file whose name yields unit 0 takes its negated folder date instead, so with a
            ' positive folder date it sorts ahead of real units and the greater-than-zero test in
            ' the main loop skips it.
            If iUoA_Array(iFile) = 0 Then
                iUoA_Array(iFile) = -iFolderDate_Array(iFile)
            End If

            iSortIndex_Array(iFile) = iFile

        Next iFile

        ' Sorts on unit, dataset position, training set size and size label over positions 0 to
        ' iFileCount; every later access reads through iSortIndex_Array, whose k-th entry is the
        ' original position of the k-th file in key order, and sFile_Array itself is not passed to
        ' the sort.
        Call QuickSort3Integers1StringViaIndex(iUoA_Array, iDatasetPosition_Array, iTrainingSetSize_Array_Array, sTrainingSetSize_Array_Array, iSortIndex_Array, 0, iFileCount)

        ' Grade count tables are reused for every file;
        ' RutraReadActualAndPredictedScoresByHeiForOneFile clears them before each read.
        ReDim iHeiPredictedGrades(iHeiCount, 4)
        ReDim iHeiActualGrades(iHeiCount, 4)
        ' Columns 1 to 100 hold one group's files and column 0 stays unused, so a group can span
        ' at most 100 files.
        ReDim fUoaActualHeiGpa(iHeiCount, 100)
        ReDim fUoaPredictedHeiGpa(iHeiCount, 100)
        ReDim fOverallUoaActualHeiGpa(iHeiCount, 100)
        ReDim fOverallUoaPredictedHeiGpa(iHeiCount, 100)
        ' Accuracy of each file in the current group, stored at index iIteration from 1.
        ReDim fAccuracy(UBound(iUoA_Array) + 1)
        ReDim iUoaHeiSamplePredictedArticleCount(iHeiCount, 100)
        ReDim fUoaActualHeiResearchPower(iHeiCount, 100)
        ReDim fUoaPredictedHeiResearchPower(iHeiCount, 100)
        ReDim fOverallUoaActualHeiResearchPower(iHeiCount, 100)
        ReDim fOverallUoaPredictedHeiResearchPower(iHeiCount, 100)
        iMaxIter = 100
        ReDim fUoaActualHeiGpaRank(iHeiCount, iMaxIter)
        ReDim fUoaPredictedHeiGpaRank(iHeiCount, iMaxIter)
        ReDim fOverallUoaActualHeiGpaRank(iHeiCount, iMaxIter)
        ReDim fOverallUoaPredictedHeiGpaRank(iHeiCount, iMaxIter)
        ReDim fUoaActualHeiResearchPowerRank(iHeiCount, iMaxIter)
        ReDim fUoaPredictedHeiResearchPowerRank(iHeiCount, iMaxIter)
        ReDim fOverallUoaActualHeiResearchPowerRank(iHeiCount, iMaxIter)
        ReDim fOverallUoaPredictedHeiResearchPowerRank(iHeiCount, iMaxIter)

        ' One entry per institution, rebuilt at each group end from that group's columns.
        ReDim fPredictedHeiGpaChangeMean(iHeiCount)
        ReDim fPredictedHeiGpaChangeMin(iHeiCount)
        ReDim fPredictedHeiGpaChangeMax(iHeiCount)
        ReDim fOverallHeiGpaChangeMean(iHeiCount)
        ReDim fOverallHeiGpaChangeMin(iHeiCount)
        ReDim fOverallHeiGpaChangeMax(iHeiCount)
        ReDim fPredictedHeiResearchPowerChangeMean(iHeiCount)
        ReDim fPredictedHeiResearchPowerChangeMin(iHeiCount)
        ReDim fPredictedHeiResearchPowerChangeMax(iHeiCount)
        ReDim fOverallHeiResearchPowerChangeMean(iHeiCount)
        ReDim fOverallHeiResearchPowerChangeMin(iHeiCount)
        ReDim fOverallHeiResearchPowerChangeMax(iHeiCount)

        ReDim fPredictedHeiGpaRankChangeMean(iHeiCount)
        ReDim fPredictedHeiGpaRankChangeMin(iHeiCount)
        ReDim fPredictedHeiGpaRankChangeMax(iHeiCount)
        ReDim fOverallHeiGpaRankChangeMean(iHeiCount)
        ReDim fOverallHeiGpaRankChangeMin(iHeiCount)
        ReDim fOverallHeiGpaRankChangeMax(iHeiCount)
        ReDim fPredictedHeiResearchPowerRankChangeMean(iHeiCount)
        ReDim fPredictedHeiResearchPowerRankChangeMin(iHeiCount)
        ReDim fPredictedHeiResearchPowerRankChangeMax(iHeiCount)
        ReDim fOverallHeiResearchPowerRankChangeMean(iHeiCount)
        ReDim fOverallHeiResearchPowerRankChangeMin(iHeiCount)
        ReDim fOverallHeiResearchPowerRankChangeMax(iHeiCount)

        iNextIteration = 0
        For iFile = 0 To UBound(iUoA_Array)
            If iUoA_Array(iSortIndex_Array(iFile)) > 0 Then
                ' iIteration starts at the Integer default of 0 and is reset to 0 at each group
                ' end, so the first file of every group fills column 1.
                iIteration += 1
                '"Reading data file"
                modBasicFileOperations.LookBusyDoingArray(iFile, sFile_Array, frmSearch)
                ' Fills the per-institution actual and predicted grade counts for this file and
                ' writes its exact-match accuracy straight into fAccuracy(iIteration), since an
                ' array element passed ByRef is passed by reference.
                Call RutraReadActualAndPredictedScoresByHeiForOneFile(sFile_Array(iSortIndex_Array(iFile)), sHeiId, iHeiId_LessPtr, iHeiId_MorePtr, iHeiCount, iHeiPredictedGrades, iHeiActualGrades, fAccuracy(iIteration))

                ' GPA mode (bGpa True) writes column iIteration of the GPA tables and their ranks.
                Call RutraCompareActualAndPredictedScoresByHei(iHeiCount, iUoA_Array(iSortIndex_Array(iFile)), iUoaHeiOutputGradeCount, iHeiPredictedGrades, iHeiActualGrades, iIteration, True, iMissing, fUoaActualHeiGpa, fUoaPredictedHeiGpa, fOverallUoaActualHeiGpa, fOverallUoaPredictedHeiGpa, fUoaActualHeiGpaRank, fUoaPredictedHeiGpaRank, fOverallUoaActualHeiGpaRank, fOverallUoaPredictedHeiGpaRank)

                ' Same grade counts in research power mode (bGpa False), where grade index 3
                ' counts 0.25 and index 4 counts 1, into the research power tables.
                Call RutraCompareActualAndPredictedScoresByHei(iHeiCount, iUoA_Array(iSortIndex_Array(iFile)), iUoaHeiOutputGradeCount, iHeiPredictedGrades, iHeiActualGrades, iIteration, False, iMissing, fUoaActualHeiResearchPower, fUoaPredictedHeiResearchPower, fOverallUoaActualHeiResearchPower, fOverallUoaPredictedHeiResearchPower, fUoaActualHeiResearchPowerRank, fUoaPredictedHeiResearchPowerRank, fOverallUoaActualHeiResearchPowerRank, fOverallUoaPredictedHeiResearchPowerRank)

                Call RutraCountPredictedArticlesByHei(iHeiPredictedGrades, iHeiCount, iIteration, iUoaHeiSamplePredictedArticleCount)

                ' Looks ahead to the next file in sorted order on all four sort keys; because
                ' sorting puts equal keys together, each run of equal keys is one group. The iFile
                ' test stops the look-ahead at the last file, and AndAlso short-circuits so the
                ' index iFile + 1 is never read out of range.
                If iFile <> UBound(iUoA_Array) AndAlso iUoA_Array(iSortIndex_Array(iFile)) = iUoA_Array(iSortIndex_Array(iFile + 1)) AndAlso iDatasetPosition_Array(iSortIndex_Array(iFile)) = iDatasetPosition_Array(iSortIndex_Array(iFile + 1)) AndAlso iTrainingSetSize_Array_Array(iSortIndex_Array(iFile)) = iTrainingSetSize_Array_Array(iSortIndex_Array(iFile + 1)) AndAlso sTrainingSetSize_Array_Array(iSortIndex_Array(iFile)) = sTrainingSetSize_Array_Array(iSortIndex_Array(iFile + 1)) Then
                    ' Do nothing until the next file is a different UoA, dataset, method or training set size.
                Else
                    ' Status bar shows the group's unit, dataset label, training set size and size
                    ' label.
                    frmSearch.sbrStatusBar.Text = CStr(iUoA_Array(iSortIndex_Array(iFile))) & " " & sDataset_Array(iDatasetPosition_Array(iSortIndex_Array(iFile))) & " " & CStr(iTrainingSetSize_Array_Array(iSortIndex_Array(iFile))) & " " & sTrainingSetSize_Array_Array(iSortIndex_Array(iFile))

                    ' Lets the form repaint and respond between groups, since the whole loop runs
                    ' on the calling thread.
                    System.Windows.Forms.Application.DoEvents()

                    ' The header calls this the mean accuracy of the group; for example three
                    ' files at 0.60, 0.62 and 0.64 give 0.62.
                    fMeanAccuracy = f_SampleMean(fAccuracy, 1, iIteration)

                    ' Each call compares the predicted table with the actual table over
                    ' institutions 1 to iHeiCount and columns 1 to iIteration, passing iMissing,
                    ' and fills the per-institution mean, min and max arrays printed below.
                    Call MeanDifferenceMinMaxDoubleArraySetByCol1(fUoaPredictedHeiGpa, fUoaActualHeiGpa, 1, iHeiCount, 1, iIteration, iMissing, fPredictedHeiGpaChangeMean, fPredictedHeiGpaChangeMin, fPredictedHeiGpaChangeMax)
                    Call MeanDifferenceMinMaxDoubleArraySetByCol1(fOverallUoaPredictedHeiGpa, fOverallUoaActualHeiGpa, 1, iHeiCount, 1, iIteration, iMissing, fOverallHeiGpaChangeMean, fOverallHeiGpaChangeMin, fOverallHeiGpaChangeMax)

                    Call MeanDifferenceMinMaxDoubleArraySetByCol1(fUoaPredictedHeiGpaRank, fUoaActualHeiGpaRank, 1, iHeiCount, 1, iIteration, iMissing, fPredictedHeiGpaRankChangeMean, fPredictedHeiGpaRankChangeMin, fPredictedHeiGpaRankChangeMax)
                    Call MeanDifferenceMinMaxDoubleArraySetByCol1(fOverallUoaPredictedHeiGpaRank, fOverallUoaActualHeiGpaRank, 1, iHeiCount, 1, iIteration, iMissing, fOverallHeiGpaRankChangeMean, fOverallHeiGpaRankChangeMin, fOverallHeiGpaRankChangeMax)

                    Call MeanDifferenceMinMaxDoubleArraySetByCol1(fUoaPredictedHeiResearchPower, fUoaActualHeiResearchPower, 1, iHeiCount, 1, iIteration, iMissing, fPredictedHeiResearchPowerChangeMean, fPredictedHeiResearchPowerChangeMin, fPredictedHeiResearchPowerChangeMax)
                    Call MeanDifferenceMinMaxDoubleArraySetByCol1(fOverallUoaPredictedHeiResearchPower, fOverallUoaActualHeiResearchPower, 1, iHeiCount, 1, iIteration, iMissing, fOverallHeiResearchPowerChangeMean, fOverallHeiResearchPowerChangeMin, fOverallHeiResearchPowerChangeMax)

                    Call MeanDifferenceMinMaxDoubleArraySetByCol1(fUoaPredictedHeiResearchPowerRank, fUoaActualHeiResearchPowerRank, 1, iHeiCount, 1, iIteration, iMissing, fPredictedHeiResearchPowerRankChangeMean, fPredictedHeiResearchPowerRankChangeMin, fPredictedHeiResearchPowerRankChangeMax)
                    Call MeanDifferenceMinMaxDoubleArraySetByCol1(fOverallUoaPredictedHeiResearchPowerRank, fOverallUoaActualHeiResearchPowerRank, 1, iHeiCount, 1, iIteration, iMissing, fOverallHeiResearchPowerRankChangeMean, fOverallHeiResearchPowerRankChangeMin, fOverallHeiResearchPowerRankChangeMax)


                    ' Row prefix: the training set size is printed as a number; the size label
                    ' only takes part in grouping and the status bar.
                    sPredictedGpaLine = CStr(iUoA_Array(iSortIndex_Array(iFile))) & vbTab & CStr(iTrainingSetSize_Array_Array(iSortIndex_Array(iFile))) & vbTab & sDataset_Array(iDatasetPosition_Array(iSortIndex_Array(iFile))) & vbTab & Format(fMeanAccuracy, "0.000000") & vbTab

                    For iHeiIndex = 1 To iHeiCount
                        ' Only institutions with at least one output in this unit get a row; an
                        ' institution with outputs but no predicted articles in the group still
                        ' gets one, built from missing-marker cells.
                        If iUoaHeiOutputGradeTotal(iHeiIndex, iUoA_Array(iSortIndex_Array(iFile))) > 0 Then

                            ' Institution name, its output total in the unit, and the average over
                            ' the group's columns of its predicted article count, with iMissing
                            ' passed.
                            sDisplay = sHeiName(iHeiIndex) & vbTab & iUoaHeiOutputGradeTotal(iHeiIndex, iUoA_Array(iSortIndex_Array(iFile))) & vbTab & Format(f_MeanIntFixedCol1(iUoaHeiSamplePredictedArticleCount, iHeiIndex, 1, iIteration, iMissing), "0.0") & vbTab

                            ' Subset rows print the average of the actual subset score over the
                            ' group's columns, then the mean, min and max changes.
                            writerPredictedResearchPower.WriteLine(sPredictedGpaLine & sDisplay & Format(f_MeanFixedCol1(fUoaActualHeiResearchPower, iHeiIndex, 1, iIteration, iMissing), "0.000000") & vbTab & Format(fPredictedHeiResearchPowerChangeMean(iHeiIndex), "0.000000") & vbTab & Format(fPredictedHeiResearchPowerChangeMin(iHeiIndex), "0.000000") & vbTab & Format(fPredictedHeiResearchPowerChangeMax(iHeiIndex), "0.000000"))

                            writerPredictedGpa.WriteLine(sPredictedGpaLine & sDisplay & Format(f_MeanFixedCol1(fUoaActualHeiGpa, iHeiIndex, 1, iIteration, iMissing), "0.000000") & vbTab & Format(fPredictedHeiGpaChangeMean(iHeiIndex), "0.000000") & vbTab & Format(fPredictedHeiGpaChangeMin(iHeiIndex), "0.000000") & vbTab & Format(fPredictedHeiGpaChangeMax(iHeiIndex), "0.000000"))

                            ' Whole-unit actual values come from column 1 only: they depend solely
                            ' on the profile grade counts for this unit, so every column of the
                            ' group holds the same number.
                            writerOverallResearchPower.WriteLine(sPredictedGpaLine & sDisplay & Format(fOverallUoaActualHeiResearchPower(iHeiIndex, 1), "0.000000") & vbTab & Format(fOverallHeiResearchPowerChangeMean(iHeiIndex), "0.000000") & vbTab & Format(fOverallHeiResearchPowerChangeMin(iHeiIndex), "0.000000") & vbTab & Format(fOverallHeiResearchPowerChangeMax(iHeiIndex), "0.000000"))

                            writerOverallGpa.WriteLine(sPredictedGpaLine & sDisplay & Format(fOverallUoaActualHeiGpa(iHeiIndex, 1), "0.000000") & vbTab & Format(fOverallHeiGpaChangeMean(iHeiIndex), "0.000000") & vbTab & Format(fOverallHeiGpaChangeMin(iHeiIndex), "0.000000") & vbTab & Format(fOverallHeiGpaChangeMax(iHeiIndex), "0.000000"))

                            ' Rank files print the average actual rank to two decimals and the
                            ' rank changes to three.
                            writerPredictedResearchPowerRank.WriteLine(sPredictedGpaLine & sDisplay & Format(f_MeanFixedCol1(fUoaActualHeiResearchPowerRank, iHeiIndex, 1, iIteration, iMissing), "0.00") & vbTab & Format(fPredictedHeiResearchPowerRankChangeMean(iHeiIndex), "0.000") & vbTab & Format(fPredictedHeiResearchPowerRankChangeMin(iHeiIndex), "0.000") & vbTab & Format(fPredictedHeiResearchPowerRankChangeMax(iHeiIndex), "0.000"))

                            writerPredictedGpaRank.WriteLine(sPredictedGpaLine & sDisplay & Format(f_MeanFixedCol1(fUoaActualHeiGpaRank, iHeiIndex, 1, iIteration, iMissing), "0.00") & vbTab & Format(fPredictedHeiGpaRankChangeMean(iHeiIndex), "0.000") & vbTab & Format(fPredictedHeiGpaRankChangeMin(iHeiIndex), "0.000") & vbTab & Format(fPredictedHeiGpaRankChangeMax(iHeiIndex), "0.000"))

                            ' Overall actual ranks also come from column 1, because they are
                            ' ranked from the same whole-unit actual values in every column.
                            writerOverallResearchPowerRank.WriteLine(sPredictedGpaLine & sDisplay & Format(fOverallUoaActualHeiResearchPowerRank(iHeiIndex, 1), "0.00") & vbTab & Format(fOverallHeiResearchPowerRankChangeMean(iHeiIndex), "0.000") & vbTab & Format(fOverallHeiResearchPowerRankChangeMin(iHeiIndex), "0.000") & vbTab & Format(fOverallHeiResearchPowerRankChangeMax(iHeiIndex), "0.000"))

                            writerOverallGpaRank.WriteLine(sPredictedGpaLine & sDisplay & Format(fOverallUoaActualHeiGpaRank(iHeiIndex, 1), "0.00") & vbTab & Format(fOverallHeiGpaRankChangeMean(iHeiIndex), "0.000") & vbTab & Format(fOverallHeiGpaRankChangeMin(iHeiIndex), "0.000") & vbTab & Format(fOverallHeiGpaRankChangeMax(iHeiIndex), "0.000"))

                        End If
                    Next iHeiIndex

                    iNextIteration = iFile + 1
                    ' The next group starts again at column 1 and overwrites earlier cells;
                    ' columns above the new iIteration are never passed to the helpers, so a
                    ' larger earlier group leaves nothing that is read.
                    iIteration = 0
                End If
            End If
        Next iFile

        ' Closing flushes each writer's buffered rows to its file.
        writerPredictedResearchPower.Close()
        writerOverallResearchPower.Close()
        writerPredictedGpa.Close()
        writerOverallGpa.Close()

        writerPredictedResearchPowerRank.Close()
        writerOverallResearchPowerRank.Close()
        writerPredictedGpaRank.Close()
        writerOverallGpaRank.Close()
    End Sub


    ''' <summary>
    ''' Stores, for each institution 1 to iHeiCount, the total of its predicted grade counts over
    ''' indexes 0 to 4 in column iIteration. The target array is passed ByVal, but arrays are
    ''' reference types, so the writes land in the caller's array.
    ''' </summary>
    Public Sub RutraCountPredictedArticlesByHei(ByRef iHeiPredictedGrades(,) As Integer, ByVal iHeiCount As Integer, ByVal iIteration As Integer, ByVal iHeiPredictedArticleCount(,) As Integer)
        Dim iHei As Integer
        For iHei = 1 To iHeiCount
            ' For example predicted counts 1, 0, 2, 3, 1 over indexes 0 to 4 store 7.
            iHeiPredictedArticleCount(iHei, iIteration) = iHeiPredictedGrades(iHei, 0) + iHeiPredictedGrades(iHei, 1) + iHeiPredictedGrades(iHei, 2) + iHeiPredictedGrades(iHei, 3) + iHeiPredictedGrades(iHei, 4)

        Next iHei
    End Sub


    ''' <summary>
    ''' Reads a tab-separated summary whose first line is a header and whose columns 0 to 3 hold
    ''' unit, input size, method and accuracy. It writes the header, then for each unit only the
    ''' rows at that unit's largest input size using the method that scored highest at that size.
    ''' </summary>
    Public Sub ReportMostAccurateLargestInputSetPerUoA(ByRef sInputfile As String, sSaveFile As String)
        ' Loops through a summary file with a line per UoA and dataset size.
        ' Some runs have two prediction methods but as Uni sizes tested in both methods are the same
        ' we will still be able to look for the most accurate dataset size accross methods.

        Dim iScopusUnivIdOrd As Integer = 0
        ' Column ordinals within each split line; column 0 supplies the unit number.
        Dim iInputSizeOrd As Integer = 1
        Dim iPredictMethodOrd As Integer = 2
        Dim iMinAccuracyOrd As Integer = 3
        Dim iFileCount As Integer
        Dim iFile As Integer
        Dim sLine As String
        Dim sLine_Array() As String
        Dim iUoA_Array As Integer()
        Dim iSampleSize_Array As Integer()
        Dim fAccuracy_Array As Double()
        Dim sPredictMethod_Array As String()
        Dim sLine_Array_Array As String()
        Dim iMaxSampleSize_Array As Integer()
        Dim fMaxAccuracy_Array As Double()
        Dim sMaxPredictMethod_Array As String()
        Dim writer As System.IO.StreamWriter

        ' Row arrays are sized from i_CountLinesInFile so that slot 0 holds the header and data
        ' rows go in slots from 1.
        iFileCount = i_CountLinesInFile(sInputfile, False)
        ReDim iUoA_Array(iFileCount)
        ReDim iSampleSize_Array(iFileCount)
        ReDim fAccuracy_Array(iFileCount)
        ReDim sPredictMethod_Array(iFileCount)
        ReDim sLine_Array_Array(iFileCount)
        ' Per-unit maxima are indexed by unit number, so units must lie in 0 to 34; zero starting
        ' values mean a size must exceed 0 to be recorded and an accuracy must exceed 0 to pick a
        ' method.
        ReDim iMaxSampleSize_Array(34)
        ReDim fMaxAccuracy_Array(34)
        ReDim sMaxPredictMethod_Array(34)

        iFileCount = 0

        Dim reader As New System.IO.StreamReader(sInputfile)
        sLine = reader.ReadLine
        ' The header is kept verbatim so the output file has the same columns as the input.
        If sLine IsNot Nothing Then
            sLine_Array_Array(0) = sLine
            sLine = reader.ReadLine
        End If

        Do Until sLine Is Nothing
            sLine_Array = sLine.Split(ControlChars.Tab)
            ' Lines with fewer than four fields are skipped without taking a slot; Val reads a
            ' leading number and gives 0 for text, so a non-numeric unit lands in slot 0.
            If UBound(sLine_Array) >= iMinAccuracyOrd Then
                iFileCount += 1
                iUoA_Array(iFileCount) = CInt(Val(sLine_Array(iScopusUnivIdOrd)))
                iSampleSize_Array(iFileCount) = CInt(Val(sLine_Array(iInputSizeOrd)))

                ' First pass only finds each unit's largest input size; accuracy can only be
                ' judged once that size is known.
                If iSampleSize_Array(iFileCount) > iMaxSampleSize_Array(iUoA_Array(iFileCount)) Then
                    iMaxSampleSize_Array(iUoA_Array(iFileCount)) = iSampleSize_Array(iFileCount)
                End If
                fAccuracy_Array(iFileCount) = Val(sLine_Array(iMinAccuracyOrd))
                sPredictMethod_Array(iFileCount) = sLine_Array(iPredictMethodOrd)
                sLine_Array_Array(iFileCount) = sLine

            End If
            sLine = reader.ReadLine
        Loop
        reader.Close()
        System.Windows.Forms.Application.DoEvents()
        ' Second pass: among rows at their unit's largest size, the strict greater-than keeps the
        ' first row to reach the top accuracy, so ties go to the method met first. For unit 3 with
        ' rows (50, A, 0.60), (100, A, 0.55), (100, B, 0.58), size 100 wins and method B is chosen
        ' with 0.58 even though 0.60 is higher at size 50.
        For iFile = 1 To iFileCount
            If iSampleSize_Array(iFile) = iMaxSampleSize_Array(iUoA_Array(iFile)) Then
                If fAccuracy_Array(iFile) > fMaxAccuracy_Array(iUoA_Array(iFile)) Then
                    fMaxAccuracy_Array(iUoA_Array(iFile)) = fAccuracy_Array(iFile)
                    sMaxPredictMethod_Array(iUoA_Array(iFile)) = sPredictMethod_Array(iFile)
                End If
            End If
        Next iFile
        ' The most accurate predict method on the largest dataset size is found and ready to report.

        writer = New System.IO.StreamWriter(sSaveFile)
        writer.WriteLine(sLine_Array_Array(0))
        ' Every row at the largest size whose method matches the winner is written in input order,
        ' so repeated rows for that pair all appear.
        For iFile = 1 To iFileCount
            If iSampleSize_Array(iFile) = iMaxSampleSize_Array(iUoA_Array(iFile)) Then
                If sMaxPredictMethod_Array(iUoA_Array(iFile)) = sPredictMethod_Array(iFile) Then
                    writer.WriteLine(sLine_Array_Array(iFile))
                End If
            End If
        Next iFile
        writer.Close()
    End Sub

    ''' <summary>
    ''' For one unit and file column iIteration, fills per institution four scores and their ranks:
    ''' the predicted outputs scored from their actual and from their predicted grades, and the
    ''' whole unit scored from the profile grades and from the profile with those outputs' actual
    ''' grades swapped for predicted ones. bGpa selects the GPA formula, where index g weighs g, or
    ''' the research power formula, where index 3 weighs 0.25 and index 4 weighs 1; each weighted
    ''' sum is divided by an output count, and VB's / always divides in Double, so integer sums are
    ''' not truncated.
    ''' </summary>
    Public Sub RutraCompareActualAndPredictedScoresByHei(ByVal iHeiCount As Integer, ByVal iUoA As Integer, ByRef iHeiUoaOverallGrades(,,) As Integer, ByRef iHeiPredictedGrades(,) As Integer, ByRef iHeiActualGrades(,) As Integer, ByVal iIteration As Integer, ByVal bGpa As Boolean, ByVal iMissing As Integer, ByRef fHeiActualGpa(,) As Double, ByRef fHeiPredictedGpa(,) As Double, _
    ByRef fHeiOverallActualGpa(,) As Double, ByRef fHeiOverallPredictedGpa(,) As Double, ByRef fHeiActualGpaRank(,) As Double, ByRef fHeiPredictedGpaRank(,) As Double, ByRef fHeiOverallActualGpaRank(,) As Double, ByRef fHeiOverallPredictedGpaRank(,) As Double)
        Dim iHei As Integer
        Dim iActualOutputCount As Integer
        Dim iPredictedOutputCount As Integer
        ' Need to accumulate actual grades by HEI. 100 sample sizes needs oodles of space and time.
        For iHei = 1 To iHeiCount
            ' Actual output count of this institution in this unit, from the profile across all
            ' five grade indexes.
            iActualOutputCount = (iHeiUoaOverallGrades(iHei, iUoA, 0) + iHeiUoaOverallGrades(iHei, iUoA, 1) + iHeiUoaOverallGrades(iHei, iUoA, 2) + iHeiUoaOverallGrades(iHei, iUoA, 3) + iHeiUoaOverallGrades(iHei, iUoA, 4))
            If iActualOutputCount > 0 Then
                ' Each prediction line adds one to both the actual and the predicted counts of its
                ' institution, so this total also equals the actual subset size and is the
                ' denominator for both subset scores.
                iPredictedOutputCount = iHeiPredictedGrades(iHei, 0) + iHeiPredictedGrades(iHei, 1) + iHeiPredictedGrades(iHei, 2) + iHeiPredictedGrades(iHei, 3) + iHeiPredictedGrades(iHei, 4)
                '  Then only include articles predicted.
                If iPredictedOutputCount > 0 Then

                    If bGpa Then
                        ' Example: subset actual counts at indexes 3 and 4 of 2 and 1 weigh 6 + 4
                        ' = 10, giving 10 / 3 = 3.333; predicted counts of 1 each at indexes 2, 3
                        ' and 4 weigh 9, giving 3.0.
                        fHeiActualGpa(iHei, iIteration) = CDbl(iHeiActualGrades(iHei, 1) + (2 * iHeiActualGrades(iHei, 2)) + (3 * iHeiActualGrades(iHei, 3)) + (4 * iHeiActualGrades(iHei, 4))) / iPredictedOutputCount
                        fHeiPredictedGpa(iHei, iIteration) = CDbl(iHeiPredictedGrades(iHei, 1) + (2 * iHeiPredictedGrades(iHei, 2)) + (3 * iHeiPredictedGrades(iHei, 3)) + (4 * iHeiPredictedGrades(iHei, 4))) / iPredictedOutputCount

                        ' Removes the subset's actual weighted sum from the profile and adds its
                        ' predicted sum. With profile counts 0, 0, 2, 5, 3 (10 outputs, weighted
                        ' 31) and the subset above, this gives (31 - 10 + 9) / 10 = 3.0 against an
                        ' actual 3.1.
                        fHeiOverallPredictedGpa(iHei, iIteration) = (iHeiUoaOverallGrades(iHei, iUoA, 1) + (2 * iHeiUoaOverallGrades(iHei, iUoA, 2)) + (3 * iHeiUoaOverallGrades(iHei, iUoA, 3)) + (4 * iHeiUoaOverallGrades(iHei, iUoA, 4)) - ((iHeiActualGrades(iHei, 1) + (2 * iHeiActualGrades(iHei, 2)) + (3 * iHeiActualGrades(iHei, 3)) + (4 * iHeiActualGrades(iHei, 4)))) + ((iHeiPredictedGrades(iHei, 1) + (2 * iHeiPredictedGrades(iHei, 2)) + (3 * iHeiPredictedGrades(iHei, 3)) + (4 * iHeiPredictedGrades(iHei, 4))))) / iActualOutputCount

                        fHeiOverallActualGpa(iHei, iIteration) = (iHeiUoaOverallGrades(iHei, iUoA, 1) + (2 * iHeiUoaOverallGrades(iHei, iUoA, 2)) + (3 * iHeiUoaOverallGrades(iHei, iUoA, 3)) + (4 * iHeiUoaOverallGrades(iHei, iUoA, 4))) / iActualOutputCount
                    Else
                        ' Example: subset actual counts 2 at index 3 and 1 at index 4 give (0.5 +
                        ' 1) / 3 = 0.5; predicted counts 1 and 1 give (0.25 + 1) / 3 = 0.4167.
                        fHeiActualGpa(iHei, iIteration) = (CDbl(0.25 * iHeiActualGrades(iHei, 3)) + iHeiActualGrades(iHei, 4)) / iPredictedOutputCount
                        fHeiPredictedGpa(iHei, iIteration) = (CDbl(0.25 * iHeiPredictedGrades(iHei, 3)) + iHeiPredictedGrades(iHei, 4)) / iPredictedOutputCount

                        ' Same swap in research power form: with profile counts 5 at index 3 and 3
                        ' at index 4 (10 outputs) and the subset above, (4.25 - 1.5 + 1.25) / 10 =
                        ' 0.4 against an actual 0.425.
                        fHeiOverallPredictedGpa(iHei, iIteration) = ((CDbl(0.25 * iHeiUoaOverallGrades(iHei, iUoA, 3)) + iHeiUoaOverallGrades(iHei, iUoA, 4)) - (CDbl(0.25 * iHeiActualGrades(iHei, 3)) + iHeiActualGrades(iHei, 4)) + (CDbl(0.25 * iHeiPredictedGrades(iHei, 3)) + iHeiPredictedGrades(iHei, 4))) / iActualOutputCount

                        fHeiOverallActualGpa(iHei, iIteration) = (CDbl(0.25 * iHeiUoaOverallGrades(iHei, iUoA, 3)) + iHeiUoaOverallGrades(iHei, iUoA, 4)) / iActualOutputCount

                    End If
                Else
                    ' This file predicted none of the institution's outputs: subset cells and
                    ' their ranks get the missing marker, while both whole-unit values are the
                    ' unchanged profile score because nothing was swapped.
                    fHeiActualGpa(iHei, iIteration) = iMissing
                    fHeiPredictedGpa(iHei, iIteration) = iMissing
                    fHeiActualGpaRank(iHei, iIteration) = iMissing
                    fHeiPredictedGpaRank(iHei, iIteration) = iMissing
                    ' If all the Hei's outputs in that field are seen then you need to record their Overall (perfect) Gpa
                    If bGpa Then
                        fHeiOverallPredictedGpa(iHei, iIteration) = (iHeiUoaOverallGrades(iHei, iUoA, 1) + (2 * iHeiUoaOverallGrades(iHei, iUoA, 2)) + (3 * iHeiUoaOverallGrades(iHei, iUoA, 3)) + (4 * iHeiUoaOverallGrades(iHei, iUoA, 4))) / iActualOutputCount
                    Else
                        fHeiOverallPredictedGpa(iHei, iIteration) = (CDbl(0.25 * iHeiUoaOverallGrades(iHei, iUoA, 3)) + iHeiUoaOverallGrades(iHei, iUoA, 4)) / iActualOutputCount
                    End If

                    fHeiOverallActualGpa(iHei, iIteration) = fHeiOverallPredictedGpa(iHei, iIteration)

                End If
            Else
                ' The institution has no outputs in this unit, so every score is missing and it
                ' takes part in no comparison for this column.
                fHeiActualGpa(iHei, iIteration) = iMissing
                fHeiPredictedGpa(iHei, iIteration) = iMissing
                fHeiOverallActualGpa(iHei, iIteration) = iMissing
                fHeiOverallPredictedGpa(iHei, iIteration) = iMissing
                fHeiActualGpaRank(iHei, iIteration) = 0
                fHeiPredictedGpaRank(iHei, iIteration) = iMissing
                fHeiOverallPredictedGpaRank(iHei, iIteration) = iMissing
                fHeiOverallActualGpaRank(iHei, iIteration) = iMissing
            End If
        Next iHei
        ' Ranking must follow the loop because it compares all institutions at once; each of the
        ' four score arrays is ranked over institutions 1 to iHeiCount in column iIteration into
        ' its rank array, with iMissing passed.
        Call RankDoubleArrayHighest1(fHeiActualGpa, iIteration, iHeiCount, fHeiActualGpaRank, iMissing)
        Call RankDoubleArrayHighest1(fHeiPredictedGpa, iIteration, iHeiCount, fHeiPredictedGpaRank, iMissing)
        Call RankDoubleArrayHighest1(fHeiOverallActualGpa, iIteration, iHeiCount, fHeiOverallActualGpaRank, iMissing)
        Call RankDoubleArrayHighest1(fHeiOverallPredictedGpa, iIteration, iHeiCount, fHeiOverallPredictedGpaRank, iMissing)
    End Sub

    ''' <summary>
    ''' Clears the grade count tables, then tallies one actual and one predicted grade per data line
    ''' of a prediction file for the institution whose id is in column 32. Returns in fAccuracy the
    ''' share of counted lines whose two grades match.
    ''' </summary>
    Public Sub RutraReadActualAndPredictedScoresByHeiForOneFile(ByRef sPredictionFile As String, ByRef sHeiId() As String, ByRef iHeiIdLessPtr() As Integer, ByRef iHeiIdMorePtr() As Integer, ByVal iHeiCount As Integer, ByRef iHeiPredictedGrades(,) As Integer, ByRef iHeiActualGrades(,) As Integer, ByRef fAccuracy As Double)
        ' Reset the Hei grade count. However as these values are small integers use Integer (not Long)
        Dim iHei As Integer
        Dim iActualGrade As Integer
        Dim iPredictedGrade As Integer
        ' Column positions in a split line; a line needs at least 82 fields, indexes 0 to 81, to
        ' be counted.
        Dim iPredictActualColumn As Integer = 80
        Dim iPredictPredictedColumn As Integer = 81
        Dim iHeiIdColumn As Integer = 33
        Dim iPredictHeiOutputLevelColumn As Integer = 32
        Dim iCorrect As Integer
        Dim iIncorrect As Integer
        Dim sLine As String
        Dim sLine_Array() As String

        Dim reader As System.IO.StreamReader

        ' Clears rows 0 to iHeiCount so no count from the previous file carries over.
        For iHei = 0 To iHeiCount
            For iPredictedGrade = 0 To 4
                iHeiPredictedGrades(iHei, iPredictedGrade) = 0
                iHeiActualGrades(iHei, iPredictedGrade) = 0
            Next iPredictedGrade
        Next iHei

        ' Then read in the predictions.
        reader = New System.IO.StreamReader(sPredictionFile)

        ' The first line is a header and is skipped.
        sLine = reader.ReadLine
        If sLine IsNot Nothing Then
            sLine = reader.ReadLine
        End If
        Do Until sLine Is Nothing
            sLine_Array = sLine.Split(ControlChars.Tab)
            If UBound(sLine_Array) >= iPredictPredictedColumn Then

                ' Looks up the institution id; only a positive position is counted, so unknown ids
                ' add to neither the grade tables nor the accuracy.
                iHei = Trie.i_GetTriePositionForString(sLine_Array(iPredictHeiOutputLevelColumn), sHeiId, iHeiIdLessPtr, iHeiIdMorePtr, iHeiCount, True)
                If iHei > 0 Then
                    ' Stored grades are offset by one to index the 0 to 4 tables: a stored 2 is
                    ' counted at index 3, which weighs 3 in GPA and 0.25 in research power. Stored
                    ' values must lie in -1 to 3 to stay inside the tables.
                    iActualGrade = CInt(Val(sLine_Array(iPredictActualColumn)) + 1)
                    iPredictedGrade = CInt(Val(sLine_Array(iPredictPredictedColumn)) + 1)
                    iHeiPredictedGrades(iHei, iPredictedGrade) += 1
                    iHeiActualGrades(iHei, iActualGrade) += 1

                    If iActualGrade = iPredictedGrade Then
                        iCorrect += 1
                    Else
                        iIncorrect += 1
                    End If
                Else
                    ' Shows a blocking message for every such line, naming the unknown id and the
                    ' value in column 33.
                    MsgBox("Unrecognised hei id <" & sLine_Array(iPredictHeiOutputLevelColumn) & "> for " & sLine_Array(iHeiIdColumn))
                End If

            End If
            sLine = reader.ReadLine
        Loop
        reader.Close()
        ' For example 45 matching lines out of 60 give 0.75; a file with no counted lines gives 0
        ' instead of dividing by zero.
        If iCorrect + iIncorrect > 0 Then
            fAccuracy = CDbl(iCorrect) / (iCorrect + iIncorrect)
        Else
            fAccuracy = 0
        End If

    End Sub


    ''' <summary>
    ''' Runs the three difference summaries on every file in the folder matching the broader
    ''' *predIdsScop.txt mask, not only the 2014-18 ones.
    ''' </summary>
    Public Sub RutraCompareActualAndPredictedScoreByJournalJifEtc(ByRef sFolder As String)
        Dim sScopusPredictionFile() As String
        Dim i As Integer

        sScopusPredictionFile = System.IO.Directory.GetFiles(sFolder, "*predIdsScop.txt")
        For i = 0 To UBound(sScopusPredictionFile)
            Call RutraCompareActualAndPredictedScoreByJournalJifEtcForOneFile(sScopusPredictionFile(i))
        Next i
    End Sub

    ''' <summary>
    ''' Reads actual and predicted scores from columns 84 and 85, and writes three summaries beside
    ''' the input file, each named by s_FilenameNewEnding: grouped by the field in column 2, grouped
    ''' by the institution id in column 33, and the institution ranks.
    ''' </summary>
    Private Sub RutraCompareActualAndPredictedScoreByJournalJifEtcForOneFile(ByRef sScopusPredictionFile As String)
        Const iPredictActualColumn As Integer = 84
        Const iPredictPredictedColumn As Integer = 85
        Const iPredictFieldColumn As Integer = 2
        Const iPredictHeiOutputLevelColumn As Integer = 33

        Call SummariseScoresPredictionsDifferencesByField(sScopusPredictionFile, iPredictActualColumn, iPredictPredictedColumn, iPredictFieldColumn, s_FilenameNewEnding(sScopusPredictionFile, "Jnl.txt"))
        Call SummariseScoresPredictionsDifferencesByField(sScopusPredictionFile, iPredictActualColumn, iPredictPredictedColumn, iPredictHeiOutputLevelColumn, s_FilenameNewEnding(sScopusPredictionFile, "Hei.txt"))
        Call SummariseScoresPredictionsDifferencesByFieldRanks(sScopusPredictionFile, iPredictActualColumn, iPredictPredictedColumn, iPredictHeiOutputLevelColumn, s_FilenameNewEnding(sScopusPredictionFile, "HeiRanks.txt"))
    End Sub

End Module
