' Writes a tab-separated text report of web search result statistics from world files (for example
' one per field and year) and the group files loaded under each of them. It runs in three passes
' over the same arrays. The first prints per-file blocks and keeps the world-normalised means and
' limits in local arrays. The second prints a spreadsheet-style table and reuses those stored
' values, so it depends on the first pass having run with the same flag. When world-normalised
' output is requested, a final stage pools every group's normalised values by group name across
' files, computes pooled MNLCS limits, and appends tables produced by helper routines that read
' the saved data file.
Partial Module ResultsFilesProcessing
    ''' <summary>
    ''' World arrays are indexed from 0 to the number of world files minus one, while group arrays
    ''' use (world index, 1 to iFieldAndYearGroupFilesCount(k)). Measures are indexed 1 to 5 and
    ''' their names come from s_ADMName(0 to 4). The report file is overwritten. sSaveDataFile is
    ''' only passed on to the helper routines that build the later tables. Normalised sections and
    ''' columns appear only when bReportWorldNormalisedValues is True.
    ''' </summary>
    Sub PrintReportForLoadedWebSearches(ByRef sSourceFolderOrFile As String, ByRef sFieldAndYearWorldQueryFiles() As String, ByRef iFieldAndYearGroupFilesCount() As Integer, ByRef sFieldAndYearGroupQueryFiles(,) As String, ByRef bqrFieldAndYearWorldBingQueriesAndResults() As BingQueriesAndResults, ByRef bqrFieldAndYearGroupBingQueriesAndResults(,) As BingQueriesAndResults, ByVal bReportWorldNormalisedValues As Boolean, ByRef sSaveDataFile As String, ByRef sSaveReportFile As String)
        'Print the information that is saved in a previously loaded set of files for
        ' calculating confidence intervals for logs, geometric likelihoods, proportions and normalised versions of these:
        ' 1. Raw data; 2. Normalised data (by world mean for relevant year); 3. Risk ratios for geometric likelihoods;
        ' 4. Risk ratios for proportions that are non-zero
        Dim scReport As New System.Text.StringBuilder(10000)
        ' iArrayMax becomes the largest group count of any world file and sizes the group
        ' dimension of the per-group arrays.
        Dim i, j, k, iArrayMax As Integer
        Dim iEndPosition, iCharCount As Integer
        ' dMean, dLower and dUpper are shared scratch outputs that every confidence interval call
        ' overwrites, so each value must be written or stored before the next call.
        Dim dProportionNonZero, dMean, dTStatistic As Double
        Dim dUpper, dLower As Double
        ' The two-dimensional arrays are (world index, measure 1-5) and the three-dimensional ones
        ' are (world index, group 1-iArrayMax, measure 1-5); column 0 of the measure dimension is
        ' never filled.
        Dim dGroupNpc(,) As Double
        Dim dGroupNPCUpper95PopulationAdjusted(,) As Double
        Dim dGroupNPCLower95PopulationAdjusted(,) As Double
        Dim dGroupNpcLower95(,) As Double
        Dim dGroupNpcUpper95(,) As Double
        Dim iFileQueryCount() As Integer
        Dim dGroupNpcByGroupByIndicator(,,) As Double
        Dim dGroupNpcByGroupLower95(,,) As Double
        Dim dGroupNpcByGroupUpper95(,,) As Double
        Dim dGroupNpcByGroupLower95PopulationAdjusted(,,) As Double
        Dim dGroupNpcByGroupUpper95PopulationAdjusted(,,) As Double
        Dim iGroupQueryCount(,,) As Integer
        Dim DsReport As System.IO.StreamWriter
        ' This block is appended to the table header only when normalised values are reported. It
        ' holds five mean/lower/upper triples plus one proportion triple, which matches the 18
        ' values written per row further down.
        Dim scAdjustHeader As String = vbTab & "MNLCS - mean (95%CI) of world normalised log(1+unique URLs)" &
               vbTab & "Lower95" &
               vbTab & "Upper95" &
               vbTab & "MNLCS - mean (95%CI) of world normalised log(1+unique domains)" &
               vbTab & "Lower95" &
               vbTab & "Upper95" &
               vbTab & "MNLCS - mean (95%CI) of world normalised log(1+unique sites)" &
               vbTab & "Lower95" &
               vbTab & "Upper95" &
               vbTab & "MNLCS - mean (95%CI) of world normalised log(1+unique STLDs)" &
               vbTab & "Lower95" &
               vbTab & "Upper95" &
               vbTab & "MNLCS - mean (95%CI) of world normalised log(1+uniqueTLDs)" &
               vbTab & "Lower95" &
               vbTab & "Upper95" &
               vbTab & "EMNPC - world normalised proportion non-zero (risk ratio)" &
               vbTab & "Lower95" &
               vbTab & "Upper95"
        'Find out the dimensionality of the arrays for data storage of Bing file values below ("iArrayMax") thows iteration through file names
        'Guard against the possibility that fewer than the largest number of files were completed for a particular file (see "iArrayMax" determination below)
        ' if the user reruns the web searches to complete files but cancels before the search is complete
        If UBound(sFieldAndYearWorldQueryFiles) < 0 Then Exit Sub
        ' Starting at 1 keeps the group dimension at least 1 even when no world file has any
        ' groups.
        iArrayMax = 1
        ' Example: group counts {3, 5, 2} give iArrayMax = 5, so group indices 1 to 5 fit in every
        ' per-group array.
        For i = 0 To UBound(sFieldAndYearWorldQueryFiles)
            If iFieldAndYearGroupFilesCount(i) > iArrayMax Then iArrayMax = iFieldAndYearGroupFilesCount(i)
        Next i
        'Set up array variables to store the data for the normalised figures
        ReDim dGroupNpc(UBound(sFieldAndYearWorldQueryFiles), 5) 'mean normalised log-transformed citation scores
        ReDim dGroupNpcLower95(UBound(sFieldAndYearWorldQueryFiles), 5)
        ReDim dGroupNpcUpper95(UBound(sFieldAndYearWorldQueryFiles), 5)
        ReDim dGroupNPCLower95PopulationAdjusted(UBound(sFieldAndYearWorldQueryFiles), 5)
        ReDim dGroupNPCUpper95PopulationAdjusted(UBound(sFieldAndYearWorldQueryFiles), 5)
        ReDim iFileQueryCount(UBound(sFieldAndYearWorldQueryFiles))
        ReDim dGroupNpcByGroupByIndicator(UBound(sFieldAndYearWorldQueryFiles), iArrayMax, 5)
        ReDim dGroupNpcByGroupLower95(UBound(sFieldAndYearWorldQueryFiles), iArrayMax, 5)
        ReDim dGroupNpcByGroupUpper95(UBound(sFieldAndYearWorldQueryFiles), iArrayMax, 5)
        ReDim dGroupNpcByGroupLower95PopulationAdjusted(UBound(sFieldAndYearWorldQueryFiles), iArrayMax, 5)
        ReDim dGroupNpcByGroupUpper95PopulationAdjusted(UBound(sFieldAndYearWorldQueryFiles), iArrayMax, 5)
        ReDim iGroupQueryCount(UBound(sFieldAndYearWorldQueryFiles), iArrayMax, 5)
        ' The writer is created after the empty-input exit, so an empty file list leaves any
        ' existing report untouched; from here on the Finally block closes the file even if a
        ' calculation throws.
        DsReport = New System.IO.StreamWriter(sSaveReportFile)
        Try
        DsReport.WriteLine("Source of web search results: " & sSourceFolderOrFile)
        DsReport.WriteLine("Total number of world files (e.g., one per field and year): " & (UBound(sFieldAndYearWorldQueryFiles) + 1))
        For k = 0 To UBound(sFieldAndYearWorldQueryFiles)
            ' The "World " prefix appears only in normalised mode; the label joins the set name
            ' and the group name of the world file.
            DsReport.WriteLine(vbCrLf & If(bReportWorldNormalisedValues, "World ", "") & "File: " & bqrFieldAndYearWorldBingQueriesAndResults(k).scSetName & " " & bqrFieldAndYearWorldBingQueriesAndResults(k).scGroupName)
            DsReport.WriteLine("Queries   : " & bqrFieldAndYearWorldBingQueriesAndResults(k).icQueryListCount)
            For j = 1 To 5
                ' The arithmetic mean array is indexed 1 to 5 while the name array is zero-based,
                ' which is why j - 1 is used for the label.
                DsReport.WriteLine("Arithmetic mean (unique " & s_ADMName(j - 1) & "s)   : " & String.Format("{0:0.000000}", bqrFieldAndYearWorldBingQueriesAndResults(k).f_ArithmeticMeanOfRawData(j)))
            Next j
            'Print raw data
            For j = 1 To 5
                ' The 0.05 argument gives the 95% limits named in the labels; the call returns its
                ' results through dMean, dLower and dUpper.
                bqrFieldAndYearWorldBingQueriesAndResults(k).ConfidenceIntervalForRawDataGeometricMean(j, 0.05, dMean, dLower, dUpper)
                DsReport.WriteLine("Geometric mean (95%CI) of unique " & s_ADMName(j - 1) & "s   : " &
                               String.Format("{0:0.000000}", dMean) & " (" & String.Format("{0:0.000000}", dLower) & ", " & String.Format("{0:0.000000}", dUpper) & ")")
            Next j
            For j = 1 To 5
                bqrFieldAndYearWorldBingQueriesAndResults(k).ConfidenceIntervalForLogCountPlusOne(j, 0.05, dMean, dLower, dUpper)
                DsReport.WriteLine("Mean (95%CI) of log(1+unique " & s_ADMName(j - 1) & "s)   : " &
                               String.Format("{0:0.000000}", dMean) & " (" & String.Format("{0:0.000000}", dLower) & ", " & String.Format("{0:0.000000}", dUpper) & ")")
            Next j
            ' The proportion non-zero does not depend on the measure, so it is computed once per
            ' file rather than inside the loop.
            bqrFieldAndYearWorldBingQueriesAndResults(k).ConfidenceIntervalForProportion(0.05, dProportionNonZero, dLower, dUpper)
            DsReport.WriteLine("Proportion non-zero (95%CI)           : " & String.Format("{0:0.000000}", dProportionNonZero) & " (" & String.Format("{0:0.000000}", dLower) & ", " & String.Format("{0:0.000000}", dUpper) & ")")
            'Print normalised data if the data is for the world
            If bReportWorldNormalisedValues Then
                For j = 1 To 5
                    ' The population-version call supplies both the MNLCS mean and the population
                    ' limits that are stored for the later pooling step.
                    bqrFieldAndYearWorldBingQueriesAndResults(k).ConfidenceIntervalForNormalisedData_PopulationVersion(j, 0.05, dMean, dLower, dUpper)
                    DsReport.WriteLine("MNLCS - mean (95%CI) of world normalised log(1+unique " & s_ADMName(j - 1) & "s)   [Population version]" & ": " & String.Format("{0:0.000000}", dMean) & " (" & String.Format("{0:0.000000}", dLower) & ", " & String.Format("{0:0.000000}", dUpper) & ")")
                    dGroupNPCLower95PopulationAdjusted(k, j) = dLower
                    dGroupNPCUpper95PopulationAdjusted(k, j) = dUpper
                    ' Only the population mean is kept. The sample-version call that follows
                    ' overwrites dMean, but only its limits are stored, so table rows pair the
                    ' population mean with the sample limits.
                    dGroupNpc(k, j) = dMean
                    bqrFieldAndYearWorldBingQueriesAndResults(k).ConfidenceIntervalForNormalisedData_SampleVersion(j, 0.05, dMean, dLower, dUpper)
                    DsReport.WriteLine("MNLCS - mean (95%CI) of world normalised log (1_unique " & s_ADMName(j - 1) & "s)       [Sample version]" & ": " & String.Format("{0:0.000000}", dMean) & " (" & String.Format("{0:0.000000}", dLower) & ", " & String.Format("{0:0.000000}", dUpper) & ")")
                    dGroupNpcLower95(k, j) = dLower
                    dGroupNpcUpper95(k, j) = dUpper
                    ' The same query count is assigned on each of the five passes.
                    iFileQueryCount(k) = bqrFieldAndYearWorldBingQueriesAndResults(k).icQueryListCount
                Next j
                ' This risk ratio is printed here and recomputed in the table pass, because it is
                ' not stored.
                bqrFieldAndYearWorldBingQueriesAndResults(k).ConfidenceIntervalForNormalisedProportionCited(0.05, dProportionNonZero, dLower, dUpper)
                DsReport.WriteLine("EMNPC - world normalised proportion non-zero (95%CI) [ie risk ratio]: " & String.Format("{0:0.000000}", dProportionNonZero) & " (" & String.Format("{0:0.000000}", dLower) & ", " & String.Format("{0:0.000000}", dUpper) & ")")
            End If
            'Print values for individual groups - use "For" loop as do not know the exact number
            iEndPosition = iFieldAndYearGroupFilesCount(k)
            For j = 1 To iEndPosition
                DsReport.WriteLine(vbCrLf & "Group file: " & bqrFieldAndYearGroupBingQueriesAndResults(k, j).scGroupName & ". In set: " & bqrFieldAndYearGroupBingQueriesAndResults(k, j).scSetName)
                DsReport.WriteLine("Queries   : " & bqrFieldAndYearGroupBingQueriesAndResults(k, j).icQueryListCount)
                For i = 1 To 5
                    DsReport.WriteLine("Arithmetic mean (unique " & s_ADMName(i - 1) & "s)   : " & String.Format("{0:0.000000}", bqrFieldAndYearGroupBingQueriesAndResults(k, j).f_ArithmeticMeanOfRawData(i)))
                Next i
                'Print raw data
                For i = 1 To 5
                    bqrFieldAndYearGroupBingQueriesAndResults(k, j).ConfidenceIntervalForRawDataGeometricMean(i, 0.05, dMean, dLower, dUpper)
                    DsReport.WriteLine("Geometric mean (95%CI) of unique " & s_ADMName(i - 1) & "s   : " &
                                   String.Format("{0:0.000000}", dMean) & " (" & String.Format("{0:0.000000}", dLower) & ", " & String.Format("{0:0.000000}", dUpper) & ")")
                Next i
                For i = 1 To 5
                    bqrFieldAndYearGroupBingQueriesAndResults(k, j).ConfidenceIntervalForLogCountPlusOne(i, 0.05, dMean, dLower, dUpper)
                    DsReport.WriteLine("Mean (95%CI) of log(1+unique " & s_ADMName(i - 1) & "s)   : " &
                                   String.Format("{0:0.000000}", dMean) & " (" & String.Format("{0:0.000000}", dLower) & ", " & String.Format("{0:0.000000}", dUpper) & ")")
                Next i
                bqrFieldAndYearGroupBingQueriesAndResults(k, j).ConfidenceIntervalForProportion(0.05, dProportionNonZero, dLower, dUpper)
                DsReport.WriteLine("Proportion non-zero (95%CI)           : " & String.Format("{0:0.000000}", dProportionNonZero) & " (" & String.Format("{0:0.000000}", dLower) & ", " & String.Format("{0:0.000000}", dUpper) & ")")
                'Print normalised data if the data is for the world
                If bReportWorldNormalisedValues Then
                    For i = 1 To 5
                        ' This mirrors the world block: the population results fill the per-group
                        ' mean and population limits, and the sample results fill the sample
                        ' limits used by the table and the pooling step.
                        bqrFieldAndYearGroupBingQueriesAndResults(k, j).ConfidenceIntervalForNormalisedData_PopulationVersion(i, 0.05, dMean, dLower, dUpper)
                        DsReport.WriteLine("MNLCS - mean (95%CI) of world normalised log(1+unique " & s_ADMName(i - 1) & "s)   [Population version]" & ": " & String.Format("{0:0.000000}", dMean) & " (" & String.Format("{0:0.000000}", dLower) & ", " & String.Format("{0:0.000000}", dUpper) & ")")
                        dGroupNpcByGroupLower95PopulationAdjusted(k, j, i) = dLower
                        dGroupNpcByGroupUpper95PopulationAdjusted(k, j, i) = dUpper
                        dGroupNpcByGroupByIndicator(k, j, i) = dMean
                        bqrFieldAndYearGroupBingQueriesAndResults(k, j).ConfidenceIntervalForNormalisedData_SampleVersion(i, 0.05, dMean, dLower, dUpper)
                        DsReport.WriteLine("MNLCS - mean (95%CI) of world normalised log(1+unique " & s_ADMName(i - 1) & "s)       [Sample version]" & ": " & String.Format("{0:0.000000}", dMean) & " (" & String.Format("{0:0.000000}", dLower) & ", " & String.Format("{0:0.000000}", dUpper) & ")")
                        dGroupNpcByGroupLower95(k, j, i) = dLower
                        dGroupNpcByGroupUpper95(k, j, i) = dUpper
                        iGroupQueryCount(k, j, i) = bqrFieldAndYearGroupBingQueriesAndResults(k, j).icQueryListCount
                    Next i
                    bqrFieldAndYearGroupBingQueriesAndResults(k, j).ConfidenceIntervalForNormalisedProportionCited(0.05, dProportionNonZero, dLower, dUpper)
                    DsReport.WriteLine("World normalised proportion non-zero (95%CI) [ie risk ratio]: " & String.Format("{0:0.000000}", dProportionNonZero) & " (" & String.Format("{0:0.000000}", dLower) & ", " & String.Format("{0:0.000000}", dUpper) & ")")

                    ' The blank separator line after each group appears only in normalised mode.
                    DsReport.WriteLine()
                End If
            Next j
        Next k

        DsReport.WriteLine()
        DsReport.WriteLine("The table below contains the same information as above and can be cut and pasted into a spreadsheet for convenience.")
        WriteLineOfEqualsSigns(DsReport, 1)
        ' The column order differs from the per-file blocks above: arithmetic means, then
        ' proportion, then log means, then geometric means. The row writers below follow this
        ' header order exactly.
        DsReport.WriteLine("Set (e.g.,Field/Year)" & vbTab &
                        "Group" &
                        vbTab & "Queries" &
                        vbTab & "Arithmetic mean (unique URLs)" &
                        vbTab & "Arithmetic mean (unique domains)" &
                        vbTab & "Arithmetic mean (unique sites)" &
                        vbTab & "Arithmetic mean (unique STLDs)" &
                        vbTab & "Arithmetic mean (unique TLDs)" &
                        vbTab & "Proportion (95%CI) non-zero" &
                        vbTab & "Lower95" &
                        vbTab & "Upper95" &
                        vbTab & "Mean (95%CI) of log(1+unique URLs)" &
                        vbTab & "Lower95" &
                        vbTab & "Upper95" &
                        vbTab & "Mean (95%CI) of log(1+unique domains)" &
                        vbTab & "Lower95" &
                        vbTab & "Upper95" &
                        vbTab & "Mean (95%CI) of log(1+unique sites)" &
                        vbTab & "Lower95" &
                        vbTab & "Upper95" &
                        vbTab & "Mean (95%CI) of log(1+unique STLDs)" &
                        vbTab & "Lower95" &
                        vbTab & "Upper95" &
                        vbTab & "Mean (95%CI) of log(1+unique TLDs)" &
                        vbTab & "Lower95" &
                        vbTab & "Upper95" &
                        vbTab & "Geometric mean (95%CI) of unique URLs" &
                        vbTab & "Lower95" &
                        vbTab & "Upper95" &
                        vbTab & "Geometric mean (95%CI) of unique domains:" &
                        vbTab & "Lower95" &
                        vbTab & "Upper95" &
                        vbTab & "Geometric mean (95%CI) of unique sites" &
                        vbTab & "Lower95" &
                        vbTab & "Upper95" &
                        vbTab & "Geometric mean (95%CI) of unique STLDs" &
                        vbTab & "Lower95" &
                        vbTab & "Upper95" &
                        vbTab & "Geometric mean (95%CI) of unique TLDs" &
                        vbTab & "Lower95" &
                        vbTab & "Upper95" &
                        If(bReportWorldNormalisedValues, scAdjustHeader, ""))
        For k = 0 To UBound(sFieldAndYearWorldQueryFiles)
            ' World rows put set and group name together in the first column and the literal
            ' "World" in the Group column.
            DsReport.Write(bqrFieldAndYearWorldBingQueriesAndResults(k).scSetName & " " & bqrFieldAndYearWorldBingQueriesAndResults(k).scGroupName &
                                      vbTab & "World" &
                                      vbTab & bqrFieldAndYearWorldBingQueriesAndResults(k).icQueryListCount &
                                      vbTab & String.Format("{0:0.000000}", bqrFieldAndYearWorldBingQueriesAndResults(k).f_ArithmeticMeanOfRawData(1)) &
                                      vbTab & String.Format("{0:0.000000}", bqrFieldAndYearWorldBingQueriesAndResults(k).f_ArithmeticMeanOfRawData(2)) &
                                      vbTab & String.Format("{0:0.000000}", bqrFieldAndYearWorldBingQueriesAndResults(k).f_ArithmeticMeanOfRawData(3)) &
                                      vbTab & String.Format("{0:0.000000}", bqrFieldAndYearWorldBingQueriesAndResults(k).f_ArithmeticMeanOfRawData(4)) &
                                      vbTab & String.Format("{0:0.000000}", bqrFieldAndYearWorldBingQueriesAndResults(k).f_ArithmeticMeanOfRawData(5)) &
                                      vbTab)
            ' The proportion is recomputed rather than taken from the first pass, because that
            ' pass kept no copy of it.
            bqrFieldAndYearWorldBingQueriesAndResults(k).ConfidenceIntervalForProportion(0.05, dProportionNonZero, dLower, dUpper)
            DsReport.Write(String.Format("{0:0.000000}", dProportionNonZero) & vbTab & String.Format("{0:0.000000}", dLower) & vbTab & String.Format("{0:0.000000}", dUpper) & vbTab)
            For j = 1 To 5
                bqrFieldAndYearWorldBingQueriesAndResults(k).ConfidenceIntervalForLogCountPlusOne(j, 0.05, dMean, dLower, dUpper)
                DsReport.Write(String.Format("{0:0.000000}", dMean) & vbTab & String.Format("{0:0.000000}", dLower) & vbTab & String.Format("{0:0.000000}", dUpper) & vbTab)
            Next j
            For j = 1 To 5
                bqrFieldAndYearWorldBingQueriesAndResults(k).ConfidenceIntervalForRawDataGeometricMean(j, 0.05, dMean, dLower, dUpper)
                ' Every triple ends with a tab; when normalised values are off, the row ends with
                ' the tab left by the last geometric mean.
                DsReport.Write(String.Format("{0:0.000000}", dMean) & vbTab & String.Format("{0:0.000000}", dLower) & vbTab & String.Format("{0:0.000000}", dUpper) & vbTab)
            Next j
            If bReportWorldNormalisedValues Then
                For j = 1 To 5
                    ' These values come from the arrays filled in the first pass, which fills them
                    ' under the same flag, so this branch never reads unset entries.
                    DsReport.Write(String.Format("{0:0.000000}", dGroupNpc(k, j)) & vbTab &
                                   String.Format("{0:0.000000}", dGroupNpcLower95(k, j)) & vbTab &
                                   String.Format("{0:0.000000}", dGroupNpcUpper95(k, j)) & vbTab)
                Next j
                bqrFieldAndYearWorldBingQueriesAndResults(k).ConfidenceIntervalForNormalisedProportionCited(0.05, dProportionNonZero, dLower, dUpper)
                ' No trailing tab is written, so the risk ratio upper limit is the last cell of
                ' the row.
                DsReport.Write(String.Format("{0:0.000000}", dProportionNonZero) & vbTab & String.Format("{0:0.000000}", dLower) & vbTab & String.Format("{0:0.000000}", dUpper))
            End If

            DsReport.WriteLine()
            'Print group data
            For j = 1 To iFieldAndYearGroupFilesCount(k)
                ' Group rows show only the set name in the first column and the group's own name
                ' in the Group column, which keeps them distinguishable from the world row.
                DsReport.Write(bqrFieldAndYearWorldBingQueriesAndResults(k).scSetName & vbTab & bqrFieldAndYearGroupBingQueriesAndResults(k, j).scGroupName &
                                       vbTab & bqrFieldAndYearGroupBingQueriesAndResults(k, j).icQueryListCount &
                                      vbTab & String.Format("{0:0.000000}", bqrFieldAndYearGroupBingQueriesAndResults(k, j).f_ArithmeticMeanOfRawData(1)) &
                                      vbTab & String.Format("{0:0.000000}", bqrFieldAndYearGroupBingQueriesAndResults(k, j).f_ArithmeticMeanOfRawData(2)) &
                                      vbTab & String.Format("{0:0.000000}", bqrFieldAndYearGroupBingQueriesAndResults(k, j).f_ArithmeticMeanOfRawData(3)) &
                                      vbTab & String.Format("{0:0.000000}", bqrFieldAndYearGroupBingQueriesAndResults(k, j).f_ArithmeticMeanOfRawData(4)) &
                                      vbTab & String.Format("{0:0.000000}", bqrFieldAndYearGroupBingQueriesAndResults(k, j).f_ArithmeticMeanOfRawData(5)) &
                                         vbTab)
                bqrFieldAndYearGroupBingQueriesAndResults(k, j).ConfidenceIntervalForProportion(0.05, dProportionNonZero, dLower, dUpper)
                DsReport.Write(String.Format("{0:0.000000}", dProportionNonZero) & vbTab & String.Format("{0:0.000000}", dLower) & vbTab & String.Format("{0:0.000000}", dUpper) & vbTab)
                For i = 1 To 5
                    bqrFieldAndYearGroupBingQueriesAndResults(k, j).ConfidenceIntervalForLogCountPlusOne(i, 0.05, dMean, dLower, dUpper)
                    DsReport.Write(String.Format("{0:0.000000}", dMean) & vbTab & String.Format("{0:0.000000}", dLower) & vbTab & String.Format("{0:0.000000}", dUpper) & vbTab)
                Next i
                For i = 1 To 5
                    bqrFieldAndYearGroupBingQueriesAndResults(k, j).ConfidenceIntervalForRawDataGeometricMean(i, 0.05, dMean, dLower, dUpper)
                    DsReport.Write(String.Format("{0:0.000000}", dMean) & vbTab & String.Format("{0:0.000000}", dLower) & vbTab & String.Format("{0:0.000000}", dUpper) & vbTab)
                Next i
                If bReportWorldNormalisedValues Then
                    For i = 1 To 5
                        ' As in world rows, this writes the population mean with the
                        ' sample-version limits stored during the first pass.
                        DsReport.Write(String.Format("{0:0.000000}", dGroupNpcByGroupByIndicator(k, j, i)) & vbTab &
                                       String.Format("{0:0.000000}", dGroupNpcByGroupLower95(k, j, i)) & vbTab &
                                       String.Format("{0:0.000000}", dGroupNpcByGroupUpper95(k, j, i)) & vbTab)
                    Next i
                    ' Here the risk ratio is recomputed per group as well.
                    bqrFieldAndYearGroupBingQueriesAndResults(k, j).ConfidenceIntervalForNormalisedProportionCited(0.05, dProportionNonZero, dLower, dUpper)
                    DsReport.Write(String.Format("{0:0.000000}", dProportionNonZero) & vbTab & String.Format("{0:0.000000}", dLower) & vbTab & String.Format("{0:0.000000}", dUpper))
                End If
                DsReport.WriteLine()
                iCharCount += 1
            Next j
        Next k
        WriteLineOfEqualsSigns(DsReport, 1)
        ' The following arrays support pooling groups with the same name across world files;
        ' position 0 is reserved for the world data.
        Dim scAllFileNames() As String
        Dim iAddGroupsBackTogetherCount() As Integer
        Dim iAddGroupsBackTogetherPosition() As Integer
        Dim iBackCheck As Integer
        Dim iFileGroupNameNumber As Integer
        Dim iFileGroupCount() As Integer
        Dim iFileGroupMaxSize As Integer
        Dim dFileGroupNormalisedValues(,,) As Double
        Dim iFileGroupQueryCount(,) As Integer
        ' dGroupLPC and dFieldFirstToLastLinearFunctionConst collect query-weighted sums of how
        ' much wider the sample limit is than the population limit, relative to the population
        ' half-width, on the lower and upper side respectively.
        Dim dGroupLPC(,) As Double
        Dim dFieldFirstToLastLinearFunctionConst(,) As Double
        Dim s As Integer
        'Alternative NPC calculations
        If bReportWorldNormalisedValues Then
            DsReport.WriteLine()
            DsReport.WriteLine()
            DsReport.WriteLine("The mean Normalised Log-transformed Citation Scores (MNLCS) in the table below are the best to use to compare the group overall with the world average if there are multiple different world averages (e.g., different fields and/or years).")
            DsReport.WriteLine("For each group they are the average of ln(1+c) values, divided by the world average ln(1+c) for the file (e.g., field and year).")
            DsReport.WriteLine("The world average MNLCS should always be 1.")
            DsReport.WriteLine("MNLCS values above 1 indicate that the group average is higher than the world average; MNLCS values below 1 indicate that the group average is lower than the world average")
            DsReport.WriteLine()
            DsReport.WriteLine("WARNING! MNLCS POPULATION confidence limits below are optimistic because they do not take into account the variability in the world average value.")
            DsReport.WriteLine("  - Please use only the MNLCS SAMPLE confidence limits. These are adjusted from the population limits using the weighted average Feiller Expansion calculation.")
            DsReport.WriteLine("  - NaN in the Sample confidence limits mean that these are impossible to calculate and are effectively infinite.")
            'MNLCS calculations (population and sample versions)
            '1. Collect the file and group names into the arrays for getting consistent array positions given file names
            ReDim scAllFileNames(iArrayMax * (k + 1) + 1)
            ReDim iAddGroupsBackTogetherCount(iArrayMax * (k + 1) + 1)
            ReDim iAddGroupsBackTogetherPosition(iArrayMax * (k + 1) + 1)
            ReDim iFileGroupCount(iArrayMax * (k + 1) + 1)
            For k = 0 To UBound(sFieldAndYearWorldQueryFiles)
                ' All world query counts are added into slot 0 so the world pool is sized like any
                ' named group.
                iFileGroupCount(0) += bqrFieldAndYearWorldBingQueriesAndResults(k).icQueryListCount
                iEndPosition = iFieldAndYearGroupFilesCount(k)
                For j = 1 To iEndPosition
                    ' Looking up the group name gives one array position per distinct name, so
                    ' groups repeated across files add their counts together; iBackCheck is passed
                    ' in and afterwards serves as the highest position in use.
                    iFileGroupNameNumber = Trie.i_GetTriePositionForString(bqrFieldAndYearGroupBingQueriesAndResults(k, j).scGroupName, scAllFileNames, iAddGroupsBackTogetherCount, iAddGroupsBackTogetherPosition, iBackCheck, False)
                    iFileGroupCount(iFileGroupNameNumber) += bqrFieldAndYearGroupBingQueriesAndResults(k, j).icQueryListCount
                Next j
            Next k
            'Find the maximum file/group size
            For i = 0 To iBackCheck
                ' These totals include every query, even those later skipped by the NaN and
                ' zero-width checks, so the value array is never too short.
                If iFileGroupCount(i) > iFileGroupMaxSize Then iFileGroupMaxSize = iFileGroupCount(i)
            Next i
            ' Element positions are 1-based, because the counters below are incremented before
            ' each store.
            ReDim dFileGroupNormalisedValues(iBackCheck, iFileGroupMaxSize, 5) '(group number, group element, indicator number (1-5))
            'Add the normalised values to the dFileGroupNormalisedValues array
            '1. First, add the world normalised values
            ReDim iFileGroupQueryCount(iBackCheck, 5)
            ReDim dGroupLPC(iBackCheck, 5)
            ReDim dFieldFirstToLastLinearFunctionConst(iBackCheck, 5)
            For k = 0 To UBound(sFieldAndYearWorldQueryFiles) 'k-th world search set (e.g., field and year)
                For i = 1 To 5 'Set equality adjustment and population confidence estimate
                    ' A file is left out of the pool for a measure when its population lower limit
                    ' is NaN or either population limit equals the mean. The latter case would
                    ' make the ratios below divide by zero.
                    If Not Double.IsNaN(dGroupNPCLower95PopulationAdjusted(k, i)) _
                    And dGroupNPCLower95PopulationAdjusted(k, i) <> dGroupNpc(k, i) _
                    And dGroupNPCUpper95PopulationAdjusted(k, i) <> dGroupNpc(k, i) Then
                        ' This reduces to (popLower - sampleLower) / (mean - popLower), weighted
                        ' by query count. Example: mean 1.0, popLower 0.9, sampleLower 0.85 and 10
                        ' queries add 10 * 0.05 / 0.1 = 5.
                        dGroupLPC(0, i) += bqrFieldAndYearWorldBingQueriesAndResults(k).icQueryListCount * (dGroupNpc(k, i) - dGroupNpcLower95(k, i) - (dGroupNpc(k, i) - dGroupNPCLower95PopulationAdjusted(k, i))) / (dGroupNpc(k, i) - dGroupNPCLower95PopulationAdjusted(k, i))
                        dFieldFirstToLastLinearFunctionConst(0, i) += bqrFieldAndYearWorldBingQueriesAndResults(k).icQueryListCount * (dGroupNpcUpper95(k, i) - dGroupNpc(k, i) - (dGroupNPCUpper95PopulationAdjusted(k, i) - dGroupNpc(k, i))) / (dGroupNPCUpper95PopulationAdjusted(k, i) - dGroupNpc(k, i))
                        ' Each query's normalised value for measure i is appended to the world
                        ' pool, so the pooled interval is computed from individual values rather
                        ' than from file means.
                        For s = 1 To bqrFieldAndYearWorldBingQueriesAndResults(k).icQueryListCount
                            iFileGroupQueryCount(0, i) += 1
                            dFileGroupNormalisedValues(0, iFileGroupQueryCount(0, i), i) = bqrFieldAndYearWorldBingQueriesAndResults(k).fcQueryMatchesCountNormalised(s, i)
                        Next s
                    End If
                    'Now add the normalised values for groups
                    iEndPosition = iFieldAndYearGroupFilesCount(k)
                    For j = 1 To iEndPosition
                        ' This relies on the lookup returning the same position for a name it
                        ' already returned in the counting pass, so values land in the slot that
                        ' was sized for them.
                        iFileGroupNameNumber = Trie.i_GetTriePositionForString(bqrFieldAndYearGroupBingQueriesAndResults(k, j).scGroupName, scAllFileNames, iAddGroupsBackTogetherCount, iAddGroupsBackTogetherPosition, iBackCheck, False)
                        If Not Double.IsNaN(dGroupNpcByGroupLower95PopulationAdjusted(k, j, i)) _
                            And dGroupNpcByGroupLower95PopulationAdjusted(k, j, i) <> dGroupNpcByGroupByIndicator(k, j, i) _
                            And dGroupNpcByGroupUpper95PopulationAdjusted(k, j, i) <> dGroupNpcByGroupByIndicator(k, j, i) Then
                            ' This is the same weighted widening ratio as for the world,
                            ' accumulated under the group's pooled position.
                            dGroupLPC(iFileGroupNameNumber, i) += bqrFieldAndYearGroupBingQueriesAndResults(k, j).icQueryListCount * (dGroupNpcByGroupByIndicator(k, j, i) - dGroupNpcByGroupLower95(k, j, i) - (dGroupNpcByGroupByIndicator(k, j, i) - dGroupNpcByGroupLower95PopulationAdjusted(k, j, i))) / (dGroupNpcByGroupByIndicator(k, j, i) - dGroupNpcByGroupLower95PopulationAdjusted(k, j, i))
                            dFieldFirstToLastLinearFunctionConst(iFileGroupNameNumber, i) += bqrFieldAndYearGroupBingQueriesAndResults(k, j).icQueryListCount * (dGroupNpcByGroupUpper95(k, j, i) - dGroupNpcByGroupByIndicator(k, j, i) - (dGroupNpcByGroupUpper95PopulationAdjusted(k, j, i) - dGroupNpcByGroupByIndicator(k, j, i))) / (dGroupNpcByGroupUpper95PopulationAdjusted(k, j, i) - dGroupNpcByGroupByIndicator(k, j, i))
                            For s = 1 To bqrFieldAndYearGroupBingQueriesAndResults(k, j).icQueryListCount
                                iFileGroupQueryCount(iFileGroupNameNumber, i) += 1
                                dFileGroupNormalisedValues(iFileGroupNameNumber, iFileGroupQueryCount(iFileGroupNameNumber, i), i) = bqrFieldAndYearGroupBingQueriesAndResults(k, j).fcQueryMatchesCountNormalised(s, i)
                            Next s
                        End If
                    Next j
                Next i
            Next k
            WriteLineOfEqualsSigns(DsReport, 1)
            ' Slot 0 was filled with world data, so it is labelled here for printing.
            scAllFileNames(0) = "World"
            DsReport.Write("Group" & vbTab & "SampleSize")
            For j = 1 To 5
                DsReport.Write(vbTab & s_ADMName(j - 1) & "MNLCS" & vbTab & s_ADMName(j - 1) & "Lower95Sample" & vbTab &
                               s_ADMName(j - 1) & "Upper95Sample" & vbTab &
                               s_ADMName(j - 1) & "Lower95Population" & vbTab &
                               s_ADMName(j - 1) & "Upper95Population")
            Next j

            DsReport.WriteLine()
            For iFileGroupNameNumber = 0 To iBackCheck
                ' The SampleSize column reports the included count for the first measure; the
                ' other measures may have included fewer files.
                DsReport.Write(scAllFileNames(iFileGroupNameNumber) & vbTab & iFileGroupQueryCount(iFileGroupNameNumber, 1))
                For j = 1 To 5
                    ' A position with no included queries for measure j is skipped, which avoids
                    ' dividing by zero and computing an interval from no values.
                    If iFileGroupQueryCount(iFileGroupNameNumber, j) > 0 Then
                        ' Dividing the weighted sums by the included query count turns them into
                        ' query-weighted average widening ratios.
                        dGroupLPC(iFileGroupNameNumber, j) /= iFileGroupQueryCount(iFileGroupNameNumber, j)
                        dFieldFirstToLastLinearFunctionConst(iFileGroupNameNumber, j) /= iFileGroupQueryCount(iFileGroupNameNumber, j)
                        ' This fills the mean, a t statistic and the population-style limits from
                        ' the first n pooled values for this position and measure.
                        Stats.ConfidenceInterval(dFileGroupNormalisedValues, iFileGroupNameNumber, j, iFileGroupQueryCount(iFileGroupNameNumber, j), dMean, dTStatistic, dLower, dUpper)
                        ' The sample limits widen the pooled half-widths by (1 + average ratio).
                        ' Example: a mean of 1.0, a lower limit of 0.9 and a ratio of 0.5 give 1.0
                        ' - 1.5 * 0.1 = 0.85. The population limits follow unformatted.
                        DsReport.Write(vbTab & dMean &
                                   vbTab & String.Format("{0:0.000000}", dMean - (dGroupLPC(iFileGroupNameNumber, j) + 1.0#) * (dMean - dLower)) &
                                   vbTab & String.Format("{0:0.000000}", (dFieldFirstToLastLinearFunctionConst(iFileGroupNameNumber, j) + 1.0#) * (dUpper - dMean) + dMean) &
                               vbTab & dLower &
                               vbTab & dUpper)
                    End If
                Next j
                DsReport.WriteLine()
            Next iFileGroupNameNumber
            WriteLineOfEqualsSigns(DsReport, 1)
            ' bgVerbose adds cross-checking tables that are built from the saved data file.
            If bgVerbose Then
                DsReport.WriteLine()
                DsReport.WriteLine("Please ignore the table below - it is just for checking purposes.")
                DsReport.WriteLine()
                ' The helper writes its table into scReport; the builder is then renamed, copied
                ' into the report and cleared.
                PrintConfidenceIntervalsForFileColumns(sSaveDataFile, 2, 9, Nothing, scReport)
                StandardiseMNLCSNames(scReport)
                WriteLineOfEqualsSigns(DsReport, 1)
                DsReport.Write(scReport.ToString)
                WriteLineOfEqualsSigns(DsReport, 1)
                DsReport.WriteLine()
                ' Clearing the shared builder stops this table from being repeated in the next
                ' section, which reuses the same builder.
                scReport.Remove(0, scReport.Length)
            End If
            'Calculate NPC overall (with one set for each field and year equalised for mean proportion nonzero) and rate individually for each indicator
            DsReport.WriteLine(vbCrLf & "Overall proportion non-zero calculations - not recommended because biased against groups with more articles in categories with a high world proportion of non-zero values.")
            ' Helper output again goes into scReport; the two Replace calls below rewrite every
            ' occurrence in that text, not just the headers.
            PrintConfidenceIntervalsForFileColumnPositiveProportions(sSaveDataFile, 2, 13, -1, Nothing, scReport)
            scReport.Replace("UniqueTLDCountLognorm_", "")
            scReport.Replace("proportion", "Proportion_Positive")
            WriteLineOfEqualsSigns(DsReport, 1)
            DsReport.Write(scReport.ToString)
            WriteLineOfEqualsSigns(DsReport, 1)
            DsReport.WriteLine()
            scReport.Remove(0, scReport.Length)
            ' This line describes the EMNPC table produced by the next helper, which reads the
            ' same saved data file.
            DsReport.WriteLine("Field equalised proportion non-zero and EMNPC calculations - all group sample sizes are set to the arithmetic mean group sample size for sets with at least one publication")
            PrintProportionNonZeroForFileColumnAndWorldNormalisedRiskRatiosNPC(sSaveDataFile, 1, 2, 4, Nothing, scReport)
            StandardiseMNLCSNames(scReport)
            WriteLineOfEqualsSigns(DsReport, 1)
            DsReport.Write(scReport.ToString)
            WriteLineOfEqualsSigns(DsReport, 1)
            DsReport.WriteLine()
            ' Clearing here matters because each section appends to the same builder.
            scReport.Remove(0, scReport.Length)
            If bgVerbose Then
                DsReport.WriteLine("Appendix - additional calculations for cross-checking purposes")
                ' Verbose-only appendix built the same way: fill the builder, standardise names,
                ' write it between separators, then clear it.
                PrintConfidenceIntervalsForFileColumns(sSaveDataFile, 2, 4, Nothing, scReport)
                StandardiseMNLCSNames(scReport)
                WriteLineOfEqualsSigns(DsReport, 1)
                DsReport.Write(scReport.ToString)
                WriteLineOfEqualsSigns(DsReport, 1)
                scReport.Remove(0, scReport.Length)
            End If

            'MNPC calculations
            DsReport.WriteLine()
            DsReport.WriteLine("MNPC calculations - similar to the above (ignore this table if EMNPC is reported above). Confidence intervals are the weighted average of the confidence intervals for each individual field/year set.")
            If Not bReportWorldNormalisedValues Then
                DsReport.WriteLine("Please ignore all MNPC values in the table below.")
            End If
            ' The MNPC table is produced the same way as the EMNPC table, reusing the builder
            ' after it was cleared.
            PrintProportionNonZeroForFileColumnAndWorldNormalisedRiskRatiosMNPC(sSaveDataFile, 1, 2, 4, Nothing, scReport)
            StandardiseMNLCSNames(scReport)
            WriteLineOfEqualsSigns(DsReport, 1)
            DsReport.Write(scReport.ToString)
            WriteLineOfEqualsSigns(DsReport, 1)
            DsReport.WriteLine()
            scReport.Remove(0, scReport.Length)

            ' This closing note is written only in normalised mode, like the rest of this stage.
            DsReport.WriteLine("To calcluate the same values for individual years, move all files from the same year into separate folders and calcuate separately for each folder")

        End If
        Finally
            ' Closing in Finally flushes and releases the report file on both normal completion
            ' and an exception.
            DsReport.Close()
        End Try
    End Sub
End Module
