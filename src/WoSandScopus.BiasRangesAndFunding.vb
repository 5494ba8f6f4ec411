' Summarises prediction-gain result files, parses set sizes out of filename text, loads
' output-profile rows into per-institution grade arrays, counts scores by UoA and year, and flags
' or totals funding in tab-separated Scopus files. The routines share no module state; they talk
' through files and caller-owned ByRef arrays. Each Rutra summariser reads matching rows, sorts an
' index over them, then scans runs of equal keys, so the sort must come before that scan. The two
' profile readers look up rows through i_GetTriePositionForString and write into arrays the caller
' must size for every slot and UoA number met.
Imports System.Math
Imports System.IO

Partial Module WoSandScopus

    ''' <summary>
    ''' Looks at every .txt file in sFolder and chooses a summariser from the text in its name. Each
    ''' summary goes next to its input under a name ending Sum.txt.
    ''' </summary>
    Public Sub RutraBiasMeansAndRanges(ByRef sFolder As String, ByRef sStringsInFilesToProcess() As String, ByRef frmSearch As Search)

        '18/03/2021
        Dim sFiles() As String
        sFiles = Directory.GetFiles(sFolder, "*.txt")

        Dim x As Integer

        For x = 0 To UBound(sFiles)
            LookBusyDoingArray(x, sFiles, frmSearch)
            ' Summaries from earlier runs end in Sum.txt and would otherwise be taken for inputs
            ' on a rerun.
            If sFiles(x).EndsWith("Sum.txt") Then Continue For
            ' A file whose name holds one of these four markers gets a single gain column. A name
            ' holding GenderDiffPredictions is handled by the two-column routine below instead.
            If sFiles(x).IndexOf("HeiDiffPredictions") > 0 Or sFiles(x).IndexOf("EcrDiffPredictions") > 0 Or sFiles(x).IndexOf("AuthorContribDiffPredictions") > 0 Or sFiles(x).IndexOf("InterdiscDiffPredictions") > 0 Then
                RutraBiasMeansAndRangesGroup(sFiles(x), sStringsInFilesToProcess, s_FilenameNewEnding(sFiles(x), "Sum.txt"))
            End If
            If sFiles(x).IndexOf("GenderDiffPredictions") > 0 Then
                RutraBiasMeansAndRangesDoubleGroup(sFiles(x), sStringsInFilesToProcess, s_FilenameNewEnding(sFiles(x), "Sum.txt"))
            End If
        Next

    End Sub

    ''' <summary>
    ''' Groups rows by filter string, train size, active-learn size and group label, and gives the
    ''' mean, min and max of two gain columns (8 and 15) per group. Column 0 holds the group label
    ''' and column 16 the filename from which both sizes are parsed.
    ''' </summary>
    Private Sub RutraBiasMeansAndRangesDoubleGroup(ByRef sInFile As String, ByRef sStringsInFilesToProcess() As String, ByRef sSaveFile As String)

        'Split to two groups with a third bit in the middle
        'For fairt execution time, sInFile should include data for only one algorithm and one metric
        'And process gender data only.

        Dim iFileColumn As Integer = 16
        Dim iPredictionGainFColumn As Integer = 8
        Dim iPredictionGainMColumn As Integer = 15
        Dim iGroupColumn As Integer = 0

        Dim x As Integer

        ' Every parallel array is 1-based and slot 0 stays unused. A file with more than
        ' iMaxRecords matching rows throws IndexOutOfRangeException.
        Const iMaxRecords As Integer = 1000000
        Dim sSortArray(iMaxRecords) As String
        Dim iFileListPointer(iMaxRecords) As Integer
        Dim iTrainSize(iMaxRecords) As Integer
        Dim iActiveLearnSetSize(iMaxRecords) As Integer
        Dim iRecordCount As Integer
        Dim dPredictionGainF(iMaxRecords) As Double
        Dim dPredictionGainM(iMaxRecords) As Double
        Dim sGroup(iMaxRecords) As String

        Dim iStreamR As New StreamReader(sInFile)
        ' The heading line is kept so it can be appended to the output heading. The columns after
        ' Records then line up with the copied sample row.
        Dim sColumnHeadings As String = iStreamR.ReadLine
        Dim sLineIn As String = iStreamR.ReadLine
        Dim sLineSplit() As String

        Do While Not sLineIn Is Nothing
            ' A row belongs to the first filter string found anywhere in it, and x becomes its
            ' file pointer. Exit For stops the search even when the row is too short, so a short
            ' row is dropped, not tried against later strings.
            For x = 0 To UBound(sStringsInFilesToProcess)
                If Not sLineIn.LastIndexOf(sStringsInFilesToProcess(x)) < 0 Then
                    sLineSplit = sLineIn.Split(vbTab)
                    ' Column 16 must exist, or the filename lookup would throw.
                    If UBound(sLineSplit) >= iFileColumn Then
                        iRecordCount += 1
                        sSortArray(iRecordCount) = sLineIn
                        sGroup(iRecordCount) = sLineSplit(iGroupColumn)
                        iFileListPointer(iRecordCount) = x
                        iTrainSize(iRecordCount) = i_TrainsetSizeInFilename(sLineSplit(iFileColumn))
                        iActiveLearnSetSize(iRecordCount) = i_ActiveLearningSetInFilename(sLineSplit(iFileColumn))
                        ' Val reads only a leading number and gives 0 for non-numeric text, so a
                        ' blank gain still counts in the mean as 0.
                        dPredictionGainF(iRecordCount) = Val(sLineSplit(iPredictionGainFColumn))
                        dPredictionGainM(iRecordCount) = Val(sLineSplit(iPredictionGainMColumn))
                    End If
                    Exit For
                End If
            Next
            sLineIn = iStreamR.ReadLine
        Loop
        iStreamR.Close()
        ' With no matching rows, no summary file is written at all.
        If iRecordCount < 1 Then Exit Sub

        Dim iSortKey() As Integer
        ' The identity permutation is the starting order. Only iSortKey is reordered; the data
        ' arrays stay in read order and are always reached through it.
        ReDim iSortKey(iRecordCount)
        For x = 1 To iRecordCount
            iSortKey(x) = x
        Next x

        ' Sorting by file pointer, train size, active-learn size and group makes records with
        ' equal keys adjacent. The run scan below relies on this, since it only compares
        ' neighbours.
        QuickSort3Integers1StringViaIndex(iFileListPointer, iTrainSize, iActiveLearnSetSize, sGroup, iSortKey, 1, iRecordCount)

        Dim iStreamW As New StreamWriter(sSaveFile)
        iStreamW.WriteLine("Group" & vbTab & "File" & vbTab & "Trainset" & vbTab & "ActiveLearnSet" & vbTab & "PredictionGainMeanF" & vbTab & "PredictionGainMinF" & vbTab & "PredictionGainMaxF" & vbTab & "PredictionGainMeanM" & vbTab & "PredictionGainMinM" & vbTab & "PredictionGainMaxM" & vbTab & "Records" & vbTab & sColumnHeadings)
        Dim iStart As Integer = 1
        Dim dPredictionGainMean_F, dPredictionGainMin_F, dPredictionGainMax_F, dPredictionGainMean_M, dPredictionGainMin_M, dPredictionGainMax_M As Double
        For x = 1 To iRecordCount
            ' Position x ends a run when it is the last record or the next record differs on any
            ' key. OrElse short-circuits, so iSortKey(x + 1) is never read once x = iRecordCount;
            ' that index would be outside iSortKey. For keys A, A, B, the scan writes rows 1–2 at
            ' x = 2 with Records 2, moves iStart to 3, then writes row 3 at x = 3.
            If x = iRecordCount _
                OrElse iFileListPointer(iSortKey(iStart)) <> iFileListPointer(iSortKey(x + 1)) _
                OrElse iTrainSize(iSortKey(iStart)) <> iTrainSize(iSortKey(x + 1)) _
                OrElse iActiveLearnSetSize(iSortKey(iStart)) <> iActiveLearnSetSize(iSortKey(x + 1)) _
                OrElse sGroup(iSortKey(iStart)) <> sGroup(iSortKey(x + 1)) Then
                MeanMinMax(dPredictionGainF, iSortKey, iStart, x, dPredictionGainMean_F, dPredictionGainMin_F, dPredictionGainMax_F)
                MeanMinMax(dPredictionGainM, iSortKey, iStart, x, dPredictionGainMean_M, dPredictionGainMin_M, dPredictionGainMax_M)
                ' Only the first record of a run is copied in full after the Records count. Other
                ' columns of later records in the run are not shown.
                iStreamW.WriteLine(sGroup(iSortKey(iStart)) & vbTab & sStringsInFilesToProcess(iFileListPointer(iSortKey(iStart))) & vbTab _
                                   & iTrainSize(iSortKey(iStart)) & vbTab & iActiveLearnSetSize(iSortKey(iStart)) & vbTab _
                                   & Format(dPredictionGainMean_F, "0.000000") & vbTab & Format(dPredictionGainMin_F, "0.000000") & vbTab & Format(dPredictionGainMax_F, "0.000000") & vbTab _
                                   & Format(dPredictionGainMean_M, "0.000000") & vbTab & Format(dPredictionGainMin_M, "0.000000") & vbTab & Format(dPredictionGainMax_M, "0.000000") & vbTab _
                                   & (x - iStart + 1) & vbTab & sSortArray(iSortKey(iStart)))
                iStart = x + 1
            End If
        Next
        iStreamW.Close()

    End Sub
    ''' <summary>
    ''' Single-gain version of the routine above. Column 0 holds the group, column 8 the gain and
    ''' column 9 the filename. Its filtering, sorting and run scan work the same way.
    ''' </summary>
    Public Sub RutraBiasMeansAndRangesGroup(ByRef sInFile As String, ByRef sStringsInFilesToProcess() As String, ByRef sSaveFile As String)

        Dim iFileColumn As Integer = 9
        Dim iPredictionGainColumn As Integer = 8
        Dim iGroupColumn As Integer = 0

        Dim x As Integer

        Const iMaxRecords As Integer = 1000000
        Dim sSortArray(iMaxRecords) As String
        Dim iFileListPointer(iMaxRecords) As Integer
        Dim iTrainSize(iMaxRecords) As Integer
        Dim iActiveLearnSetSize(iMaxRecords) As Integer
        Dim iRecordCount As Integer
        Dim dPredictionGain(iMaxRecords) As Double
        Dim sGroup(iMaxRecords) As String

        Dim iStreamR As New StreamReader(sInFile)
        Dim sColumnHeadings As String = iStreamR.ReadLine
        Dim sLineIn As String = iStreamR.ReadLine
        Dim sLineSplit() As String

        Do While Not sLineIn Is Nothing
            For x = 0 To UBound(sStringsInFilesToProcess)
                If Not sLineIn.LastIndexOf(sStringsInFilesToProcess(x)) < 0 Then
                    sLineSplit = sLineIn.Split(vbTab)
                    If UBound(sLineSplit) >= iFileColumn Then
                        iRecordCount += 1
                        sSortArray(iRecordCount) = sLineIn
                        sGroup(iRecordCount) = sLineSplit(iGroupColumn)
                        iFileListPointer(iRecordCount) = x
                        iTrainSize(iRecordCount) = i_TrainsetSizeInFilename(sLineSplit(iFileColumn))
                        iActiveLearnSetSize(iRecordCount) = i_ActiveLearningSetInFilename(sLineSplit(iFileColumn))
                        dPredictionGain(iRecordCount) = Val(sLineSplit(iPredictionGainColumn))
                    End If
                    Exit For
                End If
            Next
            sLineIn = iStreamR.ReadLine
        Loop
        iStreamR.Close()
        If iRecordCount < 1 Then Exit Sub

        Dim iSortKey() As Integer
        ReDim iSortKey(iRecordCount)
        For x = 1 To iRecordCount
            iSortKey(x) = x
        Next x

        QuickSort3Integers1StringViaIndex(iFileListPointer, iTrainSize, iActiveLearnSetSize, sGroup, iSortKey, 1, iRecordCount)

        Dim iStreamW As New StreamWriter(sSaveFile)
        ' The heading warns that columns after Records come from the first record of each run, as
        ' the write below does.
        iStreamW.WriteLine("Group" & vbTab & "File" & vbTab & "Trainset" & vbTab & "ActiveLearnSet" & vbTab & "PredictionGainMean" & vbTab & "PredictionGainMin" & vbTab & "PredictionGainMax" & vbTab & "Records [columns after this are taken from the first matching record]" & vbTab & sColumnHeadings)
        Dim iStart As Integer = 1
        Dim dPredictionGainMean, dPredictionGainMin, dPredictionGainMax As Double
        For x = 1 To iRecordCount
            If x = iRecordCount _
                OrElse iFileListPointer(iSortKey(iStart)) <> iFileListPointer(iSortKey(x + 1)) _
                OrElse iTrainSize(iSortKey(iStart)) <> iTrainSize(iSortKey(x + 1)) _
                OrElse iActiveLearnSetSize(iSortKey(iStart)) <> iActiveLearnSetSize(iSortKey(x + 1)) _
                OrElse sGroup(iSortKey(iStart)) <> sGroup(iSortKey(x + 1)) Then
                MeanMinMax(dPredictionGain, iSortKey, iStart, x, dPredictionGainMean, dPredictionGainMin, dPredictionGainMax)
                iStreamW.WriteLine(sGroup(iSortKey(iStart)) & vbTab & sStringsInFilesToProcess(iFileListPointer(iSortKey(iStart))) & vbTab _
                                   & iTrainSize(iSortKey(iStart)) & vbTab & iActiveLearnSetSize(iSortKey(iStart)) & vbTab _
                                   & Format(dPredictionGainMean, "0.000000") & vbTab & Format(dPredictionGainMin, "0.000000") _
                                   & vbTab & Format(dPredictionGainMax, "0.000000") & vbTab & (x - iStart + 1) & vbTab & sSortArray(iSortKey(iStart)))
                iStart = x + 1
            End If
        Next
        iStreamW.Close()

    End Sub

    ''' <summary>
    ''' Takes the number between the last " tr" and the next space. For "run tr500 act20 x.txt", the
    ''' start is just after " tr", the end is the space before "act", and the result is 500. It
    ''' returns 0 if there is no " tr" or no space after it, and Val also gives 0 if the text is not
    ''' numeric.
    ''' </summary>
    Public Function i_TrainsetSizeInFilename(ByRef sFilename As String) As Integer

        Dim iPos As Integer = sFilename.LastIndexOf(" tr")
        If iPos < 0 Then Return 0
        iPos += 3
        Dim iEndPos As Integer = sFilename.IndexOf(" ", iPos)
        If iEndPos < 0 Then Return 0
        Return CInt(Val(sFilename.Substring(iPos, iEndPos - iPos)))
    End Function

    ''' <summary>
    ''' Same parse for the text after the last " act": "run tr500 act20 x.txt" gives 20. The Try
    ''' returns 0 where CInt fails, such as a number too large for Integer.
    ''' </summary>
    Public Function i_ActiveLearningSetInFilename(ByRef sFilename As String) As Integer

        Dim iPos As Integer = sFilename.LastIndexOf(" act")
        If iPos < 0 Then Return 0
        iPos += 4
        Dim iEndPos As Integer = sFilename.IndexOf(" ", iPos)
        If iEndPos < 0 Then Return 0
        Try
            Return CInt(Val(sFilename.Substring(iPos, iEndPos - iPos)))
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Fills grade counts per institution and UoA from rows whose Measure column is "Outputs" and
    ''' that have at least 18 columns. Rows are keyed by the id in column 0. The name from the first
    ''' row seen for an id is kept. A later row for the same id and UoA overwrites earlier counts.
    ''' </summary>
    Public Sub ReadRef2021OutputProfileFileIdTrie(ByRef sRef2021OutputProfileFile As String, ByRef sHeiName() As String, ByRef sHeiId() As String, ByRef iHeiIdLessPtr() As Integer, ByRef iHeiIdMorePtr() As Integer, ByRef iHeiCount As Integer, ByRef iHeiUoaGrades(,,) As Integer, ByRef iHeiUoaOutputs(,) As Integer)

        'sHeiId only used to find data.  Name is saved here.
        '14/03/2021
        Const iIdCol As Integer = 0
        Const iNameCol As Integer = 1
        Const iUoaCol As Integer = 4
        Const iMeasureCol As Integer = 9
        Const iValueCol As Integer = 10
        Const iFourStarCol As Integer = 13
        Const iThreeStarCol As Integer = 14
        Const iTwoStarCol As Integer = 15
        Const iOneStarCol As Integer = 16
        Const iNotClassifiedCol As Integer = 17
        Dim sLineIn As String
        Dim sSplit() As String

        Dim iStream As New StreamReader(sRef2021OutputProfileFile)
        sLineIn = iStream.ReadLine
        ' The first line is headings. For an empty file both reads give Nothing and the loop never
        ' runs.
        If Not sLineIn Is Nothing Then sLineIn = iStream.ReadLine 'Read past headings
        Dim x As Integer
        Dim iHeiRecordId As Integer
        Dim dEastMidRatio As Double
        Do While Not sLineIn Is Nothing
            sSplit = sLineIn.Split(vbTab)
            If UBound(sSplit) >= iNotClassifiedCol Then
                If sSplit(iMeasureCol) = "Outputs" Then
                    iHeiRecordId = i_GetTriePositionForString(sSplit(iIdCol), sHeiId, iHeiIdLessPtr, iHeiIdMorePtr, iHeiCount, False)
                    If sHeiName(iHeiRecordId) = "" Then
                        sHeiName(iHeiRecordId) = sSplit(iNameCol)
                    End If
                    ' Column 10 scales each of the five grade columns by value × 0.025 × column.
                    ' With value 40 and column 13 at 37.5, that gives 37.5, which CInt rounds
                    ' half-to-even to 38.
                    dEastMidRatio = Val(sSplit(iValueCol))
                    x = CInt(Val(sSplit(iUoaCol)))
                    iHeiUoaGrades(iHeiRecordId, x, 4) = CInt(dEastMidRatio * 0.025 * Val(sSplit(iFourStarCol)))
                    iHeiUoaGrades(iHeiRecordId, x, 3) = CInt(dEastMidRatio * 0.025 * Val(sSplit(iThreeStarCol)))
                    iHeiUoaGrades(iHeiRecordId, x, 2) = CInt(dEastMidRatio * 0.025 * Val(sSplit(iTwoStarCol)))
                    iHeiUoaGrades(iHeiRecordId, x, 1) = CInt(dEastMidRatio * 0.025 * Val(sSplit(iOneStarCol)))
                    iHeiUoaGrades(iHeiRecordId, x, 0) = CInt(dEastMidRatio * 0.025 * Val(sSplit(iNotClassifiedCol)))
                    ' The total is the sum of the five rounded counts, so rounding can make it
                    ' differ from the unrounded product.
                    iHeiUoaOutputs(iHeiRecordId, x) = iHeiUoaGrades(iHeiRecordId, x, 4) + iHeiUoaGrades(iHeiRecordId, x, 3) + iHeiUoaGrades(iHeiRecordId, x, 2) + iHeiUoaGrades(iHeiRecordId, x, 1) + iHeiUoaGrades(iHeiRecordId, x, 0)
                End If
            End If
            sLineIn = iStream.ReadLine
        Loop
        iStream.Close()

    End Sub

    ''' <summary>
    ''' Same reading as ReadRef2021OutputProfileFileIdTrie, but rows are keyed by the name in column
    ''' 1. The id from the first row seen for a name is kept in sHeiId.
    ''' </summary>
    Public Sub ReadRef2021OutputProfileFileNameTrie(ByRef sRef2021OutputProfileFile As String, ByRef sHeiName() As String, ByRef sHeiId() As String, ByRef iHeiLessPtr() As Integer, ByRef iHeiMorePtr() As Integer, ByRef iHeiCount As Integer, ByRef iHeiUoaGrades(,,) As Integer, ByRef iHeiUoaOutputs(,) As Integer)

        Const iIdCol As Integer = 0
        Const iNameCol As Integer = 1
        Const iUoaCol As Integer = 4
        Const iMeasureCol As Integer = 9
        Const iValueCol As Integer = 10
        Const iFourStarCol As Integer = 13
        Const iThreeStarCol As Integer = 14
        Const iTwoStarCol As Integer = 15
        Const iOneStarCol As Integer = 16
        Const iNotClassifiedCol As Integer = 17
        Dim sLineIn As String
        Dim sSplit() As String

        Dim iStream As New StreamReader(sRef2021OutputProfileFile)
        sLineIn = iStream.ReadLine
        If Not sLineIn Is Nothing Then sLineIn = iStream.ReadLine 'Read past headings
        Dim x As Integer
        Dim iHeiRecordId As Integer
        Dim dEastMidRatio As Double
        Do While Not sLineIn Is Nothing
            sSplit = sLineIn.Split(vbTab)
            If UBound(sSplit) >= iNotClassifiedCol Then
                If sSplit(iMeasureCol) = "Outputs" Then
                    ' Rows with the same name but different ids share one slot, so their UoA
                    ' counts overwrite each other.
                    iHeiRecordId = i_GetTriePositionForString(sSplit(iNameCol), sHeiName, iHeiLessPtr, iHeiMorePtr, iHeiCount, False)
                    If sHeiId(iHeiRecordId) = "" Then
                        sHeiId(iHeiRecordId) = sSplit(iIdCol)
                    End If
                    dEastMidRatio = Val(sSplit(iValueCol))
                    x = CInt(Val(sSplit(iUoaCol)))
                    iHeiUoaGrades(iHeiRecordId, x, 4) = CInt(dEastMidRatio * 0.025 * Val(sSplit(iFourStarCol)))
                    iHeiUoaGrades(iHeiRecordId, x, 3) = CInt(dEastMidRatio * 0.025 * Val(sSplit(iThreeStarCol)))
                    iHeiUoaGrades(iHeiRecordId, x, 2) = CInt(dEastMidRatio * 0.025 * Val(sSplit(iTwoStarCol)))
                    iHeiUoaGrades(iHeiRecordId, x, 1) = CInt(dEastMidRatio * 0.025 * Val(sSplit(iOneStarCol)))
                    iHeiUoaGrades(iHeiRecordId, x, 0) = CInt(dEastMidRatio * 0.025 * Val(sSplit(iNotClassifiedCol)))
                    iHeiUoaOutputs(iHeiRecordId, x) = iHeiUoaGrades(iHeiRecordId, x, 4) + iHeiUoaGrades(iHeiRecordId, x, 3) + iHeiUoaGrades(iHeiRecordId, x, 2) + iHeiUoaGrades(iHeiRecordId, x, 1) + iHeiUoaGrades(iHeiRecordId, x, 0)
                End If
            End If
            sLineIn = iStream.ReadLine
        Loop
        iStream.Close()

    End Sub

    ''' <summary>
    ''' Counts rows by UoA, year and score, for all rows and for rows whose column 16 equals 1. Both
    ''' tables are written to one text file.
    ''' </summary>
    Public Sub DraneliaSummariseScoresByYear(ByRef sInputFile As String)

        'Summarise the scores by UoA and year, overall and for covid-marked outputs.

        '03/03/2021

        Dim iUoaCol As Integer = 1
        Dim iScoreCol As Integer = 54
        Dim iCovidMarkerCol As Integer = 16
        Dim iYearCol As Integer = 28
        Const iMaxRecs As Integer = 150000
        Dim x As Integer
        Dim iUoa(iMaxRecs) As Integer
        Dim iScore(iMaxRecs) As Integer
        Dim iCovidMarker(iMaxRecs) As Integer
        Dim iYear(iMaxRecs) As Integer
        Dim iRecords As Integer

        ' The four integer columns are read into 1-based arrays; iRecords returns how many rows
        ' were read.
        Read4IntegersFromFile(sInputFile, iUoaCol, iScoreCol, iCovidMarkerCol, iYearCol, iUoa, iScore, iCovidMarker, iYear, iRecords)

        'UoA, year, criteria
        Dim iUoaYearCol(34, 8, 4) As Integer
        ' Indexes are UoA 0–34, year minus 2014 (0–8), and score 0–4. A value outside these ranges
        ' throws IndexOutOfRangeException. Example: UoA 12, year 2017, score 3 adds one to (12, 3,
        ' 3).
        Dim iCovidUoaYearCol(34, 8, 4) As Integer
        Dim iUoaNo As Integer
        Dim iYearNo As Integer
        For x = 1 To iRecords
            iUoaYearCol(iUoa(x), iYear(x) - 2014, iScore(x)) += 1
            ' Covid-marked rows are counted for every year, but only 2019 and 2020 are written
            ' below.
            If iCovidMarker(x) = 1 Then iCovidUoaYearCol(iUoa(x), iYear(x) - 2014, iScore(x)) += 1
        Next
        Dim sSaveFile As String = s_FilenameNewEnding(sInputFile, " scores by year and uoA and covid.txt")
        Dim iStreamW As New StreamWriter(sSaveFile)
        iStreamW.Write("UoA" & vbTab & "Year")
        For x = 0 To 4
            iStreamW.Write(vbTab & x)
        Next
        iStreamW.WriteLine()
        For iUoaNo = 1 To 34
            ' Only UoAs 1–34 and years 2014–2020 are output; UoA 0 and year offsets 7–8 are
            ' counted but never written.
            For iYearNo = 2014 To 2020
                iStreamW.Write(iUoaNo & vbTab & iYearNo)
                For x = 0 To 4
                    iStreamW.Write(vbTab & iUoaYearCol(iUoaNo, iYearNo - 2014, x))
                Next
                iStreamW.WriteLine()
            Next
        Next

        iStreamW.WriteLine()
        iStreamW.WriteLine("Covid")
        iStreamW.Write("UoA" & vbTab & "Year")
        For x = 0 To 4
            iStreamW.Write(vbTab & x)
        Next
        iStreamW.WriteLine()
        For iUoaNo = 1 To 34
            ' The covid table prints only 2019 and 2020, which are offsets 5 and 6 in the same
            ' array layout.
            For iYearNo = 2019 To 2020
                iStreamW.Write(iUoaNo & vbTab & iYearNo)
                For x = 0 To 4
                    iStreamW.Write(vbTab & iCovidUoaYearCol(iUoaNo, iYearNo - 2014, x))
                Next
                iStreamW.WriteLine()
            Next
        Next
        iStreamW.WriteLine()
        iStreamW.Close()
    End Sub
    ''' <summary>
    ''' Copies sInputFile to sSaveFile, adding a column that shows whether the first funder is in sUniFile.
    ''' </summary>
    ''' <remarks>
    ''' File sUniFile is used to define values to which the data in column iFunderCol are matched.
    ''' sInputFile is assumed to be a textfile with a column heading within the top line.
    ''' Values in column are as Data-Element#1|Data element#2 etc, whilst values within sUniFile have one value on each line.
    ''' </remarks>
    Public Sub ScopusFundingColumnIfUni(ByRef sInputFile As String, ByRef sUniFile As String, ByVal iFunderCol As Integer, ByRef sSaveFile As String)

        Dim sUniList() As String
        Dim iUniCount As Integer
        ' The list comes back sorted and 1-based with iUniCount entries, as
        ' i_FastFindStringInSortedList needs below.
        ReadAndSortTextFile(sUniFile, sUniList, iUniCount)
        Dim sLineIn As String
        Dim sLineSplit() As String
        Dim sFunderSplit() As String
        Dim iOutputCode As Integer

        Dim iStreamR As New StreamReader(sInputFile)
        Dim iStreamW As New StreamWriter(sSaveFile)
        sLineIn = iStreamR.ReadLine
        If Not sLineIn Is Nothing Then
            ' The heading line gets its extra column name even when no data rows follow.
            iStreamW.WriteLine(sLineIn & vbTab & "Unifunder")
            sLineIn = iStreamR.ReadLine
        End If
        Do While Not sLineIn Is Nothing
            sLineSplit = sLineIn.Split(vbTab)
            ' Rows with no column iFunderCol are left out of the output file rather than copied
            ' with a code.
            If UBound(sLineSplit) >= iFunderCol Then
                iOutputCode = 0
                ' Only the text before the first "|" is looked up. It must match a list entry for
                ' the row to get 1; a field of three characters or fewer, or an empty first
                ' element, gives 0.
                If sLineSplit(iFunderCol).Length > 3 Then 'funding grant||
                    sFunderSplit = sLineSplit(iFunderCol).Split("|")
                    If sFunderSplit(0).Length > 0 Then
                        If i_FastFindStringInSortedList(sFunderSplit(0), sUniList, 1, iUniCount) > 0 Then
                            iOutputCode = 1
                        End If
                    End If
                End If
                iStreamW.WriteLine(sLineIn & vbTab & iOutputCode)
            End If
            sLineIn = iStreamR.ReadLine
        Loop
        iStreamR.Close()
        iStreamW.Close()

    End Sub
    ''' <summary>
    ''' Writes one per-journal funding table for each .txt file in sScopusFolder. Each table is
    ''' named from its input with the ending JournFundPc.txt.
    ''' </summary>
    Public Sub FundingPercentByJournalAllFiles(ByRef sScopusFolder As String, ByVal iFunderCol As Integer, ByVal iJournalCol As Integer, ByRef frmSearch As Search)

        Dim sFiles() As String
        sFiles = System.IO.Directory.GetFiles(sScopusFolder, "*.txt")
        If UBound(sFiles) < 0 Then Exit Sub
        Dim x As Integer
        For x = 0 To UBound(sFiles)
            FundingPercentByJournal(sFiles(x), iFunderCol, iJournalCol, s_FilenameNewEnding(sFiles(x), "JournFundPc.txt"))
            LookBusyDoingArray(x, sFiles, frmSearch)
        Next

    End Sub
    ''' <summary>
    ''' Counts rows per journal in one file and how many of those have a funder field longer than
    ''' two characters after trimming. Journals are added through a trie, and results are written
    ''' for slots 1 to iJournalCount.
    ''' </summary>
    Private Sub FundingPercentByJournal(ByRef sScopusFile As String, ByVal iFunderCol As Integer, ByVal iJournalCol As Integer, ByRef sSaveFile As String)

        Const iMaxJournals As Integer = 10000

        Dim iJournalWithFunding() As Integer
        Dim iJournalNoFunding() As Integer
        Dim sJournalList(iMaxJournals) As String
        ' Room for iMaxJournals distinct journal names. A blank journal cell is also stored as a
        ' key.
        Dim iJournalPtr(iMaxJournals) As Integer
        Dim iJournalMorePtr(iMaxJournals) As Integer
        Dim iJournalCount As Integer
        ReDim iJournalWithFunding(iMaxJournals)
        ReDim iJournalNoFunding(iMaxJournals)

        Dim sLineIn As String
        Dim sLineSplit() As String
        Dim sJournal As String
        Dim iJournalListPtr As Integer
        Dim x As Integer

        Dim iStreamR As New StreamReader(sScopusFile)
        sLineIn = iStreamR.ReadLine
        ' Skips the heading line. Rows with too few columns for either index are ignored.
        If Not sLineIn Is Nothing Then sLineIn = iStreamR.ReadLine
        Do While Not sLineIn Is Nothing
            sLineSplit = sLineIn.Split(vbTab)
            If UBound(sLineSplit) >= Max(iFunderCol, iJournalCol) Then
                sJournal = sLineSplit(iJournalCol).Trim
                iJournalListPtr = i_GetTriePositionForString(sJournal, sJournalList, iJournalPtr, iJournalMorePtr, iJournalCount, False)
                ' Despite its name, iJournalNoFunding counts every row of the journal. It is the
                ' denominator and the Articles column.
                iJournalNoFunding(iJournalListPtr) += 1
                If sLineSplit(iFunderCol).Trim.Length > 2 Then
                    iJournalWithFunding(iJournalListPtr) += 1
                End If
            End If
            sLineIn = iStreamR.ReadLine
        Loop
        iStreamR.Close()

        Dim iStreamW As New StreamWriter(sSaveFile)
        iStreamW.WriteLine("Journal" & vbTab & "Percent funded" & vbTab & "Articles" & vbTab & "Funded")
        For x = 1 To iJournalCount
            ' The "Percent funded" column is a fraction: 3 funded of 12 articles gives 0.250000.
            ' Every written slot has at least one article, so the division never has a zero
            ' denominator.
            iStreamW.WriteLine(sJournalList(x) & vbTab & Format(iJournalWithFunding(x) / iJournalNoFunding(x), "0.000000") & vbTab & iJournalNoFunding(x) & vbTab & iJournalWithFunding(x))
        Next
        iStreamW.Close()

    End Sub
    ''' <summary>
    ''' Collects funding data from every .txt file into one save file through a single shared
    ''' writer. ScopusApiFundingForFile receives that writer and writes into it for each file.
    ''' </summary>
    Public Sub ScopusApiFunding(ByRef sScopusFolder As String, ByRef sUniFile As String, ByVal bUseUniList As Boolean, ByVal iFunderCol As Integer, ByVal iScoreCol As Integer, ByVal iNlcsCol As Integer, ByVal iAuthorsLogCol As Integer, ByRef sSaveFile As String, ByRef frmSearch As Search)

        Dim sUniList() As String
        Dim iUniCount As Integer
        ' With bUseUniList False, sUniList stays Nothing and iUniCount stays 0 when passed on.
        If bUseUniList Then ReadAndSortTextFile(sUniFile, sUniList, iUniCount)

        Dim sFiles() As String
        sFiles = System.IO.Directory.GetFiles(sScopusFolder, "*.txt")
        ' An empty folder returns before sSaveFile is created.
        If UBound(sFiles) < 0 Then Exit Sub

        Dim iStreamW As New StreamWriter(sSaveFile)
        Dim x As Integer
        For x = 0 To UBound(sFiles)
            ' The writer stays open across all files and is closed once after the loop, so each
            ' file's output follows the previous file's in folder order.
            ScopusApiFundingForFile(sFiles(x), iFunderCol, iScoreCol, iNlcsCol, iAuthorsLogCol, sUniList, iUniCount, iStreamW)
            LookBusyDoingArray(x, sFiles, frmSearch)
        Next
        iStreamW.Close()

    End Sub

End Module
