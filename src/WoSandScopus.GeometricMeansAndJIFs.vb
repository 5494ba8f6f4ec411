' Computes summary statistics over citation-count arrays, and builds per-journal, per-year
' citation tables from a tab-separated document file. The geometric-mean routines take ln(1 + x)
' of each value, average the logs, place a t-based interval around that mean in log space, and map
' results back with exp(x) - 1. CalculateJIFs has ReadCitationDataYearOnly fill parallel 1-based
' document arrays, with journals turned into trie positions. It then totals documents, citations
' and log citations per journal and year offset, and hands the totals to WriteJIFTables.
' WriteJIFTables reads columns 0 to 2 under the in-press, no-date and year-0 headings and years
' from column 3 on, so i_JournalYearOffset has to produce that layout.
Imports System.IO
Imports PelneRel.Stats

Partial Module WoSandScopus

    ''' <summary>
    ''' Keeps the values in fCount(iFirst..iLast) that are at least fMinValue, packs their logs into
    ''' fX from index 0, and returns the back-transformed mean, interval and kept count. Example
    ''' with fMinValue 0 and values 0, 3, 8: logs 0, 1.386 and 2.197 average 1.194, so fGeoMean =
    ''' exp(1.194) - 1 ≈ 2.30.
    ''' </summary>
    Public Sub GeometricMeanCI(ByRef fCount() As Double, ByVal iFirst As Integer, ByVal iLast As Integer, ByRef fAlpha As Double, ByRef fMinValue As Double, ByRef fGeoMean As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double, ByRef iValidCount As Integer)

        Dim [iN] As Integer = iLast - iFirst + 1
        Dim i As Integer
        Dim iM As Integer
        Dim fX() As Double
        Dim fMean As Double
        Dim fStDev As Double
        Dim iNN As Integer

        ' iM starts at -1 so that it is always the index of the last stored log and the kept count
        ' is iM + 1.
        iM = -1
        ' An upper bound of iN gives iN + 1 slots, so there is room even if every value in the
        ' range passes the filter.
        ReDim fX([iN])
        iNN = iLast - iFirst + 1
        For i = 0 To [iN] - 1
            If fCount(iFirst + i) >= fMinValue Then
                iM = iM + 1
                ' Adding 1 before the log makes a zero count give 0 rather than negative infinity.
                fX(iM) = Math.Log(1 + fCount(iFirst + i))
            End If
        Next i

        iValidCount = iM + 1
        ' When nothing reaches fMinValue, all three outputs are 0 and iValidCount is 0, so callers
        ' can tell an empty range by the count.
        If iValidCount < 1 Then
            fGeoMean = 0
            fLower95 = 0
            fUpper95 = 0
            Exit Sub
        End If

        ' Mean and deviation run over fX(0..iM) only, so unfilled slots at the end of fX never
        ' enter the statistics.
        fMean = f_SampleMean(fX, 0, iM)
        fStDev = f_SampleStandardDeviation(fX, fMean, 0, iM)

        fGeoMean = Math.Exp(fMean) - 1
        ' Uses 'iValidCount - 1' rather than '(iNN - 1)' to include only found data (change made 4/1/2013)
        fLower95 = Math.Exp(fMean - f_TTabulated((iValidCount) - 1, fAlpha) * fStDev / Math.Sqrt(iValidCount)) - 1
        ' The half-width is symmetric in log space, so after exp(x) - 1 the upper bound sits
        ' further from fGeoMean than the lower bound does.
        fUpper95 = Math.Exp(fMean + f_TTabulated((iValidCount) - 1, fAlpha) * fStDev / Math.Sqrt(iValidCount)) - 1

    End Sub
    ''' <summary>
    ''' Same calculation as the one-dimensional overload, reading fCount(iCol1, iFirst..iLast) along
    ''' the second index. This overload does not report the number of kept values.
    ''' </summary>
    Public Sub GeometricMeanCI(ByRef fCount(,) As Double, ByVal iCol1 As Integer, ByVal iFirst As Integer, ByVal iLast As Integer, ByRef fAlpha As Double, ByRef fMinValue As Double, ByRef fGeoMean As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double)

        Dim [iN] As Integer = iLast - iFirst + 1
        Dim i As Integer
        Dim iM As Integer
        Dim fX() As Double
        Dim fMean As Double
        Dim fStDev As Double
        Dim iNN As Integer

        iM = -1
        ReDim fX([iN])
        iNN = iLast - iFirst + 1
        For i = 0 To [iN] - 1
            If fCount(iCol1, iFirst + i) >= fMinValue Then
                iM = iM + 1
                fX(iM) = Math.Log(1 + fCount(iCol1, iFirst + i))
            End If
        Next i
        ' No value reached fMinValue: all outputs are 0.
        If iM < 0 Then
            fGeoMean = 0
            fLower95 = 0
            fUpper95 = 0
            Exit Sub
        End If
        ' iNN is reset from the range length to the kept count, so the degrees of freedom and the
        ' square root of n both use the filtered data.
        iNN = iM + 1
        fMean = f_SampleMean(fX, 0, iM)
        fStDev = f_SampleStandardDeviation(fX, fMean, 0, iM)

        fGeoMean = Math.Exp(fMean) - 1
        fLower95 = Math.Exp(fMean - f_TTabulated(iNN - 1, fAlpha) * fStDev / Math.Sqrt(iNN)) - 1
        fUpper95 = Math.Exp(fMean + f_TTabulated(iNN - 1, fAlpha) * fStDev / Math.Sqrt(iNN)) - 1

    End Sub

    ''' <summary>
    ''' Copies the values in fCount(iCol1, iFirst..iLast) that are at least fMinValue into fX from
    ''' index 0, and passes f_Median the index of the last copied value.
    ''' </summary>
    Public Function f_MedianDoubleArray(ByRef fCount(,) As Double, ByVal iCol1 As Integer, ByVal iFirst As Integer, ByVal iLast As Integer, ByRef fMinValue As Double) As Double

        Dim [iN] As Integer = iLast - iFirst + 1
        Dim i As Integer
        Dim iM As Integer
        Dim fX() As Double
        Dim iNN As Integer

        iM = -1
        ReDim fX([iN])
        iNN = iLast - iFirst + 1
        For i = 0 To [iN] - 1
            If fCount(iCol1, iFirst + i) >= fMinValue Then
                iM = iM + 1
                fX(iM) = fCount(iCol1, iFirst + i)
            End If
        Next
        ' iM < 1 covers both no qualifying value and exactly one, so a single qualifying value
        ' also gives -1.
        If iM < 1 Then
            Return -1
        Else
            Return f_Median(fX, iM)
        End If

    End Function

    ''' <summary>
    ''' Fixes the second and third indexes and scans the first from iCol1First to iCol1Last, keeping
    ''' values at least fMinValue. The median is taken over the kept values, or -1 is returned if
    ''' none qualify. Example: kept values 5, 2 and 9 land in fX(1..3) with iM = 3.
    ''' </summary>
    Public Function f_MedianTripleArray(ByRef fData(,,) As Double, ByVal iCol1First As Integer, ByVal iCol1Last As Integer, ByRef iCol2Value As Integer, ByRef iCol3Value As Integer, ByVal fMinValue As Double) As Double

        Dim [iN] As Integer = iCol1Last - iCol1First + 1
        Dim iCol1 As Integer
        Dim iM As Integer
        Dim fX() As Double

        ' Starting at 0 puts the first kept value in slot 1, so iM ends equal to the number kept.
        iM = 0
        ReDim fX([iN])

        For iCol1 = iCol1First To iCol1Last
            If fData(iCol1, iCol2Value, iCol3Value) >= fMinValue Then
                iM = iM + 1
                fX(iM) = fData(iCol1, iCol2Value, iCol3Value)
            End If
        Next iCol1

        If iM < 1 Then
            Return -1
        Else
            Return f_Median(fX, iM)
        End If

    End Function

    ''' <summary>
    ''' Collects values the same way as f_MedianTripleArray, filling slots 1..iM, and averages
    ''' exactly those slots. It returns -1 when no value reaches fMinValue.
    ''' </summary>
    Public Function f_MeanTripleArray(ByRef fData(,,) As Double, ByVal iCol1First As Integer, ByVal iCol1Last As Integer, ByRef iCol2Value As Integer, ByRef iCol3Value As Integer, ByVal fMinValue As Double) As Double

        Dim [iN] As Integer = iCol1Last - iCol1First + 1
        Dim iCol1 As Integer
        Dim iM As Integer
        Dim fX() As Double

        iM = 0
        ReDim fX([iN])
        For iCol1 = iCol1First To iCol1Last
            If fData(iCol1, iCol2Value, iCol3Value) >= fMinValue Then
                iM = iM + 1
                fX(iM) = fData(iCol1, iCol2Value, iCol3Value)
            End If
        Next iCol1

        If iM < 1 Then
            Return -1
        Else
            Return f_SampleMean(fX, 1, iM)
        End If

    End Function

    ''' <summary>
    ''' For fixed first and third indexes, scans the second index and returns the name from
    ''' sCol2Names of the largest value, joining tied names with commas. Example: values 3, 5, 5
    ''' under names A, B, C give "A", then "B", then "B,C". A later, strictly larger value replaces
    ''' the whole tie list.
    ''' </summary>
    Public Function s_HighestCol2InTripleArray(ByRef fData(,,) As Double, ByVal iCol1 As Integer, ByVal iCol2First As Integer, ByRef iCol2Last As Integer, ByRef iCol3Value As Integer, ByRef sCol2Names() As String) As String

        Dim sResults As String
        Dim fTemp As Double
        Dim iCol As Integer

        ' Only iCol2Last is tested here, so "" is returned whenever it is below 1, whatever
        ' iCol2First is.
        If iCol2Last < 1 Then
            Return ""
        End If

        sResults = sCol2Names(iCol2First)
        fTemp = fData(iCol1, iCol2First, iCol3Value)

        For iCol = iCol2First + 1 To iCol2Last
            If fData(iCol1, iCol, iCol3Value) > fTemp Then
                sResults = sCol2Names(iCol)
                fTemp = fData(iCol1, iCol, iCol3Value)
            ElseIf fData(iCol1, iCol, iCol3Value) = fTemp Then
                sResults = sResults & "," & sCol2Names(iCol)
            End If
        Next iCol

        Return sResults

    End Function

    ''' <summary>
    ''' Mirror of s_HighestCol2InTripleArray that keeps the smallest value. Example: values 2, 2, 1
    ''' under names A, B, C give "A", then "A,B", then "C".
    ''' </summary>
    Public Function s_LowestCol2InTripleArray(ByRef fData(,,) As Double, ByVal iCol1 As Integer, ByVal iCol2First As Integer, ByRef iCol2Last As Integer, ByRef iCol3Value As Integer, ByRef sCol2Names() As String) As String

        Dim sResults As String
        Dim fTemp As Double
        Dim iCol As Integer

        If iCol2Last < 1 Then
            Return ""
        End If

        sResults = sCol2Names(iCol2First)
        fTemp = fData(iCol1, iCol2First, iCol3Value)

        For iCol = iCol2First + 1 To iCol2Last
            If fData(iCol1, iCol, iCol3Value) < fTemp Then
                sResults = sCol2Names(iCol)
                fTemp = fData(iCol1, iCol, iCol3Value)
            ElseIf fData(iCol1, iCol, iCol3Value) = fTemp Then
                sResults = sResults & "," & sCol2Names(iCol)
            End If
        Next iCol

        Return sResults

    End Function

    ''' <summary>
    ''' One-dimensional form of f_MedianDoubleArray: qualifying values fill fX from index 0, and
    ''' fewer than two of them give -1.
    ''' </summary>
    Public Function f_MedianSingleArray(ByRef fCount() As Double, ByVal iFirst As Integer, ByVal iLast As Integer, ByRef fMinValue As Double) As Double

        Dim [iN] As Integer = iLast - iFirst + 1
        Dim i As Integer
        Dim iM As Integer
        Dim fX() As Double
        Dim iNN As Integer

        iM = -1
        ReDim fX([iN])
        iNN = iLast - iFirst + 1
        For i = 0 To [iN] - 1
            If fCount(iFirst + i) >= fMinValue Then
                iM = iM + 1
                fX(iM) = fCount(iFirst + i)
            End If
        Next
        If iM < 1 Then
            Return -1
        Else
            Return f_Median(fX, iM)
        End If

    End Function

  
    ''' <summary>
    ''' Takes no minimum filter. iIndex(iFirst..iLast) selects which entries of
    ''' iDocumentCitationCount enter the statistics, so a subset can be summarised through its index
    ''' list. n is the full length of the index range.
    ''' </summary>
    Public Sub GeometricMeanCIIndexed(ByRef iDocumentCitationCount() As Integer, ByRef iIndex() As Integer, ByVal iFirst As Integer, ByVal iLast As Integer, ByRef fAlpha As Double, ByRef fGeoMean As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double)

        Dim [iN] As Integer = iLast - iFirst + 1
        Dim i As Integer
        Dim fX() As Double
        Dim fMean As Double
        Dim fStDev As Double
        Dim iNN As Integer

        ReDim fX([iN])
        iNN = iLast - iFirst + 1
        For i = 0 To [iN] - 1
            ' Each citation count is reached through the index array, and ln(1 + count) is stored
            ' densely from slot 0.
            fX(i) = Math.Log(1 + iDocumentCitationCount(iIndex(iFirst + i)))
        Next

        fMean = f_SampleMean(fX, 0, [iN] - 1)
        fStDev = f_SampleStandardDeviation(fX, fMean, 0, [iN] - 1)

        fGeoMean = Math.Exp(fMean) - 1
        fLower95 = Math.Exp(fMean - Stats.f_TTabulated(iNN - 1, fAlpha) * fStDev / Math.Sqrt(iNN)) - 1
        fUpper95 = Math.Exp(fMean + Stats.f_TTabulated(iNN - 1, fAlpha) * fStDev / Math.Sqrt(iNN)) - 1

    End Sub

    ''' <summary>
    ''' Runs the journal-impact pipeline in order: read the rows, find the year range, accumulate
    ''' per-journal, per-year totals, then write the tables. The steps depend on each other's
    ''' output, so that order is required.
    ''' </summary>
    Public Sub CalculateJIFs(ByRef sSourceFile As String, ByVal iCitationCol As Integer, ByVal iJournalCol As Integer, ByVal iYearCol As Integer, ByVal iTypeCol As Integer, ByRef sArticleType As String, ByRef sSaveFile As String, ByRef frmSearch As Search)

        ' One slot per line plus one, because documents are stored from index 1 and the reader
        ' drops the header line. Every kept row therefore fits.
        Dim iMaxRows As Integer = i_CountLinesInFile(sSourceFile, False) + 1
        Dim i As Integer
        Dim j As Integer
        Dim iDocumentCitationCount() As Integer
        Dim iDocumentYear() As Integer
        Dim iDocumentJournalID() As Integer
        Dim iDocumentCount As Integer
        Dim sJournalName() As String
        Dim iJournalNameLessPtr() As Integer
        Dim iJournalNameMorePtr() As Integer
        Dim iJournalCount As Integer
        Dim iFirstYear As Integer, iLastYear As Integer
        Dim iPtr As Integer
        Dim iAllCitationCount(,) As Integer
        Dim iAllDocumentCount(,) As Integer
        Dim fAllLogCitationCount(,) As Double

        ' Column arguments come in 1-based and the reader works 0-based. A 0 argument becomes -1,
        ' which the reader takes as "column not given".
        iCitationCol = iCitationCol - 1
        iJournalCol = iJournalCol - 1
        iYearCol = iYearCol - 1
        iTypeCol = iTypeCol - 1

        ' Shows the file name in the form caption, and DoEvents lets the form repaint before the
        ' long read begins.
        frmSearch.Text = sSourceFile
        Application.DoEvents()

        ReDim iDocumentCitationCount(iMaxRows)
        ReDim iDocumentYear(iMaxRows)
        ReDim iDocumentJournalID(iMaxRows)
        ' Journal name and trie pointer arrays get one slot per row, since each row could bring in
        ' a new journal.
        ReDim sJournalName(iMaxRows)
        ReDim iJournalNameLessPtr(iMaxRows)
        ReDim iJournalNameMorePtr(iMaxRows)

        ReadCitationDataYearOnly(sSourceFile, iCitationCol, iJournalCol, iYearCol, iTypeCol, sArticleType, iDocumentCitationCount, iDocumentYear, iDocumentJournalID, iDocumentCount, sJournalName, iJournalNameLessPtr, iJournalNameMorePtr, iJournalCount)
        SetFirstAndLastYearOfDocuments(iDocumentYear, iDocumentCount, iFirstYear, iLastYear)

        ' The second dimension runs from 0 to span + 3. Columns 0 to 2 are the special columns and
        ' years start at column 3. Example: years 2010 to 2012 give an upper bound of 5, with
        ' years in columns 3, 4 and 5.
        ReDim iAllCitationCount(iJournalCount, iLastYear - iFirstYear + 3)
        ReDim iAllDocumentCount(iJournalCount, iLastYear - iFirstYear + 3)
        ReDim fAllLogCitationCount(iJournalCount, iLastYear - iFirstYear + 3)

        For i = 1 To iDocumentCount
            iPtr = i_JournalYearOffset(iDocumentYear(i), iFirstYear)
            ' Negative citation counts, which include the -1 set when no citation column is given,
            ' leave the document out of every total, denominators included.
            If iDocumentCitationCount(i) >= 0 Then
                iAllDocumentCount(iDocumentJournalID(i), iPtr) += 1
                iAllCitationCount(iDocumentJournalID(i), iPtr) += iDocumentCitationCount(i)
                ' A zero count would add ln(1) = 0 anyway. Such a document still counts in
                ' iAllDocumentCount, so it lowers both means.
                If iDocumentCitationCount(i) > 0 Then
                    fAllLogCitationCount(iDocumentJournalID(i), iPtr) += Math.Log(1 + iDocumentCitationCount(i))
                End If
            End If
        Next i

        WriteJIFTables(sSaveFile, iFirstYear, iLastYear, sJournalName, iAllDocumentCount, iAllCitationCount, fAllLogCitationCount, iJournalCount)

    End Sub

    ''' <summary>
    ''' Writes a tab-separated file: a header, then one line per journal holding document counts,
    ''' arithmetic means (JIF) and geometric means (gJIF), each block being three special columns
    ''' followed by one column per year. The file ends with two lines of Spearman correlations, the
    ''' second after masking thin journal-years.
    ''' </summary>
    Private Sub WriteJIFTables(ByRef sSaveFile As String, ByVal iFirstYear As Integer, ByVal iLastYear As Integer, ByRef sJournalName() As String, ByVal iJournalDocumentCount(,) As Integer, ByVal iJournalCitationCount(,) As Integer, ByVal fJournalLogCitationCount(,) As Double, ByVal iJournalCount As Integer)

        Dim iYear As Integer, i As Integer, j As Integer
        Dim fAvgCitationCount(,) As Double
        Dim fAvgLogCitationCount(,) As Double
        Dim SW As StreamWriter
       
        ' These arrays are indexed (year offset, journal), transposed from the input totals, so
        ' each f_SpearmanCorrelation call can name one year and compare it across journals. Only
        ' year columns are stored in them.
        ReDim fAvgCitationCount(iLastYear - iFirstYear, iJournalCount)
        ReDim fAvgLogCitationCount(iLastYear - iFirstYear, iJournalCount)

        ' Constructing the StreamWriter from a path replaces any existing file at sSaveFile.
        SW = New StreamWriter(sSaveFile)

        ' The three header blocks follow the same order as the data: special columns first, then
        ' each year from iFirstYear to iLastYear.
        SW.Write("Journal" & vbTab & "in_press_pubs" & vbTab & "No_date_pubs" & vbTab & "Year_0_pubs")
        For iYear = iFirstYear To iLastYear
            SW.Write(vbTab & CStr(iYear) & "_pubs")
        Next iYear
        SW.Write(vbTab & "in_press_JIF" & vbTab & "No_date_JIF" & vbTab & "Year_0_JIF")
        For iYear = iFirstYear To iLastYear
            SW.Write(vbTab & CStr(iYear) & "_JIF")
        Next iYear
        SW.Write(vbTab & "in_press_gJIF" & vbTab & "No_date_gJIF" & vbTab & "Year_0_gJIF")
        For iYear = iFirstYear To iLastYear
            SW.Write(vbTab & CStr(iYear) & "_gJIF")
        Next iYear
        SW.WriteLine()
        For i = 1 To iJournalCount
            SW.Write(sJournalName(i) & vbTab & CStr(iJournalDocumentCount(i, 0)) & vbTab & CStr(iJournalDocumentCount(i, 1)) & vbTab & CStr(iJournalDocumentCount(i, 2)))
            For iYear = iFirstYear To iLastYear
                SW.Write(vbTab & CStr(iJournalDocumentCount(i, iYear - iFirstYear + 3)))
            Next iYear
            If iJournalDocumentCount(i, 0) > 0 Then
                ' Integer / Integer yields a Double in VB, so 25 citations over 10 documents are
                ' written as "2.500".
                SW.Write(vbTab & Format(iJournalCitationCount(i, 0) / iJournalDocumentCount(i, 0), "0.000"))
            Else
                ' -1 marks a column with no documents. The year columns store the same -1 in the
                ' average arrays, which is the value passed as the last argument of every
                ' f_SpearmanCorrelation call.
                SW.Write(vbTab & "-1")
            End If
            If iJournalDocumentCount(i, 1) > 0 Then
                SW.Write(vbTab & Format(iJournalCitationCount(i, 1) / iJournalDocumentCount(i, 1), "0.000"))
            Else
                SW.Write(vbTab & "-1")
            End If
            If iJournalDocumentCount(i, 2) > 0 Then
                SW.Write(vbTab & Format(iJournalCitationCount(i, 2) / iJournalDocumentCount(i, 2), "0.000"))
            Else
                SW.Write(vbTab & "-1")
            End If
            For iYear = iFirstYear To iLastYear
                j = iYear - iFirstYear + 3
                If iJournalDocumentCount(i, j) > 0 Then
                    fAvgCitationCount(iYear - iFirstYear, i) = iJournalCitationCount(i, j) / iJournalDocumentCount(i, j)
                    SW.Write(vbTab & Format(fAvgCitationCount(iYear - iFirstYear, i), "0.000"))
                Else
                    fAvgCitationCount(iYear - iFirstYear, i) = -1
                    SW.Write(vbTab & "-1")
                End If
            Next iYear
            If iJournalDocumentCount(i, 0) > 0 Then
                ' Geometric mean from the accumulated logs. Example: documents with 0, 3 and 8
                ' citations have a log sum of 3.584, and exp(3.584 / 3) - 1 ≈ 2.30, while the JIF
                ' is 11 / 3 ≈ 3.667.
                SW.Write(vbTab & Format(Math.Exp(fJournalLogCitationCount(i, 0) / iJournalDocumentCount(i, 0)) - 1, "0.000"))
            Else
                SW.Write(vbTab & "-1")
            End If
            If iJournalDocumentCount(i, 1) > 0 Then
                SW.Write(vbTab & Format(Math.Exp(fJournalLogCitationCount(i, 1) / iJournalDocumentCount(i, 1)) - 1, "0.000"))
            Else
                SW.Write(vbTab & "-1")
            End If
            If iJournalDocumentCount(i, 2) > 0 Then
                SW.Write(vbTab & Format(Math.Exp(fJournalLogCitationCount(i, 2) / iJournalDocumentCount(i, 2)) - 1, "0.000"))
            Else
                SW.Write(vbTab & "-1")
            End If
            For iYear = iFirstYear To iLastYear
                j = iYear - iFirstYear + 3
                If iJournalDocumentCount(i, j) > 0 Then
                    ' The log mean is stored without back-transforming. exp(x) - 1 is increasing,
                    ' so the ranks used by a Spearman correlation are the same either way.
                    fAvgLogCitationCount(iYear - iFirstYear, i) = fJournalLogCitationCount(i, j) / iJournalDocumentCount(i, j)
                    SW.Write(vbTab & Format(Math.Exp(fAvgLogCitationCount(iYear - iFirstYear, i)) - 1, "0.000"))
                Else
                    fAvgLogCitationCount(iYear - iFirstYear, i) = -1
                    SW.Write(vbTab & "-1")
                End If
            Next iYear
            SW.WriteLine()
        Next i

        ' The label plus three tabs, then one tab per value, place each correlation under its
        ' year's _pubs column. The four-tab gaps that follow move the later rows under the
        ' matching _JIF and _gJIF year columns.
        SW.Write("CorrelationWithOtherJifOrPrevYear" & vbTab & vbTab & vbTab)
        For iYear = iFirstYear To iLastYear
            ' JIF against gJIF for the same year, across journals.
            SW.Write(vbTab & CStr(f_SpearmanCorrelation(fAvgCitationCount, iYear - iFirstYear, fAvgLogCitationCount, iYear - iFirstYear, iJournalCount, -1)))
        Next iYear
        SW.Write(vbTab & vbTab & vbTab & vbTab)
        ' Year-on-previous-year correlations start at the second year, so each lands under the
        ' later year's column.
        For iYear = iFirstYear + 1 To iLastYear
            SW.Write(vbTab & CStr(f_SpearmanCorrelation(fAvgCitationCount, iYear - iFirstYear, fAvgCitationCount, iYear - iFirstYear - 1, iJournalCount, -1)))
        Next iYear
        SW.Write(vbTab & vbTab & vbTab & vbTab)
        For iYear = iFirstYear + 1 To iLastYear
            SW.Write(vbTab & CStr(f_SpearmanCorrelation(fAvgLogCitationCount, iYear - iFirstYear, fAvgLogCitationCount, iYear - iFirstYear - 1, iJournalCount, -1)))
        Next iYear

        SW.WriteLine()
        ' Overwrites the averages in place with -1 wherever a journal has fewer than 10 documents
        ' in a year. This has to come after the first correlation line, which uses the unmasked
        ' values.
        For i = 1 To iJournalCount
            For iYear = iFirstYear To iLastYear
                j = iYear - iFirstYear + 3
                If iJournalDocumentCount(i, j) < 10 Then
                    fAvgCitationCount(iYear - iFirstYear, i) = -1
                    fAvgLogCitationCount(iYear - iFirstYear, i) = -1
                End If
            Next iYear
        Next i

        ' Repeats the same three correlation groups on the masked averages, with the same column
        ' alignment.
        SW.Write("CorrelationWithOtherJifOrPrevYearMin10ArticlesPerYear" & vbTab & vbTab & vbTab)
        For iYear = iFirstYear To iLastYear
            SW.Write(vbTab & CStr(f_SpearmanCorrelation(fAvgCitationCount, iYear - iFirstYear, fAvgLogCitationCount, iYear - iFirstYear, iJournalCount, -1)))
        Next iYear
        SW.Write(vbTab & vbTab & vbTab & vbTab)
        For iYear = iFirstYear + 1 To iLastYear
            SW.Write(vbTab & CStr(f_SpearmanCorrelation(fAvgCitationCount, iYear - iFirstYear, fAvgCitationCount, iYear - iFirstYear - 1, iJournalCount, -1)))
        Next iYear
        SW.Write(vbTab & vbTab & vbTab & vbTab)
        For iYear = iFirstYear + 1 To iLastYear
            SW.Write(vbTab & CStr(f_SpearmanCorrelation(fAvgLogCitationCount, iYear - iFirstYear, fAvgLogCitationCount, iYear - iFirstYear - 1, iJournalCount, -1)))
        Next iYear

        SW.WriteLine()
        ' Closing the writer flushes the buffered text to the file.
        SW.Close()

    End Sub

    ''' <summary>
    ''' Skips the header line, keeps each non-blank row that has enough fields and passes the
    ''' optional type filter, and appends it at iDocumentCount + 1. It stores the citation count,
    ''' the trie position of the journal name, and the year.
    ''' </summary>
    Private Sub ReadCitationDataYearOnly(ByRef sSourceFile As String, ByVal iCitationCol As Integer, ByVal iJournalCol As Integer, ByVal iYearCol As Integer, ByVal iTypeCol As Integer, ByRef sArticleType As String, ByRef iDocumentCitationCount() As Integer, ByRef iDocumentYear() As Integer, ByRef iDocumentJournalID() As Integer, ByRef iDocumentCount As Integer, ByRef sJournalName() As String, ByRef iJournalNameLessPtr() As Integer, ByRef iJournalNameMorePtr() As Integer, ByRef iJournalCount As Integer)

        Dim sLine As String
        Dim sItem() As String
        Dim iMaxCol As Integer
        Dim SR As StreamReader
        Dim iNumArticleTypes As Integer = -1
        Dim sArticleTypes() As String
        Dim i As Integer
        Dim bCats As Boolean
        Dim sTemp As String

        ' Fields are indexed up to iMaxCol, so a row with fewer fields than iMaxCol + 1 is skipped
        ' without notice.
        iMaxCol = Math.Max(Math.Max(Math.Max(iCitationCol, iJournalCol), iYearCol), iTypeCol)

        ' An empty type string turns filtering off. iMaxCol was already computed, so a type column
        ' still counts toward the required row width.
        If sArticleType = "" Then iTypeCol = -1
        If iTypeCol >= 0 AndAlso sArticleType <> "" Then
            ' Allowed types are "|"-separated and compared trimmed and lowercased: "Article |
            ' Review" becomes "article" and "review".
            sArticleTypes = sArticleType.Split("|")
            iNumArticleTypes = UBound(sArticleTypes)
            For i = 0 To iNumArticleTypes
                sArticleTypes(i) = sArticleTypes(i).Trim.ToLower
            Next i
        End If

        SR = New StreamReader(sSourceFile)
        sLine = SR.ReadLine
        If Not sLine Is Nothing Then
            sLine = SR.ReadLine
        End If
        Do Until sLine Is Nothing
            If sLine <> "" Then
                sItem = sLine.Split(vbTab)
                If iMaxCol <= UBound(sItem) Then
                    If iTypeCol >= 0 AndAlso iNumArticleTypes >= 0 Then
                        bCats = False
                        ' The row's type must equal one allowed entry exactly after trimming and
                        ' lowercasing. Partial matches are rejected.
                        sTemp = sItem(iTypeCol).Trim.ToLower
                        For i = 0 To iNumArticleTypes
                            If sArticleTypes(i) = sTemp Then
                                bCats = True
                                Exit For
                            End If
                        Next
                    Else
                        bCats = True
                    End If
                    If bCats Then
                        iDocumentCount += 1
                        If iCitationCol >= 0 Then
                            ' Val reads only the leading numeric part of the text: "12abc" gives
                            ' 12 and an empty cell gives 0.
                            iDocumentCitationCount(iDocumentCount) = Val(sItem(iCitationCol))
                        Else
                            iDocumentCitationCount(iDocumentCount) = -1
                        End If
                        If iJournalCol >= 0 Then
                            ' The journal name is trimmed but its case is left unchanged before
                            ' the trie lookup, and the returned position becomes the document's
                            ' journal id.
                            iDocumentJournalID(iDocumentCount) = i_GetTriePositionForString(sItem(iJournalCol).Trim, sJournalName, iJournalNameLessPtr, iJournalNameMorePtr, iJournalCount, False)
                        End If
                        If iYearCol >= 0 Then
                            Try
                                iDocumentYear(iDocumentCount) = Val(s_GetYearOrScopusYear(sItem(iYearCol).Trim))
                            Catch ex As Exception
                                ' IndexOf returns -1 when "press" is absent and 0 when the text
                                ' starts with it. Only a match after the first character gives -2;
                                ' everything else that fails gives -1.
                                If sItem(iYearCol).IndexOf("press") > 0 Then
                                    iDocumentYear(iDocumentCount) = -2
                                Else
                                    iDocumentYear(iDocumentCount) = -1
                                End If
                            End Try
                        End If
                    End If
                End If
            End If
            sLine = SR.ReadLine
        Loop
        SR.Close()

    End Sub

    ''' <summary>
    ''' Like the citation reader, except that it records several metric columns per document, takes
    ''' metric names from the header line, and stores full dates. With bRecordJournalNames off,
    ''' every document gets the one "AnyJournal" trie entry, so all documents pool into a single
    ''' journal.
    ''' </summary>
    Private Sub ReadAltmetricDataFullDate(ByRef sSourceFile As String, ByVal iAltmetricCols() As Integer, ByVal iJournalCol As Integer, ByVal iDateCol As Integer, ByVal iTypeCol As Integer, ByRef sArticleType As String, ByVal bRecordJournalNames As Boolean, ByRef sAltmetricName() As String, ByRef iDocumentAltmetricCount(,) As Integer, ByRef dDocumentDate() As Date, ByRef iDocumentJournalID() As Integer, ByRef iDocumentCount As Integer, ByRef sJournalName() As String, ByRef iJournalNameLessPtr() As Integer, ByRef iJournalNameMorePtr() As Integer, ByRef iJournalCount As Integer)

        Dim dMaxDate As Date = Date.MaxValue
        Dim dMinDate As Date = Date.MinValue

        Dim sLine As String
        Dim sItem() As String
        Dim iMaxCol As Integer
        Dim SR As StreamReader
        Dim iNumArticleTypes As Integer = -1
        Dim sArticleTypes() As String
        Dim i As Integer
        Dim j As Integer
        Dim bCats As Boolean
        Dim sTemp As String

        ' Every altmetric column enters iMaxCol, so rows are checked against each of those
        ' columns.
        iMaxCol = Math.Max(Math.Max(Math.Max(iAltmetricCols(UBound(iAltmetricCols)), iJournalCol), iDateCol), iTypeCol)
        For j = 0 To UBound(iAltmetricCols)
            iMaxCol = Math.Max(iMaxCol, iAltmetricCols(j))
        Next j

        If sArticleType = "" Then iTypeCol = -1
        If iTypeCol >= 0 AndAlso sArticleType <> "" Then
            sArticleTypes = sArticleType.Split("|")
            iNumArticleTypes = UBound(sArticleTypes)
            For i = 0 To iNumArticleTypes
                sArticleTypes(i) = sArticleTypes(i).Trim.ToLower
            Next i
        End If

        SR = New StreamReader(sSourceFile)
        Try
        sLine = SR.ReadLine
        If Not sLine Is Nothing Then
            ' The header must contain every metric column that is referenced. Otherwise the index
            ' exception propagates, after the Finally block has closed the reader.
            sItem = sLine.Split(vbTab)
            For j = 0 To UBound(iAltmetricCols)
                If iAltmetricCols(j) >= 0 Then
                    sAltmetricName(j) = sItem(iAltmetricCols(j))
                End If
            Next j
            sLine = SR.ReadLine
        End If
        Do Until sLine Is Nothing
            If sLine <> "" Then
                sItem = sLine.Split(vbTab)
                If iMaxCol <= UBound(sItem) Then
                    If iTypeCol >= 0 AndAlso iNumArticleTypes >= 0 Then
                        bCats = False
                        sTemp = sItem(iTypeCol).Trim.ToLower
                        For i = 0 To iNumArticleTypes
                            If sArticleTypes(i) = sTemp Then
                                bCats = True
                                Exit For
                            End If
                        Next
                    Else
                        bCats = True
                    End If
                    If bCats Then
                        ' When a date column is given, rows with an empty date cell are not
                        ' counted at all.
                        If iDateCol < 0 OrElse sItem(iDateCol) <> "" Then
                            iDocumentCount += 1
                            For j = 0 To UBound(iAltmetricCols)
                                If iAltmetricCols(j) >= 0 Then
                                    ' Metric values are stored as (metric, document), one row per
                                    ' entry of iAltmetricCols. A column index below 0 stores -1.
                                    iDocumentAltmetricCount(j, iDocumentCount) = Val(sItem(iAltmetricCols(j)))
                                Else
                                    iDocumentAltmetricCount(j, iDocumentCount) = -1
                                End If
                            Next j
                            If iJournalCol >= 0 AndAlso bRecordJournalNames Then
                                ' Here the name is lowercased as well as trimmed, so names that
                                ' differ only in case share one trie entry.
                                iDocumentJournalID(iDocumentCount) = i_GetTriePositionForString(sItem(iJournalCol).ToLower.Trim, sJournalName, iJournalNameLessPtr, iJournalNameMorePtr, iJournalCount, False)
                            Else
                                iDocumentJournalID(iDocumentCount) = i_GetTriePositionForString("AnyJournal", sJournalName, iJournalNameLessPtr, iJournalNameMorePtr, iJournalCount, False)
                            End If
                            If iDateCol >= 0 Then
                                Try
                                    If sItem(iDateCol).Length = 4 Then
                                        ' A four-character cell is read as a bare year and dated 1
                                        ' January. "1/1/" reads the same whether the culture puts
                                        ' month or day first.
                                        dDocumentDate(iDocumentCount) = Date.Parse("1/1/" & sItem(iDateCol))
                                    Else
                                        dDocumentDate(iDocumentCount) = Date.Parse(sItem(iDateCol).Trim)
                                    End If
                                Catch ex As Exception
                                    If sItem(iDateCol).IndexOf("press") > 0 Then
                                        ' Unparsable dates go to Date.MaxValue if "press" appears
                                        ' after the first character, otherwise to Date.MinValue.
                                        ' This lets later date comparisons place them after or
                                        ' before all real dates.
                                        dDocumentDate(iDocumentCount) = dMaxDate
                                    Else
                                        dDocumentDate(iDocumentCount) = dMinDate
                                    End If
                                End Try
                            End If
                        End If
                    End If
                End If
            End If
            sLine = SR.ReadLine
        Loop
        Finally
        ' The reader is closed even when parsing the header or a row throws.
        SR.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Same row handling as ReadCitationDataYearOnly, but the date cell is parsed in full. An empty
    ''' sArticleType leaves iNumArticleTypes at -1, which also turns the type filter off.
    ''' </summary>
    Private Sub ReadCitationDataFullDate(ByRef sSourceFile As String, ByVal iCitationCol As Integer, ByVal iJournalCol As Integer, ByVal iDateCol As Integer, ByVal iTypeCol As Integer, ByRef sArticleType As String, ByRef iDocumentCitationCount() As Integer, ByRef dDocumentDate() As Date, ByRef iDocumentJournalID() As Integer, ByRef iDocumentCount As Integer, ByRef sJournalName() As String, ByRef iJournalNameLessPtr() As Integer, ByRef iJournalNameMorePtr() As Integer, ByRef iJournalCount As Integer)

        Dim dMaxDate As Date = Date.MaxValue
        Dim dMinDate As Date = Date.MinValue

        Dim sLine As String
        Dim sItem() As String
        Dim iMaxCol As Integer
        Dim SR As StreamReader
        Dim iNumArticleTypes As Integer = -1
        Dim sArticleTypes() As String
        Dim i As Integer
        Dim bCats As Boolean
        Dim sTemp As String

        iMaxCol = Math.Max(Math.Max(Math.Max(iCitationCol, iJournalCol), iDateCol), iTypeCol)

        If iTypeCol >= 0 AndAlso sArticleType <> "" Then
            sArticleTypes = sArticleType.Split("|")
            iNumArticleTypes = UBound(sArticleTypes)
            For i = 0 To iNumArticleTypes
                sArticleTypes(i) = sArticleTypes(i).Trim.ToLower
            Next i
        End If

        SR = New StreamReader(sSourceFile)
        sLine = SR.ReadLine
        If Not sLine Is Nothing Then
            sLine = SR.ReadLine
        End If
        Do Until sLine Is Nothing
            If sLine <> "" Then
                sItem = sLine.Split(vbTab)
                If iMaxCol <= UBound(sItem) Then
                    If iTypeCol >= 0 AndAlso iNumArticleTypes >= 0 Then
                        bCats = False
                        sTemp = sItem(iTypeCol).Trim.ToLower
                        For i = 0 To iNumArticleTypes
                            If sArticleTypes(i) = sTemp Then
                                bCats = True
                                Exit For
                            End If
                        Next
                    Else
                        bCats = True
                    End If
                    If bCats Then
                        iDocumentCount += 1
                        If iCitationCol >= 0 Then
                            iDocumentCitationCount(iDocumentCount) = Val(sItem(iCitationCol))
                        Else
                            iDocumentCitationCount(iDocumentCount) = -1
                        End If
                        If iJournalCol >= 0 Then
                            iDocumentJournalID(iDocumentCount) = i_GetTriePositionForString(sItem(iJournalCol).Trim, sJournalName, iJournalNameLessPtr, iJournalNameMorePtr, iJournalCount, False)
                        End If
                        If iDateCol >= 0 Then
                            Try
                                ' Date.Parse follows the current culture, so the same text can
                                ' yield different dates on machines with different settings.
                                dDocumentDate(iDocumentCount) = Date.Parse(sItem(iDateCol).Trim)
                            Catch ex As Exception
                                If sItem(iDateCol).IndexOf("press") > 0 Then
                                    ' An unparsable date containing "press" after the first
                                    ' character becomes Date.MaxValue; any other failure becomes
                                    ' Date.MinValue.
                                    dDocumentDate(iDocumentCount) = dMaxDate
                                Else
                                    dDocumentDate(iDocumentCount) = dMinDate
                                End If
                            End Try
                        End If

                    End If
                End If
            End If
            sLine = SR.ReadLine
        Loop
        SR.Close()

    End Sub
End Module
