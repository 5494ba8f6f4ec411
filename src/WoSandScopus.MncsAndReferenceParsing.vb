' Computes citation-normalisation statistics and parses reference strings. For a tab-separated
' Scopus export, records are read into arrays and an index is sorted by year. Each article's
' citations are then divided by its year's geometric mean, exp(mean of ln(c+1)) minus 1, and
' geometric-mean intervals are written per year and overall for selected and unselected articles.
' For AllData report files, values go into shared growable arrays with set and group name tables,
' are divided within each set by the mean of its world group, and are then summarised per group
' with bootstrap intervals. The reference routines split a citation string in one of two layouts
' into authors, title, source, year, volume and pages, and extract PubMed IDs and DOIs. Arrays are
' passed ByRef and filled from index 1, leaving slot 0 unused.
Partial Module WoSandScopus

    ''' <summary>
    ''' Reads, then sorts, then normalises, then computes intervals, then writes. Each step needs
    ''' the arrays the previous one filled. The output file gets a per-year table, an "All" row, a
    ''' text summary and one row per article.
    ''' </summary>
    Public Sub CalculateMeanNormalisedCitationArticles(ByRef sScopusFile As String, iDateCol As Integer, iCitedByCol As Integer, iSelectedCol As Integer, ByRef sOutFile As String, ByRef frmSearch As Search)
        Dim i As Integer, iArticles As Integer
        Dim iCitationCount() As Integer, iYear() As Integer
        Dim iIndexYearSorted() As Integer
        Dim iRecordCount As Integer
        Dim bSelected() As Boolean
        Dim iYearList() As Integer
        Dim fYearLower95U() As Double, fYearUpper95U() As Double, fYearMeanU() As Double, iYearSampleSizeU() As Integer
        Dim fYearLower95S() As Double, fYearUpper95S() As Double, fYearMeanS() As Double, iYearSampleSizeS() As Integer
        Dim iYearCount As Integer
        Dim fMNCS() As Double
        Dim fSelectedMNCSMean As Double, fSelectedL95 As Double, fSelectedU95 As Double, iSelectedCount As Integer
        Dim fUnSelectedMNCSMean As Double, fUnSelectedL95 As Double, fUnSelectedU95 As Double, iUnSelectedCount As Integer
        Dim swOUT As System.IO.StreamWriter
        ' Callers pass 1-based column numbers; these become zero-based indexes into the fields
        ' split from each line.
        iDateCol -= 1
        iCitedByCol -= 1
        iSelectedCol -= 1
        iArticles = modBasicFileOperations.i_CountLinesInFile(sScopusFile, False)
        ' A file of fewer than two lines holds at most the header, so the method returns without
        ' writing any output file.
        If iArticles < 2 Then Exit Sub
        ' Sized by the file's line count, so every data row fits at a 1-based index even before
        ' unreadable rows are dropped.
        ReDim iCitationCount(0 To iArticles)
        ReDim iYear(0 To iArticles)
        ReDim bSelected(0 To iArticles)
        ReadCitationCountsYearSelected(sScopusFile, iDateCol, iCitedByCol, iSelectedCol, iCitationCount, iYear, bSelected, iRecordCount)
        ReDim iIndexYearSorted(0 To iRecordCount)
        ReDim fMNCS(0 To iRecordCount)
        For i = 1 To iRecordCount
            iIndexYearSorted(i) = i
        Next i
        ' Guards the per-year pass, which reads the first sorted index without checking that any
        ' records exist.
        If iRecordCount > 0 Then
            ' Both per-year routines walk iIndexYearSorted and treat each run of equal years as
            ' one year, so the index must be in year order before they run.
            QuickSortNumbersViaIndex(iYear, iIndexYearSorted, 1, iRecordCount)
            CalculateGMNCSByYear(iCitationCount, iYear, iIndexYearSorted, iRecordCount, fMNCS)
        End If
        'Confidence Intervals for each year for Unselected and Selected
        ReDim iYearList(0 To iArticles)
        ReDim fYearLower95U(0 To iArticles)
        ReDim fYearUpper95U(0 To iArticles)
        ReDim fYearMeanU(0 To iArticles)
        ReDim iYearSampleSizeU(0 To iArticles)
        ReDim fYearLower95S(0 To iArticles)
        ReDim fYearUpper95S(0 To iArticles)
        ReDim fYearMeanS(0 To iArticles)
        ReDim iYearSampleSizeS(0 To iArticles)
        ' Per-year arrays are sized by the line count, which is never less than the number of
        ' distinct years.
        CalculateConfidenceIntervalsByYear(fMNCS, iYear, iIndexYearSorted, bSelected, iRecordCount, iYearList, iYearCount, fYearLower95U, fYearUpper95U, fYearMeanU, iYearSampleSizeU, fYearLower95S, fYearUpper95S, fYearMeanS, iYearSampleSizeS)
        'Confidence Intervals for complete dataset for Unselected and Selecetd
        ConfidenceIntervalSelectedGeometric(fMNCS, bSelected, iRecordCount, False, fSelectedMNCSMean, fSelectedL95, fSelectedU95, iSelectedCount)
        ' Identical to the selected call except for the True flag, whose results fill the
        ' unselected totals.
        ConfidenceIntervalSelectedGeometric(fMNCS, bSelected, iRecordCount, True, fUnSelectedMNCSMean, fUnSelectedL95, fUnSelectedU95, iUnSelectedCount)
        'Output
        swOUT = New System.IO.StreamWriter(sOutFile)
        swOUT.WriteLine("Year" & vbTab & "SelectedGMean" & vbTab & "SelectedL95" & vbTab & "SelectedU95" & vbTab & "SelectedSampleSize" & vbTab & "UnselectedGMean" & vbTab & "UnselectedL95" & vbTab & "UnselectedU95" & vbTab & "UnselectedSampleSize" & vbTab & "YearSampleSize")
        For i = 1 To iYearCount
            ' The last column adds the unselected and selected sample sizes, giving the year's
            ' total.
            swOUT.WriteLine(iYearList(i) & vbTab & Format(fYearMeanS(i), "0.000") & vbTab & Format(fYearLower95S(i), "0.000") & vbTab & Format(fYearUpper95S(i), "0.000") & vbTab & iYearSampleSizeS(i) & vbTab & Format(fYearMeanU(i), "0.000") & vbTab & Format(fYearLower95U(i), "0.000") & vbTab & Format(fYearUpper95U(i), "0.000") & vbTab & iYearSampleSizeU(i) & vbTab & iYearSampleSizeU(i) + iYearSampleSizeS(i))
        Next i
        swOUT.WriteLine("All" & vbTab & Format(fSelectedMNCSMean, "0.000") & vbTab & Format(fSelectedL95, "0.000") & vbTab & Format(fSelectedU95, "0.000") & vbTab & iSelectedCount & vbTab & Format(fUnSelectedMNCSMean, "0.000") & vbTab & Format(fUnSelectedL95, "0.000") & vbTab & Format(fUnSelectedU95, "0.000") & vbTab & iUnSelectedCount & vbTab & iSelectedCount + iUnSelectedCount)
        swOUT.WriteLine()
        swOUT.WriteLine(sScopusFile)
        swOUT.WriteLine("SelectedGMean: " & Format(fSelectedMNCSMean, "0.000") & "; SelectedL95: " & Format(fSelectedL95, "0.000") & "; SelectedU95: " & Format(fSelectedU95, "0.000") & "; SelectedSampleSize: " & iSelectedCount)
        swOUT.WriteLine("UnslectedGMean: " & Format(fUnSelectedMNCSMean, "0.000") & "; UnselectedL95: " & Format(fUnSelectedL95, "0.000") & "; UnselectedU95: " & Format(fUnSelectedU95, "0.000") & "; UnselectedSampleSize: " & iUnSelectedCount & "; OverallSampleSize: " & iSelectedCount + iUnSelectedCount)
        swOUT.WriteLine()
        swOUT.WriteLine("Year" & vbTab & "Citations" & vbTab & "gMNCS" & vbTab & "Selected")
        ' Loops over i directly rather than through the sorted index, so articles come out in
        ' their original file order.
        For i = 1 To iRecordCount
            swOUT.Write(iYear(i) & vbTab & iCitationCount(i) & vbTab & Format(fMNCS(i), "0.000") & vbTab)
            If bSelected(i) Then
                swOUT.WriteLine("1")
            Else
                swOUT.WriteLine("0")
            End If
        Next i
        swOUT.Close()
        Exit Sub
    End Sub
    ''' <summary>
    ''' Skips the header line and blank lines. It stores year, citation count and selected flag at
    ''' 1-based positions, and leaves iRecordCount as the number of rows kept.
    ''' </summary>
    Private Sub ReadCitationCountsYearSelected(ByRef sScopusFile As String, iDateCol As Integer, iCitedByCol As Integer, iSelectedCol As Integer, ByRef iCitationCount() As Integer, ByRef iYear() As Integer, ByRef bSelected() As Boolean, ByRef iRecordCount As Integer)

        Dim srIN As New System.IO.StreamReader(sScopusFile)
        Dim sLine As String, sRecord() As String
        Dim i As Integer

        sLine = srIN.ReadLine
        If sLine Is Nothing = False Then sLine = srIN.ReadLine
        While sLine Is Nothing = False
            If sLine = "" = False Then
                sRecord = sLine.Split(vbTab)
                ' Only the cited-by column is checked for presence. A row too short for the date
                ' or selected column throws inside the Try and is dropped.
                If UBound(sRecord) >= iCitedByCol Then
                    iRecordCount += 1
                    Try
                        ' The year is the text after the last "/": "12/03/2019" gives "2019". With
                        ' no "/", LastIndexOf returns -1, so Substring(0) keeps the whole field.
                        i = sRecord(iDateCol).LastIndexOf("/")
                        If sRecord(iDateCol).Length > 0 Then
                            iYear(iRecordCount) = Val(sRecord(iDateCol).Substring(i + 1))
                        Else
                            iYear(iRecordCount) = Val(sRecord(iDateCol))
                        End If
                        iCitationCount(iRecordCount) = Val(sRecord(iCitedByCol))
                        ' Any non-empty text in the selected column marks the article as selected.
                        If sRecord(iSelectedCol) = "" = False Then
                            bSelected(iRecordCount) = True
                        Else
                            bSelected(iRecordCount) = False
                        End If
                    Catch ex As Exception
                        ' Undoes the count for a row that failed part-way. Any values already
                        ' stored in that slot are overwritten by the next good row.
                        iRecordCount -= 1
                    End Try
                End If
            End If
            sLine = srIN.ReadLine
        End While
        srIN.Close()
        Exit Sub
    End Sub
    ''' <summary>
    ''' Collects each year's MNCS values and flags into reusable buffers starting at 1. Each time
    ''' the year changes it runs the selected and unselected interval calls on that buffer's length.
    ''' iYearCount ends as the number of distinct years.
    ''' </summary>
    Private Sub CalculateConfidenceIntervalsByYear(ByRef fMNCS() As Double, ByRef iYear() As Integer, ByRef iIndexYearSorted() As Integer, ByRef bSelected() As Boolean, ByRef iRecordCount As Integer, ByRef iYearList() As Integer, ByRef iYearCount As Integer, ByRef fYearLower95U() As Double, ByRef fYearUpper95U() As Double, ByRef fYearMeanU() As Double, ByRef iYearSampleSizeU() As Integer, ByRef fYearLower95S() As Double, ByRef fYearUpper95S() As Double, ByRef fYearMeanS() As Double, ByRef iYearSampleSizeS() As Integer)
        Dim iYearStart As Integer, iYearEnd As Integer, iYearSort As Integer
        Dim iYearCurrent As Integer, iIndexHere As Integer
        Dim i As Integer
        Dim fYearbMNCS() As Double, bSelectedYear() As Boolean
        iYearCount = 0
        ' With no records there is nothing to seed the first year from, so zero years are
        ' reported.
        If iRecordCount = 0 Then Exit Sub
        ReDim fYearbMNCS(0 To iRecordCount)
        ReDim bSelectedYear(0 To iRecordCount)
        ' Seeds buffer slot 1 with the first record in year order before the loop compares later
        ' years against it.
        iYearStart = 1
        iIndexHere = iIndexYearSorted(iYearStart)
        iYearCurrent = iYear(iIndexHere)
        fYearbMNCS(1) = fMNCS(iIndexHere)
        bSelectedYear(1) = bSelected(iIndexHere)
        For iYearSort = 2 To iRecordCount
            iIndexHere = iIndexYearSorted(iYearSort)
            If iYearCurrent <> iYear(iIndexHere) Then
                iYearCount += 1
                iYearList(iYearCount) = iYearCurrent
                ' iYearSort - iYearStart is the finished year's record count. For sorted years
                ' 2018, 2018, 2019, the change at iYearSort 3 gives 3 - 1 = 2 records for 2018.
                ConfidenceIntervalSelectedGeometric(fYearbMNCS, bSelectedYear, iYearSort - iYearStart, False, fYearMeanS(iYearCount), fYearLower95S(iYearCount), fYearUpper95S(iYearCount), iYearSampleSizeS(iYearCount))
                ConfidenceIntervalSelectedGeometric(fYearbMNCS, bSelectedYear, iYearSort - iYearStart, True, fYearMeanU(iYearCount), fYearLower95U(iYearCount), fYearUpper95U(iYearCount), iYearSampleSizeU(iYearCount))
                iYearStart = iYearSort
                iYearCurrent = iYear(iIndexHere)
            End If
            ' Right after a year change iYearStart equals iYearSort, so the new year's first
            ' record lands in slot 1. Later records of that year follow in slots 2, 3 and so on.
            fYearbMNCS(iYearSort - iYearStart + 1) = fMNCS(iIndexHere)
            bSelectedYear(iYearSort - iYearStart + 1) = bSelected(iIndexHere)
        Next iYearSort
        ' The loop only flushes a year when the next one starts, so the last year is flushed here
        ' with iRecordCount - iYearStart + 1 records.
        iYearCount += 1
        iYearList(iYearCount) = iYearCurrent
        ConfidenceIntervalSelectedGeometric(fYearbMNCS, bSelectedYear, iRecordCount - iYearStart + 1, False, fYearMeanS(iYearCount), fYearLower95S(iYearCount), fYearUpper95S(iYearCount), iYearSampleSizeS(iYearCount))
        ConfidenceIntervalSelectedGeometric(fYearbMNCS, bSelectedYear, iRecordCount - iYearStart + 1, True, fYearMeanU(iYearCount), fYearLower95U(iYearCount), fYearUpper95U(iYearCount), iYearSampleSizeU(iYearCount))
        Exit Sub
    End Sub
    ''' <summary>
    ''' Uses the same run-of-equal-years walk as the interval routine. Example: citations 0, 3 and 8
    ''' give ln1 + ln4 + ln9 = 3.584, and 3.584 / 3 = 1.195. Then exp(1.195) - 1 = 2.302, so the
    ''' articles score 0, 1.303 and 3.475.
    ''' </summary>
    Private Sub CalculateGMNCSByYear(ByRef iCitationCount() As Integer, ByRef iYear() As Integer, ByRef iIndexYearSorted() As Integer, iRecordCount As Integer, ByRef fgMNCS() As Double)
        Dim iYearSort As Integer, iYearStart As Integer, iIndexHere As Integer
        Dim iYearCurrent As Integer
        Dim i As Integer, fLogTotal As Double, fCitationMeanGeometric As Double
        Dim iPublished As Integer

        iYearStart = 1
        iIndexHere = iIndexYearSorted(iYearStart)
        iYearCurrent = iYear(iIndexHere)
        ' Starts the first year with its first record already counted, matching the seed position
        ' in the index.
        iPublished = 1
        fLogTotal = Math.Log(iCitationCount(iIndexHere) + 1)
        For iYearSort = 2 To iRecordCount
            iIndexHere = iIndexYearSorted(iYearSort)
            If iYearCurrent <> iYear(iIndexHere) Then
                'finished year
                fCitationMeanGeometric = Math.Exp(fLogTotal / iPublished) - 1
                For i = iYearStart To iYearSort - 1
                    fgMNCS(iIndexYearSorted(i)) = iCitationCount(iIndexYearSorted(i)) / fCitationMeanGeometric
                Next i
                'start new year count
                iPublished = 0
                iYearStart = iYearSort
                iYearCurrent = iYear(iIndexHere)
                fLogTotal = 0
            End If
            iPublished += 1
            fLogTotal += Math.Log(iCitationCount(iIndexHere) + 1)
        Next iYearSort
        fCitationMeanGeometric = Math.Exp(fLogTotal / iPublished) - 1
        'last years data
        For i = iYearStart To iRecordCount
            fgMNCS(iIndexYearSorted(i)) = iCitationCount(iIndexYearSorted(i)) / fCitationMeanGeometric
        Next i
    End Sub
    ''' <summary>
    ''' Maps a fixed list of exact variant journal titles to one form each. Canonical names and any
    ''' unlisted text leave sJournalName unchanged.
    ''' </summary>
    Public Sub JournalNameMedicalAbbreviationsStandardise(ByRef sJournalName As String)
        Select Case sJournalName
            Case "New England Journal of Medicine"
                Exit Sub
            Case "NEJM", "N Engl J Med", "The New England journal of medicine"
                sJournalName = "New England Journal of Medicine"
                Exit Sub
            Case "JAMA - Journal of the American Medical Association"
                Exit Sub
            Case "JAMA", "JAMA : the journal of the American Medical Association"
                sJournalName = "JAMA - Journal of the American Medical Association"
                Exit Sub
            Case "Lancet"
                Exit Sub
            Case "Lancet (London, England)", "The Lancet"
                sJournalName = "Lancet"
                Exit Sub
            Case "BMJ"
                Exit Sub
            Case "BMJ (Clinical research ed.)", "BMJ (Online)"
                sJournalName = "BMJ"
                Exit Sub
        End Select
        Exit Sub
    End Sub
    ''' <summary>
    ''' Normalises a copy of one AllData file's values by its world group. It writes each row's set,
    ''' group, raw value and normalised value in file order.
    ''' </summary>
    Public Sub AddMNCSValuesToAllDataFile(ByRef sAllDataFile As String, ByRef sSaveFilename As String)
        Dim iMax As Integer = 100000
        Dim fRawData(iMax) As Double, iDataGroup(iMax) As Integer, iDataCount As Integer, iDataSet(iMax) As Integer
        Dim iGroupCount As Integer, sGroupName(1000) As String, iSetCount As Integer, sSetName(1000) As String
        Dim i As Integer
        Dim fRawDataMNCS As Double()
        Dim swOut As System.IO.StreamWriter


        ' The arrays and iMax are passed ByRef, so the reader may replace them with doubled arrays
        ' and raise iMax.
        ReadAllDataReportFile(sAllDataFile, fRawData, iDataGroup, iDataSet, iDataCount, iMax, sGroupName, iGroupCount, sSetName, iSetCount)
        ' Copied so the raw column can still be written after normalisation changes the values in
        ' place.
        ReDim fRawDataMNCS(0 To iDataCount + 1)
        For i = 1 To iDataCount
            fRawDataMNCS(i) = fRawData(i)
        Next i
        ' If no world group is found, the copy stays unnormalised and the raw values are written
        ' twice.
        MNCSNormaliseData(fRawDataMNCS, iDataGroup, iDataSet, 1, iDataCount, sGroupName, iGroupCount, sSetName, iSetCount, sAllDataFile)
        swOut = New System.IO.StreamWriter(sSaveFilename)
        swOut.WriteLine("Set" & vbTab & "Group" & vbTab & "RawData" & vbTab & "RawDataMNCS")
        For i = 1 To iDataCount
            swOut.WriteLine(sSetName(iDataSet(i)) & vbTab & sGroupName(iDataGroup(i)) & vbTab & Format(fRawData(i), "0") & vbTab & Format(fRawDataMNCS(i), "0.000000"))
        Next i
        swOut.Close()

        Exit Sub
    End Sub
    ''' <summary>
    ''' Reads every AllData file in sFolder into one shared set of arrays and normalises each file's
    ''' rows separately. It then writes one row per group name with a bootstrap mean and interval
    ''' across all files.
    ''' </summary>
    Public Sub CalculateMNCSBootstrap(ByRef sFolder As String, ByRef sSaveFilename As String)
        Dim sFiles() As String
        Dim iMax As Integer = 100000
        Dim fRawData(iMax) As Double, iDataGroup(iMax) As Integer, iDataCount As Integer, iDataSet(iMax) As Integer
        ' Group names fit only at indices 1 to 1000, because ReadAllDataReportFile does not enlarge
        ' this array.
        Dim iGroupCount As Integer, sGroupName(1000) As String, iSetCount As Integer, sSetName(1000) As String
        Dim i As Integer
        Dim iSetStart As Integer

        Dim fGroupMean() As Double, fGroupLower95() As Double, fGroupUpper95() As Double, iGroupSampleSize() As Integer
        Dim swOut As System.IO.StreamWriter

        ' GetFiles searches only the top level of sFolder, not its subfolders.
        sFiles = System.IO.Directory.GetFiles(sFolder, "* AllData.txt")
        If UBound(sFiles) < 0 Then
            MsgBox("No * AllData.txt files found in " & sFolder)
            Exit Sub
        End If
        For i = 0 To UBound(sFiles)
            ' Records where this file's rows will begin, so normalisation below touches only the
            ' rows just appended.
            iSetStart = iDataCount + 1
            ReadAllDataReportFile(sFiles(i), fRawData, iDataGroup, iDataSet, iDataCount, iMax, sGroupName, iGroupCount, sSetName, iSetCount)
            ' Group and set names accumulate across files, so a name seen in two files shares one
            ' index. The world group is chosen among all names seen so far.
            MNCSNormaliseData(fRawData, iDataGroup, iDataSet, iSetStart, iDataCount, sGroupName, iGroupCount, sSetName, iSetCount, sFiles(i))
        Next i

        ReDim fGroupMean(0 To iGroupCount)
        ReDim fGroupLower95(0 To iGroupCount)
        ReDim fGroupUpper95(0 To iGroupCount)
        ReDim iGroupSampleSize(0 To iGroupCount)

        ' Values made NaN by normalisation are left out of each group's count and interval.
        CalculateMeanAndBootStrapConfidenceIntervalsForEachGroup(fRawData, iDataGroup, iDataCount, iGroupCount, fGroupMean, fGroupLower95, fGroupUpper95, iGroupSampleSize)
        swOut = New System.IO.StreamWriter(sSaveFilename)
        swOut.WriteLine("Group" & vbTab & "MNCS_Mean" & vbTab & "MNCS_Lower95" & vbTab & "MNCS_Upper95" & vbTab & "MNCS_N")
        For i = 1 To iGroupCount
            swOut.WriteLine(sGroupName(i) & vbTab & Format(fGroupMean(i), "0.000") & vbTab & Format(fGroupLower95(i), "0.000") & vbTab & Format(fGroupUpper95(i), "0.000") & vbTab & iGroupSampleSize(i))
        Next i
        swOut.Close()

        Exit Sub
    End Sub
    ''' <summary>
    ''' Appends one value per non-blank line, using column 0 as the set name and column 1 as the
    ''' group name. Each name is mapped to a 1-based index in its name table, and a new index is
    ''' added on first sight.
    ''' </summary>
    Private Sub ReadAllDataReportFile(ByRef sFile As String, ByRef fData() As Double, ByRef iDataGroup() As Integer, ByRef iDataSet() As Integer, ByRef iDataCount As Integer, ByRef iDataMax As Integer, ByRef sGroupName() As String, ByRef iGroupCount As Integer, ByRef sSetName() As String, ByRef iSetCount As Integer)
        'data output uses groups by configuration
        Dim srIN As New System.IO.StreamReader(sFile), s As String, sRecord() As String
        Dim i As Integer, j As Integer, bFound As Boolean
        Dim iCurrentGroup As Integer, iCurrentSet As Integer
        Dim bURLCount As Boolean = False
        ' The Finally closes the reader even when a short row throws. The exception still reaches
        ' the caller.
        Try
        'read header line to check for URLCount
        s = srIN.ReadLine
        ' A header naming UniqueURLCount anywhere after position 0 switches the value column from
        ' 2 to 3.
        If s = "" = False Then
            If s.IndexOf("UniqueURLCount") > 0 Then bURLCount = True
            s = srIN.ReadLine
        End If
        While s Is Nothing = False
            If s = "" = False Then
                sRecord = s.Split(vbTab)
                'identify group
                bFound = False
                ' Linear search, so the first group with an equal name wins. After Exit For, i
                ' holds that match.
                For i = 1 To iGroupCount
                    If sGroupName(i) = sRecord(1) Then
                        bFound = True
                        Exit For
                    End If
                Next i
                If bFound = False Then
                    iGroupCount += 1
                    sGroupName(iGroupCount) = sRecord(1)
                    i = iGroupCount
                End If
                iCurrentGroup = i
                'identify set
                bFound = False
                For j = 1 To iSetCount
                    If sSetName(j) = sRecord(0) Then
                        bFound = True
                        Exit For
                    End If
                Next j
                If bFound = False Then
                    iSetCount += 1
                    sSetName(iSetCount) = sRecord(0)
                    j = iSetCount
                End If
                iCurrentSet = j
            'check data storage max
            If iDataCount = iDataMax Then
                iDataMax *= 2
                ReDim Preserve fData(0 To iDataMax), iDataGroup(0 To iDataMax), iDataSet(0 To iDataMax)
            End If
            iDataCount += 1
            If bURLCount Then
                fData(iDataCount) = Val(sRecord(3))
            Else
                fData(iDataCount) = Val(sRecord(2))
            End If
            iDataGroup(iDataCount) = iCurrentGroup
            iDataSet(iDataCount) = iCurrentSet
            End If
            s = srIN.ReadLine
        End While
        Finally
        srIN.Close()
        End Try
        Return
    End Sub
    ''' <summary>
    ''' Divides each set's rows in the range iDataStart to iDataEnd by the mean of that set's
    ''' world-group values. All groups are scaled, including world, so the world rows then average
    ''' 1.
    ''' </summary>
    Private Sub MNCSNormaliseData(ByRef fData() As Double, ByRef iDataGroup() As Integer, ByRef iDataSet() As Integer, iDataStart As Integer, iDataEnd As Integer, ByRef sGroupName() As String, iGroupCount As Integer, ByRef sSetName() As String, iSetCount As Integer, ByRef sFileName As String)
        Dim i As Integer, j As Integer, iWorldGroup As Integer
        Dim fTot As Double, fMean As Double, [iN] As Integer

        For iWorldGroup = 1 To iGroupCount
            ' Picks the first group whose name contains "world_" anywhere or starts with "world".
            If (sGroupName(iWorldGroup).IndexOf("world_") >= 0 OrElse (sGroupName(iWorldGroup).IndexOf("world") = 0)) Then Exit For
        Next iWorldGroup
        ' The For loop ends one past iGroupCount when nothing matched, and that is how a missing
        ' world group is detected.
        If iWorldGroup > iGroupCount Then
            MsgBox("Error - can't find world group in file! Not normalising " & sFileName)
            Exit Sub
        End If
        'get sum and N for world group
        For j = 1 To iSetCount
            ' Only rows inside the given range count, so rows from earlier files in a shared array
            ' are not rescaled.
            fTot = 0
            [iN] = 0
            For i = iDataStart To iDataEnd
                If iDataSet(i) = j Then
                    If iDataGroup(i) = iWorldGroup Then
                        [iN] += 1
                        fTot += fData(i)
                    End If
                End If
            Next i
            ' A set with no world rows in range keeps its raw values, unscaled.
            If [iN] = 0 Then
                'skip dataset as no world data
                Continue For
            End If
            ' A zero world total would mean division by zero, so every row of that set in range,
            ' in every group, becomes NaN.
            If fTot = 0 Then
                'can't normalise - ALL data are 0 in world data
                For i = iDataStart To iDataEnd
                    If iDataSet(i) = j Then
                        fData(i) = Double.NaN
                    End If
                Next i
                Continue For
            End If
            'normalise dataset by mean world
            fMean = fTot / [iN]
            For i = iDataStart To iDataEnd
                If iDataSet(i) = j Then
                    fData(i) = fData(i) / fMean
                End If
            Next i
        Next j
    End Sub
    ''' <summary>
    ''' For each group, gathers its non-NaN values into slots 1 to n of a shared buffer. It records
    ''' n as the sample size and passes the buffer and n to the bootstrap routine with 0.05 and
    ''' 10000.
    ''' </summary>
    Public Sub CalculateMeanAndBootStrapConfidenceIntervalsForEachGroup(ByRef fData() As Double, ByRef iDataGroup() As Integer, iDataCount As Integer, iGroupCount As Integer, ByRef fMean() As Double, ByRef fLower95() As Double, ByRef fUpper95() As Double, ByRef iSampleSize() As Integer)

        'calculates confidence interval for groups with no NaNs
        Dim fGroupData() As Double
        Dim i As Integer, iGroup As Integer, [iN] As Integer


        ' Sized for the case where every row belongs to one group. The buffer is reused for each
        ' group, and only the first n slots are passed on.
        ReDim fGroupData(0 To iDataCount)
        For iGroup = 1 To iGroupCount
            [iN] = 0
            For i = 1 To iDataCount
                If iDataGroup(i) = iGroup Then
                    ' NaN rows are dropped one by one, so a group with some NaNs still gets an
                    ' interval from its remaining values.
                    If Double.IsNaN(fData(i)) = False Then
                        [iN] += 1
                        fGroupData([iN]) = fData(i)
                    End If
                End If
            Next i
            ' A group whose values are all NaN gets a sample size of 0, and 0 is passed to the
            ' bootstrap call.
            iSampleSize(iGroup) = [iN]
            BootStrapMeanConfidenceInterval(fGroupData, [iN], 0.05, 10000, fMean(iGroup), fLower95(iGroup), fUpper95(iGroup))

        Next iGroup
    End Sub
    ''' <summary>
    ''' Unlike the full parsers, this does not clear sDOI or sPubMedID first, so an ID that is not
    ''' found keeps the caller's previous value.
    ''' </summary>
    Public Sub ParseReferenceForIDs(ByRef sReference As String, ByRef sDOI As String, ByRef sPubMedID As String)
        SetPubMedID(sReference, sPubMedID)
        SetDOI(sReference, sDOI)

        Exit Sub
    End Sub
    ''' <summary>
    ''' Any style other than 1 or 2 leaves all output arguments untouched.
    ''' </summary>
    Public Sub ParseReference(ByRef sReference As String, iStyle As Integer, ByRef sAuthors As String, ByRef sPubYear As String, ByRef sTitle As String, ByRef sSource As String, ByRef sVolume As String, ByRef sPartPages As String, ByRef sDOI As String, ByRef sPubMedID As String)

        Select Case iStyle
            Case 1
                ParseReferenceStyle1(sReference, sAuthors, sPubYear, sTitle, sSource, sVolume, sPartPages, sDOI, sPubMedID)
            Case 2
                ParseReferenceStyle2(sReference, sAuthors, sPubYear, sTitle, sSource, sVolume, sPartPages, sDOI, sPubMedID)
        End Select

        Exit Sub
    End Sub
    ''' <summary>
    ''' Expects a layout such as "Smith J &lt;i&gt;Title&lt;/i&gt; Nature 512 (2014):123-5". Authors
    ''' are the text before "&lt;i&gt;", the title is inside the tags, and the year is in the last
    ''' parentheses. The source and volume lie between them, and the pages follow the colon.
    ''' </summary>
    Private Sub ParseReferenceStyle1(ByRef sReference As String, ByRef sAuthors As String, ByRef sPubYear As String, ByRef sTitle As String, ByRef sSource As String, ByRef sVolume As String, ByRef sPartPages As String, ByRef sDOI As String, ByRef sPubMedID As String)
        'for references with a pubyear and associated volume

        Dim i As Integer, j As Integer, k As Integer, m As Integer

        sAuthors = ""
        sPubYear = ""
        sTitle = ""
        sSource = ""
        sVolume = ""
        sPartPages = ""
        sDOI = ""
        sPubMedID = ""

        'title
        i = sReference.IndexOf("<i>")
        ' A "<i>" at position 0 is ignored, as is a missing one. Authors keep the trailing space
        ' before the tag.
        If i > 0 Then j = sReference.IndexOf("</i>", i)
        If i > 0 Then
            sAuthors = sReference.Substring(0, i)
            If j > 0 Then
                i += 3
                sTitle = sReference.Substring(i, j - i)
            End If
        End If
        'pubyear
        i = sReference.LastIndexOf(")")
        ' k defaults to 0, so with no ")" the year and source steps below are skipped.
        If i > 0 Then k = sReference.LastIndexOf("(", i)
        If ((k > 0) And (i > k)) Then
            sPubYear = sReference.Substring(k + 1, i - k - 1)
        End If
        'Source
        If ((j > 0) And (k > j)) Then
            ' Moves past "</i>". In the example the source is "Nature 512", which is then split
            ' into source and volume.
            j += 4
            sSource = sReference.Substring(j, k - j).Trim
            'Volume
            If sSource.IndexOf(":") < 0 Then
                'not a volume to part pages
                m = sSource.LastIndexOf(" ")
                ' The last word becomes the volume only if Val reads it as positive: "Nature 512"
                ' gives volume "512" and source "Nature".
                If m > 0 Then
                    Dim s As String = sSource.Substring(m + 1)
                    Try
                        If Val(s) > 0 Then
                            sVolume = s
                            sSource = sSource.Substring(0, m)
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
        End If
        'partpages
        If i > 0 Then
            ' i still holds the last ")". The pages run from the next colon to the end and keep
            ' the colon: "(2014):123-5." gives ":123-5.".
            j = sReference.IndexOf(":", i)
            If ((j > 0) And (j < sReference.Length)) Then
                sPartPages = sReference.Substring(j)
            End If
        End If

        ' IDs are searched over the whole reference, whatever layout matched.
        SetPubMedID(sReference, sPubMedID)
        SetDOI(sReference, sDOI)

        Exit Sub
    End Sub
    ''' <summary>
    ''' Expects "Smith J, Lee K. Trial of Y. &lt;i&gt;Lancet&lt;/i&gt;. 2010;375:100-8.". That gives
    ''' authors up to the first ".", title "Trial of Y.", source "Lancet", year "2010", volume "375"
    ''' and pages "100-8".
    ''' </summary>
    Private Sub ParseReferenceStyle2(ByRef sReference As String, ByRef sAuthors As String, ByRef sPubYear As String, ByRef sTitle As String, ByRef sSource As String, ByRef sVolume As String, ByRef sPartPages As String, ByRef sDOI As String, ByRef sPubMedID As String)
        'for references with a pubyear, followed by volume and pages

        Dim i As Integer, j As Integer, k As Integer, m As Integer, n As Integer

        sAuthors = ""
        sPubYear = ""
        sTitle = ""
        sSource = ""
        sVolume = ""
        sPartPages = ""
        sDOI = ""
        sPubMedID = ""

        ' The authors end at the first "." in the string. Only when there is none do they end at
        ' the first ":".
        i = sReference.IndexOf(".")
        If i > 0 Then
            sAuthors = sReference.Substring(0, i)
        Else
            'up to colon if no "."
            j = sReference.IndexOf(":")
            If j > 0 Then sAuthors = sReference.Substring(0, j)
        End If
        'source
        j = sReference.IndexOf("<i>")
        ' k stays 0 when "<i>" is missing or at position 0, which disables the source, year,
        ' volume and pages steps.
        If j > 0 Then k = sReference.IndexOf("</i>", j)
        If k > 0 Then sSource = sReference.Substring(j + 3, k - j - 3)
        'pubyear
        If k > 0 Then
            ' Steps past "</i>", then past one "." that follows it at once, so the year starts
            ' after "<i>Lancet</i>.".
            k += 4
            'check for a following "."
            If sReference.IndexOf(".", k) = k Then k += 1
            ' m marks the ";" ending the year and is reused below as the start of the volume. With
            ' no ";" the year ends at a comma instead, and the volume and pages are skipped.
            m = sReference.IndexOf(";", k)
            If m > 0 Then
                sPubYear = sReference.Substring(k, m - k).Trim
            Else
                'check for comma after year
                n = sReference.IndexOf(",", k)
                If n > 0 Then sPubYear = sReference.Substring(k, n - k).Trim
            End If
        End If
        'title
        If ((i > 0) And (j > i)) Then
            ' When "<i>" comes after the first ".", the title is everything between them, trimmed,
            ' and keeps its own closing period.
            sTitle = (sReference.Substring(i + 1, j - i - 1)).Trim
        Else
            If i > 0 Then
                ' With no usable "<i>" position, the title runs from the first "." to the next
                ' one.
                j = sReference.IndexOf(".", i + 1)
                If j > 0 Then sTitle = (sReference.Substring(i + 1, j - i - 1)).Trim
            End If
        End If

        If m > 0 Then
            'volume
            j = sReference.IndexOf(":", m)
            ' The volume lies between ";" and the next ":", and the pages run from that ":" to the
            ' next ".".
            If j > 0 Then
                sVolume = (sReference.Substring(m + 1, j - m - 1)).Trim
                'part pages
                k = sReference.IndexOf(".", j)
                If k > 0 Then sPartPages = (sReference.Substring(j + 1, k - j - 1)).Trim
            End If
        End If

        SetPubMedID(sReference, sPubMedID)
        SetDOI(sReference, sDOI)

        Exit Sub
    End Sub
    ''' <summary>
    ''' Tries "[PubMed 12345]" first and falls back to "PMID:". It only assigns sPubMedID when a
    ''' pattern is found, so otherwise the incoming value is kept.
    ''' </summary>
    Private Sub SetPubMedID(ByRef sReference As String, ByRef sPubMedID As String)

        Dim i As Integer, j As Integer

        'PubMedID
        'check for [PubMed sPubMedID]
        i = sReference.IndexOf("[PubMed ")
        If i >= 0 Then
            i += 8
            j = sReference.IndexOf("]", i)
            ' A "[PubMed " with no closing "]" leaves sPubMedID unchanged.
            If j < 0 Then Exit Sub
            sPubMedID = sReference.Substring(i, j - i).Trim
        Else
            'check for PMID: sPubMedID XXX
            i = sReference.IndexOf("PMID:")
            If i >= 0 Then
                i += 5
                ' Example: "PMID: 12345. doi:..." gives "12345. doi:..." here, which is cut at the
                ' first space and has its dots trimmed to "12345". With no space after it, the
                ' whole trimmed remainder is kept.
                sPubMedID = sReference.Substring(i).Trim
                j = sPubMedID.IndexOf(" ")
                If j > 0 Then
                    sPubMedID = sPubMedID.Substring(0, j).Trim("."c)
                End If
            End If
        End If

        Exit Sub
    End Sub
    ''' <summary>
    ''' Takes the text after "doi:" up to the first space. It only assigns sDOI when at least seven
    ''' characters follow "doi:".
    ''' </summary>
    Private Sub SetDOI(ByRef sReference As String, ByRef sDOI As String)

        Dim i As Integer, j As Integer

        'doi
        'check for doi:XXX
        i = sReference.IndexOf("doi:")
        If i < 0 Then Exit Sub
        i += 4
        ' After the +4, i must leave at least 7 characters to the end of the string, or sDOI keeps
        ' its incoming value.
        If i > (sReference.Length - 7) Then Exit Sub
        sDOI = sReference.Substring(i).Trim
        j = sDOI.IndexOf(" ")
        ' Example: "doi:10.1000/xyz. PMID..." gives "10.1000/xyz." here. The Trim that follows
        ' removes dots at both ends, giving "10.1000/xyz".
        If j > 0 Then sDOI = sDOI.Substring(0, j)
        'remove trailing ".", as trying to remove within doi is risky.
        sDOI = sDOI.Trim("."c)

        Exit Sub
    End Sub
End Module
