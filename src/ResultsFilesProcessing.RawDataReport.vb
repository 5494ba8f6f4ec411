' Writes a plain-text report for indicator data tables that are already loaded: one world table
' per set, plus a variable number of group tables for each set. PrintReportForLoadedRawData runs
' in fixed stages. It first writes per-file statistics, then a tab-separated copy of them. When
' world normalisation is on, it pools each group's normalised values across sets and adds the
' pooled MNLCS table, followed by tables built by helper routines from sSaveDataFile. Per-file
' normalised confidence limits are computed once in the first stage and kept in arrays. Later
' stages reuse them, so the stage order must stay as it is.
Option Strict On
Partial Module ResultsFilesProcessing

    ''' <summary>
    ''' Group tables are indexed (set, n) with n running from 1 to
    ''' iFieldAndYearGroupFilesCount(set), so column 0 of the group arrays is never read. The world
    ''' array, the group counts and the outer dimension of the group arrays must all be at least as
    ''' long as sFieldAndYearWorldRawDataFiles. Only that array's bound drives every loop here.
    ''' </summary>
    Sub PrintReportForLoadedRawData(ByRef sSourceFolderOrFile As String _
                            , ByRef sFieldAndYearWorldRawDataFiles() As String _
                            , ByRef iFieldAndYearGroupFilesCount() As Integer _
                            , ByRef sFieldAndYearGroupRawDataFiles(,) As String _
                            , ByRef idtFieldAndYearWorldData() As IndicatorDataTable _
                            , ByRef idtFieldAndYearGroupData(,) As IndicatorDataTable _
                            , ByVal bReportWorldNormalisedValues As Boolean _
                            , ByRef sSaveDataFile As String _
                            , ByRef sSaveReportFile As String)


        ' An empty world-file array has upper bound -1, so the routine returns before any report
        ' file is created.
        If UBound(sFieldAndYearWorldRawDataFiles) < 0 Then Exit Sub

        Dim l As Integer, m As Integer, f As Integer, n As Integer

        Dim dMean As Double, dProportion As Double, dLowerLimit As Double, dUpperLimit As Double, dGeometricMean As Double
        ' In the tab-separated table, this prefix fills the Group column of world rows, so that
        ' column is blank when normalisation is off.
        Dim sLabelPrefix As String = "World "
        If Not bReportWorldNormalisedValues Then sLabelPrefix = ""
        ' Starting at 1 keeps the second dimension of the FC arrays at least 1 even when no set
        ' has group files. The loop then raises it to the largest group count of any set.
        Dim iMaxFileCountPerSet As Integer = 1
        Dim iLastFile As Integer = UBound(sFieldAndYearWorldRawDataFiles)
        Dim sbForCopy As New System.Text.StringBuilder(10000)

        For l = 0 To UBound(sFieldAndYearWorldRawDataFiles)
            If iFieldAndYearGroupFilesCount(l) > iMaxFileCountPerSet Then iMaxFileCountPerSet = iFieldAndYearGroupFilesCount(l)
        Next

        ' These per-set arrays, and the (set, group) FC arrays below them, hold the normalised
        ' mean and limits from the first stage. The table and pooling stages read them back
        ' instead of recomputing.
        Dim dNormalisedLogMean(iLastFile) As Double, dNormalisedSampLowerLogMean(iLastFile) As Double, dNormalisedSampUpperLogMean(iLastFile) As Double
        Dim dNormalisedPopLowerLogMean(iLastFile) As Double, dNormalisedPopUpperLogMean(iLastFile) As Double
        Dim iFileSampleSizes(iLastFile) As Integer
        Dim dNormalisedLogMeanFC(iLastFile, iMaxFileCountPerSet) As Double, dNormalisedSampLowerLogMeanFC(iLastFile, iMaxFileCountPerSet) As Double, dNormalisedSampUpperLogMeanFC(iLastFile, iMaxFileCountPerSet) As Double
        Dim dNormalisedPopLowerLogMeanFC(iLastFile, iMaxFileCountPerSet) As Double, dNormalisedPopUpperLogMeanFC(iLastFile, iMaxFileCountPerSet) As Double
        Dim iFileSampleSizesFC(iLastFile, iMaxFileCountPerSet) As Integer
        ' The writer is created before Try, so a failure to open the file skips Finally. Once the
        ' file is open, the Finally block closes it even if a later step throws.
        Dim io As New System.IO.StreamWriter(sSaveReportFile)
        Try

        io.WriteLine("Source of indicator data: " & sSourceFolderOrFile)
        If bReportWorldNormalisedValues Then
            io.WriteLine("Total number of world files (e.g., one per field and year): " & CStr(UBound(sFieldAndYearWorldRawDataFiles) + 1))
            io.WriteLine()
        End If
        io.WriteLine("The next section of this report gives information for individual files. Scroll to the bottom of the report for the main results. Note that EMNPC=MNPC for individual files.")
        For l = 0 To iLastFile
            ' Each set gets a block for its world table, followed by one block per group table in
            ' that set.
            io.WriteLine(vbCrLf & sLabelPrefix & "File: " & idtFieldAndYearWorldData(l).scSetName & " " & idtFieldAndYearWorldData(l).scGroupName)
            io.WriteLine("Records                      : " & idtFieldAndYearWorldData(l).icDataCount)
            io.WriteLine("Arithmetic mean of raw data  : " & Format(idtFieldAndYearWorldData(l).f_ArithmeticMeanOfRawData, "0.000000"))
            With idtFieldAndYearWorldData(l)
                ' dMean, dLowerLimit and dUpperLimit are ByRef outputs that every call overwrites,
                ' so each WriteLine must follow its own call directly.
                .ConfidenceIntervalForRawDataGeometricMean(0.05, dMean, dLowerLimit, dUpperLimit)
                io.WriteLine("Geometric mean (95%CI) of raw data   : " & Format(dMean, "0.000000") & " (" & Format(dLowerLimit, "0.000000") & ", " & Format(dUpperLimit, "0.000000") & ")")
                .ConfidenceIntervalForLogCountPlusOne(0.05, dMean, dLowerLimit, dUpperLimit)
                io.WriteLine("Mean (95%CI) of ln(1+raw data)   : " & Format(dMean, "0.000000") & " (" & Format(dLowerLimit, "0.000000") & ", " & Format(dUpperLimit, "0.000000") & ")")
                .ConfidenceIntervalForProportion(0.05, dProportion, dLowerLimit, dUpperLimit)
                io.WriteLine("Proportion non-zero (95%CI)      : " & Format(dProportion, "0.000000") & " (" & Format(dLowerLimit, "0.000000") & ", " & Format(dUpperLimit, "0.000000") & ")")
            End With
            If bReportWorldNormalisedValues Then
                ' Only the population call's mean is stored. The sample call's mean is written to
                ' the report but then discarded, so table MNLCS values come from the population
                ' version.
                idtFieldAndYearWorldData(l).ConfidenceIntervalForNormalisedData_PopulationVersion(0.05, dMean, dLowerLimit, dUpperLimit)
                io.WriteLine("MNLCS - mean (95%CI) of world normalised ln(1+raw data) [population version] : " & Format(dMean, "0.000000") & " (" & Format(dLowerLimit, "0.000000") & ", " & Format(dUpperLimit, "0.000000") & ")")
                dNormalisedPopLowerLogMean(l) = dLowerLimit
                dNormalisedPopUpperLogMean(l) = dUpperLimit
                dNormalisedLogMean(l) = dMean
                idtFieldAndYearWorldData(l).ConfidenceIntervalForNormalisedData_SampleVersion(0.05, dMean, dLowerLimit, dUpperLimit)
                io.WriteLine("MNLCS - mean (95%CI) of world normalised ln(1+raw data)     [sample version] : " & Format(dMean, "0.000000") & " (" & Format(dLowerLimit, "0.000000") & ", " & Format(dUpperLimit, "0.000000") & ")")
                dNormalisedSampLowerLogMean(l) = dLowerLimit
                dNormalisedSampUpperLogMean(l) = dUpperLimit
                iFileSampleSizes(l) = idtFieldAndYearWorldData(l).icDataCount
                idtFieldAndYearWorldData(l).ConfidenceIntervalForNormalisedProportionCited(0.05, dProportion, dLowerLimit, dUpperLimit)
                io.WriteLine("EMNPC - world normalised proportion cited (non-zero) (95%CI): " & Format(dProportion, "0.000000") & " (" & Format(dLowerLimit, "0.000000") & ", " & Format(dUpperLimit, "0.000000") & ")")
            End If
            ' Sets with a count of 0 have no group blocks, because the loop body never runs.
            For n = 1 To iFieldAndYearGroupFilesCount(l)
                ' The suffix is stripped only for display. The pooling stage keys its columns on
                ' the full scGroupName.
                io.WriteLine(vbCrLf & "Group file: " & idtFieldAndYearGroupData(l, n).scGroupName.Replace("_pubsFound_total85", "") _
                                       & ". In set: " & idtFieldAndYearWorldData(l).scSetName)
                io.WriteLine("Records   : " & idtFieldAndYearGroupData(l, n).icDataCount)
                io.WriteLine("Arithmetic mean    : " & Format(idtFieldAndYearGroupData(l, n).f_ArithmeticMeanOfRawData(), "0.000000"))
                With idtFieldAndYearGroupData(l, n)
                    .ConfidenceIntervalForRawDataGeometricMean(0.05, dMean, dLowerLimit, dUpperLimit)
                    io.WriteLine("Geometric mean (95%CI) of raw data   : " & Format(dMean, "0.000000") & " (" & Format(dLowerLimit, "0.000000") & ", " & Format(dUpperLimit, "0.000000") & ")")
                    .ConfidenceIntervalForLogCountPlusOne(0.05, dMean, dLowerLimit, dUpperLimit)
                    io.WriteLine("Mean (95%CI) of ln(1+raw data)   : " & Format(dMean, "0.000000") & " (" & Format(dLowerLimit, "0.000000") & ", " & Format(dUpperLimit, "0.000000") & ")")
                    .ConfidenceIntervalForProportion(0.05, dProportion, dLowerLimit, dUpperLimit)
                    io.WriteLine("Proportion non-zero (95%CI)      : " & Format(dProportion, "0.000000") & " (" & Format(dLowerLimit, "0.000000") & ", " & Format(dUpperLimit, "0.000000") & ")")
                End With
                If bReportWorldNormalisedValues Then
                    idtFieldAndYearGroupData(l, n).ConfidenceIntervalForNormalisedData_PopulationVersion(0.05, dMean, dLowerLimit, dUpperLimit)
                    io.WriteLine("MNLCS - mean (95%CI) of world normalised ln(1+raw data) [population version] : " & Format(dMean, "0.000000") & " (" & Format(dLowerLimit, "0.000000") & ", " & Format(dUpperLimit, "0.000000") & ")")
                    dNormalisedPopLowerLogMeanFC(l, n) = dLowerLimit
                    dNormalisedPopUpperLogMeanFC(l, n) = dUpperLimit
                    dNormalisedLogMeanFC(l, n) = dMean
                    idtFieldAndYearGroupData(l, n).ConfidenceIntervalForNormalisedData_SampleVersion(0.05, dMean, dLowerLimit, dUpperLimit)
                    io.WriteLine("MNLCS - mean (95%CI) of world normalised ln(1+raw data)     [sample version] : " & Format(dMean, "0.000000") & " (" & Format(dLowerLimit, "0.000000") & ", " & Format(dUpperLimit, "0.000000") & ")")
                    dNormalisedSampLowerLogMeanFC(l, n) = dLowerLimit
                    dNormalisedSampUpperLogMeanFC(l, n) = dUpperLimit
                    iFileSampleSizesFC(l, n) = idtFieldAndYearGroupData(l, n).icDataCount
                    idtFieldAndYearGroupData(l, n).ConfidenceIntervalForNormalisedProportionCited(0.05, dProportion, dLowerLimit, dUpperLimit)
                    io.WriteLine("EMNPC - world normalised proportion cited (non-zero) (95%CI): " & Format(dProportion, "0.000000") & " (" & Format(dLowerLimit, "0.000000") & ", " & Format(dUpperLimit, "0.000000") & ")")
                End If
            Next
        Next
        io.WriteLine()
        io.WriteLine("The table below contains the same information as above and can be cut and pasted into a spreadsheet for convenience.")
        WriteLineOfEqualsSigns(io)
        ' These extra header columns are added only when normalised values are reported, matching
        ' the extra cells written per row below.
        Dim sLowerHeader As String = vbTab & "MNLCS - mean (95%CI) of world normalised ln(1+raw data)" & vbTab & "Lower95Sample" & vbTab & "Upper95Sample" & vbTab & "Lower95Population" & vbTab & "Upper95Population" _
                                      & vbTab & "EMNPC - world normalised proportion cited (non-zero)" & vbTab & "Lower95" & vbTab & "Upper95"
        If Not bReportWorldNormalisedValues Then sLowerHeader = ""
        io.WriteLine("Set (e.g.,Field/Year)" & vbTab & "Group" & vbTab & "Records" & vbTab & "Arithmetic mean of raw data" & vbTab & "Proportion non-zero (95%CI)" & vbTab & "Lower95" & vbTab & "Upper95" _
                        & vbTab & "Mean of ln(1+raw data) (95%CI)" & vbTab & "Lower95" & vbTab _
                         & "Upper95" & vbTab & "Geometric mean (95%CI) of raw data" & vbTab _
                         & "Lower95" & vbTab & "Upper95" & sLowerHeader)
        ' The plain statistics are computed again for each row, while the normalised ones come
        ' from the arrays filled in the first stage. The proportion call runs last for world rows
        ' only when normalisation is on.
        For l = 0 To iLastFile
            io.Write(idtFieldAndYearWorldData(l).scSetName & " " & idtFieldAndYearWorldData(l).scGroupName & vbTab & sLabelPrefix & vbTab _
                                   & idtFieldAndYearWorldData(l).icDataCount & vbTab & Format(idtFieldAndYearWorldData(l).f_ArithmeticMeanOfRawData(), "0.000000") & vbTab)
            With idtFieldAndYearWorldData(l)
                .ConfidenceIntervalForProportion(0.05, dProportion, dLowerLimit, dUpperLimit)
                io.Write(Format(dProportion, "0.000000") & vbTab & Format(dLowerLimit, "0.000000") & vbTab & Format(dUpperLimit, "0.000000") & vbTab)
                .ConfidenceIntervalForLogCountPlusOne(0.05, dMean, dLowerLimit, dUpperLimit)
                io.Write(Format(dMean, "0.000000") & vbTab & Format(dLowerLimit, "0.000000") & vbTab & Format(dUpperLimit, "0.000000") & vbTab)
                .ConfidenceIntervalForRawDataGeometricMean(0.05, dMean, dLowerLimit, dUpperLimit)
                io.Write(Format(dMean, "0.000000") & vbTab & Format(dLowerLimit, "0.000000") & vbTab _
                       & Format(dUpperLimit, "0.000000") & vbTab)
            End With
            If bReportWorldNormalisedValues Then
                ' The cells follow the header order: mean, sample lower and upper, then population
                ' lower and upper, then the normalised proportion cited.
                io.Write(Format(dNormalisedLogMean(l), "0.000000") & vbTab & Format(dNormalisedSampLowerLogMean(l), "0.000000") & vbTab & Format(dNormalisedSampUpperLogMean(l), "0.000000") & vbTab)
                io.Write(Format(dNormalisedPopLowerLogMean(l), "0.000000") & vbTab & Format(dNormalisedPopUpperLogMean(l), "0.000000") & vbTab)
                With idtFieldAndYearWorldData(l)
                    .ConfidenceIntervalForNormalisedProportionCited(0.05, dProportion, dLowerLimit, dUpperLimit)
                    io.Write(Format(dProportion, "0.000000") & vbTab & Format(dLowerLimit, "0.000000") & vbTab & Format(dUpperLimit, "0.000000"))
                End With
            End If
            io.WriteLine()
            ' Group rows repeat the set and world names in the first column, so each row still
            ' makes sense on its own once pasted into a spreadsheet.
            For n = 1 To iFieldAndYearGroupFilesCount(l)
                io.Write(idtFieldAndYearWorldData(l).scSetName & " " & idtFieldAndYearWorldData(l).scGroupName & vbTab _
                        & idtFieldAndYearGroupData(l, n).scGroupName.Replace("_pubsFound_total85", "") _
                        & vbTab & idtFieldAndYearGroupData(l, n).icDataCount & vbTab & Format(idtFieldAndYearGroupData(l, n).f_ArithmeticMeanOfRawData(), "0.000000") & vbTab)
                With idtFieldAndYearGroupData(l, n)
                    .ConfidenceIntervalForProportion(0.05, dProportion, dLowerLimit, dUpperLimit)
                    io.Write(Format(dProportion, "0.000000") & vbTab & Format(dLowerLimit, "0.000000") & vbTab & Format(dUpperLimit, "0.000000") & vbTab)
                    .ConfidenceIntervalForLogCountPlusOne(0.05, dMean, dLowerLimit, dUpperLimit)
                    io.Write(Format(dMean, "0.000000") & vbTab & Format(dLowerLimit, "0.000000") & vbTab & Format(dUpperLimit, "0.000000") & vbTab)
                    .ConfidenceIntervalForRawDataGeometricMean(0.05, dMean, dLowerLimit, dUpperLimit)
                    io.Write(Format(dMean, "0.000000") & vbTab & Format(dLowerLimit, "0.000000") & vbTab & Format(dUpperLimit, "0.000000") & vbTab)
                End With
                If bReportWorldNormalisedValues Then
                    io.Write(Format(dNormalisedLogMeanFC(l, n), "0.000000") & vbTab & Format(dNormalisedSampLowerLogMeanFC(l, n), "0.000000") & vbTab & Format(dNormalisedSampUpperLogMeanFC(l, n), "0.000000") & vbTab)
                    io.Write(Format(dNormalisedPopLowerLogMeanFC(l, n), "0.000000") & vbTab & Format(dNormalisedPopUpperLogMeanFC(l, n), "0.000000") & vbTab)
                    With idtFieldAndYearGroupData(l, n)
                        .ConfidenceIntervalForNormalisedProportionCited(0.05, dProportion, dLowerLimit, dUpperLimit)
                        io.Write(Format(dProportion, "0.000000") & vbTab & Format(dLowerLimit, "0.000000") & vbTab & Format(dUpperLimit, "0.000000"))
                    End With
                End If
                io.WriteLine()
                f = f + 1
            Next
        Next
        WriteLineOfEqualsSigns(io)
        ' The remaining sections, including the helper tables, appear only when world
        ' normalisation is on. The Finally still closes the file either way.
        If bReportWorldNormalisedValues Then
            io.WriteLine()
            io.WriteLine("The Mean Normalised Log-transformed Citation Scores (MNLCS) in the table below are the best to use to compare the group overall with the world average if there are multiple different world averages (e.g., different fields and/or years).")
            io.WriteLine("For each group they are the average of ln(1+c) values, divided by the world average ln(1+c) for the file (e.g., field and year).")
            io.WriteLine("The world average MNLCS should always be 1.")
            io.WriteLine("MNLCS values above 1 indicate that the group average is higher than the world average; MNLCS values below 1 indicate that the group average is lower than the world average.")
            io.WriteLine("WARNING! MNLCS POPULATION confidence limits below are optimistic because they do not take into account the variability in the world average value.")
            io.WriteLine("  - Please use only the MNLCS SAMPLE confidence limits. These are adjusted from the population limits using the weighted average Feiller Expansion calculation.")
            io.WriteLine("  - NaN in the sample confidence limits mean that these are impossible to calculate and are effectively infinite.")
            ' Here l has just left the loop above, so it equals iLastFile + 1. For example, 3 sets
            ' and at most 4 groups per set give l = 3, an upper bound of 4*4+1 = 17, and room for
            ' more column labels than there are group files.
            Dim sColumnLabels(iMaxFileCountPerSet * (l + 1) + 1) As String, iTrieLeft(iMaxFileCountPerSet * (l + 1) + 1) As Integer, iTrieRight(iMaxFileCountPerSet * (l + 1) + 1) As Integer
            Dim iFileSampleSizesIncludingGeomeans(iMaxFileCountPerSet * (l + 1) + 1) As Integer, iTotalSampleSize As Integer
            Dim iArraySize As Integer, iColumn As Integer
            For l = 0 To iLastFile
                ' Column 0 gathers world records from every set. Each group name's column gathers
                ' that group's records across all sets, so the same group in several sets shares
                ' one column.
                iFileSampleSizesIncludingGeomeans(0) += idtFieldAndYearWorldData(l).icDataCount
                For n = 1 To iFieldAndYearGroupFilesCount(l)
                    ' Each call maps a group name to a column index and passes iArraySize along
                    ' with it. iArraySize is later taken as the highest column in use.
                    iColumn = Trie.i_GetTriePositionForString(idtFieldAndYearGroupData(l, n).scGroupName, sColumnLabels, iTrieLeft, iTrieRight, iArraySize, False)
                    iFileSampleSizesIncludingGeomeans(iColumn) += idtFieldAndYearGroupData(l, n).icDataCount
                Next
            Next
            'Find maximum sample size
            For iColumn = 0 To iArraySize
                ' The largest column total becomes the second dimension of the pooled value
                ' matrix, so every column's values fit.
                If iFileSampleSizesIncludingGeomeans(iColumn) > iTotalSampleSize Then iTotalSampleSize = iFileSampleSizesIncludingGeomeans(iColumn)
            Next

            Dim dNormalisedValues(,) As Double, iNormalisedSampleCount() As Integer, dSumsOfMeans() As Double, dSumsOfMaxs() As Double

            ' Values are stored from position 1 onward, matching the increment-then-store pattern
            ' below. Position 0 of each row stays unused.
            ReDim dNormalisedValues(iArraySize, iTotalSampleSize)
            ReDim iNormalisedSampleCount(iArraySize), dSumsOfMeans(iArraySize), dSumsOfMaxs(iArraySize)
            For l = 0 To iLastFile
                'Add world values to position zero.
                If Not Double.IsNaN(dNormalisedPopLowerLogMean(l)) And dNormalisedPopLowerLogMean(l) <> dNormalisedLogMean(l) And dNormalisedPopUpperLogMean(l) <> dNormalisedLogMean(l) Then
                    ' The term equals count*((mean-sampLower)/(mean-popLower) - 1): how much wider
                    ' the sample half-width is than the population one. For example, mean 1.0,
                    ' popLower 0.9, sampLower 0.85 and 100 records give 100*(0.15/0.1 - 1) = 50.
                    ' The guard skips NaN limits and zero-width intervals that would divide by
                    ' zero.
                    dSumsOfMeans(0) += idtFieldAndYearWorldData(l).icDataCount * (dNormalisedLogMean(l) - dNormalisedSampLowerLogMean(l) - (dNormalisedLogMean(l) - dNormalisedPopLowerLogMean(l))) / (dNormalisedLogMean(l) - dNormalisedPopLowerLogMean(l))
                    dSumsOfMaxs(0) += idtFieldAndYearWorldData(l).icDataCount * (dNormalisedSampUpperLogMean(l) - dNormalisedLogMean(l) - (dNormalisedPopUpperLogMean(l) - dNormalisedLogMean(l))) / (dNormalisedPopUpperLogMean(l) - dNormalisedLogMean(l))
                    ' The world file's records enter the pooled row only when its ratio terms were
                    ' added. The sample count used later as a divisor therefore counts exactly the
                    ' same records.
                    For m = 1 To idtFieldAndYearWorldData(l).icDataCount
                        iNormalisedSampleCount(0) += 1
                        dNormalisedValues(0, iNormalisedSampleCount(0)) = idtFieldAndYearWorldData(l).fcNormalisedData(m)
                    Next
                End If

                For n = 1 To iFieldAndYearGroupFilesCount(l)
                    ' This repeats the first pass's name-to-column mapping. Each name must map to
                    ' the same column as before, or the per-column totals used to size the matrix
                    ' would not match the values stored here.
                    iColumn = Trie.i_GetTriePositionForString(idtFieldAndYearGroupData(l, n).scGroupName, sColumnLabels, iTrieLeft, iTrieRight, iArraySize, False)
                    'Proportion non-zero so need to calculate every value, including records with zero citations.

                    If Not Double.IsNaN(dNormalisedPopLowerLogMeanFC(l, n)) And dNormalisedPopLowerLogMeanFC(l, n) <> dNormalisedLogMeanFC(l, n) And dNormalisedPopUpperLogMeanFC(l, n) <> dNormalisedLogMeanFC(l, n) Then
                        ' Excluded group files add neither ratio terms nor records, so a column
                        ' whose files are all excluded keeps a count of 0 and is left out of the
                        ' table.
                        dSumsOfMeans(iColumn) += idtFieldAndYearGroupData(l, n).icDataCount * (dNormalisedLogMeanFC(l, n) - dNormalisedSampLowerLogMeanFC(l, n) - (dNormalisedLogMeanFC(l, n) - dNormalisedPopLowerLogMeanFC(l, n))) / (dNormalisedLogMeanFC(l, n) - dNormalisedPopLowerLogMeanFC(l, n))
                        dSumsOfMaxs(iColumn) += idtFieldAndYearGroupData(l, n).icDataCount * (dNormalisedSampUpperLogMeanFC(l, n) - dNormalisedLogMeanFC(l, n) - (dNormalisedPopUpperLogMeanFC(l, n) - dNormalisedLogMeanFC(l, n))) / (dNormalisedPopUpperLogMeanFC(l, n) - dNormalisedLogMeanFC(l, n))
                        For m = 1 To idtFieldAndYearGroupData(l, n).icDataCount
                            iNormalisedSampleCount(iColumn) += 1
                            dNormalisedValues(iColumn, iNormalisedSampleCount(iColumn)) = idtFieldAndYearGroupData(l, n).fcNormalisedData(m)
                        Next
                    End If
                Next
            Next

            ' The label is set after both passes so it covers whatever column 0 held while the
            ' names were being mapped.
            sColumnLabels(0) = "World"
            'Write out main results:
            '   Field normalised log ratio, sample size and confidence intervals.
            WriteLineOfEqualsSigns(io)
            io.WriteLine("Group" & vbTab & "SampleSize" & vbTab & "MNLCS" & vbTab & "Lower95Sample" & vbTab & "Upper95Sample" & vbTab & "Lower95Population" & vbTab & "Upper95Population")
            For iColumn = 0 To iArraySize
                If iNormalisedSampleCount(iColumn) > 0 Then
                    ' Dividing by the pooled record count turns the weighted sums into the
                    ' record-weighted average widening ratio minus 1 for this column.
                    dSumsOfMeans(iColumn) = dSumsOfMeans(iColumn) / iNormalisedSampleCount(iColumn)
                    dSumsOfMaxs(iColumn) = dSumsOfMaxs(iColumn) / iNormalisedSampleCount(iColumn)
                    ' The mean and limits returned for the pooled row are the column's MNLCS and
                    ' its population confidence limits.
                    Call Stats.ConfidenceIntervalForRow(dNormalisedValues, iColumn, iNormalisedSampleCount(iColumn), dMean, dGeometricMean, dLowerLimit, dUpperLimit)
                    ' The sample limits widen the pooled population half-widths by the averaged
                    ' ratio plus 1. For example, mean 1.02, lower 0.97 and an average of 0.5 give
                    ' 1.02 - 1.5*0.05 = 0.945. The mean and population limits are written with
                    ' CStr at full precision.
                    io.WriteLine(sColumnLabels(iColumn).Replace("_pubsFound_total85", "") _
                                       & vbTab & CStr(iNormalisedSampleCount(iColumn)) & vbTab & CStr(dMean) _
                                       & vbTab & Format(dMean - (dSumsOfMeans(iColumn) + 1) * (dMean - dLowerLimit), "0.000000") _
                                       & vbTab & Format((dSumsOfMaxs(iColumn) + 1) * (dUpperLimit - dMean) + dMean, "0.000000") _
                                       & vbTab & CStr(dLowerLimit) & vbTab & CStr(dUpperLimit))
                End If
            Next
            WriteLineOfEqualsSigns(io)
            ' The verbose flag adds a checking table that the helper builds from sSaveDataFile
            ' into sbForCopy.
            If bgVerbose Then
                'Optional information - useful for developers
                io.WriteLine()
                io.WriteLine("Please ignore the table below - it is just for checking purposes.")
                io.WriteLine()
                ' sbForCopy is shared by every helper table, so it is cleared after each one is
                ' written to keep the next table from repeating the previous text.
                Call PrintConfidenceIntervalsForFileColumns(sSaveDataFile, 2, 3, Nothing, sbForCopy)
                'Remove all '_pubsFound_total85' occurrences
                StandardiseMNLCSNames(sbForCopy)
                io.WriteLine(sbForCopy.ToString.Replace("_pubsFound_total85", ""))
                WriteLineOfEqualsSigns(io)
                sbForCopy.Clear()
            End If
            io.WriteLine(vbCrLf & "Proportion non-zero calculations - these are *biased* estimators and should normally be ignored because different fields and years can have different natural proportions of cited articles.")
            WriteLineOfEqualsSigns(io)
            ' StringBuilder.Replace changes every case-sensitive occurrence of "proportion" in the
            ' built table, not just the headers.
            Call PrintConfidenceIntervalsForFileColumnPositiveProportions(sSaveDataFile, 2, 3, 3, Nothing, sbForCopy)
            sbForCopy.Replace("proportion", "Proportion_Nonzero")
            io.Write(sbForCopy.ToString.Replace("_pubsFound_total85", ""))
            sbForCopy.Clear()
            WriteLineOfEqualsSigns(io)

            io.WriteLine(vbCrLf & "Field equalised proportion non-zero calculations and EMNPC - all group sample sizes are set to the arithmetic mean sample size for sets with at least one publication.")
            If Not bReportWorldNormalisedValues Then io.WriteLine("Please ignore all EMNPC values in the table below.")
            ' This table is written even when it carries no valid EMNPC, with the warning line
            ' above it in that case.
            Call PrintProportionNonZeroForFileColumnAndWorldNormalisedRiskRatiosNPC(sSaveDataFile, 1, 2, 3, Nothing, sbForCopy)
            StandardiseMNLCSNames(sbForCopy)
            WriteLineOfEqualsSigns(io)
            io.Write(sbForCopy.ToString)
            WriteLineOfEqualsSigns(io)
            io.WriteLine()
            sbForCopy.Clear()
            ' The verbose appendix runs the same helper as the checking table, but with different
            ' numeric arguments.
            If bgVerbose Then
                WriteLineOfEqualsSigns(io, 2)
                io.WriteLine("Appendix - additional calculations for cross-checking purposes")
                Call PrintConfidenceIntervalsForFileColumns(sSaveDataFile, 2, 4, Nothing, sbForCopy)
                StandardiseMNLCSNames(sbForCopy)
                io.Write(sbForCopy.ToString)
                WriteLineOfEqualsSigns(io, 2)
                sbForCopy.Clear()
            End If
            io.WriteLine(vbCrLf & "MNPC calculations (don't use) - similar to the above. Confidence intervals are the weighted average of the confidence intervals for each individual field/year set.")
            If Not bReportWorldNormalisedValues Then io.WriteLine("Please ignore all MNPC values in the table below.")
            ' The MNPC table follows the same pattern: the helper fills sbForCopy, names are
            ' standardised, the text is written between separator lines, and the buffer is
            ' cleared.
            Call PrintProportionNonZeroForFileColumnAndWorldNormalisedRiskRatiosMNPC(sSaveDataFile, 1, 2, 3, Nothing, sbForCopy)
            StandardiseMNLCSNames(sbForCopy)
            WriteLineOfEqualsSigns(io)
            io.Write(sbForCopy.ToString)
            WriteLineOfEqualsSigns(io)
            io.WriteLine()
            sbForCopy.Clear()
            io.WriteLine()
            io.WriteLine("To calcluate the same values for individual years, move all files from the same year into separate folders and calcuate separately for each folder.")
        End If
        Finally
            ' Closing flushes the buffered report text to disk.
            io.Close()
        End Try

    End Sub

    ''' <summary>
    ''' The separator line is written iNumberOfLinesToWrite times, so 0 or a negative count writes
    ''' nothing.
    ''' </summary>
    Sub WriteLineOfEqualsSigns(ByRef swOut As System.IO.StreamWriter, Optional ByVal iNumberOfLinesToWrite As Integer = 1)

        Dim n As Integer
        For n = 1 To iNumberOfLinesToWrite
            swOut.WriteLine("======================================================================================================")
        Next

    End Sub

End Module
