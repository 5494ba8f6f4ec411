' Builds tab-separated summaries from result files and PMC article files: per-year proportions of
' rows carrying a text flag, geometric-mean and median citation counts by the position a reference
' holds in a paper section, citation averages for selected articles, and counts of article types
' per journal folder. On the citation-by-position path,
' PmcAverageCitationCountByReferencePositionFolder first loads each extended file into a DOI trie
' with summed citations. PmcCountAverageCitationsByOrder then looks up each cited DOI from the
' references-by-section file, and PmcPrintCitationOrderAverages writes one row per file and
' section. The loader must run first, because the counter reads the trie and citation arrays it
' fills by reference. The type summary walks folders recursively and shares two module-level
' progress counters and the text of the current XML file.
Imports System.IO
Partial Module WoSandScopus

    ''' <summary>
    ''' Progress counters for the recursive type summary. PmcSummariseTypesByJournal resets both;
    ''' the folder walk adds each subfolder it finds and counts each one it finishes, to build the
    ''' form title.
    ''' </summary>
    Private iPmcSubfoldersDone, iPmcSubfoldersFound As Integer
    ''' <summary>
    ''' Holds the full text of the .nxml file being summarised, and is overwritten for each file in
    ''' the folder walk.
    ''' </summary>
    Private sPmcTypesFileXml As String

    ''' <summary>
    ''' Tallies, per publication year, how many usable rows of a tab-separated results file hold "1"
    ''' in at least one of fields iFirstColumn to iLastColumn, then appends one line to swOut. The
    ''' caller owns swOut and keeps it open. A row is usable only when every flag field holds
    ''' exactly "0" or "1".
    ''' </summary>
    Private Sub PmcCountFrequencyOfTextsInArticleBodiesSummariseByYearFile(ByRef sQueryResultsFile As String, iFirstColumn As Integer, iLastColumn As Integer, _
                                                                           iStartYear As Integer, iEndYear As Integer, swOut As StreamWriter)
        'NB this reads the reults file; it does not create it.
        'Column 2 is Article freq. 3 = N; 4 = M;
        'Individual articles used. Year = Broad Publication Year.
        'Output Year, Proportion, count - all years on one line. Later can be averaged across years.
        'Compile total instances by year and total articles by year
        'Calculate propbortion
        'Write line to file starting with year.

        Dim iYear, iArticle, iIndividual, iColumn, iYearSpan As Integer
        Dim bTextPresent, bOtherTextPresent As Boolean
        Dim iYearTextCount(), iArticlesPerYear() As Integer
        Dim sLineSplit() As String
        Dim fProportion As Double
        Dim srInFile As StreamReader
        Dim sLine As String

        ' The arrays get upper bound iYearSpan, so there is one slot per year, inclusive: start
        ' 2010 and end 2012 give span 2 and slots 0 to 2, and year 2011 lands in slot 1.
        iYearSpan = iEndYear - iStartYear
        ReDim iYearTextCount(iYearSpan), iArticlesPerYear(iYearSpan)

        srInFile = New StreamReader(sQueryResultsFile)
        ' The first line is a heading and is skipped; on an empty file the loop never runs.
        sLine = srInFile.ReadLine() 'Column heading
        If sLine IsNot Nothing Then
            sLine = srInFile.ReadLine()
        End If
        Do Until sLine Is Nothing
            sLineSplit = sLine.Split(Chr(9))
            ' Rows with fewer than iLastColumn+1 fields are skipped whole, so the flag loop never
            ' reads past the split.
            If UBound(sLineSplit) >= iLastColumn Then
                ' The year comes from zero-based field 4. Val turns non-numeric text into 0, which
                ' then fails the range check unless iStartYear is 0 or below.
                iYear = CInt(Val(sLineSplit(4)))
                If iYear >= iStartYear Then
                    If iYear <= iEndYear Then
                        'ok, use the data
                        bTextPresent = False
                        bOtherTextPresent = False
                        ' Any field other than "0" or "1" (a "-1", a blank or text) sets
                        ' bOtherTextPresent, and the row is then dropped rather than counted as a
                        ' row without the text.
                        For iColumn = iFirstColumn To iLastColumn 'Split is zero-based
                            If sLineSplit(iColumn) = "1" Then
                                bTextPresent = True
                            Else
                                If sLineSplit(iColumn) <> "0" Then
                                    bOtherTextPresent = True
                                End If
                            End If
                        Next
                        ' Example: flags 0 1 0 count both the article and the hit. Flags 0 -1 0
                        ' drop the row from both totals, so the denominator holds only fully coded
                        ' rows.
                        If bOtherTextPresent = False Then
                            'only use the data if no "-1" values, as that records missing data.
                            iArticlesPerYear(iYear - iStartYear) += 1
                            If bTextPresent Then
                                iYearTextCount(iYear - iStartYear) += 1
                            End If
                        End If
                    End If
                End If
            End If
            sLine = srInFile.ReadLine()
        Loop
        srInFile.Close()

        'OK print out the data yearwise (so that output can later be averaged across years)
        swOut.Write(modBasicFileOperations.s_FileNameOfFile(sQueryResultsFile).Replace(".txt", ""))
        ' Row layout: file name with ".txt" removed, then one proportion per year, then one
        ' article count per year, all tab-separated.
        For iIndividual = 0 To iYearSpan
            ' A year with no usable rows writes -1 instead of dividing by zero. Three hits out of
            ' eight rows write 0.375000.
            If iArticlesPerYear(iIndividual) > 0 Then
                fProportion = iYearTextCount(iIndividual) / iArticlesPerYear(iIndividual)
            Else
                fProportion = -1
            End If
            swOut.Write(Chr(9) & Format(fProportion, "0.000000"))
        Next
        For iIndividual = 0 To iYearSpan
            swOut.Write(Chr(9) & CStr(iArticlesPerYear(iIndividual)))
        Next

        swOut.WriteLine()

    End Sub

    ''' <summary>
    ''' Builds a citation-by-position table for every .txt extended file in sExtendedFilesFolder. It
    ''' writes one output row per file and per section named in sSectionsToProcess; section names
    ''' are separated by "|".
    ''' </summary>
    Public Sub PmcAverageCitationCountByReferencePositionFolder(ByRef sPmcDoiReferencesBySectionFile As String, ByRef sExtendedFilesFolder As String, _
                                                        ByRef sSectionsToProcess As String, ByRef sSaveFile As String, ByRef frmSearch As Search)
        'Parse all metadata containing subfolders.
        Dim sFolderList As String
        Dim sSectionsSplit() As String, sDOI(), sDOISplit() As String
        Dim swOut As StreamWriter, sFilesList() As String
        Dim iFilesCount, iFile, iSection As Integer
        Dim iDOI(), iDOIMore() As Integer, iDOICount As Integer
        Dim iDOIYear() As Integer, fDOICitations() As Double

        sSectionsSplit = sSectionsToProcess.Split(Chr(124))
        swOut = New StreamWriter(sSaveFile)
        Try
        ' The heading matches the rows from PmcPrintCitationOrderAverages: two leading fields,
        ' then six blocks of eleven columns. The blocks cover positions 1 to 10 and the pooled 11+
        ' positions, giving geometric means, lower and upper 95% bounds, medians, total citations
        ' and counts.
        swOut.Write("File" & Chr(9) & "Geometric mean citations")
        For iSection = 1 To 10
            swOut.Write(Chr(9) & CStr(iSection))
        Next
        swOut.Write(Chr(9) & "11+")
        For iSection = 1 To 11
            swOut.Write(Chr(9) & CStr(iSection) & "L95")
        Next
        For iSection = 1 To 11
            swOut.Write(Chr(9) & CStr(iSection) & "U95")
        Next
        For iSection = 1 To 11
            swOut.Write(Chr(9) & CStr(iSection) & "Median")
        Next
        For iSection = 1 To 11
            swOut.Write(Chr(9) & CStr(iSection) & "_TotalCitations")
        Next
        For iSection = 1 To 11
            swOut.Write(Chr(9) & CStr(iSection) & "_N")
        Next
        swOut.WriteLine()

        ' Only this folder is listed, not its subfolders.
        sFilesList = Directory.GetFiles(sExtendedFilesFolder, "*.txt")
        iFilesCount = UBound(sFilesList)

        For iFile = 0 To UBound(sFilesList)
            ' Updating the form title and calling DoEvents keeps the window responsive during the
            ' long loop.
            frmSearch.Text = "Processinng " & CStr(iFile + 1) & "/" & CStr(UBound(sFilesList) + 1) & ": " & sFilesList(iFile)
            System.Windows.Forms.Application.DoEvents()

            'First, read a list of articles for the file.
            PmcReadExtendedFileForCitationCounts(sFilesList(iFile), sDOI, iDOI, iDOIMore, iDOICount, iDOIYear, fDOICitations)

            ' The DOI trie is rebuilt for each extended file, and the references-by-section file
            ' is read again for every section, so the work grows with files times sections. Each
            ' row's label is the extended file's name without folder or extension.
            For iSection = 0 To UBound(sSectionsSplit)
                'Now parse that file and record the info.
                PmcCountAverageCitationsByOrder(modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(modBasicFileOperations.s_FileNameOfFile(sFilesList(iFile))), sPmcDoiReferencesBySectionFile, sSectionsSplit(iSection), sDOI, iDOI, iDOIMore, iDOICount, iDOIYear, fDOICitations, swOut)
            Next
        Next
        Finally
            ' Finally closes the writer even when a file throws part way through.
            swOut.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Tallies citations by position like PmcCountAverageCitationsByOrder, but reads the citation
    ''' counts straight from a space-separated field instead of looking them up by DOI. iSectionCol
    ''' and iCitationCountCol are zero-based field indexes.
    ''' </summary>
    Private Sub PmcCountAverageCitationsByOrderCitationIndex(ByRef sReferencesBySectionFile As String, ByRef sSectionToProcess As String, iSectionCol As Integer,
                                                             iCitationCountCol As Integer, ByRef swOut As StreamWriter)


        Dim iCitations(,), iCitationsRest() As Double
        Dim iCitationsCount(), iCitationsRestCount As Integer, iCountInstances As Integer
        Dim sr As StreamReader
        Dim sLine As String, sSplit() As String, sSubsplit() As String, sFilename As String
        Dim iCitationIndex As Integer, iCitation As Integer
        Dim LastArrayPosition As Integer, iCitationsLastPosition As Integer

        ' Each of the ten leading positions starts with room for one value per line, and the
        ' pooled later positions with ten per line. Both grow by doubling below.
        LastArrayPosition = modBasicFileOperations.i_CountLinesInFile(sReferencesBySectionFile, False) 'Count lines in file.
        iCitationsLastPosition = LastArrayPosition * 10
        ' Position is the first dimension because ReDim Preserve can resize only the last one.
        ReDim iCitations(9, LastArrayPosition), iCitationsCount(9)
        ReDim iCitationsRest(iCitationsLastPosition)
        iCitationsRestCount = 0

        sr = New StreamReader(sReferencesBySectionFile)
        sLine = sr.ReadLine()
        If sLine IsNot Nothing Then
            sLine = sr.ReadLine()
        End If

        Do Until sLine Is Nothing
            'OK, use the line if it is the required section.
            sSplit = sLine.Split(Chr(9))
            ' Only rows with at least iCitationCountCol+1 fields are read, and iSectionCol must
            ' not exceed that index.
            If UBound(sSplit) >= iCitationCountCol Then
                If b_PmcSectionNamesMatch(sSplit(iSectionCol), sSectionToProcess) Then
                    ' The token index is the reference's order within the section: index 0 is the
                    ' first cited item, indexes 0 to 9 get their own rows, and 10 and above are
                    ' pooled.
                    sSubsplit = sSplit(iCitationCountCol).Split(Chr(32))
                    For iCitationIndex = 0 To UBound(sSubsplit)
                        If sSubsplit(iCitationIndex) <> "-1" Then

                            ' CInt can overflow on very large numbers. The Catch maps that to -1,
                            ' which the positive test below discards along with 0.
                            Try
                                iCitation = CInt(Val(sSubsplit(iCitationIndex)))
                            Catch ex As Exception
                                iCitation = -1
                            End Try

                            If iCitation > 0 Then
                                If iCitationIndex > 9 Then
                                    ' Counts are 1-based: each counter rises before the store, so
                                    ' slot 0 is never filled and readers loop from 1 to the count.
                                    If iCitationsLastPosition = iCitationsRestCount Then
                                        iCitationsLastPosition *= 2
                                        ReDim Preserve iCitationsRest(iCitationsLastPosition)
                                    End If
                                    iCitationsRestCount += 1
                                    iCitationsRest(iCitationsRestCount) = iCitation
                                Else
                                    ' LastArrayPosition is shared by all ten positions, so
                                    ' whichever fills first doubles the room for all. With 3
                                    ' lines, the fourth first-position value raises it from 3 to
                                    ' 6.
                                    If LastArrayPosition = iCitationsCount(iCitationIndex) Then
                                        LastArrayPosition *= 2
                                        ReDim Preserve iCitations(9, LastArrayPosition)
                                    End If
                                    iCitationsCount(iCitationIndex) += 1
                                    iCitations(iCitationIndex, iCitationsCount(iCitationIndex)) = iCitation
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            sLine = sr.ReadLine()
        Loop

        sr.Close()

        'Print out the Geometric mean by citation order number.
        sFilename = modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(modBasicFileOperations.s_FileNameOfFile(sReferencesBySectionFile))
        PmcPrintCitationOrderAverages(iCitations, iCitationsCount, iCitationsRest, iCitationsRestCount, sFilename, sSectionToProcess, swOut)

    End Sub

    ''' <summary>
    ''' For one section, collects the summed citations of each cited DOI, grouped by the DOI's
    ''' position in that section's reference list. It uses the trie and citation arrays filled by
    ''' PmcReadExtendedFileForCitationCounts.
    ''' </summary>
    Private Sub PmcCountAverageCitationsByOrder(ByRef sFilename As String, ByRef sPmcDoiReferencesBySectionFile As String,
                                                            ByRef sSectionToProcess As String, ByRef sDoi() As String, ByRef iDoiLessPtr() As Integer,
                                                             ByRef iDoiMorePtr() As Integer, ByRef iDoiCount As Integer, ByRef iDoiYear() As Integer,
                                                             ByRef fDoiCitations() As Double, ByRef swOut As StreamWriter)
        'Using the information for the outputted file of the DOI references by section, count the average number of citations for the 1st, 2nd.... nth article cited.
        'The derived file looks like this:
        'eLife 2015;4:e05864. DOI: 10.7554/eLife.05864 2015	Intro	10.7554/eLife.00151 10.7554/eLife.08207 NA NA NA NA NA NA NA NA NA NA NA
        'So I need to ignore the final stage of DOIs that are a multiple of four in length.

        Dim iCitations(,), iCitationsRest() As Double
        ' iCitationsCount is a local fixed-size array, so the counts start at zero on every call.
        Dim iCitationsCount(9), iCitationsRestCount, iMaxArticleCitations As Integer
        Dim sr As StreamReader, sLine As String
        Dim sSplit() As String, iCitation As Integer, iDoiPos As Integer
        Dim LastArrayPosition As Integer, iCitationsLastPosition As Integer

        ' Starting room comes from the number of DOIs in the trie, not from the line count of the
        ' references file.
        LastArrayPosition = iDoiCount 'Count lines in file.
        iCitationsLastPosition = iDoiCount * 10
        ReDim iCitations(9, LastArrayPosition)
        ReDim iCitationsRest(iCitationsLastPosition)
        iCitationsRestCount = 0

        sr = New StreamReader(sPmcDoiReferencesBySectionFile)
        sLine = sr.ReadLine()
        If sLine IsNot Nothing Then
            sLine = sr.ReadLine()
        End If

        Do Until sLine Is Nothing
            'OK, use the line if it is the required section.
            sSplit = sLine.Split(Chr(9))
            ' Rows need at least four fields: field 2 is the section name and field 3 the
            ' space-separated DOI list.
            If UBound(sSplit) > 2 Then
                If b_PmcSectionNamesMatch(sSplit(2), sSectionToProcess) Then
                    Dim ssplit2() As String = sSplit(3).Split(Chr(32))
                    For iDoiPos = 0 To UBound(ssplit2)
                        If ssplit2(iDoiPos) <> "NA" Then
                            ' Only a positive trie position is used. The value stored is that
                            ' DOI's citation sum from fDoiCitations, not a count of occurrences.
                            iCitation = Trie.i_GetTriePositionForString(ssplit2(iDoiPos), sDoi, iDoiLessPtr, iDoiMorePtr, iDoiCount, True)
                            If iCitation > 0 Then
                                ' An "NA" is skipped but still takes its index. In "a b NA c",
                                ' DOIs a and b go to positions 0 and 1, and c is recorded at
                                ' position 3.
                                If iDoiPos > 9 Then
                                    If iCitationsLastPosition = iCitationsRestCount Then
                                        iCitationsLastPosition *= 2
                                        ReDim Preserve iCitationsRest(iCitationsLastPosition)
                                    End If
                                    iCitationsRestCount += 1
                                    iCitationsRest(iCitationsRestCount) = fDoiCitations(iCitation)
                                Else
                                    If LastArrayPosition = iCitationsCount(iDoiPos) Then
                                        LastArrayPosition *= 2
                                        ReDim Preserve iCitations(9, LastArrayPosition)
                                    End If
                                    iCitationsCount(iDoiPos) += 1
                                    iCitations(iDoiPos, iCitationsCount(iDoiPos)) = fDoiCitations(iCitation)
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            sLine = sr.ReadLine()
        Loop
        sr.Close()

        'Print out the Geometric mean by citation order number.
        PmcPrintCitationOrderAverages(iCitations, iCitationsCount, iCitationsRest, iCitationsRestCount, sFilename, sSectionToProcess, swOut)

    End Sub

    ''' <summary>
    ''' Turns the per-position arrays into one tab-separated row: label and section, then eleven
    ''' geometric means, eleven lower bounds, eleven upper bounds, eleven medians, eleven totals and
    ''' eleven counts. Index 10 stands for every position from the eleventh on.
    ''' </summary>
    Private Sub PmcPrintCitationOrderAverages(ByRef fCitationsByOrder(,) As Double, ByRef iCitationsByOrderCount() As Integer, ByRef fCitationsByOrderRest() As Double,
                                              ByRef iCitationsByOrderRestCount As Integer, ByRef sFilename As String, ByRef sSectionToProcess As String,
                                              ByRef swOut As StreamWriter)

        'Print out the Geometric mean by citation order number.
        Dim iGeomMean(), iGeomMeanL95(), iGeomMeanU95(), iMedian() As Double
        Dim iCitationOrder, iIndividual As Integer, fSum As Double
        ReDim iGeomMean(10), iGeomMeanL95(10), iGeomMeanU95(10), iMedian(10)
        For iCitationOrder = 0 To 9
            ' Each call works on one row of the 2D array over elements 1 to the count, matching
            ' the 1-based fill.
            GeometricMeanCI(fCitationsByOrder, iCitationOrder, 1, iCitationsByOrderCount(iCitationOrder), 0.05, 0, iGeomMean(iCitationOrder), iGeomMeanL95(iCitationOrder), iGeomMeanU95(iCitationOrder))
            iMedian(iCitationOrder) = f_MedianDoubleArray(fCitationsByOrder, iCitationOrder, 1, iCitationsByOrderCount(iCitationOrder), 1850)
        Next
        Dim fLast As Double
        ' The pooled values sit in a 1D array, so a different argument layout is used; its extra
        ' output fLast is not written out.
        GeometricMeanCI(fCitationsByOrderRest, 1, iCitationsByOrderRestCount, 0.05, 0, iGeomMean(10), iGeomMeanL95(10), iGeomMeanU95(10), fLast)
        'Calculate median for last column likewise
        iMedian(10) = f_MedianSingleArray(fCitationsByOrderRest, 1, iCitationsByOrderRestCount, 1850)

        swOut.Write(sFilename & Chr(9) & sSectionToProcess)
        For iCitationOrder = 0 To 10
            swOut.Write(Chr(9) & Format(iGeomMean(iCitationOrder), "0.000"))
        Next
        For iCitationOrder = 0 To 10
            swOut.Write(Chr(9) & Format(iGeomMeanL95(iCitationOrder), "0.000"))
        Next
        For iCitationOrder = 0 To 10
            swOut.Write(Chr(9) & Format(iGeomMeanU95(iCitationOrder), "0.000"))
        Next
        For iCitationOrder = 0 To 10
            swOut.Write(Chr(9) & Format(iMedian(iCitationOrder), "0.000"))
        Next
        'Total citations
        For iCitationOrder = 0 To 9
            ' Totals sum the same elements that feed the means; values 2, 4 and 8 at one position
            ' give 14.0.
            fSum = 0
            For iIndividual = 1 To iCitationsByOrderCount(iCitationOrder)
                fSum += fCitationsByOrder(iCitationOrder, iIndividual)
            Next
            swOut.Write(Chr(9) & Format(fSum, "0.0"))
        Next
        fSum = 0
        For iIndividual = 1 To iCitationsByOrderRestCount
            fSum += fCitationsByOrderRest(iIndividual)
        Next
        swOut.Write(Chr(9) & Format(fSum, "0.0"))
        'N
        For iCitationOrder = 0 To 9
            swOut.Write(Chr(9) & CStr(iCitationsByOrderCount(iCitationOrder)))
        Next
        ' The count for the pooled positions ends the line.
        swOut.WriteLine(Chr(9) & CStr(iCitationsByOrderRestCount))

    End Sub

    ''' <summary>
    ''' Loads one extended file into a DOI trie. For each usable row it sums seven citation fields,
    ''' and when the sum is at least about one it stores the total and the publication year at the
    ''' DOI's trie position. The arrays are replaced on every call.
    ''' </summary>
    Private Sub PmcReadExtendedFileForCitationCounts(ByRef sExtendedFile As String, ByRef sDoi() As String, ByRef iDoiLessPtr() As Integer,
                                  ByRef iDoiMorePtr() As Integer, ByRef iDoiCount As Integer, ByRef iDoiYear() As Integer, ByRef fDoiCitations() As Double)
        Dim sr As StreamReader, sLine As String, sSplit() As String, iPtr As Integer
        Dim fSum As Double

        'Count records in Extended file.
        'Use an upper bound estimate for the size of the arrays.
        iDoiCount = modBasicFileOperations.i_CountLinesInFile(sExtendedFile, False) + 1
        System.Windows.Forms.Application.DoEvents()

        ' Room is the line count plus one, which covers every row plus slot 0.
        ReDim sDoi(iDoiCount), iDoiLessPtr(iDoiCount), iDoiMorePtr(iDoiCount)
        ReDim iDoiYear(iDoiCount), fDoiCitations(iDoiCount)

        sr = New StreamReader(sExtendedFile)

        ' iDoiCount served as the room estimate and is reset here before the trie calls receive
        ' it.
        iDoiCount = 0
        sLine = sr.ReadLine()
        If sLine IsNot Nothing Then
            'read past titles
            sLine = sr.ReadLine()
        End If
        Do Until sLine Is Nothing
            sSplit = sLine.Split(Chr(9))
            ' Rows need at least 14 fields, since fields 7 to 13 are summed.
            If UBound(sSplit) > 12 Then
                'Use the line.
                fSum = Val(sSplit(7))
                For iPtr = 1 To 6
                    fSum += Val(sSplit(7 + iPtr))
                Next
                ' Rows summing to zero never enter the trie, so uncited articles are absent from
                ' later lookups. Fields 0 0 1 0 0 0 0 sum to 1 and are kept.
                If fSum > 0.99 Then
                    ' The DOI comes from field 6.
                    iPtr = Trie.i_GetTriePositionForString(sSplit(6), sDoi, iDoiLessPtr, iDoiMorePtr, iDoiCount, False)
                    fDoiCitations(iPtr) = fSum
                    ' If CInt overflows, the empty Catch leaves the year at 0.
                    Try
                        iDoiYear(iPtr) = CInt(Val(sSplit(3))) 'publication year.
                    Catch ex As Exception

                    End Try
                End If
            End If
            sLine = sr.ReadLine()
        Loop

        sr.Close()

    End Sub

    ''' <summary>
    ''' Maps a section code to the short label used in output headings; code 0 means all sections.
    ''' </summary>
    Private Function s_PmcSectionName(ByVal iSection As Integer) As String
        'See b_PmcSectionNamesMatch for some potentially relevant observations.
        'Principally used for the various headings for IMRAD numbering in a few functions.
        Select Case iSection
            Case 0
                Return "All"
            Case igPmcSection_Intro
                Return "Intro"
            Case igPmcSection_Background
                Return "Backgrd"
            Case igPmcSection_Methods
                Return "Methods"
            Case igPmcSection_Results
                Return "Results"
            Case igPmcSection_Discussion
                Return "Discuss"
            Case igPmcSection_Conclusion
                Return "Concl"
            ' Codes outside 0 to igPmcSectionCount return an empty string.
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Writes one summary row for a set of selected articles. The row holds the file name without
    ''' extension, the section, the minimum, the must-be-max flag and the selected count, then
    ''' blocks of geometric means, lower bounds and upper bounds for columns 0 to iLastArrayElement.
    ''' Column 0 is included, which holds the per-article maximum or total set by
    ''' PmcReadExtendedFile.
    ''' </summary>
    Private Sub PmcAverageCitationCounts2(ByRef sFile As String, iSection As Integer, bSectionMustBeMax As Boolean, iArticleCitationsSectionMin As Integer,
                                    ByRef fArticleCitationsSelected(,) As Double, ByRef iArticleCitationsSelectedCount As Integer,
                                          iLastArrayElement As Integer, ByRef swOut As StreamWriter)
        Dim fMean(), fL95(), fU95() As Double
        Dim iCol As Integer

        ReDim fMean(iLastArrayElement), fL95(iLastArrayElement), fU95(iLastArrayElement)

        swOut.Write(modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sFile) & Chr(9) & CStr(iSection) & Chr(9) & CStr(iArticleCitationsSectionMin) & Chr(9) &
                    CStr(bSectionMustBeMax) & Chr(9) & CStr(iArticleCitationsSelectedCount))

        For iCol = 0 To iLastArrayElement
            ' Means are written at once; the bounds are kept and written as their own blocks
            ' afterwards.
            Stats.ConfidenceIntervalGeometricArrayCol1(fArticleCitationsSelected, iCol, iArticleCitationsSelectedCount, fMean(iCol), fL95(iCol), fU95(iCol))
            swOut.Write(Chr(9) & Format(fMean(iCol), "0.000"))
        Next
        For iCol = 0 To iLastArrayElement
            swOut.Write(Chr(9) & Format(fL95(iCol), "0.000"))
        Next
        For iCol = 0 To iLastArrayElement
            swOut.Write(Chr(9) & Format(fU95(iCol), "0.000"))
        Next
        swOut.WriteLine()

    End Sub

    ''' <summary>
    ''' Same row layout as PmcAverageCitationCounts2, but with columns fixed to 1 to 6, so combined
    ''' column 0 is left out and slot 0 of the local arrays stays unused.
    ''' </summary>
    Private Sub PmcAverageCitationCounts(ByRef sFile As String, iSection As Integer, bSectionMustBeMax As Boolean, iArticleCitationsSectionMin As Integer,
                                    ByRef fArticleCitationsSelected(,) As Double, ByRef iArticleCitationsSelectedCount As Integer,
                                         ByRef swOut As StreamWriter)
        Dim fMean(6), fL95(6), fU95(6) As Double
        Dim iCol As Integer

        swOut.Write(modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sFile) & Chr(9) & CStr(iSection) & Chr(9) & CStr(iArticleCitationsSectionMin) & Chr(9) &
                    CStr(bSectionMustBeMax) & Chr(9) & CStr(iArticleCitationsSelectedCount))

        For iCol = 1 To 6
            Stats.ConfidenceIntervalGeometricArrayCol1(fArticleCitationsSelected, iCol, iArticleCitationsSelectedCount, fMean(iCol), fL95(iCol), fU95(iCol))
            swOut.Write(Chr(9) & Format(fMean(iCol), "0.000"))
        Next
        For iCol = 1 To 6
            swOut.Write(Chr(9) & Format(fL95(iCol), "0.000"))
        Next
        For iCol = 1 To 6
            swOut.Write(Chr(9) & Format(fU95(iCol), "0.000"))
        Next
        swOut.WriteLine()

    End Sub

    ''' <summary>
    ''' Copies all seven columns of each qualifying article into fArticleCitationsSelected, from
    ''' slot 1. An article qualifies when its value in column iSection is at least the minimum and,
    ''' if bSectionMustBeMax is True, also at least column 0. The caller sizes the target to 7 rows
    ''' and iArticleCount columns.
    ''' </summary>
    Private Sub PmcSelectArticleCitations(ByRef fArticleCitations(,) As Double, iArticleCount As Integer, iSection As Integer, bSectionMustBeMax As Boolean,
                                          iArticleCitationsSectionMin As Integer, ByRef fArticleCitationsSelected(,) As Double, ByRef iArticleCitationsSelectedCount As Integer)

        Dim iArticle, iCol As Integer
        Dim fCriterion As Double

        iArticleCitationsSelectedCount = 0
        fCriterion = iArticleCitationsSectionMin
        ' Articles are read from slot 1 to iArticleCount, matching the 1-based fill of
        ' PmcReadExtendedFile.
        For iArticle = 1 To iArticleCount
            If fArticleCitations(iSection, iArticle) >= fCriterion Then
                'Yes, we have a match for the first condition.
                If bSectionMustBeMax = False OrElse fArticleCitations(iSection, iArticle) >= fArticleCitations(0, iArticle) Then
                    'Yes, we have a match for the second condition
                    iArticleCitationsSelectedCount += 1
                    For iCol = 0 To 6
                        fArticleCitationsSelected(iCol, iArticleCitationsSelectedCount) = fArticleCitations(iCol, iArticle)
                    Next
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' For each usable row, fills fArticleCitations(1 to 6, n) from fields 8 to 13, with n counting
    ''' from 1. Column 0 depends on iUseForZeroArrayPos: 0 keeps the largest of the six, 1 their
    ''' sum, and any other code leaves it untouched.
    ''' </summary>
    Private Sub PmcReadExtendedFile(ByRef sFile As String, iUseForZeroArrayPos As Integer, ByRef fArticleCitations(,) As Double,
                                    ByRef iArticleCount As Integer)
        Dim sr As StreamReader, sLine As String, sSplit() As String, iIndividual As Integer

        iArticleCount = 0
        sr = New StreamReader(sFile)
        sLine = sr.ReadLine()
        If sLine IsNot Nothing Then
            'read past titles
            sLine = sr.ReadLine()
        End If
        Do Until sLine Is Nothing
            sSplit = sLine.Split(Chr(9))
            ' A row must reach field 13 to be read.
            If UBound(sSplit) > 12 Then
                iArticleCount += 1
                For iIndividual = 1 To 6
                    fArticleCitations(iIndividual, iArticleCount) = Val(sSplit(7 + iIndividual))
                    ' Column 0 is never reset here, so the caller supplies a zeroed array. Values
                    ' 2 0 5 1 0 0 then give 5 in mode 0 and 8 in mode 1.
                    Select Case iUseForZeroArrayPos
                        Case 0
                            If fArticleCitations(iIndividual, iArticleCount) > fArticleCitations(0, iArticleCount) Then
                                fArticleCitations(0, iArticleCount) = fArticleCitations(iIndividual, iArticleCount)
                            End If
                        Case 1
                            fArticleCitations(0, iArticleCount) += fArticleCitations(iIndividual, iArticleCount)
                    End Select
                Next
            End If
            sLine = sr.ReadLine()
        Loop
        sr.Close()

    End Sub

    Public Sub PmcSummariseTypesByJournal(ByRef sFolder As String, ByRef sTargetFile As String, ByRef frmSearch As Search)
        Dim swOut As StreamWriter

        swOut = New StreamWriter(sTargetFile)
        Try
            ' One row is written per folder that holds .nxml files, found by walking sFolder and
            ' all its subfolders.
            swOut.WriteLine("SourceFolder" & Chr(9) & "SourceJournal" & Chr(9) & "Articles" & Chr(9) & "blank" & Chr(9) & "TypesList")
            ' iPmcSubfoldersDone and iPmcSubfoldersFound are module-level and are reset here, so each call starts its progress
            ' afresh.
            iPmcSubfoldersDone = 0
            iPmcSubfoldersFound = 0
            PmcSummariseTypesByJournalFolderAndSubfolders(sFolder, swOut, frmSearch)
        Finally
            swOut.Close()
        End Try

    End Sub

    ''' <summary>
    ''' For one folder, counts article types from every .nxml file in a trie and writes them in
    ''' falling order of frequency, then recurses into each subfolder. A folder's own row comes
    ''' before its subfolders' rows.
    ''' </summary>
    Private Sub PmcSummariseTypesByJournalFolderAndSubfolders(ByRef sFolder As String, ByRef swOut As StreamWriter, ByRef frmSearch As Search)
        Dim sFilesList() As String, iFile As Integer
        Dim sFolderList() As String

        Dim sJournalTitle, sYear, sDOI, sTitle, sOther, sType As String
        Dim iTypesCount As Integer = 100
        Dim sTypes() As String, iTypesLess(), iTypesMore(), iTypesFreq() As Integer
        Dim iTriePos As Integer, iIndividual As Integer

        sFilesList = Directory.GetFiles(sFolder, "*.nxml")
        If UBound(sFilesList) >= 0 Then
            ' Arrays start with upper bound 100 and are built only when the folder has .nxml
            ' files.
            ReDim sTypes(iTypesCount), iTypesLess(iTypesCount), iTypesMore(iTypesCount), iTypesFreq(iTypesCount)
            'Compile list for the folder.
            For iFile = 0 To UBound(sFilesList)
                sPmcTypesFileXml = modBasicFileOperations.s_ReadFile(sFilesList(iFile))
                ' The journal title written below is whatever the last file's extraction left in
                ' sJournalTitle.
                PmcExtractMetaData(sPmcTypesFileXml, sJournalTitle, sDOI, sYear, sTitle, sOther, sType)
                Trie.i_GetTriePositionForStringAndRecordCount(sType, 1, sTypes, iTypesFreq, iTypesLess, iTypesMore, iTriePos)
            Next
            'Sort by order freq
            Dim sFolder2 As String = modSiteNameExtractionAndSiteADMs.s_FolderFinalOfFile(sFilesList(0))
            ' After the loop, iTriePos bounds the distinct types in slots 1 to iTriePos. iOrder
            ' starts in identity order, and the sort reorders it by falling frequency instead of
            ' moving the trie arrays.
            Dim iOrder(iTriePos + 1) As Integer
            For iIndividual = 1 To iTriePos
                iOrder(iIndividual) = iIndividual
            Next
            Sort.QuickSortNumbersDescendingViaIndex(iTypesFreq, iOrder, 1, iTriePos)
            ' The trailing tab here plus the leading tab of each pair leave the empty "blank"
            ' field. A row reads folder, journal, 12, empty, research-article, 10, review-article,
            ' 2.
            swOut.Write(sFolder2 & Chr(9) & sJournalTitle & Chr(9) & CStr(UBound(sFilesList) + 1) & Chr(9))
            For iIndividual = 1 To iTriePos
                swOut.Write(Chr(9) & sTypes(iOrder(iIndividual)) & Chr(9) & CStr(iTypesFreq(iOrder(iIndividual))))
            Next
            swOut.WriteLine()
        End If

        ' Subfolders are listed after the folder's own row is written.
        sFolderList = Directory.GetDirectories(sFolder, "*.*")
        ' iPmcSubfoldersFound grows as subfolders are found, so the total shown in the title rises during the run.
        If UBound(sFolderList) >= 0 Then iPmcSubfoldersFound += (1 + UBound(sFolderList))
        For iIndividual = 0 To UBound(sFolderList)
            'Recurse
            PmcSummariseTypesByJournalFolderAndSubfolders(sFolderList(iIndividual), swOut, frmSearch)
            ' iPmcSubfoldersDone counts subfolders finished, and the title shows the parent folder.
            iPmcSubfoldersDone += 1
            frmSearch.Text = CStr(iPmcSubfoldersDone) & "/" & CStr(iPmcSubfoldersFound) & ": " & sFolder
            System.Windows.Forms.Application.DoEvents()
        Next

    End Sub

    Public Sub PmcDataSharingStatementsExtractFromAllXmlFilesInFolderAndSubfolders(ByRef sPmcFolder As String,
                                                                                   ByRef sTypesToProcessList As String,
                                                                                   ByRef sTargetFile As String, ByRef frmSearch As Search)

        ' Forwards to the general extractor with the data-sharing-statements mode code, two empty
        ' strings, the caller's types list and 0.
        PmcExtractSpecifiedInfoFromAllXmlFilesInFolderAndSubfolders _
            (sPmcFolder, igPmcDataSharingStatementsExtract, sTargetFile, "", "", sTypesToProcessList, 0, frmSearch)
    End Sub
End Module
