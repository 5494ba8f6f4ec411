' Builds tab-separated summary tables from result arrays indexed by dataset, method and year. For
' the measure named by sType, SummarisePythonScopusAiAccuracyFiles writes one block per year, each
' with a row per dataset, a column per method, the dataset's baseline and the name of the top
' method. Each block ends with median and mean rows written by WritePythonScopusAiMeanAndMedian.
' Before writing, the two Col13Baseline routines derive baseline-relative accuracy and MAD arrays.
' They fill only the cells whose source value clears a minimum and leave the rest at the zero that
' ReDim gives them. The two f_ functions compute the same relative scores for single values and
' return -1 where the baseline rules the formula out.
Option Strict Off
Option Explicit On

Imports System.IO
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports Microsoft.VisualBasic.FileIO

Partial Module WoSandScopus
    ''' <summary>
    ''' All three-dimensional arrays are read as (dataset, method, year), and the baselines and
    ''' article counts as (dataset, year), each using indexes from 1 up to the counts and iYearMax.
    ''' sType selects which array is printed, ranked and summarised.
    ''' </summary>
    Private Sub SummarisePythonScopusAiAccuracyFiles(ByVal iYearZero As Integer, ByVal iYearMax As Integer, ByRef sMethod() As String, ByRef iMethodCount As Integer, ByRef sDataset() As String, ByRef iDatasetCount As Integer, ByRef fAccuracy(,,) As Double, ByRef fAccSd(,,) As Double, ByRef fAccuracyL95(,,) As Double, ByRef fAccuracyU95(,,) As Double, ByRef fAccuracyL(,,) As Double, ByRef fAccuracyU(,,) As Double, ByRef fMad(,,) As Double, ByRef fMadSd(,,) As Double, ByRef fMadL95(,,) As Double, ByRef fMadU95(,,) As Double, ByRef fMadL(,,) As Double, ByRef fMadU(,,) As Double, ByRef fTime(,,) As Double, ByRef fDatasetBaselineAcc(,) As Double, ByRef fDatasetBaselineMad(,) As Double, ByRef iDatasetArticles(,) As Integer, ByVal fMissingValue As Double, ByRef sType As String, ByRef sTrainSize As String, ByRef sFeatures As String, ByRef sOutputFile As String)

        ' The relative arrays are local, so they are rebuilt from fAccuracy and fMad on every call
        ' and discarded once the file is written.
        Dim fRelativeAccuracy(,,), fRelativeMad(,,) As Double
        Dim iYear As Integer
        Dim iMethod As Integer
        Dim iCaseStudy As Integer
        Dim iBestArray() As Integer
        ' Opening a StreamWriter on a path creates the file or overwrites an existing one, and the
        ' writer stays open until every year block has been written.
        Dim swOut As New System.IO.StreamWriter(sOutputFile)

        ' The first line records the run settings exactly as passed in, ahead of any year block.
        swOut.WriteLine(sTrainSize & " training set articles and " & sFeatures & " features.")

        ' ReDim sizes each array so the 1-based indexes used below fit, and every cell starts at
        ' 0. A relative cell keeps that 0 when its source value or its baseline is excluded.
        ReDim fRelativeAccuracy(iDatasetCount, iMethodCount, iYearMax)
        ReDim fRelativeMad(iDatasetCount, iMethodCount, iYearMax)

        ' A threshold of 0 means only non-negative accuracies and MADs get a relative score, so
        ' negative entries, which the table prints as empty, stay 0 here.
        CalculateRelativeAccuracyCol13Baseline(fAccuracy, 1, iDatasetCount, 1, iMethodCount, 1, iYearMax, fDatasetBaselineAcc, fRelativeAccuracy, 0)
        CalculateRelativeMadCol13Baseline(fMad, 1, iDatasetCount, 1, iMethodCount, 1, iYearMax, fDatasetBaselineMad, fRelativeMad, 0)

        ReDim iBestArray(iMethodCount)

        ' Each pass writes one year block: a blank line, a year label, a header row, one row per
        ' dataset, and then the median and mean rows.
        For iYear = 1 To iYearMax
            For iMethod = 1 To iMethodCount
                iBestArray(iMethod) = 0
            Next iMethod
            swOut.WriteLine()
            ' Years 1 to 7 print as iYearZero plus the index, so iYearZero 2013 and iYear 3 give
            ' 2016. Years 8 and 9 print fixed range labels, and any later year gets an empty label
            ' line.
            Select Case iYear
                Case Is < 8
                    swOut.WriteLine(iYear + iYearZero)
                Case 8
                    swOut.WriteLine("2014-18")
                Case 9
                    swOut.WriteLine("2014-20")
            End Select

            ' The header has three leading columns, one column per method in sMethod order and a
            ' final Top column, matching the cells written for each dataset row.
            swOut.Write("Dataset" & vbTab & "Articles" & vbTab & "Baseline")
            For iCaseStudy = 1 To iMethodCount
                swOut.Write(vbTab & sMethod(iCaseStudy))
            Next iCaseStudy
            swOut.WriteLine(vbTab & "Top")

            ' In this loop iMethod runs over datasets and iCaseStudy over methods, matching the
            ' first and second array dimensions.
            For iMethod = 1 To iDatasetCount
                swOut.Write(sDataset(iMethod) & vbTab & iDatasetArticles(iMethod, iYear) & vbTab)
                ' The Baseline cell shows the accuracy baseline for accuracy measures and the MAD
                ' baseline for MAD measures. For sd and time measures nothing is written, but the
                ' tab before it keeps the columns aligned.
                Select Case sType
                    Case "accuracy", "accuracy_prop_above_baseline", "accuracy L", "accuracy L95", "accuracy U", "accuracy U95"
                        swOut.Write(VB.Format(fDatasetBaselineAcc(iMethod, iYear), "0.000000"))
                    Case "mad", "mad L", "mad L95", "mad U", "mad U95", "mad_below_baseline"
                        swOut.Write(VB.Format(fDatasetBaselineMad(iMethod, iYear), "0.000000"))
                End Select

                For iCaseStudy = 1 To iMethodCount
                    ' The gate is fAccuracy for every measure, including MAD and time. A method
                    ' with a negative accuracy for this dataset and year therefore gets an empty
                    ' cell in every table.
                    If fAccuracy(iMethod, iCaseStudy, iYear) >= 0 Then
                        Select Case sType
                            Case "accuracy"
                                swOut.Write(vbTab & VB.Format(fAccuracy(iMethod, iCaseStudy, iYear), "0.000000"))
                            Case "accuracy_prop_above_baseline"
                                If fAccuracy(iMethod, iCaseStudy, iYear) >= 0 Then
                                    swOut.Write(vbTab & VB.Format(fRelativeAccuracy(iMethod, iCaseStudy, iYear), "0.000000"))
                                Else
                                    swOut.Write(vbTab)
                                End If
                            Case "accuracy sd"
                                swOut.Write(vbTab & VB.Format(fAccSd(iMethod, iCaseStudy, iYear), "0.000000"))
                            Case "accuracy L"
                                swOut.Write(vbTab & VB.Format(fAccuracyL(iMethod, iCaseStudy, iYear), "0.000000"))
                            Case "accuracy L95"
                                swOut.Write(vbTab & VB.Format(fAccuracyL95(iMethod, iCaseStudy, iYear), "0.000000"))
                            Case "accuracy U"
                                swOut.Write(vbTab & VB.Format(fAccuracyU(iMethod, iCaseStudy, iYear), "0.000000"))
                            Case "accuracy U95"
                                swOut.Write(vbTab & VB.Format(fAccuracyU95(iMethod, iCaseStudy, iYear), "0.000000"))
                            Case "time"
                                swOut.Write(vbTab & VB.Format(fTime(iMethod, iCaseStudy, iYear), "0.000000"))

                            Case "mad"
                                swOut.Write(vbTab & VB.Format(fMad(iMethod, iCaseStudy, iYear), "0.000000"))
                            Case "mad_below_baseline"
                                swOut.Write(vbTab & VB.Format(fRelativeMad(iMethod, iCaseStudy, iYear), "0.000000"))
                            Case "mad sd"
                                swOut.Write(vbTab & VB.Format(fMadSd(iMethod, iCaseStudy, iYear), "0.000000"))
                            Case "mad L"
                                swOut.Write(vbTab & VB.Format(fMadL(iMethod, iCaseStudy, iYear), "0.000000"))
                            Case "mad L95"
                                swOut.Write(vbTab & VB.Format(fMadL95(iMethod, iCaseStudy, iYear), "0.000000"))
                            Case "mad U"
                                swOut.Write(vbTab & VB.Format(fMadU(iMethod, iCaseStudy, iYear), "0.000000"))
                            Case "mad U95"
                                swOut.Write(vbTab & VB.Format(fMadU95(iMethod, iCaseStudy, iYear), "0.000000"))
                        End Select
                    Else
                        ' The empty cell still writes its tab, so later method columns keep their
                        ' positions.
                        swOut.Write(vbTab)
                    End If
                Next iCaseStudy
                ' The Top column uses s_HighestCol2InTripleArray for accuracy, its bounds,
                ' relative accuracy and relative MAD, since the relative MAD formula grows as MAD
                ' falls. It uses s_LowestCol2InTripleArray for sd, time, and raw MAD and its
                ' bounds.
                Select Case sType
                    Case "accuracy"
                        swOut.WriteLine(vbTab & s_HighestCol2InTripleArray(fAccuracy, iMethod, 1, iMethodCount, iYear, sMethod))
                    Case "accuracy_prop_above_baseline"
                        swOut.WriteLine(vbTab & s_HighestCol2InTripleArray(fRelativeAccuracy, iMethod, 1, iMethodCount, iYear, sMethod))
                    Case "accuracy sd"
                        swOut.WriteLine(vbTab & s_LowestCol2InTripleArray(fAccSd, iMethod, 1, iMethodCount, iYear, sMethod))
                    Case "accuracy L"
                        swOut.WriteLine(vbTab & s_HighestCol2InTripleArray(fAccuracyL, iMethod, 1, iMethodCount, iYear, sMethod))
                    Case "accuracy L95"
                        swOut.WriteLine(vbTab & s_HighestCol2InTripleArray(fAccuracyL95, iMethod, 1, iMethodCount, iYear, sMethod))
                    Case "accuracy U"
                        swOut.WriteLine(vbTab & s_HighestCol2InTripleArray(fAccuracyU, iMethod, 1, iMethodCount, iYear, sMethod))
                    Case "accuracy U95"
                        swOut.WriteLine(vbTab & s_HighestCol2InTripleArray(fAccuracyU95, iMethod, 1, iMethodCount, iYear, sMethod))
                    Case "time"
                        swOut.WriteLine(vbTab & s_LowestCol2InTripleArray(fTime, iMethod, 1, iMethodCount, iYear, sMethod))

                    Case "mad"
                        swOut.WriteLine(vbTab & s_LowestCol2InTripleArray(fMad, iMethod, 1, iMethodCount, iYear, sMethod))
                    Case "mad_below_baseline"
                        swOut.WriteLine(vbTab & s_HighestCol2InTripleArray(fRelativeMad, iMethod, 1, iMethodCount, iYear, sMethod))
                    Case "mad sd"
                        swOut.WriteLine(vbTab & s_LowestCol2InTripleArray(fMadSd, iMethod, 1, iMethodCount, iYear, sMethod))
                    Case "mad L"
                        swOut.WriteLine(vbTab & s_LowestCol2InTripleArray(fMadL, iMethod, 1, iMethodCount, iYear, sMethod))
                    Case "mad L95"
                        swOut.WriteLine(vbTab & s_LowestCol2InTripleArray(fMadL95, iMethod, 1, iMethodCount, iYear, sMethod))
                    Case "mad U"
                        swOut.WriteLine(vbTab & s_LowestCol2InTripleArray(fMadU, iMethod, 1, iMethodCount, iYear, sMethod))
                    Case "mad U95"
                        swOut.WriteLine(vbTab & s_LowestCol2InTripleArray(fMadU95, iMethod, 1, iMethodCount, iYear, sMethod))
                End Select
            Next iMethod
            ' The two relative measures pass fMissingValue + 1 as fMinValue instead of 0. Their
            ' scores go negative whenever a method falls below its baseline, so 0 would not mark
            ' an empty cell for them.
            Select Case sType
                Case "accuracy"
                    WritePythonScopusAiMeanAndMedian(fAccuracy, iMethodCount, iYear, iDatasetCount, 0, swOut)
                Case "accuracy sd"
                    WritePythonScopusAiMeanAndMedian(fAccSd, iMethodCount, iYear, iDatasetCount, 0, swOut)
                Case "accuracy L"
                    WritePythonScopusAiMeanAndMedian(fAccuracyL, iMethodCount, iYear, iDatasetCount, 0, swOut)
                Case "accuracy L95"
                    WritePythonScopusAiMeanAndMedian(fAccuracyL95, iMethodCount, iYear, iDatasetCount, 0, swOut)
                Case "accuracy U"
                    WritePythonScopusAiMeanAndMedian(fAccuracyU, iMethodCount, iYear, iDatasetCount, 0, swOut)
                Case "accuracy U95"
                    WritePythonScopusAiMeanAndMedian(fAccuracyU95, iMethodCount, iYear, iDatasetCount, 0, swOut)
                Case "accuracy_prop_above_baseline"
                    WritePythonScopusAiMeanAndMedian(fRelativeAccuracy, iMethodCount, iYear, iDatasetCount, fMissingValue + 1, swOut)
                Case "time"
                    WritePythonScopusAiMeanAndMedian(fTime, iMethodCount, iYear, iDatasetCount, 0, swOut)

                Case "mad"
                    WritePythonScopusAiMeanAndMedian(fMad, iMethodCount, iYear, iDatasetCount, 0, swOut)
                Case "mad sd"
                    WritePythonScopusAiMeanAndMedian(fMadSd, iMethodCount, iYear, iDatasetCount, 0, swOut)
                Case "mad L"
                    WritePythonScopusAiMeanAndMedian(fMadL, iMethodCount, iYear, iDatasetCount, 0, swOut)
                Case "mad L95"
                    WritePythonScopusAiMeanAndMedian(fMadL95, iMethodCount, iYear, iDatasetCount, 0, swOut)
                Case "mad U"
                    WritePythonScopusAiMeanAndMedian(fMadU, iMethodCount, iYear, iDatasetCount, 0, swOut)
                Case "mad U95"
                    WritePythonScopusAiMeanAndMedian(fMadU95, iMethodCount, iYear, iDatasetCount, 0, swOut)
                Case "mad_below_baseline"
                    WritePythonScopusAiMeanAndMedian(fRelativeMad, iMethodCount, iYear, iDatasetCount, fMissingValue + 1, swOut)
            End Select
        Next iYear
        swOut.Close()

    End Sub
    ''' <summary>
    ''' Writes a Median row and then a Mean row, each with two empty cells after the label so the
    ''' values sit under the method columns. Each value comes from f_MedianTripleArray or
    ''' f_MeanTripleArray over datasets 1 to iDatasetCount for one method and year, with fMinValue
    ''' passed through unchanged. No value is written under the Top column.
    ''' </summary>
    Private Sub WritePythonScopusAiMeanAndMedian(ByRef fDataValues(,,) As Double, ByVal iMethodCount As Integer, ByVal iYear As Integer, ByVal iDatasetCount As Integer, ByVal fMinValue As Double, ByRef swOut As System.IO.StreamWriter)

        Dim iMethod As Integer

        swOut.Write("Median" & vbTab & vbTab)
        For iMethod = 1 To iMethodCount
            swOut.Write(vbTab & VB.Format(f_MedianTripleArray(fDataValues, 1, iDatasetCount, iMethod, iYear, fMinValue), "0.000000"))
        Next iMethod
        swOut.WriteLine()

        swOut.Write("Mean" & vbTab & vbTab)
        For iMethod = 1 To iMethodCount
            swOut.Write(vbTab & VB.Format(f_MeanTripleArray(fDataValues, 1, iDatasetCount, iMethod, iYear, fMinValue), "0.000000"))
        Next iMethod
        swOut.WriteLine()

    End Sub
    ''' <summary>
    ''' Scores each value by how much of the gap between its dataset-year baseline and a perfect 1
    ''' it closes, as (value - baseline) / (1 - baseline). For example, accuracy 0.7 on baseline 0.4
    ''' gives 0.3 / 0.6 = 0.5, while 0.3 on the same baseline gives -0.1667. Cells are left
    ''' untouched when the value is below fMinValueToUse or the baseline is 1 or more; the baseline
    ''' check keeps the divisor positive.
    ''' </summary>
    Private Sub CalculateRelativeAccuracyCol13Baseline(ByRef fData(,,) As Double, ByVal iCol1First As Integer, ByVal iCol1Last As Integer, ByRef iCol2First As Integer, ByRef iCol2Last As Integer, ByRef iCol3First As Integer, ByRef iCol3Last As Integer, ByRef fBaselineCol1Col3(,) As Double, ByRef fRelativeToBaseline(,,) As Double, ByRef fMinValueToUse As Double)
        Dim iCol1 As Integer
        Dim iCol2 As Integer
        Dim iCol3 As Integer

        For iCol1 = iCol1First To iCol1Last
            For iCol2 = iCol2First To iCol2Last
                For iCol3 = iCol3First To iCol3Last
                    If fData(iCol1, iCol2, iCol3) >= fMinValueToUse Then
                        If fBaselineCol1Col3(iCol1, iCol3) < 1 Then
                            fRelativeToBaseline(iCol1, iCol2, iCol3) = (fData(iCol1, iCol2, iCol3) - fBaselineCol1Col3(iCol1, iCol3)) / (1 - fBaselineCol1Col3(iCol1, iCol3))
                        End If
                    End If
                Next iCol3
            Next iCol2
        Next iCol1

    End Sub
    ''' <summary>
    ''' Scores each MAD by the fraction it lies below its dataset-year baseline, as (baseline -
    ''' value) / baseline. For example, MAD 0.6 on baseline 0.8 gives 0.25, and a MAD above its
    ''' baseline gives a negative score. Values below fMinValueToUse leave their cell untouched.
    ''' </summary>
    Private Sub CalculateRelativeMadCol13Baseline(ByRef fData(,,) As Double, ByVal iCol1First As Integer, ByVal iCol1Last As Integer, ByRef iCol2First As Integer, ByRef iCol2Last As Integer, ByRef iCol3First As Integer, ByRef iCol3Last As Integer, ByRef fBaselineCol1Col3(,) As Double, ByRef fRelativeToBaseline(,,) As Double, ByRef fMinValueToUse As Double)
        Dim iCol1 As Integer
        Dim iCol2 As Integer
        Dim iCol3 As Integer

        For iCol1 = iCol1First To iCol1Last
            For iCol2 = iCol2First To iCol2Last
                For iCol3 = iCol3First To iCol3Last
                    If fData(iCol1, iCol2, iCol3) >= fMinValueToUse Then
                        If fBaselineCol1Col3(iCol1, iCol3) > 0 Then
                            'Only return a relative mad if the baseline > 0
                            fRelativeToBaseline(iCol1, iCol2, iCol3) = (fBaselineCol1Col3(iCol1, iCol3) - fData(iCol1, iCol2, iCol3)) / fBaselineCol1Col3(iCol1, iCol3)
                        Else
                            ' Unlike a value below the threshold, a usable value with a zero or
                            ' negative baseline overwrites its cell with 0 rather than leaving it
                            ' as it was.
                            fRelativeToBaseline(iCol1, iCol2, iCol3) = 0
                        End If
                    End If
                Next iCol3
            Next iCol2
        Next iCol1

    End Sub
    ''' <summary>
    ''' Single-value form of the relative accuracy score, e.g. accuracy 0.85 on baseline 0.7 gives
    ''' 0.15 / 0.3 = 0.5. It returns -1 for any baseline of 0 or less and for any baseline of 1 or
    ''' more, whereas the array version rejects only the second case.
    ''' </summary>
    Private Function f_RelativeAccuracy(ByVal fAccuracy As Double, ByVal fBaseline As Double) As Double

        If fBaseline <= 0 Or fBaseline >= 1 Then
            Return -1
        Else
            Return ((fAccuracy - fBaseline) / (1 - fBaseline))
        End If
    End Function
    ''' <summary>
    ''' Single-value form of the relative MAD score, e.g. MAD 0.3 on baseline 0.4 gives 0.1 / 0.4 =
    ''' 0.25. A baseline of 0 or less returns -1 here, where the array version writes 0.
    ''' </summary>
    Private Function f_RelativeMad(ByVal fMad As Double, ByVal fBaseline As Double) As Double

        If fBaseline <= 0 Then
            Return -1
        Else
            Return (fBaseline - fMad) / fBaseline
        End If
    End Function

End Module
