' Reads a tab-separated file of documents, optionally filtered by type, and summarises citation
' against altmetric counts for each journal-and-year group and for each year over all journals.
' For each group it stores values from f_SpearmanCorrelation and GeometricMeanCI, then writes
' everything as one wide tab-separated table. CalculateMultiYearCorrelations drives the flow. It
' sizes arrays from the file's line count and calls ReadCitationAndAltmetricData to fill parallel
' 1-based document arrays and a journal-name trie. It then finds the year range, sorts a document
' index and walks it in groups. Each group goes to CalculateCorrelationForJournalYear, which fills
' 2D arrays indexed by journal ID (0 for all journals) and a year slot from i_JournalYearOffset,
' and WriteCitationAltmetricTables turns those arrays into per-journal rows, an all-articles row
' and median rows.
Option Strict Off
Option Explicit On

Imports System.IO

Partial Module WoSandScopus

  ''' <summary>
  ''' Fills the caller's document arrays from index 1 upward and adds journal names to the trie
  ''' arrays. Column arguments are 0-based, and a negative column means the field is absent. The
  ''' caller must size every array for the largest possible document count, because no bounds are
  ''' grown here.
  ''' </summary>
  Private Sub ReadCitationAndAltmetricData(ByRef sSourceFile As String, ByVal iCitationCol As Integer, ByVal iAltmetricCol As Integer, ByVal iJournalCol As Integer, ByVal iYearCol As Integer, ByVal iTypeCol As Integer, ByRef sArticleType As String, ByVal bTreatBlankOrMissingAltmetricAsZero As Boolean, ByRef iDocumentCitationCount() As Integer, ByRef iDocumentAltmetricCount() As Integer, ByRef iDocumentYear() As Integer, ByRef iDocumentJournalID() As Integer, ByRef iDocumentCount As Integer, ByRef sJournalName() As String, ByRef iJournalNameLessPtr() As Integer, ByRef iJournalNameMorePtr() As Integer, ByRef iJournalCount As Integer)
    Dim sData As String
    Dim sDataSplit() As String
    Dim bTypeMatch As Boolean
    ' Rows with fewer fields than this highest requested column are skipped whole. An absent
    ' column (-1) never raises the maximum.
    Dim iMaxCol As Integer = Math.Max(Math.Max(Math.Max(Math.Max(iCitationCol, iJournalCol), iYearCol), iTypeCol), iAltmetricCol)
    Dim iTypeCount As Integer = -1
    Dim sTypes() As String
    Dim i As Integer
    Dim sType As String
    Dim srIn As StreamReader

    ' The type filter is a pipe-separated list, trimmed and lowercased so matching ignores case
    ' and spaces. For example, " Article|Review " matches "article" or "REVIEW". With no filter,
    ' iTypeCount stays -1 and every row passes.
    If iTypeCol >= 0 AndAlso sArticleType <> "" Then
      sTypes = sArticleType.Split("|"c)
      iTypeCount = UBound(sTypes, 1)
      For i = 0 To iTypeCount
        sTypes(i) = sTypes(i).Trim.ToLower
      Next i
    End If

    srIn = New StreamReader(sSourceFile)
    sData = srIn.ReadLine
    ' The first line is a header and is discarded before the loop.
    If sData IsNot Nothing Then sData = srIn.ReadLine
    Do While sData IsNot Nothing
      If sData <> "" Then
        sDataSplit = sData.Split(ControlChars.Tab)
        If Not iMaxCol > UBound(sDataSplit, 1) Then
          If iTypeCol >= 0 AndAlso Not iTypeCount < 0 Then
            bTypeMatch = False
            sType = sDataSplit(iTypeCol).Trim.ToLower
            For i = 0 To iTypeCount
              If sTypes(i) = sType Then
                bTypeMatch = True
                Exit For
              End If
            Next i
          Else
            bTypeMatch = True
          End If

          If bTypeMatch Then
            ' The count is advanced before the values are stored so documents start at index 1. If
            ' the row is later rejected, the count is rolled back and the slot is overwritten by
            ' the next kept row.
            iDocumentCount = iDocumentCount + 1
            If Not iCitationCol < 0 Then
              ' Val reads the leading number and gives 0 for non-numeric text, so "12 cites"
              ' becomes 12 and a blank becomes 0. A citation value of -1 marks a file with no
              ' citation column.
              iDocumentCitationCount(iDocumentCount) = CInt(Val(sDataSplit(iCitationCol)))
            Else
              iDocumentCitationCount(iDocumentCount) = -1
            End If

            ' A blank or absent altmetric value becomes -1. Only blank altmetric cells are treated
            ' this way, while blank citation cells read as 0.
            If iAltmetricCol >= 0 AndAlso sDataSplit(iAltmetricCol).Trim <> "" Then
              iDocumentAltmetricCount(iDocumentCount) = CInt(Val(sDataSplit(iAltmetricCol)))
            Else
              iDocumentAltmetricCount(iDocumentCount) = -1
            End If
            ' With the zero option, a missing altmetric value counts as 0 and the document is
            ' kept. Without it, the -1 causes the document to be dropped below.
            If bTreatBlankOrMissingAltmetricAsZero AndAlso iDocumentAltmetricCount(iDocumentCount) = -1 Then iDocumentAltmetricCount(iDocumentCount) = 0

            ' The journal and year are looked up only for kept documents, so journals seen only on
            ' dropped rows never enter the name list.
            If Not iDocumentAltmetricCount(iDocumentCount) = -1 Then
              If Not iJournalCol < 0 Then
                iDocumentJournalID(iDocumentCount) = Trie.i_GetTriePositionForString(sDataSplit(iJournalCol).Trim, sJournalName, iJournalNameLessPtr, iJournalNameMorePtr, iJournalCount, False)
              End If
              If Not iYearCol < 0 Then
                Try
                  ' If the year text cannot be converted, the catch assigns codes. Text containing
                  ' "press" after its first character gets -2 (in press), and anything else gets
                  ' -1 (no date). i_JournalYearOffset later maps both codes to their own table
                  ' columns.
                  iDocumentYear(iDocumentCount) = CInt(Val(s_GetYearOrScopusYear(sDataSplit(iYearCol).Trim)))
                Catch ex As Exception
                  If sDataSplit(iYearCol).IndexOf("press") > 0 Then
                    iDocumentYear(iDocumentCount) = -2
                  Else
                    iDocumentYear(iDocumentCount) = -1
                  End If
                End Try
              End If
            Else
              iDocumentCount = iDocumentCount - 1
            End If
          End If
        End If
      End If
      sData = srIn.ReadLine
    Loop
    srIn.Close()
  End Sub

  ''' <summary>
  ''' Only positive years set the range, so the in-press, undated and year-0 codes do not stretch
  ''' it. With no positive year the range is 0 to 0, as with no year column.
  ''' </summary>
  Private Sub SetFirstAndLastYearOfDocuments(ByRef iDocumentYear() As Integer, ByVal iDocumentCount As Integer, ByRef iFirstYear As Integer, ByRef iLastYear As Integer)
    ' The sentinels make the first positive year replace both bounds. For example, years 2016, -1
    ' and 2014 give a first year of 2014 and a last year of 2016.
    iFirstYear = 9999
    iLastYear = -9999
    Dim i As Integer

    For i = 1 To iDocumentCount
      If iDocumentYear(i) > 0 Then
        If iDocumentYear(i) > iLastYear Then iLastYear = iDocumentYear(i)
        If iDocumentYear(i) < iFirstYear Then iFirstYear = iDocumentYear(i)
      End If
    Next i
    If iFirstYear > iLastYear Then
      iFirstYear = 0
      iLastYear = 0
    End If
  End Sub

  ' Writes out citation and altmetric correlations and geometric mean data to a multiline file
  ' for easier manipulation and graphing
  Sub CalculateMultiYearCorrelations(ByRef sSourceFile As String, ByVal iCitationCol As Integer, ByVal iAltmetricCol As Integer, ByVal iJournalCol As Integer, ByVal iYearCol As Integer, ByVal iTypeCol As Integer, ByRef sArticleType As String, ByVal bMissingReadersAreZeros As Boolean, ByRef sSaveFile As String, ByRef swLog As StreamWriter, ByRef frmSearch As Search)
    ' Static, so the no-records message box appears only once per program session. Later empty
    ' files are only logged.
    Static bFirstRun As Boolean = True
    Dim iMaxDocuments, iDocumentCitationCount(), iDocumentAltmetricCount(), iDocumentYear() As Integer
    Dim iDocumentJournalID(), iDocumentCount, iDocumentIndex() As Integer
    Dim sJournalName() As String, iJournalNameLessPtr(), iJournalNameMorePtr() As Integer, iJournalCount As Integer
    Dim iFirstYear, iLastYear, iJournalYear, iYears, iJournalYearDocumentStart, iJournalYearDocumentEnd As Integer
    Dim fCorrelation(,), fCitationGeoMean(,), fAltmetricGeoMean(,), fCitationGeoMeanL95(,), fAltmetricGeoMeanL95(,), fCitationGeoMeanU95(,), fAltmetricGeoMeanU95(,) As Double
    Dim iDocumentCount1(,) As Integer
    Dim iPreviousDocumentYear, iStartMultiYear, iDummyYear As Integer

    ' The arrays are 1-based, hence one slot beyond the line count.
    iMaxDocuments = i_CountLinesInFile(sSourceFile, False) + 1

    ' Converts the 1-based columns chosen by the user to 0-based indexes. A column given as 0
    ' becomes -1, which the reader treats as absent.
    iCitationCol = iCitationCol - 1
    iAltmetricCol = iAltmetricCol - 1
    iJournalCol = iJournalCol - 1
    iYearCol = iYearCol - 1
    iTypeCol = iTypeCol - 1

    frmSearch.Text = sSourceFile
    ' Lets the form repaint its new title before the long read starts.
    Application.DoEvents()

    ReDim iDocumentCitationCount(iMaxDocuments), iDocumentAltmetricCount(iMaxDocuments), iDocumentYear(iMaxDocuments)
    ReDim iDocumentJournalID(iMaxDocuments)
    ReDim sJournalName(iMaxDocuments), iJournalNameLessPtr(iMaxDocuments), iJournalNameMorePtr(iMaxDocuments)

    ReadCitationAndAltmetricData(sSourceFile, iCitationCol, iAltmetricCol, iJournalCol, iYearCol, iTypeCol, sArticleType, bMissingReadersAreZeros, iDocumentCitationCount, iDocumentAltmetricCount, iDocumentYear, iDocumentJournalID, iDocumentCount, sJournalName, iJournalNameLessPtr, iJournalNameMorePtr, iJournalCount)
    ' A file with no usable documents is logged by name alone, with none of the statistics columns
    ' written for other files.
    If (iDocumentCount < 1) Then If swLog IsNot Nothing Then swLog.WriteLine(sSourceFile)
    If (iDocumentCount < 1) And bFirstRun Then
      bFirstRun = False
      MsgBox("No valid records found in " & sSourceFile & vbCrLf & "If this is a mistake, please try again with option '(5) other' at the start.")
    End If

    If (iDocumentCount < 1) Then Exit Sub
    ' Repeats the -1 to 0 recoding across all kept documents.
    If bMissingReadersAreZeros Then RecodeArrayValues(iDocumentAltmetricCount, iDocumentCount, -1, 0)

    ' Without a year column every document keeps year 0, so everything lands in the year-0 slot
    ' (column 2).
    If iYearCol >= 0 Then
      SetFirstAndLastYearOfDocuments(iDocumentYear, iDocumentCount, iFirstYear, iLastYear)
    Else
      iFirstYear = 0
      iLastYear = 0
    End If

    ' Slots 0, 1 and 2 hold in-press, undated and year-0 documents, and each real year y uses slot
    ' y - iFirstYear + 3. With years 2015 to 2018, iYears is 6, 2015 maps to slot 3 and 2018 to
    ' slot 6. Row 0 of the journal dimension collects all journals together.
    iYears = iLastYear - iFirstYear + 3

    ReDim fCorrelation(iJournalCount, iYears), fCitationGeoMean(iJournalCount, iYears), fAltmetricGeoMean(iJournalCount, iYears), fCitationGeoMeanL95(iJournalCount, iYears), fAltmetricGeoMeanL95(iJournalCount, iYears), fCitationGeoMeanU95(iJournalCount, iYears), fAltmetricGeoMeanU95(iJournalCount, iYears), iDocumentCount1(iJournalCount, iYears)
    ' iDocumentIndex lets the sort reorder documents without moving the parallel value arrays.
    ' Later code reads every document through this index.
    ReDim iDocumentIndex(iDocumentCount)
    For iJournalYear = 1 To iDocumentCount
      iDocumentIndex(iJournalYear) = iJournalYear
    Next iJournalYear
    ' The grouping loop needs documents with equal year and journal ID to sit next to each other
    ' in index order. Without a journal or year column, all documents already share the same
    ' values.
    If iJournalCol >= 0 OrElse iYearCol >= 0 Then
      Sort.QuickSort2IntegersViaIndex(iDocumentYear, iDocumentJournalID, iDocumentIndex, 1, iDocumentCount)
    End If

    iJournalYearDocumentStart = 1
    iStartMultiYear = 1
    ' This is a single pass over the sorted order. A journal-year group closes when either the
    ' year or the journal changes. The all-journal group for a year (journal 0) closes only when
    ' the year changes, so it spans several journal groups.
    For iJournalYear = 2 To iDocumentCount

      If iDocumentYear(iDocumentIndex(iJournalYear)) <> iDocumentYear(iDocumentIndex(iJournalYear - 1)) OrElse iDocumentJournalID(iDocumentIndex(iJournalYear)) <> iDocumentJournalID(iDocumentIndex(iJournalYear - 1)) Then
        ' The slot comes from the group's first document, so every member of the group shares that
        ' year.
        iDummyYear = i_JournalYearOffset(iDocumentYear(iDocumentIndex(iJournalYearDocumentStart)), iFirstYear)
        CalculateCorrelationForJournalYear(iDocumentCitationCount, iDocumentAltmetricCount, iDocumentJournalID(iDocumentIndex(iJournalYearDocumentStart)), iDummyYear, iDocumentIndex, iJournalYearDocumentStart, iJournalYear - 1, fCorrelation, fCitationGeoMean, fCitationGeoMeanL95, fCitationGeoMeanU95, fAltmetricGeoMean, fAltmetricGeoMeanL95, fAltmetricGeoMeanU95, iDocumentCount1)
        iJournalYearDocumentStart = iJournalYear
      End If
      If iDocumentYear(iDocumentIndex(iJournalYear)) <> iDocumentYear(iDocumentIndex(iJournalYear - 1)) Then
        iDummyYear = i_JournalYearOffset(iDocumentYear(iDocumentIndex(iStartMultiYear)), iFirstYear)
        CalculateCorrelationForJournalYear(iDocumentCitationCount, iDocumentAltmetricCount, 0, iDummyYear, iDocumentIndex, iStartMultiYear, iJournalYear - 1, fCorrelation, fCitationGeoMean, fCitationGeoMeanL95, fCitationGeoMeanU95, fAltmetricGeoMean, fAltmetricGeoMeanL95, fAltmetricGeoMeanU95, iDocumentCount1)
        iStartMultiYear = iJournalYear
      End If
    Next iJournalYear

    ' The last groups are still open after the loop and are closed here, ending at the final
    ' document. With a single document the loop does not run and both calls cover document 1
    ' alone.
    iDummyYear = i_JournalYearOffset(iDocumentYear(iDocumentIndex(iDocumentCount)), iFirstYear)
    CalculateCorrelationForJournalYear(iDocumentCitationCount, iDocumentAltmetricCount, iDocumentJournalID(iDocumentIndex(iJournalYearDocumentStart)), iDummyYear, iDocumentIndex, iJournalYearDocumentStart, iDocumentCount, fCorrelation, fCitationGeoMean, fCitationGeoMeanL95, fCitationGeoMeanU95, fAltmetricGeoMean, fAltmetricGeoMeanL95, fAltmetricGeoMeanU95, iDocumentCount1)
    CalculateCorrelationForJournalYear(iDocumentCitationCount, iDocumentAltmetricCount, 0, iDummyYear, iDocumentIndex, iStartMultiYear, iDocumentCount, fCorrelation, fCitationGeoMean, fCitationGeoMeanL95, fCitationGeoMeanU95, fAltmetricGeoMean, fAltmetricGeoMeanL95, fAltmetricGeoMeanU95, iDocumentCount1)

    WriteCitationAltmetricTables(sSaveFile, iFirstYear, iLastYear, sJournalName, fCorrelation, fCitationGeoMean, fCitationGeoMeanL95, fCitationGeoMeanU95, fAltmetricGeoMean, fAltmetricGeoMeanL95, fAltmetricGeoMeanU95, iDocumentCount1, iJournalCount)

    ' The log records the all-journal values from slot 2 (year 0). That slot holds every document
    ' when there is no year column.
    If swLog IsNot Nothing Then swLog.WriteLine(sSourceFile & vbTab & iDocumentCount & vbTab & Format(fCorrelation(0, 2), "0.000") & vbTab & Format(fCitationGeoMean(0, 2), "0.00") & vbTab & Format(fAltmetricGeoMean(0, 2), "0.00"))

  End Sub


  ''' <summary>
  ''' Works on 1-based arrays, replacing each value equal to iOldValue in positions 1 to
  ''' iArrayCount.
  ''' </summary>
  Sub RecodeArrayValues(ByRef iArray() As Integer, iArrayCount As Integer, iOldValue As Integer, iNewValue As Integer)
    Dim i As Integer

    For i = 1 To iArrayCount
      If iArray(i) = iOldValue Then iArray(i) = iNewValue
    Next i

  End Sub

  ''' <summary>
  ''' Copies one contiguous run of the sorted index into fresh 1-based citation and altmetric
  ''' arrays. It then stores the geometric means and bounds, the document count and the correlation
  ''' at the (journal, year slot) cell. Calling it again for the same cell overwrites that cell.
  ''' </summary>
  Private Sub CalculateCorrelationForJournalYear(ByRef iDocumentCitationCount() As Integer, ByRef iDocumentAltmetricCount() As Integer, ByRef iDocumentJournalID As Integer, iDummyYear As Integer, ByRef iIndex() As Integer, iJournalYearDocumentStart As Integer, ByRef iJournalYearDocumentEnd As Integer, ByRef fJournalCorrelation(,) As Double, ByRef fJournalCitationGeoMean(,) As Double, ByRef fJournalCitationGeoMeanL95(,) As Double, ByRef fJournalCitationGeoMeanU95(,) As Double, ByRef fJournalAltmetricGeoMean(,) As Double, ByRef fJournalAltmetricGeoMeanL95(,) As Double, ByRef fJournalAltmetricGeoMeanU95(,) As Double, ByRef iJournalDocumentCount(,) As Integer)
    Dim i, j, k, iDocumentCount, iJournalYearDocuments() As Integer
    Dim iCitationCount(), iAltmetricCount() As Integer
    Dim fL95, fU95 As Double

    ' The start and end are positions in iIndex, both inclusive. For example, a start of 4 and an
    ' end of 7 give 4 documents.
    iDocumentCount = iJournalYearDocumentEnd - iJournalYearDocumentStart + 1


    ReDim iCitationCount(iDocumentCount), iAltmetricCount(iDocumentCount)

    For i = 1 To iDocumentCount
      j = iIndex(iJournalYearDocumentStart + i - 1)
      iCitationCount(i) = iDocumentCitationCount(j)
      iAltmetricCount(i) = iDocumentAltmetricCount(j)
    Next i

    Call GeometricMeanCI(iCitationCount, 1, iDocumentCount, 0.05, False, fJournalCitationGeoMean(iDocumentJournalID, iDummyYear), fJournalCitationGeoMeanL95(iDocumentJournalID, iDummyYear), fJournalCitationGeoMeanU95(iDocumentJournalID, iDummyYear), k)
    Call GeometricMeanCI(iAltmetricCount, 1, iDocumentCount, 0.05, False, fJournalAltmetricGeoMean(iDocumentJournalID, iDummyYear), fJournalAltmetricGeoMeanL95(iDocumentJournalID, iDummyYear), fJournalAltmetricGeoMeanU95(iDocumentJournalID, iDummyYear), k)
    iJournalDocumentCount(iDocumentJournalID, iDummyYear) = iDocumentCount

    fJournalCorrelation(iDocumentJournalID, iDummyYear) = f_SpearmanCorrelation(iCitationCount, iAltmetricCount, iDocumentCount)

  End Sub

  ''' <summary>
  ''' Maps the reader's year codes to slots: -2 (in press) to 0, -1 (no date) to 1, and 0 to 2. A
  ''' real year goes to year - iFirstYear + 3, so 2017 with a first year of 2015 gives slot 5.
  ''' </summary>
  Private Function i_JournalYearOffset(iDocumentYear As Integer, iFirstYear As Integer) As Integer
    Select Case iDocumentYear
      Case -2
        i_JournalYearOffset = 0
      Case -1
        i_JournalYearOffset = 1
      Case 0
        i_JournalYearOffset = 2
      Case Else
        i_JournalYearOffset = iDocumentYear - iFirstYear + 3
    End Select


  End Function

  ''' <summary>
  ''' Writes the three fixed code columns, then one column per real year, each tagged with sText.
  ''' The order must match WriteCitationAltmetricTableBodySection.
  ''' </summary>
  Private Sub WriteCitationAltmetricTableHeaderSection(iFirstYear As Integer, iLastYear As Integer, sText As String, ByRef swOut As StreamWriter)

    Dim i As Integer

    swOut.Write(vbTab & "in_press_" & sText & vbTab & "No_date_" & sText & vbTab & "Year_0_" & sText)
    For i = iFirstYear To iLastYear
      swOut.Write(vbTab & i & "_" & sText)
    Next i
  End Sub

  ''' <summary>
  ''' Writes one journal's values for a single metric in header order. A cell with no documents gets
  ''' -9 in place of a number, so a stored 0 from an empty slot is never shown as a value.
  ''' </summary>
  Private Sub WriteCitationAltmetricTableBodySection(iFirstYear As Integer, iLastYear As Integer, iJournal As Integer, ByRef iJournalDocumentCount(,) As Integer, ByRef fJournalMetric(,) As Double, ByRef swOut As StreamWriter)
    Dim i, j As Integer
    If iJournalDocumentCount(iJournal, 0) > 0 Then
      swOut.Write(vbTab & Format(fJournalMetric(iJournal, 0), "0.000"))
    Else
      swOut.Write(vbTab & "-9")
    End If

    If iJournalDocumentCount(iJournal, 1) > 0 Then
      swOut.Write(vbTab & Format(fJournalMetric(iJournal, 1), "0.000"))
    Else
      swOut.Write(vbTab & "-9")
    End If

    If iJournalDocumentCount(iJournal, 2) > 0 Then
      swOut.Write(vbTab & Format(fJournalMetric(iJournal, 2), "0.000"))
    Else
      swOut.Write(vbTab & "-9")
    End If

    For i = iFirstYear To iLastYear
      ' Uses the same slot formula as i_JournalYearOffset for real years.
      j = i - iFirstYear + 3
      If iJournalDocumentCount(iJournal, j) > 0 Then
        swOut.Write(vbTab & Format(fJournalMetric(iJournal, j), "0.000"))
      Else
        swOut.Write(vbTab & "-9")
      End If
    Next i
  End Sub

  ''' <summary>
  ''' Column layout: the journal name, document counts per slot, then seven metric blocks in the
  ''' same slot order. The header calls and the body calls must stay in the same sequence, or the
  ''' columns will not line up.
  ''' </summary>
  Private Sub WriteCitationAltmetricTables(ByRef sSaveFile As String, iFirstYear As Integer, iLastYear As Integer, ByRef sJournalName() As String, ByRef fJournalCorrelation(,) As Double, ByRef fJournalCitationGeoMean(,) As Double, ByRef fJournalCitationGeoMeanL95(,) As Double, ByRef fJournalCitationGeoMeanU95(,) As Double, ByRef fJournalAltmetricGeoMean(,) As Double, ByRef fJournalAltmetricGeoMeanL95(,) As Double, ByRef fJournalAltmetricGeoMeanU95(,) As Double, ByRef iJournalDocumentCount(,) As Integer, iJournalCount As Integer)
    Dim iJ, iY As Integer
    Dim swOut As StreamWriter

    swOut = New StreamWriter(sSaveFile)

    swOut.Write("Journal" & vbTab & "in_press_pubs" & vbTab & "No_date_pubs" & vbTab & "Year_0_pubs")

    For iY = iFirstYear To iLastYear
      swOut.Write(vbTab & iY & "_pubs")
    Next iY

    WriteCitationAltmetricTableHeaderSection(iFirstYear, iLastYear, "Spear", swOut)
    WriteCitationAltmetricTableHeaderSection(iFirstYear, iLastYear, "CitGMean", swOut)
    WriteCitationAltmetricTableHeaderSection(iFirstYear, iLastYear, "CitGMeanL95", swOut)
    WriteCitationAltmetricTableHeaderSection(iFirstYear, iLastYear, "CitGMeanU95", swOut)
    WriteCitationAltmetricTableHeaderSection(iFirstYear, iLastYear, "AltGMean", swOut)
    WriteCitationAltmetricTableHeaderSection(iFirstYear, iLastYear, "AltGMeanL95", swOut)
    WriteCitationAltmetricTableHeaderSection(iFirstYear, iLastYear, "AltGMeanU95", swOut)

    swOut.WriteLine()

    For iJ = 1 To iJournalCount


      ' The document counts are written raw, so empty slots show as 0 and not -9.
      swOut.Write(sJournalName(iJ) & vbTab & iJournalDocumentCount(iJ, 0) & vbTab & iJournalDocumentCount(iJ, 1) & vbTab & iJournalDocumentCount(iJ, 2))
      For iY = iFirstYear To iLastYear
        swOut.Write(vbTab & iJournalDocumentCount(iJ, iY - iFirstYear + 3))
      Next iY
      WriteCitationAltmetricTableBodySection(iFirstYear, iLastYear, iJ, iJournalDocumentCount, fJournalCorrelation, swOut)
      WriteCitationAltmetricTableBodySection(iFirstYear, iLastYear, iJ, iJournalDocumentCount, fJournalCitationGeoMean, swOut)
      WriteCitationAltmetricTableBodySection(iFirstYear, iLastYear, iJ, iJournalDocumentCount, fJournalCitationGeoMeanL95, swOut)
      WriteCitationAltmetricTableBodySection(iFirstYear, iLastYear, iJ, iJournalDocumentCount, fJournalCitationGeoMeanU95, swOut)
      WriteCitationAltmetricTableBodySection(iFirstYear, iLastYear, iJ, iJournalDocumentCount, fJournalAltmetricGeoMean, swOut)
      WriteCitationAltmetricTableBodySection(iFirstYear, iLastYear, iJ, iJournalDocumentCount, fJournalAltmetricGeoMeanL95, swOut)
      WriteCitationAltmetricTableBodySection(iFirstYear, iLastYear, iJ, iJournalDocumentCount, fJournalAltmetricGeoMeanU95, swOut)
      swOut.WriteLine()
    Next iJ

    ' Row 0 holds the all-journals groups built with journal ID 0.
    iJ = 0
    swOut.Write("All articles" & vbTab & iJournalDocumentCount(iJ, 0) & vbTab & iJournalDocumentCount(iJ, 1) & vbTab & iJournalDocumentCount(iJ, 2))
    For iY = iFirstYear To iLastYear
      swOut.Write(vbTab & iJournalDocumentCount(iJ, iY - iFirstYear + 3))
    Next iY
    WriteCitationAltmetricTableBodySection(iFirstYear, iLastYear, iJ, iJournalDocumentCount, fJournalCorrelation, swOut)
    WriteCitationAltmetricTableBodySection(iFirstYear, iLastYear, iJ, iJournalDocumentCount, fJournalCitationGeoMean, swOut)
    WriteCitationAltmetricTableBodySection(iFirstYear, iLastYear, iJ, iJournalDocumentCount, fJournalCitationGeoMeanL95, swOut)
    WriteCitationAltmetricTableBodySection(iFirstYear, iLastYear, iJ, iJournalDocumentCount, fJournalCitationGeoMeanU95, swOut)
    WriteCitationAltmetricTableBodySection(iFirstYear, iLastYear, iJ, iJournalDocumentCount, fJournalAltmetricGeoMean, swOut)
    WriteCitationAltmetricTableBodySection(iFirstYear, iLastYear, iJ, iJournalDocumentCount, fJournalAltmetricGeoMeanL95, swOut)
    WriteCitationAltmetricTableBodySection(iFirstYear, iLastYear, iJ, iJournalDocumentCount, fJournalAltmetricGeoMeanU95, swOut)
    swOut.WriteLine()

    ' The three empty cells after the label line up with the three code columns, and only real
    ' years get medians. Each block below starts with three tabs for the same reason. The
    ' confidence-bound blocks are filled with -1, so each row keeps the header's width.
    swOut.Write("MedianMin2Articles" & vbTab & vbTab & vbTab)
    For iY = iFirstYear To iLastYear
      swOut.Write(vbTab & f_MedianSpecial(iJournalDocumentCount, iY - iFirstYear + 3, 2, iJournalCount, -9, -2))
    Next iY
    swOut.Write(vbTab & vbTab & vbTab)
    For iY = iFirstYear To iLastYear
      swOut.Write(vbTab & f_MedianSpecial(fJournalCorrelation, iJournalDocumentCount, iY - iFirstYear + 3, 2, iJournalCount, -9, -2))
    Next iY
    swOut.Write(vbTab & vbTab & vbTab)
    For iY = iFirstYear To iLastYear
      swOut.Write(vbTab & f_MedianSpecial(fJournalCitationGeoMean, iJournalDocumentCount, iY - iFirstYear + 3, 2, iJournalCount, -9, -2))
    Next iY
    swOut.Write(vbTab & vbTab & vbTab)
    For iY = iFirstYear To iLastYear
      swOut.Write(vbTab & "-1")
    Next iY
    swOut.Write(vbTab & vbTab & vbTab)
    For iY = iFirstYear To iLastYear
      swOut.Write(vbTab & "-1")
    Next iY
    swOut.Write(vbTab & vbTab & vbTab)
    For iY = iFirstYear To iLastYear
      swOut.Write(vbTab & f_MedianSpecial(fJournalAltmetricGeoMean, iJournalDocumentCount, iY - iFirstYear + 3, 2, iJournalCount, -9, -2))
    Next iY
    swOut.Write(vbTab & vbTab & vbTab)
    For iY = iFirstYear To iLastYear
      swOut.Write(vbTab & "-1")
    Next iY
    swOut.Write(vbTab & vbTab & vbTab)
    For iY = iFirstYear To iLastYear
      swOut.Write(vbTab & "-1")
    Next iY
    swOut.WriteLine()


    ' Same as the previous row, but a journal counts towards a median only if it has at least 10
    ' documents in that year slot.
    swOut.Write("MedianMin10" & vbTab & vbTab & vbTab)
    For iY = iFirstYear To iLastYear
      swOut.Write(vbTab & f_MedianSpecial(iJournalDocumentCount, iY - iFirstYear + 3, 10, iJournalCount, -9, -2))
    Next iY
    swOut.Write(vbTab & vbTab & vbTab)
    For iY = iFirstYear To iLastYear
      swOut.Write(vbTab & f_MedianSpecial(fJournalCorrelation, iJournalDocumentCount, iY - iFirstYear + 3, 10, iJournalCount, -9, -2))
    Next iY
    swOut.Write(vbTab & vbTab & vbTab)
    For iY = iFirstYear To iLastYear
      swOut.Write(vbTab & f_MedianSpecial(fJournalCitationGeoMean, iJournalDocumentCount, iY - iFirstYear + 3, 10, iJournalCount, -9, -2))
    Next iY
    swOut.Write(vbTab & vbTab & vbTab)
    For iY = iFirstYear To iLastYear
      swOut.Write(vbTab & "-1")
    Next iY
    swOut.Write(vbTab & vbTab & vbTab)
    For iY = iFirstYear To iLastYear
      swOut.Write(vbTab & "-1")
    Next iY
    swOut.Write(vbTab & vbTab & vbTab)
    For iY = iFirstYear To iLastYear
      swOut.Write(vbTab & f_MedianSpecial(fJournalAltmetricGeoMean, iJournalDocumentCount, iY - iFirstYear + 3, 10, iJournalCount, -9, -2))
    Next iY
    swOut.Write(vbTab & vbTab & vbTab)
    For iY = iFirstYear To iLastYear
      swOut.Write(vbTab & "-1")
    Next iY
    swOut.Write(vbTab & vbTab & vbTab)
    For iY = iFirstYear To iLastYear
      swOut.Write(vbTab & "-1")
    Next iY
    swOut.WriteLine()
    swOut.Close()
  End Sub

  ''' <summary>
  ''' Takes the median document count for one year slot over journals 1 to iJournalCount, leaving
  ''' out the all-journals row 0. Only counts of at least iMinCount that are not equal to either
  ''' missing code are used. If no journal qualifies, the result is iMissing1.
  ''' </summary>
  Function f_MedianSpecial(ByRef iJournalDocumentCount(,) As Integer, iYearID As Integer, iMinCount As Integer, iJournalCount As Integer, iMissing1 As Integer, iMissing2 As Integer) As Double
    Dim i, j As Integer
    Dim iContent() As Integer

    ReDim iContent(iJournalCount)
    j = 0
    For i = 1 To iJournalCount
      If iJournalDocumentCount(i, iYearID) >= iMinCount AndAlso iJournalDocumentCount(i, iYearID) <> iMissing1 AndAlso iJournalDocumentCount(i, iYearID) <> iMissing2 Then
        j = j + 1
        ' iContent is filled from index 1, and j is the number of qualifying entries passed to
        ' f_Median.
        iContent(j) = iJournalDocumentCount(i, iYearID)
      End If
    Next i

    If j = 0 Then
      f_MedianSpecial = iMissing1
    Else
      f_MedianSpecial = f_Median(iContent, j)
    End If
  End Function

  ''' <summary>
  ''' Takes the median of one metric for one year slot over journals 1 to iJournalCount. A journal
  ''' is used only if its document count in that slot reaches the minimum and its value is not
  ''' either missing code. If none qualify, the result is iMissing1, which is -9 as called above.
  ''' </summary>
  Function f_MedianSpecial(ByRef fValue(,) As Double, ByRef iJournalDocumentCount(,) As Integer, iYearID As Integer, iMinJournalDocumentCount As Integer, iJournalCount As Integer, iMissing1 As Integer, iMissing2 As Integer) As Double
    Dim i, j As Integer
    Dim fContent() As Double

    ReDim fContent(iJournalCount)
    j = 0
    For i = 1 To iJournalCount
      ' A Double value is compared against the Integer codes, so only exact values such as -9.0 or
      ' -2.0 are left out.
      If iJournalDocumentCount(i, iYearID) >= iMinJournalDocumentCount AndAlso fValue(i, iYearID) <> iMissing1 AndAlso fValue(i, iYearID) <> iMissing2 Then
        j = j + 1
        fContent(j) = fValue(i, iYearID)
      End If
    Next i

    If j = 0 Then
      f_MedianSpecial = iMissing1
    Else
      f_MedianSpecial = f_Median(fContent, j)
    End If
  End Function

End Module
