' Turns tab-separated text files into tab-separated summary tables: descriptive statistics per
' label or per bin of rows, correlations per date or text group, per-date summaries with
' confidence intervals, and male/female effect-size tallies per group, field and year. Each public
' routine sizes its arrays from the input's line count, has a reader routine fill them, passes
' them to a calculating helper, then writes one output line per group. The effect-size routine
' shares arrays indexed by group, gender, field and year between its reader, calculator and
' writer, and must call them in that order. The correlation and date-summary outputs read group
' arrays from index 1.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Module Stats
    ''' <summary>
    ''' Keeps two views of the input at once: running min, max, sum and count per label, and a flat
    ''' 1-based list of (label, value) pairs. The per-label view feeds the iBinSize &lt;= 1 output.
    ''' The pair list feeds the binned output, where a bin holds about iBinSize rows rather than a
    ''' span of iBinSize label values.
    ''' </summary>
    Public Sub CalculateDataAveragePerLabelAnd95Limits(ByRef sInputFile As String, ByVal iColData As Integer, ByVal iColLbl As Integer, ByVal iBinSize As Integer, ByRef sSaveFile As String)
        ' this creates a set of labels (e.g. years) in ascending order and reports 
        ' the average, min and max values of the data. It also calculates Av and 95% range but uses a bin of size iBinSize

        Dim line As String
        Dim data1 As Double
        Dim iData2 As Integer
        Dim FileOut As System.IO.StreamWriter
        Dim FileIn As System.IO.StreamReader
        Dim Split() As String
        ' Highest per-label slot. It grows when a larger label appears and bounds the per-label
        ' output loop.
        Dim iArraySize As Integer = 1000
        Dim fMinima(iArraySize) As Double
        Dim fMaxima(iArraySize) As Double
        Dim fSumOfValues(iArraySize) As Double
        Dim iCounts(iArraySize) As Integer
        Dim iLimit1 As Integer
        Dim iLimit2 As Integer
        Dim li As Integer
        Dim max As Integer
        ' One slot per line plus spare, so the 1-based pair arrays hold every accepted row and the
        ' bin loop's look-ahead one past the last row stays inside the array.
        Dim iDataRows As Integer = i_CountLinesInFile(sInputFile, False) + 1
        Dim iBinSizes(iDataRows) As Integer
        Dim fData(iDataRows) As Double
        Dim iBinCount As Integer
        Dim iLL, iUL As Integer
        Dim fSubTotal As Double
        Dim fMedian As Double
        FileIn = New System.IO.StreamReader(sInputFile)

        ' max is the larger of the two column indexes, so a single field-count check proves both
        ' columns exist on the line.
        If iColData < iColLbl Then
            max = iColLbl
        Else
            max = iColData
        End If

        line = FileIn.ReadLine

        Do Until line Is Nothing
            If Not line = "" Then
                Split = line.Split(vbTab)
                If UBound(Split) >= max Then
                    ' Val gives 0 for a non-numeric label, so such rows fall under label 0. A
                    ' fractional label is rounded when it is stored in the Integer.
                    iData2 = Val(Split(iColLbl))
                    ' Negative labels are dropped from both the per-label totals and the pair
                    ' list.
                    If Not iData2 < 0 Then ' must be at least 0 

                        ' Grows to label + 1000 so a run of rising labels does not resize on every
                        ' row. For example, label 1500 with size 1000 resizes to 2500. Preserve
                        ' keeps the totals gathered so far.
                        If iData2 > iArraySize Then
                            iArraySize = iData2 + 1000
                            ReDim Preserve fMinima(iArraySize)
                            ReDim Preserve fMaxima(iArraySize)
                            ReDim Preserve fSumOfValues(iArraySize)
                            ReDim Preserve iCounts(iArraySize)
                        End If

                        data1 = Val(Split(iColData))
                        ' iBinCount is the number of accepted rows and the last used index of the
                        ' pair arrays.
                        iBinCount = iBinCount + 1
                        iBinSizes(iBinCount) = iData2
                        fData(iBinCount) = data1
                        ' A zero count marks an unseen label, so the first value seeds min, max
                        ' and sum instead of being compared with the default zero.
                        If iCounts(iData2) = 0 Then ' then first value recorded
                            iCounts(iData2) = 1
                            fMinima(iData2) = data1
                            fMaxima(iData2) = data1
                            fSumOfValues(iData2) = data1
                        Else
                            iCounts(iData2) = iCounts(iData2) + 1
                            If fMinima(iData2) > data1 Then
                                fMinima(iData2) = data1
                            End If
                            If fMaxima(iData2) < data1 Then
                                fMaxima(iData2) = data1
                            End If
                            fSumOfValues(iData2) = fSumOfValues(iData2) + data1

                        End If
                    End If
                End If
            End If
            line = FileIn.ReadLine()
        Loop
        FileIn.Close()
        ' Labels and values are passed together over positions 1 to iBinCount. The bin loop below
        ' needs equal labels next to each other and in ascending order.
        Sort.QuickSortNumbersWithNumbers(iBinSizes, fData, 1, iBinCount)
        FileOut = New System.IO.StreamWriter(sSaveFile)
        If iBinSize <= 1 Then
            FileOut.WriteLine("Label" & vbTab & "Min" & vbTab & "Max" & vbTab & "Average" & vbTab & "N")
            ' Walks every label slot from 0 upward and writes only labels that were seen, so rows
            ' come out in ascending label order.
            For iData2 = 0 To iArraySize
            If iCounts(iData2) > 0 Then
                FileOut.WriteLine(iData2 & vbTab & Format(fMinima(iData2), "0.000") & vbTab & Format(fMaxima(iData2), "0.000") & vbTab & Format((fSumOfValues(iData2)) / (iCounts(iData2)), "0.000") & vbTab & iCounts(iData2))
            End If
            Next iData2
        Else


            FileOut.WriteLine("Label_Lower" & vbTab & "Label_Upper" & vbTab & "Label_Av" & vbTab & "Min" & vbTab & "Max" & vbTab & "Mean" & vbTab & "Median" & vbTab & "Lower95" & vbTab & "Upper95" & vbTab & "N")

            ' iLL and iUL are the first and last pair positions of the current bin.
            iLL = 1
            Do Until iLL > iBinCount
                ' establish bin boundaries
                iUL = iLL + iBinSize - 1
                ' For example, with iBinSize 3 over sorted labels 1,1,2,2,2,3, the first bin
                ' starts as rows 1..3 and is stretched to row 5 to hold every 2. The next bin then
                ' starts at row 6, which is cut back to row 6 alone.
                If iUL > iBinCount Then ' truncated at upper end
                    iUL = iBinCount
                Else
                    ' we must keep a given label within a single bin, not part in one and part in next:
                    Do Until iUL > iBinCount OrElse iBinSizes(iUL) <> iBinSizes(iUL + 1)
                        ' Stops once the following row carries a different label, so iUL ends on
                        ' the last row of the label it started in.
                        iUL = iUL + 1
                    Loop  ' now one away from a different bin type or size, or iBinCount exceeded
                End If

                ' calculate relevant values for the bin
                Sort.QuickSortDouble(fData, iLL, iUL)
                ' With this slice sorted, fData(iLL) is the bin minimum and fData(iUL) the
                ' maximum. The percentile positions trim 5% of the span from each end: iLL 1 and
                ' iUL 41 give a span of 40, so iLimit1 = 3 and iLimit2 = Int(41 - 2 + 0.5) = 39.
                iLimit1 = Int(iLL + (iUL - iLL) * 0.05)
                iLimit2 = Int(iUL - (iUL - iLL) * 0.05 + 0.5)
                fSubTotal = 0
                For li = iLL To iUL
                    fSubTotal = fSubTotal + fData(li)
                Next li
                ' (iLL + iUL) / 2 is whole when the bin has an odd number of rows. Rows 3..7 give
                ' 5, the middle value. Rows 1..4 give 2.5, so the median averages rows 2 and 3.
                If (iLL + iUL) / 2 = Int((iLL + iUL) / 2) Then ' integer nubmer of data points 
                    fMedian = fData((iLL + iUL) / 2)
                Else
                    fMedian = (fData(Int((iLL + iUL) / 2)) + fData(Int((iLL + iUL) / 2) + 1)) / 2
                End If

                ' Writes the labels of the bin's first and last rows, their midpoint, min, max,
                ' mean, median, the 5% and 95% point values, and the row count iUL - iLL + 1.
                FileOut.WriteLine(iBinSizes(iLL) & vbTab & iBinSizes(iUL) & vbTab & Format(((iBinSizes(iUL) + iBinSizes(iLL)) / 2), "0.0") & vbTab & Format(fData(iLL), "0.00") & vbTab & Format(fData(iUL), "0.00") & vbTab & Format((fSubTotal / (iUL - iLL + 1)), "0.00") & vbTab & Format(fMedian, "0.00") & vbTab & Format(fData(iLimit1), "0.00") & vbTab & Format(fData(iLimit2), "0.00") & vbTab & iUL - iLL + 1)
                ' The next bin starts right after this one, so each row lands in exactly one bin.
                iLL = iUL + 1 ' start at next different bin
            Loop
        End If
        FileOut.Close()
    End Sub
    Public Sub CorrelateByDate(ByRef sSourceFile As String, ByVal iData1Col As Integer, ByVal iData2Col As Integer, ByVal iDatesCol As Integer, ByVal iDateType As Integer, ByVal bTreatMinus1AsZero As Boolean, ByRef sTargetFile As String)
        ' iDataCol is the data and iDate is the column with the date which will be yyyy, yyyymm or yyyymmdd according to iDatetype
        Dim i As Integer
        ' The line count sizes the per-row arrays. Fewer than two lines is reported as having no
        ' data and nothing is written.
        Dim iGroupCount As Integer = i_CountLinesInFile(sSourceFile, False)
        Dim iSourceRowCount As Integer
        Dim iTargetRowCount As Integer
        Dim FileOut As System.IO.StreamWriter
        If iGroupCount < 2 Then
            MsgBox("No data in " & sSourceFile)
            Exit Sub
        End If
        Dim fSourceData1(iGroupCount) As Double
        Dim fSourceData2(iGroupCount) As Double
        Dim iDataGroups(iGroupCount) As Integer
        Dim dtDates(iGroupCount) As Date
        Dim iYears(iGroupCount) As Integer
        Dim iMonths(iGroupCount) As Integer

        ' iTargetRowCount and iSourceRowCount come back ByRef from the reader. The per-group
        ' arrays below cannot be sized until this call returns.
        ReadDataAndDate(sSourceFile, iData1Col, iData2Col, iDatesCol, iDateType, bTreatMinus1AsZero, dtDates, iYears, iMonths, iTargetRowCount, fSourceData1, fSourceData2, iDataGroups, iSourceRowCount)

        Dim fMeans1(iTargetRowCount) As Double
        Dim fMeans2(iTargetRowCount) As Double
        Dim fPearson(iTargetRowCount) As Double
        Dim fSpearman(iTargetRowCount) As Double
        Dim iGroupCounts(iTargetRowCount) As Integer

        ' Results are read back by group index 1 to iTargetRowCount, each aligned with the same
        ' index in dtDates.
        CorrelateDataByInteger(fSourceData1, fSourceData2, iDataGroups, iSourceRowCount, iTargetRowCount, iGroupCounts, fMeans1, fMeans2, fPearson, fSpearman)

        FileOut = New System.IO.StreamWriter(sTargetFile)
        ' Writes one row per group with its date, count, two means and two correlation
        ' coefficients, all to four decimals.
        FileOut.WriteLine("Date" & vbTab & "SampleSize" & vbTab & "mean1" & vbTab & "mean2" & vbTab & "Pearson" & vbTab & "Spearman")
        For i = 1 To iTargetRowCount
            FileOut.WriteLine(Format(dtDates(i), "General Date") & vbTab & iGroupCounts(i) & vbTab & Format(fMeans1(i), "0.0000") & vbTab & Format(fMeans2(i), "0.0000") & vbTab & Format(fPearson(i), "0.0000") & vbTab & Format(fSpearman(i), "0.0000"))
        Next i

        FileOut.Close()
    End Sub
    ''' <summary>
    ''' Same flow as CorrelateByDate, but each row is grouped by the text in iTextCol. sGroups,
    ''' iOrder and iOrderPtr hold the reader's store of distinct texts, and sGroups(i) labels output
    ''' row i.
    ''' </summary>
    Public Sub CorrelateByText(ByRef sSourceFile As String, ByVal iData1Col As Integer, ByVal iData2Col As Integer, ByVal iTextCol As Integer, ByVal bTreatMinus1AsZero As Boolean, ByRef sTargetFile As String)
        Dim i As Integer
        Dim iGroupCount As Integer = i_CountLinesInFile(sSourceFile, False)
        Dim iSourceRowCount As Integer
        Dim iTargetRowCount As Integer
        Dim FileOut As System.IO.StreamWriter
        If iGroupCount < 2 Then
            MsgBox("No data in " & sSourceFile)
            Exit Sub
        End If
        Dim fSourceData1(iGroupCount) As Double
        Dim fSourceData2(iGroupCount) As Double
        Dim iDataGroups(iGroupCount) As Integer
        Dim sGroups(iGroupCount) As String
        Dim iOrder(iGroupCount) As Integer
        Dim iOrderPtr(iGroupCount) As Integer

        ' iTargetRowCount, the number of distinct groups, returns ByRef and sizes the result
        ' arrays below.
        ReadDoublesWithStringTrie(sSourceFile, iData1Col, iData2Col, iTextCol, bTreatMinus1AsZero, sGroups, iOrder, iOrderPtr, iTargetRowCount, fSourceData1, fSourceData2, iDataGroups, iSourceRowCount)

        Dim fMeans1(iTargetRowCount) As Double
        Dim fMeans2(iTargetRowCount) As Double
        Dim fPearson(iTargetRowCount) As Double
        Dim fSpearman(iTargetRowCount) As Double
        Dim iGroupCounts(iTargetRowCount) As Integer

        CorrelateDataByInteger(fSourceData1, fSourceData2, iDataGroups, iSourceRowCount, iTargetRowCount, iGroupCounts, fMeans1, fMeans2, fPearson, fSpearman)

        FileOut = New System.IO.StreamWriter(sTargetFile)
        FileOut.WriteLine("Group" & vbTab & "SampleSize" & vbTab & "mean1" & vbTab & "mean2" & vbTab & "Pearson" & vbTab & "Spearman")
        For i = 1 To iTargetRowCount
            FileOut.WriteLine(Format(sGroups(i), "General Date") & vbTab & iGroupCounts(i) & vbTab & Format(fMeans1(i), "0.0000") & vbTab & Format(fMeans2(i), "0.0000") & vbTab & Format(fPearson(i), "0.0000") & vbTab & Format(fSpearman(i), "0.0000"))
        Next i

        FileOut.Close()
    End Sub
    ''' <summary>
    ''' Reads every source file into shared arrays and compares the two gender slots in each group,
    ''' field and year cell, then writes one file per group. The bounds are fixed: group slots up to
    ''' 7, gender 0..2, fields 0..27 and year offsets 0..18 from iYearMin, so larger values in the
    ''' files would fall outside the arrays.
    ''' </summary>
    Public Sub SummariseByDateWithEffectSizes(ByRef sSourceFiles() As String, ByVal sSaveFile As String)
        Dim s As Integer
        Dim iYearMin As Integer = 1996
        Dim iGroupMax As Integer = 7
        Dim iGroupCount As Integer
        Dim sGroups(iGroupMax) As String
        Dim iGroupLessPtr(iGroupMax) As Integer
        Dim iGroupMorePtr(iGroupMax) As Integer
        Dim iYearMax As Integer = 18
        Dim iGenderMax As Integer = 2
        Dim iFieldMax As Integer = 27
        Dim fMeans(iGroupMax, iGenderMax, iFieldMax, iYearMax) As Double
        Dim fSD(iGroupMax, iGenderMax, iFieldMax, iYearMax) As Double
        Dim fSkew(iGroupMax, iGenderMax, iFieldMax, iYearMax) As Double
        Dim fKurtosis(iGroupMax, iGenderMax, iFieldMax, iYearMax) As Double
        Dim iSampleSize(iGroupMax, iGenderMax, iFieldMax, iYearMax) As Integer
        Dim fEffectSizeDs(iGroupMax, iFieldMax, iYearMax) As Double
        Dim fEffectSizeU95s(iGroupMax, iFieldMax, iYearMax) As Double
        Dim fEffectSizeL95s(iGroupMax, iFieldMax, iYearMax) As Double
        Dim iStars(iGroupMax, iFieldMax, iYearMax) As Integer

        ' Every file writes into the same arrays. A later file with the same group, gender, field
        ' and year overwrites the earlier values.
        For s = 0 To UBound(sSourceFiles)
            ReadSummaryFilesByGroupGenderYear(sSourceFiles(s), iYearMin, iYearMax, fMeans, fSD, fSkew, fKurtosis, iSampleSize, sGroups, iGroupMax, iGroupLessPtr, iGroupMorePtr, iGroupCount)
        Next

        ' Needs the reader loop to have finished, because it reads iGroupCount and every stored
        ' mean, SD and size. The writer then needs its effect sizes and stars.
        EffectSizesAndTestsByGroupGenderYear(iYearMax, fMeans, fSD, iSampleSize, sGroups, iGroupCount, fEffectSizeDs, fEffectSizeL95s, fEffectSizeU95s, iStars)

        SaveEffectSizesAndTestsByGroupGenderYear(iYearMin, iYearMax, fMeans, fSD, fSkew, fKurtosis, iSampleSize, sGroups, iGroupCount, fEffectSizeDs, fEffectSizeL95s, fEffectSizeU95s, iStars, sSaveFile)

    End Sub
    ''' <summary>
    ''' For every loaded group, fields 0 to 26 and every year offset, passes gender slot 1 first and
    ''' slot 0 second at the 0.05 level. The interval, effect size and stars are stored in the
    ''' matching group, field and year cell.
    ''' </summary>
    Private Sub EffectSizesAndTestsByGroupGenderYear(ByVal iYearMax As Integer, ByRef fMean(,,,) As Double, ByVal fSD(,,,) As Double, ByRef iSampleSize(,,,) As Integer, ByRef sGroup() As String, ByRef iGroupCount As Integer, ByRef fEffectSizeD(,,) As Double, ByRef fL95(,,) As Double, ByRef fU95(,,) As Double, ByRef iStars(,,) As Integer)
        Dim g, yr, f As Integer
        Dim iMale As Integer = 1
        Dim iFemale As Integer = 0

        For g = 1 To iGroupCount
            For f = 0 To 26 'fields
                For yr = 0 To iYearMax
                    ConfidenceIntervalAndTTestAndEffectSizeForDifferenceBetweenTwoSampleMeans(fMean(g, iMale, f, yr), fMean(g, iFemale, f, yr), fSD(g, iMale, f, yr), fSD(g, iFemale, f, yr), iSampleSize(g, iMale, f, yr), iSampleSize(g, iFemale, f, yr), 0.05, fL95(g, f, yr), fU95(g, f, yr), fEffectSizeD(g, f, yr), iStars(g, f, yr))
                Next
            Next
        Next
    End Sub
    Private Sub SaveEffectSizesAndTestsByGroupGenderYear(ByVal iYearMin As Integer, ByVal iYearMax As Integer, ByRef fMean(,,,) As Double, ByVal fSD(,,,) As Double, ByRef fSkew(,,,) As Double, ByRef fKurtosis(,,,) As Double, ByRef iSampleSize(,,,) As Integer, ByRef sGroup() As String, ByRef iGroupCount As Integer, ByRef fEffectSizeD(,,) As Double, ByRef fL95(,,) As Double, ByRef fU95(,,) As Double, ByRef iStars(,,) As Integer, ByRef sSaveFile As String)
        Dim g, yr, f As Integer
        Dim iMale As Integer = 1
        Dim iFemale As Integer = 0
        Dim FileOut(iGroupCount) As System.IO.StreamWriter
        Dim fSum As Double
        Dim iMoreFemaleSig As Integer
        Dim iMoreMaleSig As Integer
        Dim iNonsig As Integer

        For g = 1 To iGroupCount
            ' Each group gets its own file: the save name with its extension chopped, followed by
            ' the group name and .txt.
            FileOut(g) = New System.IO.StreamWriter(s_ChopFileNameExtension(sSaveFile) & sGroup(g) & ".txt")
            FileOut(g).WriteLine("Field" & vbTab & "F-M effect size Av" & vbTab & "F>M_sig" & vbTab & "M-F_nonsig" & vbTab & "M<F_sig")
            For f = 0 To 26 'fields 
                ' Tallies restart for each field and are summed across all years.
                iMoreMaleSig = 0
                iMoreFemaleSig = 0
                iNonsig = 0
                fSum = 0
                For yr = 0 To iYearMax
                    ' Only cells whose skew and kurtosis are at most 3 in both gender slots are
                    ' counted. Cells never loaded keep zero in all four values and so pass this
                    ' test.
                    If fSkew(g, iMale, f, yr) <= 3 AndAlso fSkew(g, iFemale, f, yr) <= 3 AndAlso fKurtosis(g, iMale, f, yr) <= 3 AndAlso fKurtosis(g, iFemale, f, yr) <= 3 Then
                        ' then suitable for the T-Test
                        fSum = fSum + fEffectSizeD(g, f, yr)
                        ' A star value of 0 counts as not significant. Otherwise the sign of the
                        ' effect size picks the significant tally, and an exact zero goes with the
                        ' negative side.
                        If iStars(g, f, yr) = 0 Then
                            iNonsig = iNonsig + 1
                        Else
                            If fEffectSizeD(g, f, yr) > 0 Then
                                iMoreMaleSig = iMoreMaleSig + 1
                            Else
                                iMoreFemaleSig = iMoreFemaleSig + 1
                            End If
                        End If

                    End If
                Next
                ' Field f is named from category code (f + 10) * 100, so f = 0 gives 1000 and f =
                ' 26 gives 3600. The average divides by the number of counted cells; with none,
                ' the Double division 0/0 gives NaN rather than an error.
                FileOut(g).WriteLine(WoSandScopus.s_ScopusCategoryName((f + 10) * 100) & vbTab & Format(fSum / (iMoreMaleSig + iMoreFemaleSig + iNonsig), "0.000000") & vbTab & iMoreMaleSig & vbTab & iNonsig & vbTab & iMoreFemaleSig)
            Next
            FileOut(g).WriteLine()
            ' Second table of the same file, transposed: one row per year, tallied across all
            ' fields.
            FileOut(g).WriteLine("Year" & vbTab & "F-M effect size Av" & vbTab & "F>M_sig" & vbTab & "M-F_nonsig" & vbTab & "M<F_sig")
            For yr = 0 To iYearMax
                iMoreMaleSig = 0
                iMoreFemaleSig = 0
                iNonsig = 0
                fSum = 0
                For f = 0 To 26 'fields 
                    If fSkew(g, iMale, f, yr) <= 3 AndAlso fSkew(g, iFemale, f, yr) <= 3 AndAlso fKurtosis(g, iMale, f, yr) <= 3 AndAlso fKurtosis(g, iFemale, f, yr) <= 3 Then
                        ' then suitable for the T-Test
                        fSum = fSum + fEffectSizeD(g, f, yr)
                        If iStars(g, f, yr) = 0 Then
                            iNonsig = iNonsig + 1
                        Else
                            If fEffectSizeD(g, f, yr) > 0 Then
                                iMoreMaleSig = iMoreMaleSig + 1
                            Else
                                iMoreFemaleSig = iMoreFemaleSig + 1
                            End If
                        End If
                    End If
                Next
                ' The stored year offset is turned back into a year by adding iYearMin.
                FileOut(g).WriteLine(yr + iYearMin & vbTab & Format(fSum / (iMoreMaleSig + iMoreFemaleSig + iNonsig), "0.000000") & vbTab & iMoreMaleSig & vbTab & iNonsig & vbTab & iMoreFemaleSig)
            Next
            FileOut(g).WriteLine()
            FileOut(g).Close()
        Next
    End Sub
    ''' <summary>
    ''' Takes group, gender and field from the file name and then fills one gender/field slice for
    ''' that group, year by year. fSD is passed ByVal, but an array parameter still refers to the
    ''' caller's array, so the writes below reach the caller.
    ''' </summary>
    Private Sub ReadSummaryFilesByGroupGenderYear(ByRef sSourceFile As String, ByVal iYearMin As Integer, ByVal iYearMax As Integer, ByRef fMean(,,,) As Double, ByVal fSD(,,,) As Double, ByRef fSkew(,,,) As Double, ByRef fKurtosis(,,,) As Double, ByRef iSampleSize(,,,) As Integer, ByRef sGroup() As String, ByVal iGroupMax As Integer, ByRef iGroupLessPtr() As Integer, ByRef iGroupMorePtr() As Integer, ByRef iGroupCount As Integer)
        ' loads means, sd's and other stats

        Dim FileIn As System.IO.StreamReader
        Dim strline As String
        Dim sArray() As String
        Dim iField As Integer
        Dim name As String
        Dim sGroupName As String
        Dim iUnderscorePos As Integer
        Dim Year As Integer
        Dim iGender As Integer
        Dim iGroupIndex As Integer
        ' The name is cut at its first underscore; a name without one makes Substring fail. For
        ' example, ABCDEFGHIJKGrpM15_rest becomes ABCDEFGHIJKGrpM15, which gives field 15 - 10 =
        ' 5, gender 0 and group Grp.
        name = s_FileNameOfFileWithoutExtension(sSourceFile)
        iUnderscorePos = name.IndexOf("_")
        name = name.Substring(0, iUnderscorePos)
        ' The field index is the last two characters minus 10, which matches the (f + 10) * 100
        ' naming used by the writer.
        iField = Val(name.Substring(name.Length - 2)) - 10
        ' The gender letter is third from the end. Any other letter skips the whole file before it
        ' is opened.
        Select Case name.Substring(name.Length - 3, 1)
            Case "M"
                iGender = 0

            Case "F"
                iGender = 1

            Case Else
                Exit Sub

        End Select
        ' Drops the first 11 characters and then the last 3 (gender letter and two-digit field),
        ' leaving the group name.
        sGroupName = name.Substring(11)
        sGroupName = sGroupName.Substring(0, sGroupName.Length - 3)
        ' The group store and iGroupCount are shared across every file the caller reads. The
        ' returned index selects the first dimension of every statistic array.
        iGroupIndex = Trie.i_GetTriePositionForString(sGroupName, sGroup, iGroupLessPtr, iGroupMorePtr, iGroupCount, False)
        FileIn = New System.IO.StreamReader(sSourceFile)
        ' The first line is a title and is skipped; an empty file leaves strline as Nothing, so
        ' the loop never runs.
        strline = FileIn.ReadLine() ' ignore title row
        If Not strline Is Nothing Then
            strline = FileIn.ReadLine()
        End If
        Do Until strline Is Nothing
            sArray = strline.Split(vbTab)
            ' Column 6 (kurtosis) is the highest one read, so shorter rows are ignored.
            If UBound(sArray) >= 6 Then
                ' The year is the four characters starting at index 6 of the first column; a
                ' shorter first column makes Substring throw. Years outside 0..iYearMax after the
                ' offset are ignored.
                Year = Val(sArray(0).Substring(6, 4)) - iYearMin
                If Year >= 0 AndAlso Year <= iYearMax Then
                    ' Column 3 is not read: the size, mean, SD, skew and kurtosis come from
                    ' columns 1, 2, 4, 5 and 6.
                    iSampleSize(iGroupIndex, iGender, iField, Year) = Val(sArray(1))
                    fMean(iGroupIndex, iGender, iField, Year) = Val(sArray(2))
                    fSD(iGroupIndex, iGender, iField, Year) = Val(sArray(4))
                    fSkew(iGroupIndex, iGender, iField, Year) = Val(sArray(5))
                    fKurtosis(iGroupIndex, iGender, iField, Year) = Val(sArray(6))
                End If
            End If
            strline = FileIn.ReadLine()
        Loop

        FileIn.Close()
    End Sub
    ''' <summary>
    ''' Groups rows by date, then writes per-group count plus raw and/or natural-log statistics with
    ''' 95% intervals, according to the two flags.
    ''' </summary>
    Public Sub SummariseByDate(ByRef sSourceFile As String, ByVal iDataCol As Integer, ByVal iDatesCol As Integer, ByVal iDateType As Integer, ByVal bTreatMinus1AsZero As Boolean, ByVal bUntransformed As Boolean, ByVal bLogTransform As Boolean, ByRef sTargetFile As String)
        ' summaries may be per year, per month, per day according to iDateType
        ' iDataCol is the column for the data to summarise in the source Files
        ' iDateCol is the column for the years, months or whatever in the source files
        ' bTreatMinus1AsZero will treat -1 in the data as 0

        Dim iRowCount As Integer = i_CountLinesInFile(sSourceFile, False)
        Dim iDataRowCount As Integer
        Dim iGroupRowCount As Integer
        Dim FileOut As System.IO.StreamWriter
        Dim iGroupNumber As Integer
        Dim L95 As Double
        Dim U95 As Double
        Dim L95Ln As Double
        Dim U95Ln As Double
        ' Fewer than two lines is reported as having no data and no output file is created.
        If iRowCount < 2 Then
            MsgBox("No data in " & sSourceFile)
            Exit Sub
        End If
        Dim SourceData(iRowCount) As Double
        Dim iOneData(iRowCount) As Integer
        Dim dtOneDate(iRowCount) As Date
        Dim iYears(iRowCount) As Integer
        Dim iMonths(iRowCount) As Integer

        ' iGroupRowCount and iDataRowCount come back ByRef. Each per-group array below is sized
        ' from iGroupRowCount, and dtOneDate supplies the label for each group.
        ReadDataAndDate(sSourceFile, iDataCol, iDatesCol, iDateType, bTreatMinus1AsZero, dtOneDate, iYears, iMonths, iGroupRowCount, SourceData, iOneData, iDataRowCount)

        Dim fMean(iGroupRowCount) As Double
        Dim fMedian(iGroupRowCount) As Double
        Dim fSD(iGroupRowCount) As Double
        Dim fSkewness(iGroupRowCount) As Double
        Dim fkurtosisExcess(iGroupRowCount) As Double
        Dim fMeanLn(iGroupRowCount) As Double
        Dim fSDLn(iGroupRowCount) As Double
        Dim fSkewnessLn(iGroupRowCount) As Double
        Dim fkurtosisExcessLn(iGroupRowCount) As Double
        Dim iGroupCount(iGroupRowCount) As Integer

        ' Fills the raw and log statistics for groups 1 to iGroupRowCount, which the loop below
        ' reads by the same index.
        SummariseDataByGroup(SourceData, iOneData, iDataRowCount, iGroupRowCount, iGroupCount, fMean, fMedian, fSD, fSkewness, fkurtosisExcess, fMeanLn, fSDLn, fSkewnessLn, fkurtosisExcessLn)
        FileOut = New System.IO.StreamWriter(sTargetFile)
        ' Header columns depend on the same two flags as the row writes below, so the header and
        ' data columns stay aligned.
        FileOut.Write("Date" & vbTab & "SampleSize")
        If bUntransformed Then
            FileOut.Write(vbTab & "Mean" & vbTab & "Median" & vbTab & "SD" & vbTab & "Skew" & vbTab & "KurtosisExcess" & vbTab & "L95" & vbTab & "U95")
        End If
        If bLogTransform Then
            FileOut.Write(vbTab & "MeanLn" & vbTab & "SDLn" & vbTab & "SkewLn" & vbTab & "KurtosisExcessLn" & vbTab & "L95" & vbTab & "U95")
        End If
        FileOut.WriteLine()
        For iGroupNumber = 1 To iGroupRowCount

            ' generate all the required data depending on the options selected
            If bUntransformed Then
                ' L95 and U95 are recomputed only when their flag is set, and are written only
                ' under the same flag, so a value left over from an earlier group is never
                ' printed.
                ConfidenceInterval(fMean(iGroupNumber), fSD(iGroupNumber), iGroupCount(iGroupNumber), L95, U95)
            End If
            If bLogTransform Then
                ConfidenceInterval(fMeanLn(iGroupNumber), fSDLn(iGroupNumber), iGroupCount(iGroupNumber), L95Ln, U95Ln)
            End If

            ' write the data for a particular group number
            FileOut.Write(Format(dtOneDate(iGroupNumber), "General Date") & vbTab & iGroupCount(iGroupNumber))
            If bUntransformed Then
                FileOut.Write(vbTab & Format(fMean(iGroupNumber), "0.0000") & vbTab & Format(fMedian(iGroupNumber), "0.0000") & vbTab & Format(fSD(iGroupNumber), "0.0000") & vbTab & Format(fSkewness(iGroupNumber), "0.0000") & vbTab & Format(fkurtosisExcess(iGroupNumber), "0.0000") & vbTab & Format(L95, "0.0000") & vbTab & Format(U95, "0.0000"))
            End If
            If bLogTransform Then
                FileOut.Write(vbTab & Format(fMeanLn(iGroupNumber), "0.0000") & vbTab & Format(fSDLn(iGroupNumber), "0.0000") & vbTab & Format(fSkewnessLn(iGroupNumber), "0.0000") & vbTab & Format(fkurtosisExcessLn(iGroupNumber), "0.0000") & vbTab & Format(L95Ln, "0.0000") & vbTab & Format(U95Ln, "0.0000"))
            End If
            FileOut.WriteLine()
        Next iGroupNumber

        ' The output is complete only after Close flushes the writer.
        FileOut.Close()
    End Sub
End Module
