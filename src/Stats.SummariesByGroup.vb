' Reads tab-separated text files whose first line is a title, groups their rows by a text,
' column-pair or date key, and computes per-group descriptive statistics. The Read routines fill
' parallel arrays from row 1 upward, with each row's group number taken from a Trie lookup. The
' Summarise and Correlate routines then scan those arrays once per group, copy matching values
' into a scratch vector at positions 1..count, and pass that range to the sample statistics
' helpers. SummariseColsByCol and SummariseByColsAB run the whole pipeline: count lines, read,
' summarise, compute 95% limits, then write a tab-separated report. Statistics are taken both on
' raw values and on a log scale built from Ln(1 + value).
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Math
Partial Module Stats
	''' <summary>
	''' Summarises several adjacent data columns, grouped by the text in iTextCol, into one report.
	''' It writes one row per group plus a first row labelled "All", which is group 0 and pools
	''' every row. Every statistic fills its own block of report columns, with one column per data
	''' column in each block.
	''' </summary>
	Public Sub SummariseColsByCol(ByRef sSourceFile As String, ByVal iDataColFirst As Integer, ByVal iDataColLast As Integer, ByVal iTextCol As Integer, ByVal iMinus1KeepZeroIgnore As Integer, _
                                  ByVal sTargetFile As String)

        'Summarise read a row of data split by a single column in iTextCol.
        'iMinus1KeepZeroIgnore: Set this = 1 to treat -1 = missing value and ignore it when summarising
        'iMinus1KeepZeroIgnore: Set this = -1 to treat -1 = missing value and give it a value of LN(2) (>= 2 ^ 0) when summarising
        'iMinus1KeepZeroIgnore: Set this = 0 to treat -1 = missing value as a zero (0) and include it in the calculations
        Dim iDataCount As Integer = modBasicFileOperations.i_CountLinesInFile(sSourceFile, False)
        ' The readers skip a title line, so a file with fewer than two lines is reported to the
        ' user and the sub returns before any target file is created.
        If iDataCount < 2 Then
            MsgBox("No data in " & sSourceFile)
            Exit Sub
        End If

        ' Second index k is a column offset, so source column iDataColFirst + k lands at k; for
        ' example columns 3..5 map to offsets 0..2. Rows start at 1, and sizing by the line count
        ' leaves room for every line.
        Dim fData(iDataCount, iDataColLast - iDataColFirst) As Double
        Dim iDataText(iDataCount) As Integer
        Dim sDataColTitle(iDataColLast - iDataColFirst) As String

        Dim sText() As String
        Dim iTextCount As Integer
        Dim iDataTextID() As Integer
        Dim iDataRowCount As Integer
        ' After this call the code below relies on iTextCount as the highest group number,
        ' iDataTextID(row) as each row's group, iDataRowCount as the number of rows read, and
        ' sDataColTitle(k) as the header for offset k.
        ReadDataColsIntoGroups(sSourceFile, iDataColFirst, iDataColLast, iTextCol, False, iMinus1KeepZeroIgnore, _
               sText, iTextCount, iDataTextID, iDataRowCount, fData, sDataColTitle)

        Dim iI As Integer
        Dim iJ As Integer

        'Create arrays for the summary statistics for each column in the table
        '...columns
        Dim fMean(iTextCount, iDataColLast - iDataColFirst) As Double
        Dim fMedian(iTextCount, iDataColLast - iDataColFirst) As Double
        Dim fSd(iTextCount, iDataColLast - iDataColFirst) As Double
        Dim fSkew(iTextCount, iDataColLast - iDataColFirst) As Double
        Dim fKurtosis(iTextCount, iDataColLast - iDataColFirst) As Double
        Dim fL95(iTextCount, iDataColLast - iDataColFirst) As Double
        Dim fU95(iTextCount, iDataColLast - iDataColFirst) As Double
        '...and logarithmic scale (LN)
        Dim fMeanLn(iTextCount, iDataColLast - iDataColFirst) As Double
        Dim fSdLn(iTextCount, iDataColLast - iDataColFirst) As Double
        Dim fSkewLn(iTextCount, iDataColLast - iDataColFirst) As Double
        Dim fKurtosisLn(iTextCount, iDataColLast - iDataColFirst) As Double
        '...for back transformation into Geo Mean: use Exp(fMeanLn)-1
        Dim fL95Geo(iTextCount, iDataColLast - iDataColFirst) As Double
        Dim fU95Geo(iTextCount, iDataColLast - iDataColFirst) As Double

        ' All result arrays are indexed (group, column offset), and group 0 holds the figures for
        ' all rows combined.
        Dim iSampleSize(iTextCount, iDataColLast - iDataColFirst) As Integer
        ' The last column offset is passed rather than a column count, so the callee loops its
        ' offsets from 0 through that value inclusive.
        SummariseDataColsByGroup(fData, iDataTextID, iDataRowCount, iDataColLast - iDataColFirst, iTextCount, iMinus1KeepZeroIgnore, _
                                 iSampleSize, fMean, fMedian, fSd, fSkew, fKurtosis, fMeanLn, fSdLn, fSkewLn, fKurtosisLn)

        ' The header has the label column followed by 14 blocks of one column per data column;
        ' with 3 data columns that gives 1 + 42 fields. The data rows written below must keep the
        ' same block order.
        Dim oWrite As New System.IO.StreamWriter(sTargetFile)
        oWrite.Write("Group")
        For iJ = iDataColFirst To iDataColLast
            oWrite.Write(vbTab & sDataColTitle(iJ - iDataColFirst) & "_SampleSize")
        Next
        For iJ = iDataColFirst To iDataColLast
            oWrite.Write(vbTab & sDataColTitle(iJ - iDataColFirst) & "_Mean")
        Next
        For iJ = iDataColFirst To iDataColLast
            oWrite.Write(vbTab & sDataColTitle(iJ - iDataColFirst) & "_Median")
        Next
        For iJ = iDataColFirst To iDataColLast
            oWrite.Write(vbTab & sDataColTitle(iJ - iDataColFirst) & "_SD")
        Next
        For iJ = iDataColFirst To iDataColLast
            oWrite.Write(vbTab & sDataColTitle(iJ - iDataColFirst) & "_Skew")
        Next
        For iJ = iDataColFirst To iDataColLast
            oWrite.Write(vbTab & sDataColTitle(iJ - iDataColFirst) & "_KurtosisExcess")
        Next
        For iJ = iDataColFirst To iDataColLast
            oWrite.Write(vbTab & sDataColTitle(iJ - iDataColFirst) & "_L95")
        Next
        For iJ = iDataColFirst To iDataColLast
            oWrite.Write(vbTab & sDataColTitle(iJ - iDataColFirst) & "_U95")
        Next
        For iJ = iDataColFirst To iDataColLast
            oWrite.Write(vbTab & sDataColTitle(iJ - iDataColFirst) & "_GeoMean")
        Next
        For iJ = iDataColFirst To iDataColLast
            oWrite.Write(vbTab & sDataColTitle(iJ - iDataColFirst) & "_SDLn")
        Next
        For iJ = iDataColFirst To iDataColLast
            oWrite.Write(vbTab & sDataColTitle(iJ - iDataColFirst) & "_SkewLn")
        Next
        For iJ = iDataColFirst To iDataColLast
            oWrite.Write(vbTab & sDataColTitle(iJ - iDataColFirst) & "_KurtosisExcessLn")
        Next
        For iJ = iDataColFirst To iDataColLast
            oWrite.Write(vbTab & sDataColTitle(iJ - iDataColFirst) & "_L95Geo")
        Next
        For iJ = iDataColFirst To iDataColLast
            oWrite.Write(vbTab & sDataColTitle(iJ - iDataColFirst) & "_U95Geo")
        Next
        oWrite.WriteLine()
        'Calc the 95% CI defined by the SEM
        For iI = 0 To iTextCount
            For iJ = 0 To iDataColLast - iDataColFirst
                ' Group 0 is included, so the "All" row also gets confidence limits, computed from
                ' the same sample size as its mean.
                ConfidenceInterval(fMean(iI, iJ), _
                         fSd(iI, iJ), iSampleSize(iI, iJ), _
                         fL95(iI, iJ), fU95(iI, iJ))
                ' These limits come from the log-scale mean and SD, so they stay on the Ln(1 + x)
                ' scale until they are back-transformed during output.
                ConfidenceInterval(fMeanLn(iI, iJ), _
                         fSdLn(iI, iJ), iSampleSize(iI, iJ), _
                         fL95Geo(iI, iJ), fU95Geo(iI, iJ))
            Next
        Next iI
        ' Slot 0 of the group names is otherwise unused by the grouping, so it is overwritten to
        ' label the pooled row.
        sText(0) = "All"
        For iI = 0 To iTextCount
            oWrite.Write(sText(iI))
            For iJ = iDataColFirst To iDataColLast
                oWrite.Write(vbTab & iSampleSize(iI, iJ - iDataColFirst))
            Next
            For iJ = iDataColFirst To iDataColLast
                oWrite.Write(vbTab & Format(fMean(iI, iJ - iDataColFirst), "0.0000"))
            Next
            For iJ = iDataColFirst To iDataColLast
                oWrite.Write(vbTab & Format(fMedian(iI, iJ - iDataColFirst), "0.0000"))
            Next
            For iJ = iDataColFirst To iDataColLast
                oWrite.Write(vbTab & Format(fSd(iI, iJ - iDataColFirst), "0.0000"))
            Next
            For iJ = iDataColFirst To iDataColLast
                oWrite.Write(vbTab & Format(fSkew(iI, iJ - iDataColFirst), "0.0000"))
            Next
            For iJ = iDataColFirst To iDataColLast
                oWrite.Write(vbTab & Format(fKurtosis(iI, iJ - iDataColFirst), "0.0000"))
            Next
            For iJ = iDataColFirst To iDataColLast
                oWrite.Write(vbTab & Format(fL95(iI, iJ - iDataColFirst), "0.0000"))
            Next
            For iJ = iDataColFirst To iDataColLast
                oWrite.Write(vbTab & Format(fU95(iI, iJ - iDataColFirst), "0.0000"))
            Next
            For iJ = iDataColFirst To iDataColLast
                ' Exp(mean of Ln(1 + x)) - 1 undoes the +1 shift to give a shifted geometric mean.
                ' For values 1 and 3 the logs are Ln 2 and Ln 4, their mean is Ln 2.828, and the
                ' result is 1.828.
                oWrite.Write(vbTab & Format(Exp(fMeanLn(iI, iJ - iDataColFirst)) - 1, "0.0000"))
            Next
            For iJ = iDataColFirst To iDataColLast
                ' SDLn, SkewLn and KurtosisExcessLn are written on the log scale without
                ' back-transformation; only the geometric mean and its limits are converted.
                oWrite.Write(vbTab & Format(fSdLn(iI, iJ - iDataColFirst), "0.0000"))
            Next
            For iJ = iDataColFirst To iDataColLast
                oWrite.Write(vbTab & Format(fSkewLn(iI, iJ - iDataColFirst), "0.0000"))
            Next
            For iJ = iDataColFirst To iDataColLast
                oWrite.Write(vbTab & Format(fKurtosisLn(iI, iJ - iDataColFirst), "0.0000"))
            Next
            For iJ = iDataColFirst To iDataColLast
                oWrite.Write(vbTab & Format(Exp(fL95Geo(iI, iJ - iDataColFirst)) - 1, "0.0000"))
            Next
            For iJ = iDataColFirst To iDataColLast
                oWrite.Write(vbTab & Format(Exp(fU95Geo(iI, iJ - iDataColFirst)) - 1, "0.0000"))
            Next
            oWrite.WriteLine()
        Next iI
        ' Closing the writer flushes the buffered report to disk, so nothing reaches the file if
        ' an exception stops the sub before this line.
        oWrite.Close()

    End Sub
	
	''' <summary>
	''' Summarises one data column, grouped by every distinct combination of the values in columns A
	''' and B. Unlike SummariseColsByCol there is no pooled "All" row: groups run from 1 to
	''' iTextCount. Log-scale figures are written as computed, without back-transformation.
	''' </summary>
	Public Sub SummariseByColsAB(ByRef sSourceFile As String, ByVal iDataCol As Integer, ByVal iACol As Integer, ByVal iBCol As Integer, ByVal iMinus1KeepZeroIgnore As Integer, _
                                 ByVal sTargetFile As String)

        'Summarise read a row of data into groups dimensioned by a combination of two columns.
        'iMinus1KeepZeroIgnore: Set this = 1 to treat -1 = missing value and ignore it when summarising
        'iMinus1KeepZeroIgnore: Set this = -1 to treat -1 = missing value and give it a value of LN(2) (>= 2 ^ 0) when summarising
        'iMinus1KeepZeroIgnore: Set this = 0 to treat -1 = missing value as a zero (0) and include it in the calculations

        Dim iDataCount As Integer = modBasicFileOperations.i_CountLinesInFile(sSourceFile, False)
        If iDataCount < 2 Then
            MsgBox("No data in " & sSourceFile)
            Exit Sub
        End If

        Dim fData(iDataCount) As Double
        Dim iDataGroup(iDataCount) As Integer
        Dim dDate(iDataCount) As Date
        Dim iDateLessPtr(iDataCount) As Integer
        Dim iDateMorePtr(iDataCount) As Integer

        Dim sText() As String
        Dim iTextCount As Integer
        Dim iDataGroupID() As Integer
        Dim iDataRowCount As Integer
        ReadDataIntoGroups(sSourceFile, iDataCol, iACol, iBCol, False, iMinus1KeepZeroIgnore, _
                           sText, iTextCount, iDataGroupID, iDataRowCount, fData)

        Dim iI As Integer

        ' The doubled parentheses only wrap the upper-bound expression. Index 0 is left unused
        ' because groups are numbered from 1.
        Dim fMean((iTextCount)) As Double
        Dim fMedian((iTextCount)) As Double
        Dim fSd((iTextCount)) As Double
        Dim fSkew((iTextCount)) As Double
        Dim fKurtosis((iTextCount)) As Double
        Dim fMeanLn((iTextCount)) As Double
        Dim fSdLn((iTextCount)) As Double
        Dim fSkewLn((iTextCount)) As Double
        Dim fKurtosisLn((iTextCount)) As Double
        Dim iSampleSize(iTextCount) As Integer
        ' These limits are scalars because each group's limits are written out immediately in the
        ' same loop pass, so the next group can overwrite them.
        Dim fL95 As Double
        Dim fU95 As Double
        Dim fL95Geo As Double
        Dim fU95Geo As Double
        SummariseDataByGroup(fData, iDataGroupID, iDataRowCount, iTextCount, iSampleSize, fMean, fMedian, fSd, fSkew, _
                             fKurtosis, fMeanLn, fSdLn, fSkewLn, fKurtosisLn)

        Dim oWrite As New System.IO.StreamWriter(sTargetFile)
        ' The second "L95" and "U95" headers label the limits computed from the log-scale mean and
        ' SD, so they share names with the raw-scale limits.
        oWrite.WriteLine("Group" & vbTab & "SampleSize" & vbTab & "Mean" & vbTab & "Median" & vbTab & "SD" & vbTab & "Skew" & vbTab & _
              "KurtosisExcess" & vbTab & "L95" & vbTab & "U95" & vbTab & "MeanLn" & vbTab & "SDLn" & vbTab & _
              "SkewLn" & vbTab & "KurtosisExcessLn" & vbTab & "L95" & vbTab & "U95")

        'Calc the 95% CI defined by the SEM
        For iI = 1 To iTextCount
            ' The limits must be computed before the WriteLine below, which reads these scalars
            ' for the current group.
            ConfidenceInterval(fMean(iI), fSd(iI), iSampleSize(iI), fL95, fU95)
            ConfidenceInterval(fMeanLn(iI), fSdLn(iI), iSampleSize(iI), fL95Geo, fU95Geo)

            ' MeanLn and both log-scale limits are printed on the Ln(1 + x) scale; add Exp(x) - 1
            ' here if geometric values are wanted.
            oWrite.WriteLine(sText(iI) & vbTab & iSampleSize(iI) & vbTab & Format(fMean(iI), "0.0000") & vbTab & _
                  Format(fMedian(iI), "0.0000") & vbTab & Format(fSd(iI), "0.0000") & vbTab & Format(fSkew(iI), "0.0000") & vbTab & _
                  Format(fKurtosis(iI), "0.0000") & vbTab & Format(fL95, "0.0000") & vbTab & Format(fU95, "0.0000") & vbTab & _
                  Format(fMeanLn(iI), "0.0000") & vbTab & Format(fSdLn(iI), "0.0000") & vbTab & Format(fSkewLn(iI), "0.0000") & vbTab & _
                  Format(fKurtosisLn(iI), "0.0000") & vbTab & Format(fL95Geo, "0.0000") & vbTab & Format(fU95Geo, "0.0000"))
        Next iI
        oWrite.Close()

    End Sub
	
	''' <summary>
	''' For each ID from 1 to iIDCount, this collects the paired values of the rows carrying that ID
	''' and stores the pair count, both means, and Pearson and Spearman correlations at that ID's
	''' index. Position c in both scratch vectors comes from the same source row, which keeps the
	''' pairs aligned for the correlation helpers.
	''' </summary>
	Public Sub CorrelateDataByInteger(ByRef fData1() As Double, ByRef fData2() As Double, ByVal iDataID() As Integer, ByVal iDataCount As Integer, ByVal iIDCount As Integer, _
                                      ByRef iSampleSize() As Integer, ByRef fMean1() As Double, ByRef fMean2() As Double, ByRef fPearson() As Double, ByRef fSpearman() As Double)

        ' Sized to the full row count so that a group containing every row still fits at positions
        ' 1..iDataCount. The vectors are reused across groups, and only positions 1..iC are passed
        ' on, so stale entries beyond iC from an earlier group are ignored.
        Dim fData1V((iDataCount)) As Double
        Dim fData2V((iDataCount)) As Double
        Dim iJ As Integer
        Dim iI As Integer
        Dim iC As Integer

        For iJ = 1 To iIDCount
            iC = 0
            For iI = 1 To iDataCount
                If iDataID(iI) = iJ Then
                    iC = iC + 1
                    fData1V(iC) = fData1(iI)
                    fData2V(iC) = fData2(iI)
                End If
            Next iI
            ' A group with no matching rows gets a sample size of 0, and the helpers are then
            ' called with the range 1..0.
            iSampleSize(iJ) = iC
            fMean1(iJ) = f_SampleMean(fData1V, 1, iC)
            fMean2(iJ) = f_SampleMean(fData2V, 1, iC)
            fPearson(iJ) = f_PearsonCorrelation(fData1V, 1, iC, fData2V, 1, iC)
            fSpearman(iJ) = f_SpearmanCorrelation(fData1V, fData2V, iC)
        Next iJ

    End Sub
	
	''' <summary>
	''' The multi-column form of SummariseDataByGroup. Group 0 pools all rows, groups 1..iIDCount
	''' take the rows whose ID matches, and column offsets run from 0 to iLastCol. A value of
	''' exactly -1 is treated as missing according to iMinus1KeepZeroIgnore, and each kept value
	''' also gets a log-scale counterpart in fDataLn.
	''' </summary>
	Public Sub SummariseDataColsByGroup(ByRef fData(,) As Double, ByVal iDataID() As Integer, ByVal iDataCount As Integer, _
                                     ByVal iLastCol As Integer, ByVal iIDCount As Integer, ByVal iMinus1KeepZeroIgnore As Integer, _
                                     ByRef iSampleSize(,) As Integer, _
                                     ByRef fMean(,) As Double, ByRef fMedian(,) As Double, ByRef fSd(,) As Double, _
                                     ByRef fSkew(,) As Double, ByRef fKurtosis(,) As Double, ByRef fMeanLn(,) As Double, _
                                     ByRef fSdLn(,) As Double, ByRef fSkewLn(,) As Double, ByRef fKurtosisLn(,) As Double)

        Dim fDataV((iDataCount)) As Double
        Dim fDataLn((iDataCount)) As Double
        Dim iJ As Integer
        Dim iI As Integer
        Dim iC As Integer

        ' Rebuilding the scratch vectors for each group and column pair costs a full pass over the
        ' rows each time, so the work grows as groups times columns times rows.
        For iJ = 0 To iIDCount
            For iK As Integer = 0 To iLastCol
                iC = 0
                For iI = 1 To iDataCount
                    ' With iJ = 0 every row passes this test, so that pass builds the "All"
                    ' figures from all rows.
                    If iDataID(iI) = iJ OrElse iJ = 0 Then
                        iC = iC + 1
                        fDataV(iC) = fData(iI, iK)
                        If fDataV(iC) = -1 Then
                            '-1 = missing value
                            If iMinus1KeepZeroIgnore = 1 Then iC = iC - 1
                            ' In zero mode both scales get 0, which agrees with Ln(1 + 0) = 0.
                            If iMinus1KeepZeroIgnore = 0 Then
                                'Treat -1 as zero - include it
                                fDataV(iC) = 0
                                fDataLn(iC) = 0
                            End If
                            ' In this mode the raw slot keeps -1 while the log slot gets Ln 2, the
                            ' value Ln(1 + x) gives for x = 1.
                            If iMinus1KeepZeroIgnore = -1 Then
                                fDataLn(iC) = System.Math.Log(2)
                            End If
                        Else
                            ' Values above -1 use Ln(1 + x). Values below -1 use Ln(1 - x), which
                            ' keeps the argument above 2; for example -3 gives Ln 4.
                            If fData(iI, iK) > -1 Then
                                fDataLn(iC) = System.Math.Log(1 + fData(iI, iK))
                            Else
                                fDataLn(iC) = Log(1 - fData(iI, iK))
                            End If
                        End If
                    End If
                Next iI
                ' Every statistic uses positions 1..iC. The SD, skew and kurtosis calls take the
                ' mean, and SD, computed just before them, so these calls must stay in this order.
                iSampleSize(iJ, iK) = iC
                fMean(iJ, iK) = f_SampleMean(fDataV, 1, iC)
                fMedian(iJ, iK) = f_Median(fDataV, iC)
                fSd(iJ, iK) = f_SampleStandardDeviation(fDataV, fMean(iJ, iK), 1, iC)
                fSkew(iJ, iK) = f_SampleSkewness(fDataV, fMean(iJ, iK), fSd(iJ, iK), 1, iC)
                fKurtosis(iJ, iK) = f_SampleKurtosisExcess(fDataV, fMean(iJ, iK), fSd(iJ, iK), 1, iC)
                fMeanLn(iJ, iK) = f_SampleMean(fDataLn, 1, iC)
                fSdLn(iJ, iK) = f_SampleStandardDeviation(fDataLn, fMeanLn(iJ, iK), 1, iC)
                fSkewLn(iJ, iK) = f_SampleSkewness(fDataLn, fMeanLn(iJ, iK), fSdLn(iJ, iK), 1, iC)
                fKurtosisLn(iJ, iK) = f_SampleKurtosisExcess(fDataLn, fMeanLn(iJ, iK), fSdLn(iJ, iK), 1, iC)
            Next
        Next iJ

    End Sub
	
	''' <summary>
	''' The single-column counterpart of SummariseDataColsByGroup. It covers groups 1..iIDCount
	''' only, with no pooled group 0 and no special handling of -1.
	''' </summary>
	Public Sub SummariseDataByGroup(ByRef fData() As Double, ByVal iDataID() As Integer, ByVal iDataCount As Integer, ByVal iIDCount As Integer, ByRef iSampleSize() As Integer, _
                                 ByRef fMean() As Double, ByRef fMedian() As Double, ByRef fSd() As Double, ByRef fSkew() As Double, ByRef fKurtosis() As Double, ByRef fMeanLn() As Double, _
                                 ByRef fSdLn() As Double, ByRef fSkewLn() As Double, ByRef fKurtosisLn() As Double)

        Dim fDataV((iDataCount)) As Double
        Dim fDataLn((iDataCount)) As Double
        Dim iJ As Integer
        Dim iI As Integer
        Dim iC As Integer

        For iJ = 1 To iIDCount
            iC = 0
            For iI = 1 To iDataCount
                If iDataID(iI) = iJ Then
                    iC = iC + 1
                    fDataV(iC) = fData(iI)
                    ' Math.Log returns negative infinity for x = -1 and NaN for x below -1, and
                    ' such values flow into the log-scale statistics of that group.
                    fDataLn(iC) = System.Math.Log(1 + fData(iI))
                End If
            Next iI
            ' The same call order applies here: mean first, then SD, then the shape statistics
            ' that depend on both.
            iSampleSize(iJ) = iC
            fMean(iJ) = f_SampleMean(fDataV, 1, iC)
            fMedian(iJ) = f_Median(fDataV, iC)
            fSd(iJ) = f_SampleStandardDeviation(fDataV, fMean(iJ), 1, iC)
            fSkew(iJ) = f_SampleSkewness(fDataV, fMean(iJ), fSd(iJ), 1, iC)
            fKurtosis(iJ) = f_SampleKurtosisExcess(fDataV, fMean(iJ), fSd(iJ), 1, iC)
            fMeanLn(iJ) = f_SampleMean(fDataLn, 1, iC)
            fSdLn(iJ) = f_SampleStandardDeviation(fDataLn, fMeanLn(iJ), 1, iC)
            fSkewLn(iJ) = f_SampleSkewness(fDataLn, fMeanLn(iJ), fSdLn(iJ), 1, iC)
            fKurtosisLn(iJ) = f_SampleKurtosisExcess(fDataLn, fMeanLn(iJ), fSdLn(iJ), 1, iC)
        Next iJ

    End Sub
	
	''' <summary>
	''' Reads one numeric column plus a date column and gives each row the Trie position of its
	''' date. iDateType 1 rounds dates down to 1 January, and 2 rounds them down to the first of the
	''' month. The output arrays are not resized here, so the caller must size them large enough.
	''' </summary>
	Public Sub ReadDataAndDate(ByRef sSourceFile As String, ByVal iDataCol As Integer, ByVal iDatesCol As Integer, ByVal iDateType As Integer, ByVal bTreatMinus1AsZero As Boolean, _
                               ByRef dDate() As Date, ByRef iDateLessPtr() As Integer, ByRef iDateMorePtr() As Integer, ByRef iDatesCount As Integer, ByRef fData() As Double, _
                               ByRef iDataDate() As Integer, ByRef iDataCount As Integer)

        Dim oRead As System.IO.StreamReader

        Dim sLine As String
        Dim sItems() As String
        Dim dDateRecord As Date
        Dim iColMinimum As Integer
        ' Used as every row's date when no date column is given (iDatesCol < 0), so all rows then
        ' share 1 January of the current year.
        Dim dLastDateOfYear As Date = New Date(Now.Year, 1, 1)
        Dim iI As Integer

        iColMinimum = Max(iDataCol, iDatesCol)
        iDataCount = 0
        iDatesCount = 0
        oRead = New System.IO.StreamReader(sSourceFile)
        sLine = oRead.ReadLine
        If Not (sLine Is Nothing) Then
            'Ignore title line
            sLine = oRead.ReadLine
        End If

        Do Until sLine Is Nothing
            sItems = sLine.Split(vbTab)
            ' iColMinimum is the highest field index needed. Lines with fewer fields, including
            ' blank lines, are skipped without being counted.
            If Not (UBound(sItems) < iColMinimum) Then
                If iDatesCol >= 0 Then
                    If sItems(iDatesCol).Length = 4 Then
                        'Note: Date can be in the format of YYYY or MM/DD/YY or DD/MM/YY or DD/MMM/YY or DD/MMM/YYYY
                        'If YYYY is given, assume Jan 01st
                        Try
                            ' A four-character field is read as a year. Val takes the leading
                            ' digits, and text with no leading number gives year 0, which makes
                            ' the Date constructor throw and falls back to 1 January 1900.
                            dDateRecord = New Date(CInt(Val(sItems(iDatesCol))), 1, 1)
                        Catch ex As Exception
                            dDateRecord = New Date(1900, 1, 1)
                        End Try
                    Else
                        If sItems(iDatesCol).Length > 4 Then
                            Try
                                ' Date.Parse follows the current culture's date order, so the same
                                ' field can give different dates on machines with different
                                ' settings.
                                dDateRecord = Date.Parse(sItems(iDatesCol))
                                ' Dropping the time of day means records from the same day share
                                ' one date key.
                                dDateRecord = dDateRecord.Date
                            Catch ex As Exception
                                dDateRecord = New Date(1900, 1, 1)
                            End Try
                        Else
                            ' Fields of one to three characters, or empty fields, cannot hold a
                            ' date and fall back to 1 January 1900.
                            dDateRecord = New Date(1900, 1, 1)
                        End If
                    End If
                    ' AddDays(1 - DayOfYear) steps back to the year's first day. For 15 March
                    ' 2021, DayOfYear is 74, so the date moves back 73 days to 1 January.
                    If iDateType = 1 AndAlso dDateRecord.DayOfYear > 1 Then
                        'Normalise to the 1st of January by decreasing date until DayOfYear = 1
                        dDateRecord = dDateRecord.AddDays(1 - dDateRecord.DayOfYear)
                    End If
                    If iDateType = 2 Then
                        'Normalise to the 1st of the month by resetting date until DayOfMonth = 1
                        dDateRecord = New Date(dDateRecord.Year, dDateRecord.Month, 1)
                    End If
                Else
                    'No date column
                    dDateRecord = dLastDateOfYear
                End If
                iDataCount = iDataCount + 1
                ' Any exception here undoes the count increment, which drops the row. Val returns
                ' 0 for text with no leading number, so such cells are kept as 0 rather than
                ' dropped.
                Try
                    fData(iDataCount) = Val(sItems(iDataCol))
                    iDataDate(iDataCount) = Trie.i_GetTriePositionForDate(dDateRecord, dDate, iDateLessPtr, iDateMorePtr, iDatesCount, False)
                Catch ex As Exception
                    iDataCount = iDataCount - 1
                End Try
            End If
            sLine = oRead.ReadLine
        Loop
        oRead.Close()

        ' Only values of exactly -1 are changed, and only after all rows have been read.
        If bTreatMinus1AsZero Then
            For iI = 1 To iDataCount
                If fData(iI) = -1 Then fData(iI) = 0
            Next
        End If

    End Sub
	
	''' <summary>
	''' Reads two numeric columns and groups the rows by a text column. Each distinct string is
	''' looked up in the Trie, and the returned position is stored as that row's group. All outputs
	''' are resized to the file's line count, so every line fits with rows starting at 1.
	''' </summary>
	Public Sub ReadFloatFloatTextTrie(ByRef sSourceFile As String, ByVal iData1Col As Integer, ByVal iData2Col As Integer, ByVal iTextCol As Integer, ByVal bTreatMinus1AsZero As Boolean, _
                                      ByRef sText() As String, ByRef iTextLessPtr() As Integer, ByRef iTextMorePtr() As Integer, ByRef iTextCount As Integer, _
                                      ByRef fData1() As Double, ByRef fData2() As Double, ByRef iDataText() As Integer, ByRef iDataCount As Integer)

        Dim iLineCount As Integer = modBasicFileOperations.i_CountLinesInFile(sSourceFile, False)
        ReDim sText(iLineCount)
        ReDim iTextLessPtr(iLineCount)
        ReDim iTextMorePtr(iLineCount)
        ReDim fData1(iLineCount)
        ReDim fData2(iLineCount)
        ReDim iDataText(iLineCount)
        iTextCount = 0
        iDataCount = 0

        Dim oRead As System.IO.StreamReader

        Dim sLine As String
        Dim sItems() As String
        Dim iColMinimum As Integer
        Dim iI As Integer

        iColMinimum = Max(iData1Col, Max(iData2Col, iTextCol))
        iDataCount = 0
        iTextCount = 0
        oRead = New System.IO.StreamReader(sSourceFile)
        sLine = oRead.ReadLine
        If Not (sLine Is Nothing) Then
            'Ignore title line
            sLine = oRead.ReadLine
        End If

        Do Until sLine Is Nothing
            sItems = sLine.Split(vbTab)
            ' Short lines are skipped. A row that throws while being stored is dropped by undoing
            ' the increment, keeping iDataCount equal to the number of rows actually stored.
            If Not (UBound(sItems) < iColMinimum) Then
                iDataCount = iDataCount + 1
                Try
                    fData1(iDataCount) = Val(sItems(iData1Col))
                    fData2(iDataCount) = Val(sItems(iData2Col))
                    iDataText(iDataCount) = Trie.i_GetTriePositionForString(sItems(iTextCol), sText, iTextLessPtr, iTextMorePtr, iTextCount, False)
                Catch ex As Exception
                    iDataCount = iDataCount - 1
                End Try
            End If
            sLine = oRead.ReadLine
        Loop
        oRead.Close()

        ' This conversion runs after reading, and each of the two columns is checked separately.
        If bTreatMinus1AsZero Then
            For iI = 1 To iDataCount
                If fData1(iI) = -1 Then fData1(iI) = 0
                If fData2(iI) = -1 Then fData2(iI) = 0
            Next
        End If

    End Sub
	
	''' <summary>
	''' Like ReadFloatTextTrie, but the second column is kept as raw text per row instead of being
	''' parsed. Grouping uses the iTextByCol string through the Trie.
	''' </summary>
	Public Sub ReadFloatTextTextTrie(ByRef sSourceFile As String, ByVal iData1Col As Integer, ByVal iText2Col As Integer, ByVal iTextByCol As Integer, ByVal bTreatMinus1AsZero As Boolean, _
                                     ByRef sByText() As String, ByRef iByTextLessPtr() As Integer, ByRef iByTextMorePtr() As Integer, ByRef iByTextCount As Integer, _
                                     ByRef fData1() As Double, ByRef sText2() As String, ByRef iDataByText() As Integer, ByRef iDataCount As Integer)

        Dim iLineCount As Integer = modBasicFileOperations.i_CountLinesInFile(sSourceFile, False)
        ReDim sByText(iLineCount)
        ReDim iByTextLessPtr(iLineCount)
        ReDim iByTextMorePtr(iLineCount)
        ReDim fData1(iLineCount)
        ReDim sText2(iLineCount)
        ReDim iDataByText(iLineCount)
        iByTextCount = 0
        iDataCount = 0

        Dim oRead As System.IO.StreamReader

        Dim sLine As String
        Dim sItems() As String
        Dim iColMinimum As Integer
        Dim iI As Integer

        iColMinimum = Max(iData1Col, Max(iText2Col, iTextByCol))
        iDataCount = 0
        iByTextCount = 0
        oRead = New System.IO.StreamReader(sSourceFile)
        sLine = oRead.ReadLine
        If Not (sLine Is Nothing) Then
            'Ignore title line
            sLine = oRead.ReadLine
        End If

        Do Until sLine Is Nothing
            sItems = sLine.Split(vbTab)
            ' iColMinimum covers all three columns, so a line must have fields up to the highest
            ' of them to be read.
            If Not (UBound(sItems) < iColMinimum) Then
                iDataCount = iDataCount + 1
                Try
                    fData1(iDataCount) = Val(sItems(iData1Col))
                    sText2(iDataCount) = sItems(iText2Col)
                    ' Only the grouping column goes through the Trie; sText2 keeps each row's own
                    ' string, duplicates included.
                    iDataByText(iDataCount) = Trie.i_GetTriePositionForString(sItems(iTextByCol), sByText, iByTextLessPtr, iByTextMorePtr, iByTextCount, False)
                Catch ex As Exception
                    iDataCount = iDataCount - 1
                End Try
            End If
            sLine = oRead.ReadLine
        Loop
        oRead.Close()

        If bTreatMinus1AsZero Then
            For iI = 1 To iDataCount
                If fData1(iI) = -1 Then fData1(iI) = 0
            Next
        End If

    End Sub
	
	''' <summary>
	''' Same reading rules as ReadFloatFloatTextTrie, but nothing is resized here. The caller must
	''' supply arrays large enough for every data row, and a row that does not fit throws inside the
	''' Try and is dropped.
	''' </summary>
	Public Sub ReadDoublesWithStringTrie(ByRef sSourceFile As String, ByVal iData1Col As Integer, ByVal iData2Col As Integer, ByVal iTextCol As Integer, ByVal bTreatMinus1AsZero As Boolean, _
                                         ByRef sText() As String, ByRef iTextLessPtr() As Integer, ByRef iTextMorePtr() As Integer, ByRef iTextCount As Integer, _
                                         ByRef fData1() As Double, ByRef fData2() As Double, ByRef iDataText() As Integer, ByRef iDataCount As Integer)

        Dim oRead As System.IO.StreamReader
        Dim sLine As String
        Dim sItems() As String
        Dim iColMinimum As Integer
        Dim iI As Integer

        iColMinimum = Max(iData1Col, Max(iData2Col, iTextCol))
        iDataCount = 0
        iTextCount = 0
        oRead = New System.IO.StreamReader(sSourceFile)
        sLine = oRead.ReadLine()
        If Not (sLine Is Nothing) Then
            'Ignore title line
            sLine = oRead.ReadLine()
        End If
        Do Until sLine Is Nothing
            sItems = sLine.Split(vbTab)
            ' A row is stored only if it has fields up to the highest of the three column indexes.
            If Not (UBound(sItems) < iColMinimum) Then
                iDataCount = iDataCount + 1
                Try
                    fData1(iDataCount) = Val(sItems(iData1Col))
                    fData2(iDataCount) = Val(sItems(iData2Col))
                    iDataText(iDataCount) = Trie.i_GetTriePositionForString(sItems(iTextCol), sText, iTextLessPtr, iTextMorePtr, iTextCount, False)
                Catch ex As Exception
                    iDataCount = iDataCount - 1
                End Try
            End If
            sLine = oRead.ReadLine()
        Loop
        oRead.Close()

        ' Values of exactly -1 in either numeric column become 0. Other negative values are left
        ' unchanged.
        If bTreatMinus1AsZero Then
            For iI = 1 To iDataCount
                If fData1(iI) = -1 Then fData1(iI) = 0
                If fData2(iI) = -1 Then fData2(iI) = 0
            Next
        End If

    End Sub
	
End Module
