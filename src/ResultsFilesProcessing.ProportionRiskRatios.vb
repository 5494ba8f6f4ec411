' Summarises a tab-separated file with a header row, group by group: for chosen columns it reports
' the share of positive values, or the share of nonzero values relative to a reference world
' group, each with 95% limits. Each public report takes 1-based column numbers and makes them
' 0-based. It builds a trie of the distinct values in the grouping column, and in a set column
' where one is used, with ReadTrieOfColumnValues, then reads the file again to count values at
' each trie position. The counts go to the interval helpers, and each result row is written
' tab-separated to swOut and to sbOut; either may be Nothing. The world-normalised MNPC report
' also runs a bootstrap from the same counts, and StandardiseMNLCSNames renames headings in a
' table that is already built.
Imports System.text

Partial Module ResultsFilesProcessing

    ''' <summary>
    ''' Renames the lognormal count headings in place; StringBuilder.Replace changes every
    ''' occurrence and matches case exactly.
    ''' </summary>
    Private Sub StandardiseMNLCSNames(ByRef sbTable As System.Text.StringBuilder)

        ' Each measure's _N heading becomes plain SampleSize, so a table holding several of these
        ' measures ends up with more than one SampleSize column.
        sbTable.Replace("UniqueURLCountLognorm_N", "SampleSize")
        sbTable.Replace("UniqueURLCountLognorm_Mean", "MNLCS_UniqueURLCount_Mean")
        sbTable.Replace("UniqueURLCountLognorm_SD", "MNLCS_UniqueURLCount_StandardDeviation")
        sbTable.Replace("UniqueURLCountLognorm_Lower95", "MNLCS_UniqueURLCount_Lower95")
        sbTable.Replace("UniqueURLCountLognorm_Upper95", "MNLCS_UniqueURLCount_Upper95")

        sbTable.Replace("UniqueDomainCountLognorm_N", "SampleSize")
        sbTable.Replace("UniqueDomainCountLognorm_Mean", "MNLCS_UniqueDomainCount_Mean")
        sbTable.Replace("UniqueDomainCountLognorm_SD", "MNLCS_UniqueDomainCount_StandardDeviation")
        sbTable.Replace("UniqueDomainCountLognorm_Lower95", "MNLCS_UniqueDomainCount_Lower95")
        sbTable.Replace("UniqueDomainCountLognorm_Upper95", "MNLCS_UniqueDomainCount_Upper95")

        sbTable.Replace("UniqueSiteCountLognorm_N", "SampleSize")
        sbTable.Replace("UniqueSiteCountLognorm_Mean", "MNLCS_UniqueSiteCount_Mean")
        sbTable.Replace("UniqueSiteCountLognorm_SD", "MNLCS_UniqueSiteCount_StandardDeviation")
        sbTable.Replace("UniqueSiteCountLognorm_Lower95", "MNLCS_UniqueSiteCount_Lower95")
        sbTable.Replace("UniqueSiteCountLognorm_Upper95", "MNLCS_UniqueSiteCount_Upper95")

        ' The STLD and TLD patterns never match each other's names, because
        ' "UniqueSTLDCountLognorm_N" does not contain "UniqueTLDCountLognorm_N", and the same
        ' holds for the other suffixes.
        sbTable.Replace("UniqueSTLDCountLognorm_N", "SampleSize")
        sbTable.Replace("UniqueSTLDCountLognorm_Mean", "MNLCS_UniqueSTLDCount_Mean")
        sbTable.Replace("UniqueSTLDCountLognorm_SD", "MNLCS_UniqueSTLDCount_StandardDeviation")
        sbTable.Replace("UniqueSTLDCountLognorm_Lower95", "MNLCS_UniqueSTLDCount_Lower95")
        sbTable.Replace("UniqueSTLDCountLognorm_Upper95", "MNLCS_UniqueSTLDCount_Upper95")


        sbTable.Replace("UniqueTLDCountLognorm_N", "SampleSize")
        sbTable.Replace("UniqueTLDCountLognorm_Mean", "MNLCS_UniqueTLDCount_Mean")
        sbTable.Replace("UniqueTLDCountLognorm_SD", "MNLCS_UniqueTLDCount_StandardDeviation")
        sbTable.Replace("UniqueTLDCountLognorm_Lower95", "MNLCS_UniqueTLDCount_Lower95")
        sbTable.Replace("UniqueTLDCountLognorm_Upper95", "MNLCS_UniqueTLDCount_Upper95")

        ' Runs after the renames, so "UniqueURLCountLognorm_Mean_pubsFound_total85" first becomes
        ' "MNLCS_UniqueURLCount_Mean_pubsFound_total85" and then "MNLCS_UniqueURLCount_Mean"; the
        ' suffix is also removed from any other heading.
        sbTable.Replace("_pubsFound_total85", "")

    End Sub

    ''' <summary>
    ''' For each group and each data column, counts the non-empty cells and the cells above zero,
    ''' then writes N, the positive proportion and its 95% limits from
    ''' ConfidenceIntervalForProportionPositive. A 1-based iLastDataCol of zero or less means every
    ''' column from iFirstDataCol to the end of the header.
    ''' </summary>
    Public Sub PrintConfidenceIntervalsForFileColumnPositiveProportions(ByRef sTabSepDataFile As String,
                                                                         ByRef iGroupByNameCol As Integer,
                                                                         ByVal iFirstDataCol As Integer,
                                                                         ByVal iLastDataCol As Integer,
                                                                         ByRef swOut As System.IO.StreamWriter,
                                                                         ByRef sbOut As System.Text.StringBuilder)

        Dim sLine As String
        Dim sHeaderLine As String
        Dim sHeaderElement() As String = Nothing
        Dim sElement() As String

        ' Columns arrive 1-based; because iGroupByNameCol is ByRef, the caller's variable is
        ' reduced by one as well.
        iGroupByNameCol -= 1
        iFirstDataCol -= 1
        iLastDataCol -= 1
        ' A 1-based last column of 0 becomes -1 here and is replaced by a large value that is
        ' later clamped to the header's last index.
        If iLastDataCol < 0 Then iLastDataCol = 10000000

        '***************************************************************************
        'Read the trie of groups.
        '***************************************************************************
        Dim sGroupName() As String = Nothing
        Dim iGroupLessPtr() As Integer = Nothing
        Dim iGroupMorePtr() As Integer = Nothing
        Dim iGroupCount As Integer = Nothing
        Dim iArraySize As Integer = Nothing
        ' Fills the group names and the less/more pointer arrays of a trie from the grouping
        ' column and returns the number of distinct groups; the result loops use positions 1 to
        ' iGroupCount.
        ReadTrieOfColumnValues(sTabSepDataFile, iGroupByNameCol, sGroupName, iGroupLessPtr, iGroupMorePtr, iGroupCount, iArraySize)
        ' Lets the Windows Forms message loop handle pending events between the trie pass and the
        ' counting pass over the file.
        System.Windows.Forms.Application.DoEvents()
        '***************************************************************************

        Dim iGroupNumber As Integer

        'Open the file and read the header
        Dim srSortedData As New System.IO.StreamReader(sTabSepDataFile)
        ' The header line sets the number of result columns, and the first data line is read here
        ' so the loop below starts on data.
        sLine = srSortedData.ReadLine()
        If sLine IsNot Nothing Then
            sHeaderLine = sLine
            sHeaderElement = sLine.Split(Microsoft.VisualBasic.vbTab)
            sLine = srSortedData.ReadLine()
        End If

        'Size the arrays holding the counts and intervals.
        Dim iValueCount As Integer = (UBound(sHeaderElement) - iFirstDataCol)

        ' The first dimension is the group's trie position; the output loops read rows 1 to
        ' iGroupCount.
        Dim iAllPositive(iGroupCount, iValueCount) As Integer
        Dim iAllValues(iGroupCount, iValueCount) As Integer
        Dim fProportion(iGroupCount, iValueCount) As Double
        Dim fLower95(iGroupCount, iValueCount) As Double
        Dim fUpper95(iGroupCount, iValueCount) As Double
        Dim fValue As Double

        Do While sLine IsNot Nothing
            sElement = sLine.Split(vbTab)

            ' Rows too short to reach the first data column are skipped entirely.
            If UBound(sElement) >= iFirstDataCol Then
                ' Maps this row's group value to its trie position, which is the row used in every
                ' counting array.
                iGroupNumber = i_GetTriePositionForString(sElement(iGroupByNameCol), sGroupName, iGroupLessPtr, iGroupMorePtr, iGroupCount, False)

                'Read in and process the next line
                For j = iFirstDataCol To UBound(sElement)
                    ' Cells past the chosen last column are ignored even when the row is longer.
                    If j > iLastDataCol Then Exit For
                    ' Empty cells are left out of N; any other text counts toward N.
                    If sElement(j) <> "" Then
                        Try
                            ' Val reads the leading number in the text and gives 0 when there is
                            ' none, so non-numeric text counts in N but never as positive, and
                            ' zero and negatives are non-positive. Example: "3", "0", "abc" and
                            ' "-1" give N = 4 and positive = 1.
                            fValue = Val(sElement(j))
                            iAllValues(iGroupNumber, j - iFirstDataCol) += 1
                            If fValue > 0 Then iAllPositive(iGroupNumber, j - iFirstDataCol) += 1
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If

            sLine = srSortedData.ReadLine()
        Loop
        srSortedData.Close()

        '*******************************************************************************
        'Calculate the proportions with confidence intervals.

        If UBound(sHeaderElement) < iLastDataCol Then iLastDataCol = UBound(sHeaderElement)

        For iGroupNumber = 1 To iGroupCount
            For iValueNr = iFirstDataCol To iLastDataCol
                ' An alpha of 0.05 gives the 95% limits named in the header.
                Call ConfidenceIntervalForProportionPositive(iAllPositive(iGroupNumber, iValueNr - iFirstDataCol),
                                                             iAllValues(iGroupNumber, iValueNr - iFirstDataCol),
                                                             0.05,
                                                             fProportion(iGroupNumber, iValueNr - iFirstDataCol),
                                                             fLower95(iGroupNumber, iValueNr - iFirstDataCol),
                                                             fUpper95(iGroupNumber, iValueNr - iFirstDataCol))
            Next iValueNr
        Next iGroupNumber
        'Print out the header.
        sLine = "Group"
        For iValueNr = iFirstDataCol To iLastDataCol
            ' Each data column produces four output columns named from its heading; a heading
            ' "Cites" gives Cites_N, Cites_proportion, Cites_Lower95 and Cites_Upper95.
            sLine = sLine & vbTab & sHeaderElement(iValueNr) & "_N" & vbTab & sHeaderElement(iValueNr) & "_proportion" & vbTab & sHeaderElement(iValueNr) & "_Lower95" & vbTab & sHeaderElement(iValueNr) & "_Upper95"
        Next iValueNr

        ' When the grouping column yields only one, empty, value, for example when every row
        ' leaves it blank, the single row is labelled All.
        If iGroupCount = 1 AndAlso sGroupName(1) = "" Then sGroupName(1) = "All"
        ' Either destination may be Nothing; each line goes to whichever ones are given.
        If swOut IsNot Nothing Then swOut.WriteLine(sLine)
        If sbOut IsNot Nothing Then sbOut.AppendLine(sLine)

        For iGroupNumber = 1 To iGroupCount
            sLine = sGroupName(iGroupNumber)
            For iValueNr = iFirstDataCol To iLastDataCol
                ' Each cell prints N as an integer and the proportion and its limits to six
                ' decimals.
                sLine = sLine & vbTab & CStr(iAllValues(iGroupNumber, iValueNr - iFirstDataCol)) &
                                  vbTab & Format(fProportion(iGroupNumber, iValueNr - iFirstDataCol), "0.000000") &
                                  vbTab & Format(fLower95(iGroupNumber, iValueNr - iFirstDataCol), "0.000000") &
                                  vbTab & Format(fUpper95(iGroupNumber, iValueNr - iFirstDataCol), "0.000000")


            Next iValueNr

            If swOut IsNot Nothing Then swOut.WriteLine(sLine)
            If sbOut IsNot Nothing Then sbOut.AppendLine(sLine)
        Next iGroupNumber

        '*******************************************************************************

    End Sub

    ''' <summary>
    ''' Reports, for each group, the unweighted mean over sets of the share of nonzero values, and
    ''' the ratio of that mean to the world group's mean, each with 95% limits. Any value other than
    ''' zero counts as nonzero here, negatives included.
    ''' </summary>
    Public Sub PrintProportionNonZeroForFileColumnAndWorldNormalisedRiskRatiosNPC(ByRef sTabSepDataFile As String,
                                                                                  ByVal iSetCol As Integer,
                                                                                  ByRef iGroupCol As Integer,
                                                                                  ByVal iDataCol As Integer,
                                                                                  ByRef swOut As System.IO.StreamWriter,
                                                                                  ByRef sbOut As System.Text.StringBuilder)

        ' 1-based column numbers become 0-based; iGroupCol is ByRef, so the caller's variable
        ' changes too.
        iSetCol -= 1
        iGroupCol -= 1
        iDataCol -= 1

        '*************************************************************************
        'Read the group names from column iGrouping.
        Dim sGroup() As String = Nothing
        Dim iGroupLessPtr() As Integer = Nothing
        Dim iGroupMorePtr() As Integer = Nothing
        Dim iGroupCount As Integer = Nothing
        Dim iGroupArraySize As Integer = Nothing
        ' Builds the group trie from the grouping column.
        ReadTrieOfColumnValues(sTabSepDataFile, iGroupCol, sGroup, iGroupLessPtr,
                               iGroupMorePtr, iGroupCount, iGroupArraySize)
        System.Windows.Forms.Application.DoEvents()

        '*************************************************************************
        'Read the set names from column iSetCol.
        Dim sSet() As String = Nothing
        Dim iSetLessPtr() As Integer = Nothing
        Dim iSetMorePtr() As Integer = Nothing
        Dim iSetCount As Integer = Nothing
        Dim iSetArraySize As Integer = Nothing
        ' Builds a second trie from the set column; every count below is kept for each group and
        ' set pair.
        ReadTrieOfColumnValues(sTabSepDataFile, iSetCol, sSet, iSetLessPtr,
                               iSetMorePtr, iSetCount, iSetArraySize)
        System.Windows.Forms.Application.DoEvents()

        ' With no groups or no sets, nothing is written.
        If iSetCount = 0 Or iGroupCount = 0 Then Exit Sub

        Dim iSet As Integer

        '*************************************************************************
        'Count the sample sizes and number nonzeros for the different groups.
        Dim iNonZeroCount(iGroupCount, iSetCount) As Integer
        Dim iSampleSize(iGroupCount, iSetCount) As Integer

        ' Nothing is passed for the header array because this report does not use the headings.
        Call CountSampleSizeAndNonZero(sTabSepDataFile, iDataCol, iSetCol, iGroupCol,
                                       Nothing, sGroup, iGroupLessPtr, iGroupMorePtr, iGroupCount,
                                       sSet, iSetLessPtr, iSetMorePtr, iSetCount,
                                       iNonZeroCount, iSampleSize)

        '*************************************************************************

        'Calculate the proportion nonzero.
        Dim fProportionNonZero(iGroupCount, iSetCount) As Double
        Dim fTotalProportionNonZero(iGroupCount) As Double
        Dim iEVNPCCount(iGroupCount) As Integer
        Dim iTotalSampleSizeCount(iGroupCount) As Integer
        Dim sWarning As String = ""

        For iGroupNr = 1 To iGroupCount
            For iSet = 1 To iSetCount
                ' The group's N adds every set's sample, including sets left out of the mean.
                iTotalSampleSizeCount(iGroupNr) += iSampleSize(iGroupNr, iSet)
                ' Only sets where the group has data enter its mean, and iEVNPCCount counts those
                ' sets.
                If iSampleSize(iGroupNr, iSet) > 0 Then
                    ' Example: 30 nonzero values out of 100 give 0.3 for that set.
                    fProportionNonZero(iGroupNr, iSet) = iNonZeroCount(iGroupNr, iSet) / iSampleSize(iGroupNr, iSet)
                    iEVNPCCount(iGroupNr) += 1
                    fTotalProportionNonZero(iGroupNr) += fProportionNonZero(iGroupNr, iSet)
                    ' Small samples only produce a trailing warning; the set still counts in the
                    ' mean.
                    If iSampleSize(iGroupNr, iSet) < 100 Then sWarning = sWarning & "Warning! Sample size under 100 (" & iSampleSize(iGroupNr, iSet) & ") for group/set combination: " & sGroup(iGroupNr) & " and " & sSet(iSet) & vbCrLf
                End If
            Next iSet
        Next iGroupNr

        'Calculate the average proportion nonzero.
        For iGroupNr = 1 To iGroupCount
            ' Turns the summed per-set proportions into a plain mean in which each set counts
            ' equally, whatever its size. Example: 0.3 from 100 rows and 0.05 from 200 rows
            ' average to 0.175, with N = 300. Groups with no data stay at 0.
            If iEVNPCCount(iGroupNr) > 0 Then fTotalProportionNonZero(iGroupNr) = fTotalProportionNonZero(iGroupNr) / iEVNPCCount(iGroupNr)
        Next iGroupNr

        ' Picks the reference group for the ratios; group 1 is used when no name mentions world.
        Dim iWorldGroup As Integer = i_NumberOfWorldGroup(sGroup, iGroupCount)

        'Print the header.
        Dim sTempString As String = "Group"
        sTempString = sTempString & vbTab & "N" & vbTab & "AvProportionNonzero" & vbTab & "Lower95" & vbTab & "Upper95" & vbTab & "EMNPC" & vbTab & "Lower95" & vbTab & "Upper95"
        If swOut IsNot Nothing Then swOut.WriteLine(sTempString)
        If sbOut IsNot Nothing Then sbOut.AppendLine(sTempString)
        Dim fProp As Double
        Dim fLower, fUpper As Double

        For iGroupNr = 1 To iGroupCount
            ' The interval call pairs the mean proportion with the group's total N, including rows
            ' in sets that did not enter the mean.
            sTempString = sGroup(iGroupNr)
            'Print out the average proportion non-zero, with confidence intervals.
            Call ConfidenceIntervalForSampleProportion(fTotalProportionNonZero(iGroupNr),
                                                           iTotalSampleSizeCount(iGroupNr),
                                                           0.05,
                                                           fLower,
                                                           fUpper)
            sTempString = sTempString & vbTab & iTotalSampleSizeCount(iGroupNr) & vbTab & Format(fTotalProportionNonZero(iGroupNr), "0.000000") & vbTab & Format(fLower, "0.000000") & vbTab & Format(fUpper, "0.000000")


            ' Ratio of this group's mean to the world group's mean, each paired with its total N;
            ' the world group's own row is also computed, against itself.
            Call ConfidenceIntervalForSampleProportionRatio(fTotalProportionNonZero(iGroupNr),
                                                           iTotalSampleSizeCount(iGroupNr),
                                                           fTotalProportionNonZero(iWorldGroup),
                                                           iTotalSampleSizeCount(iWorldGroup),
                                                           0.05,
                                                           fProp,
                                                           fLower,
                                                           fUpper,
                                                           True)
            sTempString = sTempString & vbTab & Format(fProp, "0.000000") & vbTab & Format(fLower, "0.000000") & vbTab & Format(fUpper, "0.000000")

            If swOut IsNot Nothing Then swOut.WriteLine(sTempString)
            If sbOut IsNot Nothing Then sbOut.AppendLine(sTempString)
        Next iGroupNr


        ' Warnings follow the table after a blank line, one line for each small group and set
        ' pair.
        If sWarning <> "" Then
            If swOut IsNot Nothing Then swOut.WriteLine(vbCrLf & sWarning)
            If sbOut IsNot Nothing Then sbOut.AppendLine(vbCrLf & sWarning)
        End If

        '********************************************************************************************************

    End Sub
    ''' <summary>
    ''' Runs a second pass over the file that fills iSampleSize and iNonZeroCount for each group and
    ''' set pair, using tries the caller has already built from the same columns. Counts are added
    ''' to the arrays, so they must already be sized to at least (iGroupCount, iSetCount) and start
    ''' at zero.
    ''' </summary>
    Private Sub CountSampleSizeAndNonZero(ByRef sTabSepDataFile As String,
                                          ByVal iDataCol As Integer,
                                          ByVal iSetCol As Integer,
                                          ByVal iGroupCol As Integer,
                                          ByRef sHeaderData() As String,
                                          ByRef sGroup() As String,
                                          ByRef iGroupLessPtr() As Integer,
                                          ByRef iGroupMorePtr() As Integer,
                                          ByRef iGroupCount As Integer,
                                          ByRef sSet() As String,
                                          ByRef iSetLessPtr() As Integer,
                                          ByRef iSetMorePtr() As Integer,
                                          ByRef iSetCount As Integer,
                                          ByRef iNonZeroCount(,) As Integer,
                                          ByRef iSampleSize(,) As Integer)

        '*************************************************************************

        'Now cycle through the data file again and count the sample size and non-zero for each group in each set.

        Dim sLine As String
        Dim sHeaderLine As String
        Dim sElement() As String
        Dim iGroupNumber, iSetNumber As Integer

        'Open the file and read the header
        Dim srSortedData As New System.IO.StreamReader(sTabSepDataFile)
        sLine = srSortedData.ReadLine()
        If sLine IsNot Nothing Then
            sHeaderLine = sLine
            ' The split header goes into sHeaderData and reaches the caller when a variable is
            ' passed.
            sHeaderData = sLine.Split(Microsoft.VisualBasic.vbTab)
            sLine = srSortedData.ReadLine()
        End If

        Dim fValue As Double

        Do While sLine IsNot Nothing
            sElement = sLine.Split(vbTab)

            ' Rows too short to hold the data column are skipped; the group and set values come
            ' from the same row.
            If UBound(sElement) >= iDataCol Then
                iGroupNumber = i_GetTriePositionForString(sElement(iGroupCol), sGroup, iGroupLessPtr, iGroupMorePtr, iGroupCount, False)
                iSetNumber = i_GetTriePositionForString(sElement(iSetCol), sSet, iSetLessPtr, iSetMorePtr, iSetCount, False)

                ' Blank data cells are not counted; any other text adds one to the sample.
                If sElement(iDataCol) <> "" Then
                    Try
                        ' Val returns 0 for text with no leading number, so such a cell counts in
                        ' the sample but not as nonzero; an exception anywhere in this block
                        ' leaves the cell uncounted.
                        fValue = Val(sElement(iDataCol))
                        iSampleSize(iGroupNumber, iSetNumber) += 1
                        If fValue <> 0 Then iNonZeroCount(iGroupNumber, iSetNumber) += 1
                    Catch ex As Exception
                    End Try
                End If

            End If

            sLine = srSortedData.ReadLine()
        Loop

        srSortedData.Close()

    End Sub

    ''' <summary>
    ''' Reports, for each group, a world-normalised proportion: in each set it forms the ratio of
    ''' the group's nonzero share to the world group's, then passes the per-set ratios to
    ''' AverageConfidenceIntervals with weights proportional to the group's sample size in each set.
    ''' Sets where the group has no rows, or where the world group has no nonzero values, are left
    ''' out. It also runs a 10000-iteration bootstrap through BootStrapMNPCNPC and prints those
    ''' limits beside the analytic ones.
    ''' </summary>
    Public Sub PrintProportionNonZeroForFileColumnAndWorldNormalisedRiskRatiosMNPC(ByRef sTabSepDataFile As String,
                                                                                   ByVal iSetCol As Integer,
                                                                                   ByRef iGroupCol As Integer,
                                                                                   ByVal iDataCol As Integer,
                                                                                   ByRef swOut As System.IO.StreamWriter,
                                                                                   ByRef sbOut As System.Text.StringBuilder)

        ' Uses the same 1-based to 0-based conversion as the other reports; iGroupCol changes in
        ' the caller.
        iSetCol -= 1
        iGroupCol -= 1
        iDataCol -= 1

        '*************************************************************************
        'Read the group names from column iGrouping.
        Dim sGroup() As String = Nothing
        Dim iGroupLessPtr() As Integer = Nothing
        Dim iGroupMorePtr() As Integer = Nothing
        Dim iGroupCount As Integer = Nothing
        Dim iGroupArraySize As Integer = Nothing
        ReadTrieOfColumnValues(sTabSepDataFile, iGroupCol, sGroup, iGroupLessPtr,
                               iGroupMorePtr, iGroupCount, iGroupArraySize)
        System.Windows.Forms.Application.DoEvents()

        '*************************************************************************
        'Read the set names from column iSetCol.
        Dim sSet() As String = Nothing
        Dim iSetLessPtr() As Integer = Nothing
        Dim iSetMorePtr() As Integer = Nothing
        Dim iSetCount As Integer = Nothing
        Dim iSetArraySize As Integer = Nothing
        ReadTrieOfColumnValues(sTabSepDataFile, iSetCol, sSet, iSetLessPtr,
                               iSetMorePtr, iSetCount, iSetArraySize)
        System.Windows.Forms.Application.DoEvents()

        ' Nothing is written if either column yields no values.
        If iSetCount = 0 Or iGroupCount = 0 Then Exit Sub

        Dim iSet As Integer

        '*************************************************************************
        'Count the sample sizes and number nonzeros for the different groups.
        Dim iNonZeroCount(iGroupCount, iSetCount) As Integer
        Dim iSampleSize(iGroupCount, iSetCount) As Integer


        ' Counts come from the same tries; the world group is located only after this call, from
        ' the group names.
        Call CountSampleSizeAndNonZero(sTabSepDataFile, iDataCol, iSetCol, iGroupCol,
                                       Nothing, sGroup, iGroupLessPtr, iGroupMorePtr, iGroupCount,
                                       sSet, iSetLessPtr, iSetMorePtr, iSetCount,
                                       iNonZeroCount, iSampleSize)

        ' *************************************************************************

        Dim iWorldGroup As Integer = i_NumberOfWorldGroup(sGroup, iGroupCount)


        'Calculate the proportion nonzero.
        Dim fProportionNonZero(iGroupCount, iSetCount) As Double

        ' Here iEVNPCCount is the group's total sample size over its usable sets, not a count of
        ' sets as in the NPC report; it is both the printed N and the divisor for the per-set
        ' weights.
        Dim iEVNPCCount(iGroupCount) As Integer
        Dim iSetsUsedCount(iGroupCount) As Integer
        Dim sWarning As String = ""

        For iGroupNr = 1 To iGroupCount
            For iSetNr = 1 To iSetCount
                ' A set is usable for a group only if the group has rows in it and the world group
                ' has at least one nonzero value there, which keeps the denominator of the ratio
                ' above zero.
                If iSampleSize(iGroupNr, iSetNr) > 0 AndAlso iNonZeroCount(iWorldGroup, iSetNr) > 0 Then
                    iEVNPCCount(iGroupNr) += iSampleSize(iGroupNr, iSetNr)
                    ' These proportions, left at zero for unusable sets, are what the bootstrap
                    ' resamples.
                    fProportionNonZero(iGroupNr, iSetNr) = (iNonZeroCount(iGroupNr, iSetNr) / iSampleSize(iGroupNr, iSetNr))
                    iSetsUsedCount(iGroupNr) += 1
                End If
            Next iSetNr
        Next iGroupNr

        Dim fProportionNonZero_Z_World(iSetCount) As Double
        Dim fProportionNonZero_Z_Lower95(iSetCount) As Double
        Dim fProportionNonZero_Z_Upper95(iSetCount) As Double

        For iSetNr = 1 To iSetCount
            If iSampleSize(iWorldGroup, iSetNr) > 0 _
                    AndAlso iNonZeroCount(iWorldGroup, iSetNr) > 0 Then
                ' World proportion for each set, the denominator of every group's ratio in that
                ' set.
                fProportionNonZero_Z_World(iSetNr) = (iNonZeroCount(iWorldGroup, iSetNr) / iSampleSize(iWorldGroup, iSetNr))
            End If
        Next iSetNr

        ' These per-set arrays are reused for each group in turn.
        Dim fProportionNonZero_Z(iSetCount) As Double
        Dim fMNPC_Z(iSetCount) As Double
        Dim fMNPCUpper95_Z(iSetCount) As Double
        Dim fProportionNonZeroWeight_Z(iSetCount) As Double
        Dim fMNPCLower95_Z(iSetCount) As Double
        Dim fEVNPC_Z(iGroupCount) As Double
        Dim fEVNPCLower95_Z(iGroupCount) As Double
        Dim fEVNPCUpper95_Z(iGroupCount) As Double

        For iGroupNr = 1 To iGroupCount
            For iSetNr = 1 To iSetCount
                If iSampleSize(iGroupNr, iSetNr) > 0 AndAlso iNonZeroCount(iWorldGroup, iSetNr) > 0 Then

                    fProportionNonZero_Z(iSetNr) = (iNonZeroCount(iGroupNr, iSetNr) / iSampleSize(iGroupNr, iSetNr))
                    ' Weight of the set in the group's combined value. Example: usable sets with
                    ' 100 and 300 rows give weights 0.25 and 0.75. The divisor is above zero
                    ' because this set has just passed the test.
                    fProportionNonZeroWeight_Z(iSetNr) = (iSampleSize(iGroupNr, iSetNr) / iEVNPCCount(iGroupNr))
                    ' The ratio goes into fMNPCLower95_Z and its lower limit into fMNPC_Z; the
                    ' averaging call below takes them in that same order, so the results match.
                    Call ConfidenceIntervalForSampleProportionRatio(fProportionNonZero_Z(iSetNr),
                                                                iSampleSize(iGroupNr, iSetNr),
                                                                fProportionNonZero_Z_World(iSetNr),
                                                                iSampleSize(iWorldGroup, iSetNr),
                                                                0.05,
                                                                fMNPCLower95_Z(iSetNr),
                                                                fMNPC_Z(iSetNr),
                                                                fMNPCUpper95_Z(iSetNr), True)

                Else

                    ' Unusable sets get zero weight and zero values, so nothing left over from the
                    ' previous group reaches the averaging.
                    fProportionNonZero_Z(iSetNr) = 0
                    fProportionNonZeroWeight_Z(iSetNr) = 0
                    fMNPC_Z(iSetNr) = 0
                    fMNPCUpper95_Z(iSetNr) = 0
                    fMNPCLower95_Z(iSetNr) = 0

                End If

                ' Runs after every set; the values kept for the group come from the run after its
                ' last set, when every slot holds this group's values.
                Call AverageConfidenceIntervals(fMNPCLower95_Z,
                                                fMNPC_Z,
                                                fMNPCUpper95_Z,
                                                fProportionNonZeroWeight_Z, 1, iSetCount,
                                                fEVNPC_Z(iGroupNr), fEVNPCLower95_Z(iGroupNr), fEVNPCUpper95_Z(iGroupNr))
            Next iSetNr

        Next iGroupNr


        Dim fMNPCBootstrap(iGroupCount) As Double, fMNPCLower95Bootstrap(iGroupCount) As Double, fMNPCUpper95Bootstrap(iGroupCount) As Double
        Dim fNPCBootstrap(iGroupCount) As Double, fNPCLower95Bootstrap(iGroupCount) As Double, fNPCUpper95Bootstrap(iGroupCount) As Double


        ' Resamples the observed proportions 10000 times and returns, for each group, bootstrap
        ' estimates and 95% limits for both the MNPC and the NPC.
        Call BootStrapMNPCNPC(iSampleSize, fProportionNonZero, iGroupCount, iSetCount, iWorldGroup, 10000,
                              fMNPCBootstrap,
                              fMNPCLower95Bootstrap,
                              fMNPCUpper95Bootstrap,
                              fNPCBootstrap,
                              fNPCLower95Bootstrap,
                              fNPCUpper95Bootstrap)

        'Print the header.
        Dim sTempString As String = "Group"
        sTempString = sTempString & vbTab & "N" & vbTab & "MNPC" & vbTab & "Lower95" & vbTab & "Upper95" & vbTab & "MNPCLower95boot" & vbTab & "MNPCUpper95boot" & vbTab & "EMNPCLower95boot" & vbTab & "EMNPCUpper95boot"
        If swOut IsNot Nothing Then swOut.WriteLine(sTempString)
        If sbOut IsNot Nothing Then sbOut.AppendLine(sTempString)

        For iGroupNr = 1 To iGroupCount
            sTempString = sGroup(iGroupNr)
            ' N and the three averaged values come first, followed by the MNPC bootstrap limits;
            ' the two EMNPC columns carry the NPC bootstrap limits.
            sTempString = sTempString & vbTab & iEVNPCCount(iGroupNr) & vbTab & Format(fEVNPC_Z(iGroupNr), "0.000000") _
                                      & vbTab & Format(fEVNPCLower95_Z(iGroupNr), "0.000000") _
                                      & vbTab & Format(fEVNPCUpper95_Z(iGroupNr), "0.000000") _
                                      & vbTab & Format(fMNPCLower95Bootstrap(iGroupNr), "0.000000") _
                                      & vbTab & Format(fMNPCUpper95Bootstrap(iGroupNr), "0.000000") _
                                      & vbTab & Format(fNPCLower95Bootstrap(iGroupNr), "0.000000") _
                                       & vbTab & Format(fNPCUpper95Bootstrap(iGroupNr), "0.000000")

            If swOut IsNot Nothing Then swOut.WriteLine(sTempString)
            If sbOut IsNot Nothing Then sbOut.AppendLine(sTempString)
        Next iGroupNr

        If sWarning <> "" Then
            If swOut IsNot Nothing Then
                swOut.WriteLine(vbCrLf & sWarning)
            End If
            If sbOut IsNot Nothing Then sbOut.AppendLine(vbCrLf & sWarning)
        End If
        '********************************************************************************************************

    End Sub

    ''' <summary>
    ''' Runs a parametric bootstrap. Each iteration redraws every group and set cell as iSampleSize
    ''' trials that succeed with the observed nonzero share, then recomputes two ratios for each
    ''' group and stores them under that iteration. NPC is the group's simulated proportions summed
    ''' over sets, divided by the world group's sum. MNPC is the sample-weighted total of the
    ''' per-set ratios to the world group. Each group's series is then turned into an estimate with
    ''' 95% limits.
    ''' </summary>
    Private Sub BootStrapMNPCNPC(ByRef iSampleSize(,) As Integer,
                                 ByRef fProportionNonzero(,) As Double,
                                 ByVal iGroupCount As Integer,
                                 ByVal iSetCount As Integer,
                                 ByVal iWorldGroup As Integer,
                                 ByVal iIterations As Integer,
                                 ByRef fGroupMNPCBootstrap() As Double,
                                 ByRef fGroupMNPCLower95Bootstrap() As Double,
                                 ByRef fGroupMNPCUpper95Bootstrap() As Double,
                                 ByRef fGroupNPCBootstrap() As Double,
                                 ByRef fGroupNPCLower95Bootstrap() As Double,
                                 ByRef fGroupNPCUpper95Bootstrap() As Double)
        'Randomly sample.

        Dim iIteration As Integer
        Dim iGroup, iSet, i As Integer
        ' iHit holds each cell's simulated nonzero count for the current iteration.
        Dim iHit(iGroupCount, iSetCount) As Integer
        Dim iTotalSampleSize(iGroupCount) As Integer
        Dim iTotalNonZeroSampleSize(iGroupCount) As Integer

        ' Each group has one slot per iteration, indexed 1 to iIterations.
        Dim fMNPCBootstrap(iGroupCount, iIterations) As Double
        Dim fNPCBootstrap(iGroupCount, iIterations) As Double
        ' Simulated proportions; cells with no rows are never written, so they stay at zero
        ' throughout.
        Dim fProportionNonZero_Z(iGroupCount, iSetCount) As Double
        Dim fMNPC As Double
        Dim fNPC As Double

        ' Seeds Rnd from the system timer, so repeated runs give slightly different limits.
        Randomize()

        'Cycle over the groups, adding each sample size to the pot.
        For iGroup = 1 To iGroupCount
            For iSet = 1 To iSetCount
                iTotalSampleSize(iGroup) += iSampleSize(iGroup, iSet)
                ' This denominator covers only sets where the world group's observed proportion is
                ' above zero.
                If fProportionNonzero(iWorldGroup, iSet) > 0 Then iTotalNonZeroSampleSize(iGroup) += iSampleSize(iGroup, iSet)
            Next iSet
        Next iGroup

        For iIteration = 1 To iIterations

            For iGroup = 1 To iGroupCount
                For iSet = 1 To iSetCount
                    ' Cells without rows are skipped; the hit count is reset each iteration, and
                    ' an observed share of zero always yields zero hits.
                    If iSampleSize(iGroup, iSet) > 0 Then
                        'Cycle over the sample size for each group and set. For each one randomly decide whether the value is zero.
                        iHit(iGroup, iSet) = 0
                        If fProportionNonzero(iGroup, iSet) > 0 Then
                            For i = 1 To iSampleSize(iGroup, iSet)
                                ' Rnd returns a value in [0, 1), so each trial succeeds with
                                ' probability equal to the observed share, and a share of 1
                                ' succeeds every time.
                                If Rnd() < fProportionNonzero(iGroup, iSet) Then iHit(iGroup, iSet) += 1
                            Next i
                        End If
                        ' Example: 50 rows with 12 hits give 0.24.
                        fProportionNonZero_Z(iGroup, iSet) = iHit(iGroup, iSet) / iSampleSize(iGroup, iSet)
                    End If
                Next iSet
            Next iGroup

            'Now calculate the NPC for each group for this iteration.
            fNPC = 0
            ' The NPC denominator is the world group's simulated proportions summed over all sets,
            ' unweighted.
            For iSet = 1 To iSetCount
                fNPC += fProportionNonZero_Z(iWorldGroup, iSet)
            Next iSet

            For iGroup = 1 To iGroupCount
                fMNPC = 0
                For iSet = 1 To iSetCount
                    If iSampleSize(iGroup, iSet) > 0 Then
                        ' Example for the weighted term added next: with 100 rows in the set, 400
                        ' rows over the group's world-nonzero sets, a simulated group share of 0.2
                        ' and a world share of 0.1, the term adds 2 × 0.25 = 0.5. If the simulated
                        ' world share in that set is 0, the Double division gives Infinity, or NaN
                        ' when the group's share is also 0, and that value enters the iteration's
                        ' MNPC.
                        fMNPC += fProportionNonZero_Z(iGroup, iSet)

                        'Add the world-normalised proportion for group iGroup in iteration iIteration, weighted by sample size.
                        If fProportionNonzero(iWorldGroup, iSet) > 0 Then fMNPCBootstrap(iGroup, iIteration) += (fProportionNonZero_Z(iGroup, iSet) / fProportionNonZero_Z(iWorldGroup, iSet)) * iSampleSize(iGroup, iSet) / iTotalNonZeroSampleSize(iGroup)

                    End If
                Next iSet
                ' A zero world sum gives +Infinity when the group has any simulated nonzero share
                ' and NaN when both sums are zero; otherwise NPC is the ratio of the sums.
                ' Example: group shares 0.2 and 0.4 against world shares 0.3 and 0.3 give 0.6 /
                ' 0.6 = 1.
                If fNPC = 0 Then
                    If fMNPC > 0 Then
                        fNPCBootstrap(iGroup, iIteration) = Double.PositiveInfinity
                    Else
                        fNPCBootstrap(iGroup, iIteration) = Double.NaN
                    End If
                Else
                    fNPCBootstrap(iGroup, iIteration) = fMNPC / fNPC
                End If

            Next iGroup

        Next iIteration

        For iGroup = 1 To iGroupCount
            ' Each call reads the group's row of one iteration series; alpha 0.05 gives the 95%
            ' limits.
            Call ConfidenceIntervalFromBootstrap(fNPCBootstrap, iGroup, iIterations, 0.05, fGroupNPCBootstrap(iGroup), fGroupNPCLower95Bootstrap(iGroup), fGroupNPCUpper95Bootstrap(iGroup))
            Call ConfidenceIntervalFromBootstrap(fMNPCBootstrap, iGroup, iIterations, 0.05, fGroupMNPCBootstrap(iGroup), fGroupMNPCLower95Bootstrap(iGroup), fGroupMNPCUpper95Bootstrap(iGroup))
        Next iGroup


    End Sub


    ''' <summary>
    ''' Picks the reference group: the first name equal to "world" ignoring case, otherwise the
    ''' first name whose lower-case form contains "world", such as "World total", otherwise group 1.
    ''' Names must not be Nothing, because ToLower is called on each one.
    ''' </summary>
    Private Function i_NumberOfWorldGroup(ByRef sGroupName() As String,
                                          ByVal iGroupCount As Integer) As Integer

        For i = 1 To iGroupCount
            If sGroupName(i).ToLower = "world" Then Return i
        Next i

        Dim iWorldGroup As Integer

        ' iWorldGroup is still 0 here, so the substring search runs whenever no exact match was
        ' found.
        If iWorldGroup = 0 Then
            For i = 1 To iGroupCount
                If sGroupName(i).ToLower.IndexOf("world") >= 0 Then Return i
            Next i
        End If

        ' With the fallback to 1, ratios are taken against the group at trie position 1.
        Return 1

    End Function
End Module
