' Batch routines that read tab-delimited or text exports and write tab-delimited summaries for
' bibliometric tests. One path scans *AllData.txt reports and cuts their rows into runs that share
' a key, or a label and year. It splits each large enough run at random into two parts and counts
' how often a mean-log-citation ratio from part 2 falls inside a confidence interval built from
' part 1. Another path counts, by year gap, how often a later year's proportion lies inside an
' earlier year's 95% interval, then pools those rows into a second file. The rest build a
' year-by-file table from title/count pairs and walk a RePEc folder tree with shared arrays and
' one writer.
Imports System.Text

Partial Module WoSandScopus

    ''' <summary>
    ''' Uses one StreamWriter for all files, so every report adds a single row under one heading.
    ''' The form caption shows the zero-based index of the current file against the total.
    ''' </summary>
    Public Sub CalculateAndAssessMNLCSsplitsAllFiles(ByRef sFolder As String, ByVal bSplitProportion As Double, ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim sFiles() As String = System.IO.Directory.GetFiles(sFolder, "*AllData.txt")
        ' GetFiles returns an empty array when nothing in the top folder matches, which gives
        ' UBound -1, so no output file is created.
        If UBound(sFiles) < 0 Then
            MsgBox("No *AllData.txt files found in " & sFolder)
            Exit Sub
        End If
        Dim swOut As New System.IO.StreamWriter(sSaveFile)
        swOut.WriteLine("File" & vbTab & "InCi" & vbTab & "TotalTests" & vbTab & "InCi/TotalTests")
        Dim iCount As Integer

        For iCount = 0 To UBound(sFiles)
            frmSearch.Text = CStr(iCount) & "/" & CStr(UBound(sFiles) + 1) & " " & sFiles(iCount)
            ' DoEvents lets the caption repaint and the form respond between files.
            System.Windows.Forms.Application.DoEvents()
            Call CalculateAndAssessMNLCSsplits(sFiles(iCount), bSplitProportion, swOut)
        Next
        swOut.Close()
    End Sub

    ''' <summary>
    ''' Loads one report through ReadAllDataReportFile, then walks its rows in stored order and
    ''' treats each run of consecutive rows as one unit. A row stays in the run while its key equals
    ''' the key of the run's first row, or maps to the same label and year. Rows with doc type code
    ''' 1 go to one array and all others to a second. A run is tested only when the second array
    ''' holds at least 74 values. The output row holds file, hits, tests and hit rate.
    ''' </summary>
    Public Sub CalculateAndAssessMNLCSsplits(ByRef sFile As String, bSplitProportion As Double, ByRef swOut As System.IO.StreamWriter)
        ' MAX_ARTS is passed to the reader as the capacity of the row arrays, which run
        ' 0..MAX_ARTS.
        Dim MAX_ARTS As Integer = 1000000
        Dim fCitationArray(MAX_ARTS) As Double
        Dim iPreviousCitationProgAndRankingRealKey(MAX_ARTS) As Integer
        Dim iPreviousCitationPubRealKey As Integer
        Dim iPreviousCitationArticleCount As Integer
        Dim iPreviousCitationDocTypeCode(MAX_ARTS) As Integer
        Dim iPreviousCitationDocTypes As Integer
        Dim asPreviousCitationDocTypes(1000) As String
        Dim sPreviousCitationOrderDocTypesByPaper(100000) As String

        Call ReadAllDataReportFile(sFile, fCitationArray, iPreviousCitationDocTypeCode, iPreviousCitationProgAndRankingRealKey, iPreviousCitationPubRealKey, MAX_ARTS, asPreviousCitationDocTypes, iPreviousCitationDocTypes, sPreviousCitationOrderDocTypesByPaper, iPreviousCitationArticleCount)

        Dim sLabel() As String
        Dim iYear() As Integer
        ' Label and year are indexed by the article number held in the key array, so both are
        ' sized to the article count.
        ReDim sLabel(iPreviousCitationArticleCount + 1)
        ReDim iYear(iPreviousCitationArticleCount + 1)

        Dim iCount As Integer
        Dim iPos As Integer
        For iCount = 1 To iPreviousCitationArticleCount
            ' Each article entry must contain a space followed by at least four characters. The
            ' text before the first space is the label and the next four characters are the year,
            ' so "A 2015 x" gives label "A" and year 2015, while Val gives 0 for non-numeric
            ' years.
            iPos = sPreviousCitationOrderDocTypesByPaper(iCount).IndexOf(" ")
            sLabel(iCount) = sPreviousCitationOrderDocTypesByPaper(iCount).Substring(0, iPos)
            iYear(iCount) = CInt(Val(sPreviousCitationOrderDocTypesByPaper(iCount).Substring(iPos + 1, 4)))
        Next

        Dim fCitationsWorld() As Double, fCitationsGroup() As Double
        Dim iCurrentWorldCount, iCurrentGroupCount As Integer
        Dim iWorldCount, iHitCount As Integer
        ReDim fCitationsWorld(MAX_ARTS)
        ReDim fCitationsGroup(MAX_ARTS)
        Dim iPos2 As Integer
        ' iPos2 marks the first row of the current run. Starting at 1 makes row 1 match itself, so
        ' it joins a run whose counts start at zero.
        iPos2 = 1
        For iCount = 1 To iPreviousCitationPubRealKey
            ' Membership is judged against the run's first row, not the previous row, so a chain
            ' of rows cannot drift to a different label or year.
            If iPreviousCitationProgAndRankingRealKey(iCount) = iPreviousCitationProgAndRankingRealKey(iPos2) OrElse (sLabel(iPreviousCitationProgAndRankingRealKey(iCount)) = sLabel(iPreviousCitationProgAndRankingRealKey(iPos2)) AndAlso iYear(iPreviousCitationProgAndRankingRealKey(iCount)) = iYear(iPreviousCitationProgAndRankingRealKey(iPos2))) Then
                If iPreviousCitationDocTypeCode(iCount) = 1 Then
                    iCurrentGroupCount += 1
                    fCitationsGroup(iCurrentGroupCount) = fCitationArray(iCount)
                Else
                    iCurrentWorldCount += 1
                    fCitationsWorld(iCurrentWorldCount) = fCitationArray(iCount)
                End If
            Else
                ' A run closes when a row fails the match. iWorldCount counts assessed runs, not
                ' rows.
                If iCurrentWorldCount >= 74 Then
                    iWorldCount += 1
                    ' The type-1 array and count are passed first, so inside
                    ' b_MNLCSPart2InCIForPart1 they arrive in the parameters named for the world
                    ' set, and the other rows arrive in those named for the group.
                    If b_MNLCSPart2InCIForPart1(fCitationsGroup, iCurrentGroupCount, fCitationsWorld, iCurrentWorldCount, bSplitProportion) Then iHitCount += 1
                End If
                ' The row that broke the run seeds the next one. Its citation goes to index 1 of
                ' its array and the other count is cleared; older values past the new counts are
                ' overwritten as the run grows.
                If iPreviousCitationDocTypeCode(iCount) = 1 Then
                    iCurrentWorldCount = 0
                    iCurrentGroupCount = 1
                    fCitationsGroup(iCurrentGroupCount) = fCitationArray(iCount)
                Else
                    iCurrentGroupCount = 0
                    iCurrentWorldCount = 1
                    fCitationsWorld(iCurrentWorldCount) = fCitationArray(iCount)
                End If
                ' The new run's first row becomes the reference for later matches.
                iPos2 = iCount
            End If

        Next iCount
        ' The last run has no following row to close it, so it is assessed here with the same
        ' threshold.
        If iCurrentWorldCount >= 74 Then
            iWorldCount += 1
            If b_MNLCSPart2InCIForPart1(fCitationsGroup, iCurrentGroupCount, fCitationsWorld, iCurrentWorldCount, bSplitProportion) Then iHitCount += 1
        End If

        ' The hit rate is written to four decimals; for example, 45 hits out of 50 tests gives
        ' 0.9000.
        swOut.WriteLine(sFile & vbTab & CStr(iHitCount) & vbTab & CStr(iWorldCount) & vbTab & Format(iHitCount / iWorldCount, "0.0000"))

    End Sub


    ''' <summary>
    ''' Shuffles each of the two sets and cuts each at the given proportion into part 1 (the first
    ''' shuffled positions) and part 2 (the rest). The score is the mean of ln(1+citations) over the
    ''' second set's part 2, divided by the same mean over part 2 of both sets pooled. The interval
    ''' comes from Stats.ConfidenceIntervalForSampleQuotient at 0.05, using part-1 means and
    ''' standard deviations built the same way. Returns True when the score is at least the lower
    ''' bound and below the upper bound.
    ''' </summary>
    Public Function b_MNLCSPart2InCIForPart1(ByRef fCitationsWorld() As Double, iCurrentWorldCount As Integer, ByRef fCitationsGroup() As Double, iCurrentGroupCount As Integer, fSplitProportion As Double) As Boolean
        Dim iSplitCount, iGroupSplitCount As Integer
        ' CInt rounds halves to the nearest even integer. With 75 values and proportion 0.5, 37.5
        ' becomes 38, so part 1 has 38 values and part 2 has 37; with 74 values, both parts get
        ' 37.
        iSplitCount = CInt(iCurrentWorldCount * fSplitProportion)
        iGroupSplitCount = CInt(iCurrentGroupCount * fSplitProportion)
        Dim iGroupScrambledPositions() As Integer
        Dim iWorldScrambledPositions() As Integer
        Dim fGroupRandomNumbers() As Double
        Dim fWorldRandomNumbers() As Double
        Dim iCount As Integer
        ' Arrays are 1-based to match the citation arrays, leaving index 0 unused.
        ReDim iWorldScrambledPositions(iCurrentWorldCount)
        ReDim iGroupScrambledPositions(iCurrentGroupCount)
        ReDim fGroupRandomNumbers(iCurrentGroupCount)
        ReDim fWorldRandomNumbers(iCurrentWorldCount)
        'Scramble the arts
        For iCount = 1 To iCurrentWorldCount
            iWorldScrambledPositions(iCount) = iCount
            ' Each position gets a Rnd() key, and both arrays are handed to
            ' Sort.QuickSortDoubleViaIndex over 1..n. The positions array is then read as the
            ' shuffled order of articles.
            fWorldRandomNumbers(iCount) = Rnd()
        Next iCount
        Call Sort.QuickSortDoubleViaIndex(fWorldRandomNumbers, iWorldScrambledPositions, 1, iCurrentWorldCount)
        For iCount = 1 To iCurrentGroupCount
            iGroupScrambledPositions(iCount) = iCount
            fGroupRandomNumbers(iCount) = Rnd()
        Next iCount
        Call Sort.QuickSortDoubleViaIndex(fGroupRandomNumbers, iGroupScrambledPositions, 1, iCurrentGroupCount)
        'Calculate the citations of MNLCS group
        Dim fMNLCSSumLnCitationsGroup As Double
        ' Part 2 of the second set runs from position iGroupSplitCount+1 to the end. Adding 1
        ' before the log keeps uncited articles at ln(1) = 0.
        For iCount = iGroupSplitCount + 1 To iCurrentGroupCount
            fMNLCSSumLnCitationsGroup += Math.Log(1 + fCitationsGroup(iGroupScrambledPositions(iCount)))
        Next iCount
        Dim fMNLCSMeanLnCitationsGroup As Double
        ' The sum is divided by the size of part 2; for example, 20 values at proportion 0.5 leave
        ' 10 values in the sum and a divisor of 10.
        fMNLCSMeanLnCitationsGroup = fMNLCSSumLnCitationsGroup / (iCurrentGroupCount - iGroupSplitCount)
        'Calculate the MNLCS for part 2
        Dim fMNLCSSumLnCitations As Double
        For iCount = iSplitCount + 1 To iCurrentWorldCount
            fMNLCSSumLnCitations += Math.Log(1 + fCitationsWorld(iWorldScrambledPositions(iCount)))
        Next iCount
        Dim fMNLCSMeanLnCitations As Double
        ' The reference mean pools part 2 of both sets, so the second set's own part-2 values are
        ' in the denominator. For example, sums of 12 over 10 values and 30 over 40 values give 42
        ' / 50 = 0.84.
        fMNLCSMeanLnCitations = (fMNLCSSumLnCitationsGroup + fMNLCSSumLnCitations) / (iCurrentWorldCount - iSplitCount + iCurrentGroupCount - iGroupSplitCount)
        Dim fMNLCScomparisonScore As Double
        ' With the numbers above, the second set's mean 1.2 divided by 0.84 gives a score of about
        ' 1.4286.
        fMNLCScomparisonScore = fMNLCSMeanLnCitationsGroup / fMNLCSMeanLnCitations
        'Calculate the 95% CI for Part 1
        Dim fCitationAsLnArray() As Double
        Dim fGroupCitationsAsLnArray() As Double
        ' Part 1 mirrors part 2. The pooled array holds the first set's part-1 logs at
        ' 1..iSplitCount followed by the second set's part-1 logs, while fGroupCitationsAsLnArray
        ' holds only the latter. The interval is therefore for the same kind of quotient as the
        ' score.
        ReDim fCitationAsLnArray(iSplitCount + iGroupSplitCount)
        ReDim fGroupCitationsAsLnArray(iGroupSplitCount)
        For iCount = 1 To iSplitCount
            fCitationAsLnArray(iCount) = Math.Log(1 + fCitationsWorld(iWorldScrambledPositions(iCount)))
        Next iCount
        For iCount = 1 To iGroupSplitCount
            fGroupCitationsAsLnArray(iCount) = Math.Log(1 + fCitationsGroup(iGroupScrambledPositions(iCount)))
            fCitationAsLnArray(iSplitCount + iCount) = fGroupCitationsAsLnArray(iCount)
        Next
        Dim f_GroupMean As Double
        Dim f_GroupStandardDeviation As Double
        Dim f_WorldMean As Double
        Dim f_WorldStandardDeviation As Double
        f_GroupMean = Stats.f_SampleMean(fGroupCitationsAsLnArray, 1, iGroupSplitCount)
        f_GroupStandardDeviation = Stats.f_SampleStandardDeviation(fGroupCitationsAsLnArray, f_GroupMean, 1, iGroupSplitCount)
        f_WorldMean = Stats.f_SampleMean(fCitationAsLnArray, 1, iSplitCount + iGroupSplitCount)
        f_WorldStandardDeviation = Stats.f_SampleStandardDeviation(fCitationAsLnArray, f_WorldMean, 1, iSplitCount + iGroupSplitCount)
        Dim f_LowerCI, f_UpperCI As Double
        ' Each mean, standard deviation and sample size is passed, with 0.05 as the level for a
        ' 95% interval; the bounds are read from f_LowerCI and f_UpperCI afterwards.
        Call Stats.ConfidenceIntervalForSampleQuotient(f_GroupMean, f_GroupStandardDeviation, iGroupSplitCount, f_WorldMean, f_WorldStandardDeviation, iSplitCount + iGroupSplitCount, 0.05, f_LowerCI, f_UpperCI)
        ' The lower bound is inclusive and the upper bound exclusive.
        If fMNLCScomparisonScore >= f_LowerCI AndAlso fMNLCScomparisonScore < f_UpperCI Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reads rows in which each group/journal pair occupies a contiguous block. For every pair of
    ''' rows within a block, it counts a test at their year gap, and a hit when the later row's
    ''' proportion lies inside the earlier row's interval, both ends inclusive. Each block becomes
    ''' one row: overall hit rate, total tests, then hit rate and test count for each gap from 1 to
    ''' 19. The finished file is then pooled by AverageRelatedRowsInFile.
    ''' </summary>
    Public Sub TestConfidenceIntervalsForTimeSeries(ByRef sSourceFile As String, iGroupCol As Integer, iJournalCol As Integer, iYearCol As Integer, iLower95Col As Integer, iMeanCol As Integer, iUpper95Col As Integer, bTestWhenFirstProportionZero As Boolean, ByRef sSaveFile As String)
        'sSourceFile is filename of tab delimited txt file containing following information
        '[File name of file which contains File|Group name|Journal/Subject|in any order. The first column holds the file names and the columns iGroupCol, iJournalCol, iYearCol, iLower95Col, iMeanCol, iUpper95Col are read from file.]
        'iGroupCol is zero based column number with Group or Place name
        'iJournalCol is zero based column number with Journal or Subject name
        'iYearCol is zero based column number with Year that confidence interval applies to
        'iLower95Col is zero based column number with lower end of 95% confidence interval
        'iMeanCol is zero based column number with Proportion
        'iUpper95Col is zero based column number with upper end of 95% confidence interval
        'bTestWhenFirstProportionZero if true then when the previous proportion is 0.0, still test if next proportion is in interval [0, 0.05). If false, then when previous proportion 0.0, do not test (the file is skipped).
        'sSaveFile is filename of tab delimited file that contains details of test results after each line iLineCount. Uses real (not 0 based) line counts i.e. 1 based but also includes a row with headings. 
        Dim iNumFoundLines As Integer
        ' The line count sizes every array, so the reader can store each data row at its own index
        ' from 1.
        iNumFoundLines = i_CountLinesInFile(sSourceFile, False)
        Application.DoEvents()
        Dim sGroup(iNumFoundLines), sJournal(iNumFoundLines) As String
        Dim iTime(iNumFoundLines) As Integer
        Dim iLineCount, iDataCount As Integer
        Dim fMean(iNumFoundLines), fLower95(iNumFoundLines), fUpper95(iNumFoundLines) As Double
        Dim iDesiredMaximumTime As Integer
        ' Nineteen year gaps are reported, matching the 19 proportion and 19 test columns that
        ' AverageRelatedRowsInFile reads back.
        iDesiredMaximumTime = 19
        Dim sFile(iNumFoundLines) As String
        ' Column 0 is always taken as the file-name column.
        Call ReadGroupJournalYearCI(sSourceFile, 0, iGroupCol, iJournalCol, iYearCol, iLower95Col, iMeanCol, iUpper95Col, sFile, sGroup, sJournal, iTime, fMean, fLower95, fUpper95, iDataCount)
        Dim swOut As New System.IO.StreamWriter(sSaveFile)
        Dim iStartLineGroup As Integer
        ' iStartLineGroup is the first row of the current block. Row 1 starts the first block, so
        ' comparisons begin at row 2.
        iStartLineGroup = 1
        swOut.Write("File" & vbTab & "Group" & vbTab & "Journal/Subject" & vbTab & "PInCi" & vbTab & "TestsCi")
        Dim iTimeDiff As Integer
        For iTimeDiff = 1 To iDesiredMaximumTime
            swOut.Write(vbTab & CStr(iTimeDiff) & " PInCiYearDiff")
        Next iTimeDiff
        For iTimeDiff = 1 To iDesiredMaximumTime
            swOut.Write(vbTab & CStr(iTimeDiff) & " TestsYearDiff")
        Next iTimeDiff
        swOut.WriteLine()
        ' Gaps index arrays of 0..25, so within a block no row's year may be lower than an earlier
        ' row's, and gaps above 25 fall outside the arrays.
        Dim iInCI(25) As Integer, iTests(25) As Integer
        Dim iTotalInCI, iTotalTests As Integer
        Dim iCount As Integer
        For iLineCount = 2 To iDataCount
            ' A row belongs to the block only if both journal and group equal those of the block's
            ' first row. Rows of one pair that are not adjacent start separate blocks.
            If sJournal(iLineCount) = sJournal(iStartLineGroup) AndAlso sGroup(iLineCount) = sGroup(iStartLineGroup) Then
                ' Each new row is compared with every earlier row in the block. Years 2001, 2002
                ' and 2003 give two tests at gap 1 and one at gap 2.
                For iCount = iStartLineGroup To iLineCount - 1
                    iTimeDiff = iTime(iLineCount) - iTime(iCount)
                    ' When bTestWhenFirstProportionZero is False, earlier rows with proportion 0
                    ' or below are never used as the reference.
                    If bTestWhenFirstProportionZero OrElse fMean(iCount) > 0 Then
                        iTests(iTimeDiff) += 1
                        If fMean(iLineCount) >= fLower95(iCount) AndAlso fMean(iLineCount) <= fUpper95(iCount) Then
                            iInCI(iTimeDiff) += 1
                        End If
                    End If
                Next iCount
            Else
                'Export previous group and start new group
                iTotalInCI = 0
                iTotalTests = 0
                ' Only gaps 1..19 enter the totals, so comparisons with gap 0 or above 19 never
                ' reach the output.
                For iTimeDiff = 1 To iDesiredMaximumTime
                    iTotalInCI += iInCI(iTimeDiff)
                    iTotalTests += iTests(iTimeDiff)
                Next
                ' The block's file, group and journal are taken from its first row.
                swOut.Write(sFile(iStartLineGroup) & vbTab & sGroup(iStartLineGroup) & vbTab & sJournal(iStartLineGroup) & vbTab & Format(iTotalInCI / iTotalTests, "0.0000") & vbTab & CStr(iTotalTests))
                For iTimeDiff = 1 To iDesiredMaximumTime
                    swOut.Write(vbTab & Format(iInCI(iTimeDiff) / iTests(iTimeDiff), "0.0000"))
                Next
                For iTimeDiff = 1 To iDesiredMaximumTime
                    swOut.Write(vbTab & CStr(iTests(iTimeDiff)))
                Next iTimeDiff
                swOut.WriteLine()
                'Start new group
                For iTimeDiff = 1 To iDesiredMaximumTime
                    iTests(iTimeDiff) = 0
                    iInCI(iTimeDiff) = 0
                Next iTimeDiff
                ' The row that failed the match becomes the first row of the next block, with
                ' nothing to compare against yet.
                iStartLineGroup = iLineCount
            End If
        Next iLineCount
        ' The last block has no following row to trigger its output, so it is written after the
        ' loop with the same layout.
        iTotalInCI = 0
        iTotalTests = 0
        For iTimeDiff = 1 To iDesiredMaximumTime
            iTotalInCI += iInCI(iTimeDiff)
            iTotalTests += iTests(iTimeDiff)
        Next
        swOut.Write(sFile(iStartLineGroup) & vbTab & sGroup(iStartLineGroup) & vbTab & sJournal(iStartLineGroup) & vbTab & Format(iTotalInCI / iTotalTests, "0.0000") & vbTab & CStr(iTotalTests))
        For iTimeDiff = 1 To iDesiredMaximumTime
            swOut.Write(vbTab & Format(iInCI(iTimeDiff) / iTests(iTimeDiff), "0.0000"))
        Next
        For iTimeDiff = 1 To iDesiredMaximumTime
            swOut.Write(vbTab & CStr(iTests(iTimeDiff)))
        Next iTimeDiff
        swOut.WriteLine()
        swOut.Close()
        ' The pooled file name is the save file with its extension removed by
        ' s_ChopFileNameExtension and _byJ.txt appended.
        Call AverageRelatedRowsInFile(sSaveFile, s_ChopFileNameExtension(sSaveFile) & "_byJ.txt")
    End Sub

    ''' <summary>
    ''' Reads the table written by TestConfidenceIntervalsForTimeSeries and merges consecutive rows
    ''' that share the text in column 0. Each run writes that text twice (the second copy without "
    ''' AllData.txt"), the word "all", the pooled hit rate and total tests, then pooled rates and
    ''' test counts for gaps 1 to 19. Each row's proportion is weighted by its test count, so the
    ''' result equals total hits over total tests.
    ''' </summary>
    Public Sub AverageRelatedRowsInFile(ByRef sSourceFile As String, ByRef sSaveFile As String)
        Dim sLine As String 'Current  line of the file
        Dim sGroup, sJournal As String
        Dim sSources() As String
        Dim iRowInResults, iTotalYears As Integer
        Dim iTotalProportionTests(19), iTotalSources As Integer
        Dim iTotalYearsByYearDiff(19) As Integer
        Dim iSumOfWeights As Integer
        Dim fSumOfProportions As Double
        Dim fSumOfWeightedProportions As Double
        Dim fTotalProportions(19), fSumOfWeightedProportionsByYearDiff(19) As Double
        ' iJournal and iGroup both point at column 0, so the run key and the first two output
        ' columns all come from the file-name column.
        Dim iJournal As Integer = 0
        Dim iGroup As Integer = 0
        ' Column 3 holds the overall proportion and column 4 the test count. For gap r, the
        ' proportion is at column 4+r (5..23) and the test count at 23+r (24..42), matching the
        ' writer's layout.
        Dim iProportion As Integer = 3
        Dim iTests As Integer = 4
        Dim srIn As New System.IO.StreamReader(sSourceFile) 'Create object for reading file
        Dim swOut As New System.IO.StreamWriter(sSaveFile)

        sLine = srIn.ReadLine 'Read first  line of the file and discard as it has headings
        ' The heading row is copied unchanged.
        swOut.WriteLine(sLine)
        sLine = srIn.ReadLine 'Read next line of the file
        Do Until sLine Is Nothing
            sSources = sLine.Split(vbTab)
            ' Rows with fewer than 39 fields, and rows whose column 0 is exactly "world", are
            ' ignored.
            If UBound(sSources) >= 38 AndAlso sSources(iJournal) <> "world" Then
                'Extract  data
                If sJournal <> sSources(iJournal) Then
                    ' A change of key closes the previous run. iTotalSources is zero before the
                    ' first run, so nothing is written at the start.
                    If iTotalSources > 0 Then
                        ' For example, a row with proportion 0.5 over 10 tests and one with 1.0
                        ' over 30 tests give (5 + 30) / 40 = 0.875, written with three decimals.
                        swOut.Write(sGroup & vbTab & sJournal.Replace(" AllData.txt", "") & vbTab & "all" & vbTab & Format(fSumOfWeightedProportions / iSumOfWeights, "0.000") & vbTab & CStr(iSumOfWeights))
                        For iRowInResults = 1 To 19
                            swOut.Write(vbTab & Format(fSumOfWeightedProportionsByYearDiff(iRowInResults) / iTotalProportionTests(iRowInResults), "0.000"))
                        Next iRowInResults
                        For iRowInResults = 1 To 19
                            ' An empty format pattern writes the integer count in general form.
                            swOut.Write(vbTab & Format(iTotalProportionTests(iRowInResults), ""))
                        Next iRowInResults
                        swOut.WriteLine()
                    End If
                    sJournal = sSources(iJournal)
                    sGroup = sSources(iGroup)
                    iTotalSources = 0
                    iSumOfWeights = 0
                    fSumOfProportions = 0
                    fSumOfWeightedProportions = 0
                    iTotalYears = 0
                    For iRowInResults = 1 To 19
                        fTotalProportions(iRowInResults) = 0
                        iTotalProportionTests(iRowInResults) = 0
                        fSumOfWeightedProportionsByYearDiff(iRowInResults) = 0
                    Next iRowInResults
                End If
                iTotalSources = iTotalSources + 1
                ' Rows whose test count is zero or non-numeric (Val gives 0) add nothing to the
                ' pooled rate, so their proportion is never used.
                If Val(sSources(iTests)) > 0 Then
                    iSumOfWeights = iSumOfWeights + Val(sSources(iTests))
                    fSumOfProportions = fSumOfProportions + Val(sSources(iProportion))
                    fSumOfWeightedProportions = fSumOfWeightedProportions + Val(sSources(iTests)) * Val(sSources(iProportion))
                    iTotalYears = iTotalYears + 1
                End If
                For iRowInResults = 1 To 19
                    ' The same zero-test rule applies per gap, keyed on that gap's test-count
                    ' column.
                    If Val(sSources(iTests + 19 + iRowInResults)) > 0 Then
                        fTotalProportions(iRowInResults) = fTotalProportions(iRowInResults) + Val(sSources(iTests + iRowInResults))
                        iTotalProportionTests(iRowInResults) = iTotalProportionTests(iRowInResults) + Val(sSources(iTests + 19 + iRowInResults))
                        fSumOfWeightedProportionsByYearDiff(iRowInResults) = fSumOfWeightedProportionsByYearDiff(iRowInResults) + Val(sSources(iTests + 19 + iRowInResults)) * Val(sSources(iTests + iRowInResults))
                        iTotalYearsByYearDiff(iRowInResults) = iTotalYearsByYearDiff(iRowInResults) + 1

                    End If
                Next iRowInResults
            End If
            sLine = srIn.ReadLine 'Read next line of the file
        Loop

        ' The final run has no key change to close it, so it is written here.
        If iTotalSources > 0 Then
            swOut.Write(sGroup & vbTab & sJournal.Replace(" AllData.txt", "") & vbTab & "all" & vbTab & Format(fSumOfWeightedProportions / iSumOfWeights, "0.000") & vbTab & CStr(iSumOfWeights))
            For iRowInResults = 1 To 19
                swOut.Write(vbTab & Format(fSumOfWeightedProportionsByYearDiff(iRowInResults) / iTotalProportionTests(iRowInResults), "0.000"))
            Next iRowInResults
            For iRowInResults = 1 To 19
                swOut.Write(vbTab & Format(iTotalProportionTests(iRowInResults), ""))
            Next iRowInResults
            swOut.WriteLine()
        End If
        srIn.Close()
        swOut.Close()

    End Sub


    ''' <summary>
    ''' Skips the heading line, then splits each remaining line on tabs. The chosen columns are
    ''' stored at index iDataCount, from 1, in the caller's arrays, which must already hold an entry
    ''' for every data line. Numbers go through Val, which reads the leading numeric part and yields
    ''' 0 when there is none; the file column is reduced with s_FileNameOfFile.
    ''' </summary>
    Public Sub ReadGroupJournalYearCI(ByRef sSourceFile As String, iFileCol As Integer, iGroupCol As Integer, iJournalCol As Integer, iYearCol As Integer, iLower95Col As Integer, iMeanCol As Integer, iUpper95Col As Integer, ByRef sFile() As String, ByRef sGroup() As String, ByRef sJournal() As String, ByRef iYear() As Integer, ByRef fMean() As Double, ByRef fLower95() As Double, ByRef fUpper95() As Double, ByRef iDataCount As Integer)
        'sSourceFile is filename of tab delimited txt file containing following information
        '[File name of file which contains File|Group name|Journal/Subject|in any order. Only the columns iFileCol, iGroupCol, iJournalCol, iYearCol, iLower95Col, iMeanCol, iUpper95Col are read from file.]
        'iFileCol is zero based column number with file names in sSourcefile
        'iGroupCol is zero based column number with Group or Place name
        'iJournalCol is zero based column number with Journal or Subject name
        'iYearCol is zero based column number with Year that confidence interval applies to
        'iLower95Col is zero based column number with lower end of 95% confidence interval
        'iMeanCol is zero based column number with Proportion
        'iUpper95Col is zero based column number with upper end of 95% confidence interval
        'sFile() is filled with the file names for each line on the file sSourceFile
        'iDataCount returns the number of lines processed
        Dim srIn As New System.IO.StreamReader(sSourceFile)

        Dim sLine As String 'Current line of the file 
        Dim sSources() As String

        iDataCount = 0
        sLine = srIn.ReadLine 'Read first line of the file 
        ' An empty file jumps straight to closing the reader, with iDataCount left at 0.
        If sLine Is Nothing Then GoTo NoMoreSources

        'Read a line from the file 
        sLine = srIn.ReadLine

        Do Until sLine Is Nothing
            'Divide line into fields
            sSources = sLine.Split(vbTab)
            ' Only iUpper95Col is checked against the field count, so a line passes when it has at
            ' least iUpper95Col+1 fields; shorter lines are skipped.
            If UBound(sSources) < iUpper95Col Then GoTo SkipLine
            'Extract  data
            iDataCount = iDataCount + 1
            sFile(iDataCount) = s_FileNameOfFile(sSources(iFileCol))
            sGroup(iDataCount) = sSources(iGroupCol)
            sJournal(iDataCount) = sSources(iJournalCol)
            iYear(iDataCount) = CInt(Val(sSources(iYearCol)))
            fLower95(iDataCount) = Val(sSources(iLower95Col))
            fMean(iDataCount) = Val(sSources(iMeanCol))
            fUpper95(iDataCount) = Val(sSources(iUpper95Col))
SkipLine:
            'Read a line from the file 
            sLine = srIn.ReadLine
        Loop

NoMoreSources:

        srIn.Close()

    End Sub

    ''' <summary>
    ''' Scans every .txt file in the folder for a quoted "title" key followed by a quoted "count"
    ''' key. The four characters after the title are read as a year, and the text up to the next
    ''' comma as a count. Counts land in a year-by-file table offset from 1940. The output has one
    ''' column per file, named without extension, and one row per year from the lowest to the
    ''' highest found, with 0 where a file lacks that year.
    ''' </summary>
    Public Sub ExtractYearsAndPublicationCountsFromScopusHTML(ByRef sFolder As String, ByRef sSaveFile As String)
        Dim YEAR_MIN As Integer = 1940
        Dim iCount1, iCount2 As Integer
        ' Years are stored as offsets from YEAR_MIN, and only offsets 1..YEAR_MAX are kept,
        ' covering 1941 to 2040. 1940 itself gives offset 0 and is dropped.
        Const YEAR_MAX As Integer = 100
        ' iYearMin starts at the top of the range and iYearMax at the bottom, so the first kept
        ' year sets both. If no year is kept, min stays above max and no year rows are written.
        Dim iYearMin As Integer = 100
        Dim iYearMax As Integer = 0
        'Growth
        Dim iPCount(YEAR_MAX) As Integer
        Dim sFiles() As String = System.IO.Directory.GetFiles(sFolder, "*.txt")
        ' The table has rows 0..YEAR_MAX for offsets and one column per file index.
        Dim iCounts(YEAR_MAX, UBound(sFiles)) As Integer
        Dim sContents As String
        Dim iTitlePos, iPosNum, iPosNumEnd As Integer
        Dim sYear, sNum As String
        Dim iYear As Integer
        For iCount2 = 0 To UBound(sFiles)
            sContents = s_ContentsOfFile(sFiles(iCount2))
            iTitlePos = sContents.IndexOf("""title""")
            Do While iTitlePos > 0
                iPosNum = sContents.IndexOf("""count""", iTitlePos)
                If iPosNum < 0 Then Exit Do
                ' Adding 8 skips the seven characters of "count" with its quotes plus one more, so
                ' in text like "count":123, the number starts right after the colon.
                iPosNum += 8
                iPosNumEnd = sContents.IndexOf(",", iPosNum)
                If iPosNumEnd < 0 Then Exit Do
                ' The year starts 9 characters after the start of the title key, past "title" and
                ' two more characters, as with the 2015 in "title":"2015".
                sYear = sContents.Substring(iTitlePos + 9, 4)
                sNum = sContents.Substring(iPosNum, iPosNumEnd - iPosNum)
                ' Failures in the conversion or store are ignored, and that pair is skipped.
                Try
                    ' For example, 2015 becomes offset 75. A later pair for the same year in the
                    ' same file overwrites the earlier count instead of adding to it.
                    iYear = CInt(Val(sYear) - YEAR_MIN)
                    If iYear > 0 And iYear <= YEAR_MAX Then
                        iCounts(iYear, iCount2) = CInt(Val(sNum))
                        If iYear < iYearMin Then iYearMin = iYear
                        If iYear > iYearMax Then iYearMax = iYear
                    End If
                Catch ex As Exception

                End Try
                ' The next search starts at the comma that ended the count, so each count pairs
                ' with the nearest preceding title.
                iTitlePos = sContents.IndexOf("""title""", iPosNumEnd)
            Loop
        Next iCount2
        'Save
        Dim swOut As New System.IO.StreamWriter(sSaveFile)
        swOut.Write("Year")
        For iCount2 = 0 To UBound(sFiles)
            swOut.Write(vbTab & s_ChopFileNameExtension(s_FileNameOfFile(sFiles(iCount2))))
        Next iCount2
        swOut.WriteLine()
        For iCount1 = iYearMin To iYearMax
            ' The offset is turned back into a calendar year for the first column.
            swOut.Write(iCount1 + YEAR_MIN)
            For iCount2 = 0 To UBound(sFiles)
                swOut.Write(vbTab & CStr(iCounts(iCount1, iCount2)))
            Next iCount2
            swOut.WriteLine()
        Next iCount1
        swOut.Close()


    End Sub

    ''' <summary>
    ''' Loads cited-ID data through RePEcReadCitationInformation, then writes a UTF-8 tab-delimited
    ''' table with a 14-column heading from one walk over every .rdf file below the folder. The
    ''' series arrays and count are created here and passed down, so every file in the walk works on
    ''' the same series lists. MAX_SERIES gives them indexes 0..10000.
    ''' </summary>
    Public Sub RePEcMatchPubAndCitationInformation(ByRef sIsCitedFile As String, ByRef sRepecRdfFolder As String, ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim sID() As String
        Dim iIDLessPtr(), iIDMorePtr(), iCitations(), iIDCount As Integer
        Call RePEcReadCitationInformation(sIsCitedFile, sID, iIDLessPtr, iIDMorePtr, iCitations, iIDCount, 0, frmSearch)
        Dim MAX_SERIES As Integer = 10000
        Dim sSeriesID(MAX_SERIES), sSeriesName(MAX_SERIES), sSeriesType(MAX_SERIES), sSeriesProviderName(MAX_SERIES) As String
        Dim iSeriesIDLessPtr(MAX_SERIES), iSeriesIDMorePtr(MAX_SERIES) As Integer
        Dim iSeriesCount As Integer
        Dim swOut As New System.IO.StreamWriter(sSaveFile, False, Encoding.UTF8)
        swOut.WriteLine("ID" & vbTab & "Series" & vbTab & "Title" & vbTab & "CreationDate" & vbTab & "Year" & vbTab & "Language" & vbTab & "Classification-JEL" & vbTab & "Order-Url" & vbTab & "Type" & vbTab & "Citations" & vbTab & "SeriesID" & vbTab & "SeriesName" & vbTab & "SeriesType" & vbTab & "SeriesProviderName")
        Call RePEcSavePublicationsFromFolderWithCitations(sRepecRdfFolder, sID, iIDLessPtr, iIDMorePtr, iCitations, iIDCount, swOut, sSeriesID, sSeriesName, sSeriesType, sSeriesProviderName, iSeriesIDLessPtr, iSeriesIDMorePtr, iSeriesCount, MAX_SERIES, frmSearch)
        swOut.Close()
    End Sub

    ''' <summary>
    ''' Walks the tree depth-first: the .rdf files directly in the folder go to
    ''' RePEcSavePublicationsFromFileWithCitations, then each subfolder is processed the same way by
    ''' recursion. Arrays, counts and the writer are all passed by reference, so every file in the
    ''' tree adds to the same output and the same series lists.
    ''' </summary>
    Private Sub RePEcSavePublicationsFromFolderWithCitations(ByRef sRepecRdfFolder As String, ByRef sID() As String, ByRef iIDLessPtr() As Integer, ByRef iIDMorePtr() As Integer, ByRef iCitations() As Integer, ByRef iIDCount As Integer, ByRef swOut As System.IO.StreamWriter, ByRef sSeriesID() As String, ByRef sSeriesName() As String, ByRef sSeriesType() As String, ByRef sSeriesProviderName() As String, ByRef iSeriesIDLessPtr() As Integer, ByRef iSeriesIDMorePtr() As Integer, ByRef iSeriesCount As Integer, ByRef iSeriesMax As Integer, ByRef frmSearch As Search)
        'Start export
        Dim sFilesToExtract() As String = System.IO.Directory.GetFiles(sRepecRdfFolder, "*.rdf")

        ' The caption shows the folder being walked and is updated once per folder.
        frmSearch.Text = sRepecRdfFolder
        System.Windows.Forms.Application.DoEvents()
        Dim iCount As Integer
        For iCount = 0 To UBound(sFilesToExtract)
            Call RePEcSavePublicationsFromFileWithCitations(sFilesToExtract(iCount), sID, iIDLessPtr, iIDMorePtr, iCitations, iIDCount, swOut, sSeriesID, sSeriesName, sSeriesType, sSeriesProviderName, iSeriesIDLessPtr, iSeriesIDMorePtr, iSeriesCount, iSeriesMax)
        Next
        Dim sDirectories() As String
        sDirectories = System.IO.Directory.GetDirectories(sRepecRdfFolder)
        For iCount = 0 To UBound(sDirectories)
            Call RePEcSavePublicationsFromFolderWithCitations(sDirectories(iCount), sID, iIDLessPtr, iIDMorePtr, iCitations, iIDCount, swOut, sSeriesID, sSeriesName, sSeriesType, sSeriesProviderName, iSeriesIDLessPtr, iSeriesIDMorePtr, iSeriesCount, iSeriesMax, frmSearch)
        Next
    End Sub

End Module
