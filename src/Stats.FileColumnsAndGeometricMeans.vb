' Reads tab-separated text files into numeric arrays and per-row group indexes, reshapes a
' descriptives table into one row per variable pair, correlates per-date counts between two
' aligned files, computes a sample standard deviation and geometric means, counts empty or zero
' cells, finds the most common field count, and sorts files on one column. The readers share one
' pattern: i_CountLinesInFile sizes 1-based arrays, a StreamReader splits each line on tabs, and
' rows too short for the wanted column are skipped. Results go back only through ByRef parameters
' or return values. CorrelateJournalIssuesByDate must run ReadJournalIssuesAndDates on both files
' before CorrelateJournalIssuesByDates. The two sort routines gather lines and keys and leave
' ordering and output to SortAndWrite.
Imports System.IO

Partial Module Stats

  ''' <summary>
  ''' Fills fData row by row, with rows from 1 and columns offset so iDataColFirst lands in column
  ''' 0, and gives each row the group index of its iTextCol text. The header supplies sColName.
  ''' fData and sColName are written but never ReDim'd here, so the caller must size them to at
  ''' least the line count by the column span.
  ''' </summary>
  Private Sub ReadDataColsIntoGroups(ByRef sFile As String, _
                                     ByVal iDataColFirst As Integer, ByVal iDataColLast As Integer, ByVal iTextCol As Integer, _
                                     ByVal bLogTransform As Boolean, ByVal iMinus1KeepZeroIgnore As Integer, _
                                     ByRef sGroupName() As String, _
                                     ByRef iGroupCount As Integer, ByRef iGroup() As Integer, _
                                     ByRef iDataCount As Integer, ByRef fData(,) As Double, ByRef sColName() As String)

    Dim iNewMaxN As Integer
    Dim iGroupMax As Integer
    Dim aGroupN(), aGroupStart() As Integer

    Dim sItem() As String
    Dim iGroup_i As Integer


    ' The line count only sizes iGroup, which leaves slot 0 unused. The variable is then reset and
    ' reused as the running row counter.
    iDataCount = i_CountLinesInFile(sFile, False)
    Application.DoEvents()

    ReDim iGroup(iDataCount)

    iDataCount = 0
    iGroupCount = 0

    Dim sr As New StreamReader(sFile)
    Dim sLine As String = sr.ReadLine()
    Dim i As Integer
    Dim j As Integer

    If Not (sLine Is Nothing) Then
      sItem = sLine.Split(vbTab)
      ' The header row fills column names only when it has at least iDataColLast+1 fields.
      ' Otherwise sColName keeps whatever the caller put in it.
      If Not UBound(sItem) < iDataColLast Then
        For i = iDataColFirst To iDataColLast
          sColName(i - iDataColFirst) = sItem(i)
        Next
      End If

      sLine = sr.ReadLine()
    End If
    ' Group arrays start with 1000 slots and double whenever the count reaches capacity, so 1000
    ' grows to 2000 and then 4000.
    iGroupMax = 1000
    '** size of first index: 2 < N < iGroupMax
    ReDim aGroupStart(iGroupMax)
    ReDim aGroupN(iGroupMax)
    ReDim sGroupName(iGroupMax)
    Do While Not (sLine Is Nothing)
      sItem = sLine.Split(vbTab)
      ' A row with fewer fields than iDataColLast+1 is skipped whole and does not advance the row
      ' counter.
      If Not UBound(sItem) < iDataColLast Then
        Try
          ' The counter moves up before the work so that the Catch can move it back. Any cells a
          ' failed row already wrote are then overwritten by the next good row.
          iDataCount += 1
          For i = iDataColFirst To iDataColLast
            fData(iDataCount, i - iDataColFirst) = Val(sItem(i))
            ' Only mode 0 turns -1 into 0. Every other mode keeps -1 here, because this reader has
            ' no ignore branch.
            If iMinus1KeepZeroIgnore = 0 Then
              If fData(iDataCount, i - iDataColFirst) = -1 Then
                fData(iDataCount, i - iDataColFirst) = 0
              End If
            End If

            '** locate/add string name
            If iGroupCount = iGroupMax Then
              '** iGroup all arrays
              iNewMaxN = iGroupMax * 2
              ' ReDim Preserve keeps the names and positions already stored while the arrays grow.
              ReDim Preserve sGroupName(iNewMaxN)
              ReDim Preserve aGroupStart(iNewMaxN)
              ReDim Preserve aGroupN(iNewMaxN)
              iGroupMax = iNewMaxN
            End If

            ' The lookup sits inside the column loop, so it runs once per data column with the
            ' same key string. iGroup for the row gets the returned position each time.
            iGroup_i = i_GetTriePositionForString(sItem(iTextCol), sGroupName, aGroupStart, aGroupN, iGroupCount, False)
            iGroup(iDataCount) = iGroup_i
          Next i
        Catch ex As Exception
          ' Any exception in the row, such as a field index out of range, drops the row by undoing
          ' the increment.
          iDataCount -= 1
        End Try
      End If
      sLine = sr.ReadLine()
    Loop

    sr.Close()
    Application.DoEvents()

    '** log-transform?  *** ONLY IF VAL IS NON-NEGATIVE ***
    If bLogTransform Then
      ' Each value becomes ln(1+x), so 0 stays 0 and 9 becomes about 2.303. A -1 that survives
      ' gives Math.Log(0), which is negative infinity.
      For i = 1 To iDataCount
        For j = 0 To iDataColLast - iDataColFirst
          fData(i, j) = Math.Log(1 + fData(i, j))
        Next
      Next
    End If

  End Sub

  ''' <summary>
  ''' Reads one data column into fData(1..n) and gives each kept row a group index. With iFirstCol
  ''' &lt; 0 there is one group, "All". With iSecondCol &lt; 0 the group comes from iFirstCol's
  ''' text. Otherwise it comes from both columns joined. iMinus1KeepZeroIgnore decides how -1 is
  ''' handled: 0 turns it into 0, 1 drops the row, and any other value keeps -1.
  ''' </summary>
  Private Sub ReadDataIntoGroups(ByRef sFile As String, _
                                 ByVal iDataCol As Integer, _
                                 ByVal iFirstCol As Integer, _
                                 ByVal iSecondCol As Integer, _
                                 ByVal bLogTransform As Boolean, _
                                 ByVal iMinus1KeepZeroIgnore As Integer, _
                                 ByRef sGroupName() As String, _
                                 ByRef iGroupCount As Integer, _
                                 ByRef iGroup() As Integer, _
                                 ByRef iDataCount As Integer, _
                                 ByRef fData() As Double)

    Dim iNewMaxN As Integer, iGroupMax As Integer
    Dim iGroup_i As Integer
    Dim aGroupN(), aGroupStart() As Integer

    Dim sItem() As String
    Dim bIgnored As Boolean

    iDataCount = i_CountLinesInFile(sFile, False)
    Application.DoEvents()

    ' Both arrays are sized to the total line count, header included. Index 0 stays unused because
    ' rows are stored from 1.
    ReDim iGroup(iDataCount)
    ReDim fData(iDataCount)

    iDataCount = 0
    iGroupCount = 0

    Dim sr As New StreamReader(sFile)
    Dim sLine As String = sr.ReadLine()
    Dim i As Integer

    ' The first line is treated as a header and thrown away without being parsed.
    If Not (sLine Is Nothing) Then
      sLine = sr.ReadLine()
    End If

    '*** Treat as one group if no first variable
    If iFirstCol < 0 Then
      ' Single-group mode: name slot 1 is "All", and every kept row is given group 1.
      iGroupCount = 1
      ReDim sGroupName(1)
      sGroupName(1) = "All"
      Do While Not (sLine Is Nothing)
        sItem = sLine.Split(vbTab)
        If Not UBound(sItem) < iDataCol Then
          Try
            iDataCount += 1
            fData(iDataCount) = Val(sItem(iDataCol))
            iGroup(iDataCount) = 1

            If fData(iDataCount) = -1 Then
              If iMinus1KeepZeroIgnore = 0 Then
                fData(iDataCount) = 0
              ElseIf iMinus1KeepZeroIgnore = 1 Then
                ' Dropping works by stepping the counter back, so the next row overwrites this
                ' slot, including the iGroup value already set.
                iDataCount -= 1
              End If
            End If

          Catch ex As Exception
            iDataCount -= 1
          End Try
        End If
        sLine = sr.ReadLine()
      Loop

    Else

      '*** If only one column for data...
      If iSecondCol < 0 Then

        ' Same starting capacity and doubling rule as the multi-column reader.
        iGroupMax = 1000
        '** size of first index: 2 < N < iGroupMax
        ReDim aGroupStart(iGroupMax)
        ReDim aGroupN(iGroupMax)
        ReDim sGroupName(iGroupMax)
        Do While Not (sLine Is Nothing)
          sItem = sLine.Split(vbTab)
          If Not UBound(sItem) < iDataCol Then
            Try
              '*** Keep all values:
              iDataCount += 1
              fData(iDataCount) = Val(sItem(iDataCol))

              ' The flag keeps a dropped row from reaching the trie, so dropped rows never add
              ' group names.
              bIgnored = False
              If fData(iDataCount) = -1 Then
                If iMinus1KeepZeroIgnore = 0 Then
                  fData(iDataCount) = 0
                ElseIf iMinus1KeepZeroIgnore = 1 Then
                  iDataCount -= 1
                  bIgnored = True
                End If
              End If

              If Not bIgnored Then
                '** first column only:  
                '** locate/add string name
                If iGroupCount = iGroupMax Then
                  '** iGroup all arrays
                  iNewMaxN = iGroupMax * 2
                  ReDim Preserve sGroupName(iNewMaxN)
                  ReDim Preserve aGroupStart(iNewMaxN)
                  ReDim Preserve aGroupN(iNewMaxN)
                  iGroupMax = iNewMaxN
                  '*** just expand arrays ...
                End If

                ' Only iDataCol is checked against the row width. A row too short for iFirstCol
                ' throws here, and the Catch drops it.
                iGroup_i = i_GetTriePositionForString(sItem(iFirstCol), sGroupName, aGroupStart, aGroupN, iGroupCount, False)
                iGroup(iDataCount) = iGroup_i
              End If


            Catch ex As Exception
              iDataCount -= 1
            End Try
          End If
          sLine = sr.ReadLine()
        Loop

      Else

        '** The following will return all the then-current groups in the trie (not only
        '** those that continue to have data)

        iGroupMax = 1000
        '** size of first index: 2 < N < iGroupMax
        ReDim aGroupStart(iGroupMax)
        ReDim aGroupN(iGroupMax)
        ReDim sGroupName(iGroupMax)
        Do While Not (sLine Is Nothing)
          sItem = sLine.Split(vbTab)
          If Not UBound(sItem) < iDataCol Then
            Try
              '*** Keep all values:
              iDataCount += 1
              fData(iDataCount) = Val(sItem(iDataCol))

              bIgnored = False
              If fData(iDataCount) = -1 Then
                If iMinus1KeepZeroIgnore = 0 Then
                  fData(iDataCount) = 0
                ElseIf iMinus1KeepZeroIgnore = 1 Then
                  iDataCount -= 1
                  bIgnored = True
                End If
              End If

              If Not bIgnored Then
                '** the same as the single-column case except for concatenating:
                '** locate/add string name
                If iGroupCount = iGroupMax Then
                  '** iGroup all arrays
                  iNewMaxN = iGroupMax * 2
                  ReDim Preserve sGroupName(iNewMaxN)
                  ReDim Preserve aGroupStart(iNewMaxN)
                  ReDim Preserve aGroupN(iNewMaxN)
                  iGroupMax = iNewMaxN
                End If

                ' The key joins both fields with "|", so "A" and "2010" give the group key
                ' "A|2010".
                iGroup_i = i_GetTriePositionForString(sItem(iFirstCol) & "|" & sItem(iSecondCol), sGroupName, aGroupStart, aGroupN, iGroupCount, False)
                iGroup(iDataCount) = iGroup_i
              End If

            Catch ex As Exception
              ' The Catch undoes the increment for failed rows, which includes rows too short for
              ' either grouping column.
              iDataCount -= 1
            End Try
          End If
          sLine = sr.ReadLine()
        Loop

      End If
    End If

    sr.Close()
    Application.DoEvents()

    '** log-transform?  *** ONLY IF VAL IS NON-NEGATIVE ***
    If bLogTransform Then
      ' The transform runs only over kept rows, 1 to iDataCount. Rows dropped as -1 never reach
      ' it.
      For i = 1 To iDataCount
        fData(i) = Math.Log(1 + fData(i))
      Next i
    End If

  End Sub
  ''' <summary>
  ''' Turns a tab-separated descriptives table into rows of first variable, second variable, mean,
  ''' lower bound, upper bound, plus a combined text field. Field 4 holds the value on every row. A
  ''' row with field 0 set starts a new block and takes its names and mean from fields 0, 1 and 4. A
  ''' row with only field 1 set changes the second variable and the mean. An output row is written
  ''' once a matching Lower Bound row is followed by an Upper Bound row. For example, mean 3.2 with
  ''' bounds 2.9 and 3.5 ends with "3.2 (2.9, 3.5)".
  ''' </summary>
  Public Sub ExtractSPSSDescriptives(ByRef sDescriptivesFile As String, ByRef sSaveFile As String)
    Dim sCategoricalVar As String, sContinuousVar As String, sMean As String, sLowerBound As String, sUpperBound As String
    Dim sLine As String, sItem() As String
    Dim sr As New StreamReader(sDescriptivesFile)
    Dim srr As New StreamWriter(sSaveFile)

    ' The last header column holds the combined "mean (lower, upper)" text.
    srr.WriteLine("FirstVar" & vbTab & "SecondVar" & vbTab & "Mean" & vbTab & "Lower95" & vbTab & "Upper95" & vbTab & "All")

    sLine = sr.ReadLine()
    Do While Not (sLine Is Nothing)
      If sLine <> "" Then
        ' Blank lines and lines with no tab are skipped.
        If Not sLine.IndexOf(vbTab) < 0 Then
          sItem = sLine.Split(vbTab)
          ' A new block also clears any half-collected bounds, so bounds never carry over from one
          ' block to the next.
          If sItem(0) <> "" AndAlso Not UBound(sItem) < 4 Then
            sCategoricalVar = sItem(0)
            sContinuousVar = sItem(1)
            sMean = sItem(4)
            sLowerBound = ""
            sUpperBound = ""
          ElseIf UBound(sItem) >= 4 AndAlso sItem(1) <> "" Then
            sContinuousVar = sItem(1)
            sMean = sItem(4)
          End If
          If Not UBound(sItem) < 4 Then
            '** intercept Mean or Skewness or St error (skipping others)
            '** intercept 95% Confidence Interval   or Lower bound
            '** intercept   Lower Bound             or Upper bound
            If sItem(2) = "95% Confidence Interval for Mean" AndAlso sItem(3) = "Lower Bound" Then
              sLowerBound = sItem(4)
            ElseIf sItem(3) = "Upper Bound" AndAlso sLowerBound <> "" Then
              sUpperBound = sItem(4)

              srr.WriteLine(sCategoricalVar & vbTab _
                            & sContinuousVar & vbTab _
                            & sMean & vbTab _
                            & sLowerBound & vbTab _
                            & sUpperBound & vbTab _
                            & sMean & " (" & sLowerBound & ", " & sUpperBound & ")")

              ' Clearing both bounds means each output row needs its own new lower and upper pair.
              sLowerBound = ""
              sUpperBound = ""
            End If
          End If
        End If
      End If

      sLine = sr.ReadLine()
    Loop

    sr.Close()
    srr.Close()

  End Sub

  ''' <summary>
  ''' Loads both tab-separated files with the same reader, then correlates their per-date counts
  ''' issue by issue. Rows are paired by position, not by article ID. Both files must therefore list
  ''' the same articles in the same order, with date columns in the same order.
  ''' </summary>
  Public Sub CorrelateJournalIssuesByDate(ByRef sMendelFile As String, ByRef sScopusFile As String)
    '** Open the MendeleyData and ScopusData 
    '** Loop down the scopus data -- read through file until get to an article with issue count 
    '**        Store the scopus sData in array
    '** Loop down Mendeley tabsep file -- read through until get to same article
    '** WriteLine Journal|year|number
    '**                Scopus issue count
    '**                Mendeley issue count

    Dim sScopusArticleID() As String
    Dim sScopusArticleJournalIssue() As String
    Dim sScopusDates() As String
    Dim iScopusData(,) As Integer
    Dim iScopusDatesCount As Integer
    Dim iScopusDataCount As Integer
    Dim sMendeleyArticleID() As String
    Dim sMendeleyArticleJournalIssue() As String
    Dim sMendeleyDates() As String
    Dim iMendeleyData(,) As Integer
    Dim iMendeleyDatesCount As Integer
    Dim iMendeleyDataCount As Integer


    Dim sOutputFile As String


    '** ReadJournalIssuesAndDates
    '*** Scopus reading in own sub, called for Scopus and then Mendeley data
    ReadJournalIssuesAndDates(sScopusFile, _
                               sScopusArticleID, _
                               sScopusArticleJournalIssue, _
                               sScopusDates, _
                               iScopusData, _
                               iScopusDatesCount, _
                               iScopusDataCount)

    ' This second load must also finish before the correlation step, which reads both sets of
    ' arrays.
    ReadJournalIssuesAndDates(sMendelFile, _
                              sMendeleyArticleID, _
                              sMendeleyArticleJournalIssue, _
                              sMendeleyDates, _
                              iMendeleyData, _
                              iMendeleyDatesCount, _
                              iMendeleyDataCount)


    ' The output goes next to sMendelFile: its path, with the extension removed by
    ' s_ChopFileNameExtension, followed by "ScopusCor.txt".
    sOutputFile = s_ChopFileNameExtension(sMendelFile) & "ScopusCor.txt"

    '** CorrelateJournalIssuesByDates
    CorrelateJournalIssuesByDates(sScopusArticleID, _
                                         sScopusArticleJournalIssue, _
                                         sScopusDates, _
                                         iScopusData, _
                                         iScopusDatesCount, _
                                         iScopusDataCount, _
                                         sMendeleyArticleID, _
                                         sMendeleyArticleJournalIssue, _
                                         sMendeleyDates, _
                                         iMendeleyData, _
                                         iMendeleyDatesCount, _
                                         iMendeleyDataCount, _
                                         sOutputFile)

  End Sub

  ''' <summary>
  ''' Builds groups from the journal|year|issue|part keys of the first data set. For each group of
  ''' three or more rows, and for each date, it pairs each row's count from the first set with the
  ''' count at the same row index in the second set. It writes a Spearman correlation, or "NA" when
  ''' fewer than three pairs are usable.
  ''' </summary>
  Private Sub CorrelateJournalIssuesByDates(ByRef sScopusArticleID() As String, _
                                        ByRef sScopusArticleJournalIssue() As String, _
                                        ByRef sScopusDates() As String, _
                                        ByRef iScopusData(,) As Integer, _
                                        ByRef iScopusDatesCount As Integer, _
                                        ByRef iScopusDataCount As Integer, _
                                        ByRef sMendeleyArticleID() As String, _
                                        ByRef sMendeleyArticleJournalIssue() As String, _
                                        ByRef sMendeleyDates() As String, _
                                        ByRef iMendeleyData(,) As Integer, _
                                        ByRef iMendeleyDatesCount As Integer, _
                                        ByRef iMendeleyDataCount As Integer, _
                                        ByRef sOutputFile As String)

    Dim sw As New StreamWriter(sOutputFile)
    Dim i_cl As Integer, i_cd As Integer, i_r As Integer, i_rr As Integer ' case lines, case data, index replicate(replication)
    ' Arrays are sized to the row count, since there can be at most one group per row.
    Dim iGroup(iScopusDataCount) As Integer
    Dim sGroupName(iScopusDataCount) As String
    Dim aGroupStart(iScopusDataCount) As Integer
    Dim aGroupNext(iScopusDataCount) As Integer
    Dim aGroupN(iScopusDataCount) As Integer
    Dim iGroupCount As Integer
    Dim iIssueFrequency(,) As Integer
    Dim iScopusIssueFrequency(,) As Integer
    Dim iDateCount As Integer
    Dim iX(), iY() As Integer

    '** identify "groups" = distinct journal|year|issue

    '** for each extract issue frequencies by dates (years) for each journal|year|issue case
    For i_cd = 1 To iScopusDataCount '** finds "groups" for the data sets = journals and cohorts
      ' Each row gets a group index from its key. aGroupN is later written as that group's sample
      ' size.
      iGroup(i_cd) = i_GetTriePositionForStringAndRecordCount(sScopusArticleJournalIssue(i_cd), 1, sGroupName, aGroupN, aGroupStart, aGroupNext, iGroupCount)
    Next i_cd

    ' Work matrices are indexed by date, then by the row's order within the current group. They
    ' are reused and overwritten for each group.
    ReDim iIssueFrequency(iScopusDatesCount, iScopusDataCount)
    ReDim iScopusIssueFrequency(iScopusDatesCount, iScopusDataCount)

    ReDim iX(iScopusDataCount)
    ReDim iY(iScopusDataCount)

    '** Write results
    sw.Write("Journal/Issue/Part correlation" & vbTab & "SampleSize")
    For i_cd = 1 To iScopusDatesCount
      sw.Write(vbTab & sScopusDates(i_cd))
    Next
    sw.WriteLine()

    '** for each issue extract the frequencies for each year and correlate and print in a table 
    '   of Scopus by row, with the columns being the Mendeley frequencies by year
    For i_rr = 1 To iGroupCount
      ' Every group writes its name and size. Groups with two or fewer rows stop there, which
      ' leaves their date columns blank.
      sw.Write(sGroupName(i_rr) & vbTab & aGroupN(i_rr))
      If aGroupN(i_rr) > 2 Then
        '** now sum the groups together = all cases of this issue
        i_r = 0
        For i_cd = 1 To iScopusDataCount
          ' Every group rescans all rows, so the cost grows with groups times rows.
          If iGroup(i_cd) = i_rr Then '*** add the case to the SUM
            i_r += 1
            For i_cl = 1 To iScopusDatesCount '** add each year to the sums for this group
              ' The second set is read at the same row index i_cd. This is what links the two
              ' files row to row.
              iScopusIssueFrequency(i_cl, i_r) = iScopusData(i_cd, i_cl)
              iIssueFrequency(i_cl, i_r) = iMendeleyData(i_cd, i_cl)
            Next i_cl
          End If
        Next i_cd
        '** now do the statistics and print out the correlation                
        For i_cl = 1 To iScopusDatesCount
          iDateCount = 0
          For i_cd = 1 To i_r
            ' A negative count in the first set leaves that row out of this date's pairs entirely.
            If iScopusIssueFrequency(i_cl, i_cd) >= 0 Then
              iDateCount += 1
              iX(iDateCount) = iScopusIssueFrequency(i_cl, i_cd)
              iY(iDateCount) = iIssueFrequency(i_cl, i_cd)
              ' A negative count in the second set is kept as 0, so the pair is not lost.
              If iY(iDateCount) < 0 Then iY(iDateCount) = 0
            End If
          Next i_cd
          ' At least three pairs are needed. A group of three rows with no negative counts in the
          ' first set gives exactly three pairs.
          If iDateCount > 2 Then
            ' iX and iY are 1-based, and iDateCount tells the correlation how many entries are
            ' filled.
            sw.Write(vbTab & Format(f_SpearmanCorrelation(iX, iY, iDateCount), "0.000"))
          Else
            sw.Write(vbTab & "NA")
          End If
        Next i_cl
      End If
      sw.WriteLine()
    Next i_rr

    sw.Close()

  End Sub
  ''' <summary>
  ''' Reads a file whose header marks date columns by names ending in "-16" or "-17". Each nonblank
  ''' row gives an ID from field 0, a key from fields 3 to 6, and its date-column counts in header
  ''' order as iData(row, 1..). The header must exist, and each data row needs at least seven
  ''' fields, because neither condition is checked.
  ''' </summary>
  Private Sub ReadJournalIssuesAndDates(ByRef sScopusOrMendeleyTabSepFile As String, _
                                          ByRef sArticleID() As String, _
                                          ByRef sArticleJournalIssue() As String, _
                                          ByRef sDates() As String, _
                                          ByRef iData(,) As Integer, _
                                          ByRef iDatesCount As Integer, _
                                          ByRef iDataCount As Integer)

    Dim sr As New StreamReader(sScopusOrMendeleyTabSepFile)
    Dim sLine As String = sr.ReadLine()
    Dim sItem() As String = sLine.Split(vbTab)
    Dim i_d As Integer, i_d2 As Integer, i_c2 As Integer '** col idx; d2 = col idx within the data row; c2 = date idx
    Dim bIsADateCol() As Boolean

    ' The count includes the header, so the row arrays have one spare slot.
    iDataCount = i_CountLinesInFile(sScopusOrMendeleyTabSepFile, False)

    ' sDates is sized to the header width, but only slots 1 to iDatesCount are filled. Slot 0
    ' stays unused.
    ReDim Preserve sDates(UBound(sItem))
    ReDim bIsADateCol(UBound(sItem))

    '** identify the date columns
    iDatesCount = 0
    For i_d = 0 To UBound(sItem)
      ' A header such as "Jan-16" is a date column; "Title" is not.
      If sItem(i_d).EndsWith("-16") _
        OrElse sItem(i_d).EndsWith("-17") Then
        bIsADateCol(i_d) = True
        iDatesCount += 1
        sDates(iDatesCount) = sItem(i_d)
      Else
        bIsADateCol(i_d) = False
      End If
    Next i_d

    ReDim Preserve sArticleID(iDataCount)
    ReDim Preserve sArticleJournalIssue(iDataCount)
    ' The second dimension is the header width, which is always at least iDatesCount, so every
    ' date index fits.
    ReDim Preserve iData(iDataCount, UBound(sItem))

    sLine = sr.ReadLine()
    iDataCount = 0
    Do While Not (sLine Is Nothing)
      If sLine <> "" Then
        sItem = sLine.Split(vbTab)
        i_c2 = 0

        iDataCount += 1
        sArticleID(iDataCount) = sItem(0)
        ' The key is built from field 3 in lower case, with one title's "&" rewritten as "and" so
        ' both spellings land in the same group, then fields 4 to 6, joined by "|". Fields 4 to 6
        ' keep their case.
        sArticleJournalIssue(iDataCount) = sItem(3).ToLower.Replace("library & information science research", "library and information science research") _
                               & "|" & sItem(4) & "|" & sItem(5) & "|" & sItem(6)
        '*** collect the number-by-date data
        '! NB possibility that journal issues appear more than once in the scopus file
        '*** Look for Issus + Year|Issue data in the tab-sep table
        For i_d2 = 1 To Math.Min(UBound(sItem), UBound(bIsADateCol))
          If bIsADateCol(i_d2) Then
            i_c2 += 1
            ' Val reads leading digits and gives 0 for text. CInt then rounds to even, so "3.6"
            ' becomes 4 and "2.5" becomes 2.
            iData(iDataCount, i_c2) = CInt(Val(sItem(i_d2)))
          End If
        Next i_d2

      End If '* blank lines
      sLine = sr.ReadLine()
    Loop
    sr.Close()
  End Sub

  ''' <summary>
  ''' Computes a sample standard deviation over the inclusive range, using a mean the caller passes
  ''' in, and divides by n-1, which equals iArrLast - iArrFirst. For the values 2, 4, 6 with mean 4,
  ''' the squares sum to 8, 8/2 is 4, and the result is 2. A single-element or reversed range
  ''' returns 0.
  ''' </summary>
  Public Function f_SampleStandardDeviation(ByRef iArr() As Integer, _
                                      ByRef fMean As Double, _
                                      ByVal iArrFirst As Integer, ByVal iArrLast As Integer) As Double
    '*** empty
    If iArrLast <= iArrFirst Then
      Return 0

    Else
      Dim s As Double
      Dim i As Integer

      s = (iArr(iArrFirst) - fMean) ^ 2
      For i = iArrFirst + 1 To iArrLast
        s += (iArr(i) - fMean) ^ 2
      Next i

      Return Math.Sqrt(s / (iArrLast - iArrFirst))

    End If

  End Function
  ''' <summary>
  ''' Returns exp of the mean of the natural logs, so 1, 4 and 16 give exp(ln 64 / 3) = 4. Math.Log
  ''' does not throw: a 0 entry gives negative infinity and a result of 0, and a negative entry
  ''' gives NaN. -1 comes back only on an exception, such as an index outside the array.
  ''' </summary>
  Public Function f_GeometricMean0(ByRef iArr() As Integer, _
                                      ByVal iArrFirst As Integer, ByVal iArrLast As Integer) As Double

    Dim s As Double
    Dim i As Integer

    Try
      s = Math.Log(iArr(iArrFirst))
      For i = iArrFirst + 1 To iArrLast
        s += Math.Log(iArr(i))
      Next i

      Return Math.Exp(s / (iArrLast - iArrFirst + 1))
    Catch ex As Exception
      Return -1
    End Try


  End Function
  ''' <summary>
  ''' Works like the zero-based version but adds 1 before the logs and subtracts it after, so zeros
  ''' are allowed. For example, 0, 3 and 15 give exp(ln 64 / 3) - 1 = 3. An entry of -1 makes the
  ''' log sum negative infinity, which also yields -1.
  ''' </summary>
  Public Function f_GeometricMean1(ByRef iArr() As Integer, _
                                      ByVal iArrFirst As Integer, ByVal iArrLast As Integer) As Double

    Dim s As Double
    Dim i As Integer

    Try
      s = Math.Log(iArr(iArrFirst) + 1)
      For i = iArrFirst + 1 To iArrLast
        s += Math.Log(iArr(i) + 1)
      Next i

      Return Math.Exp(s / (iArrLast - iArrFirst + 1)) - 1

    Catch ex As Exception
      Return -1
    End Try
  End Function
  ''' <summary>
  ''' Same calculation, taken down column iCol over rows iArrFirst to iArrLast of a two-dimensional
  ''' integer array.
  ''' </summary>
  Public Function f_GeometricMean1(ByRef iArr(,) As Integer, _
                                      ByVal iCol As Integer, _
                                      ByVal iArrFirst As Integer, ByVal iArrLast As Integer) As Double

    Dim s As Double
    Dim i As Integer

    Try
      s = Math.Log(iArr(iArrFirst, iCol) + 1)
      For i = iArrFirst + 1 To iArrLast
        s += Math.Log(iArr(i, iCol) + 1)
      Next i

      Return Math.Exp(s / (iArrLast - iArrFirst + 1)) - 1

    Catch ex As Exception
      Return -1
    End Try
  End Function
  ''' <summary>
  ''' Here the first index is held fixed at iCol1 and the second index varies, the reverse of the
  ''' integer overload above. The array must be laid out with that orientation.
  ''' </summary>
  Public Function f_GeometricMeanArray(ByRef fArr(,) As Double, _
                                      ByVal iCol1 As Integer, _
                                      ByVal iArrFirst As Integer, ByVal iArrLast As Integer) As Double

    Dim s As Double
    Dim i As Integer

    Try
      s = Math.Log(fArr(iCol1, iArrFirst) + 1)
      For i = iArrFirst + 1 To iArrLast
        s += Math.Log(fArr(iCol1, i) + 1)
      Next i

      Return Math.Exp(s / (iArrLast - iArrFirst + 1)) - 1

    Catch ex As Exception
      Return -1
    End Try
  End Function

  ''' <summary>
  ''' iColNumber is 1-based on entry. iLines counts nonblank lines, and iValidCols counts those that
  ''' have the column. Each valid line is classed as empty or non-empty, so the two counts always
  ''' add up to iValidCols. For example, "a", "", "c" at column 2 counts as empty.
  ''' </summary>
  Public Sub CountEmptyColumnsInFile(ByRef sFilename As String, ByVal iColNumber As Integer, _
                                     ByVal bSkipHeaderLine As Boolean, _
                                     ByRef iEmptyCount As Integer, ByRef iNonEmptyCount As Integer, _
                                     ByRef iValidCols As Integer, _
                                     ByRef iLines As Integer)

    '*** Allow for Column not defined for some lines.

    iColNumber -= 1
    iEmptyCount = 0
    iNonEmptyCount = 0
    iValidCols = 0
    iLines = 0
    Dim sLine As String

    Dim sr As New StreamReader(sFilename)
    sLine = sr.ReadLine()
    If bSkipHeaderLine AndAlso Not sLine Is Nothing Then
      sLine = sr.ReadLine()
    End If
    Dim sItem() As String

    Do While Not (sLine Is Nothing)
      If sLine <> "" Then
        iLines += 1
        sItem = sLine.Split(vbTab)
        If Not UBound(sItem) < iColNumber Then
          iValidCols += 1
          If sItem(iColNumber) <> "" Then
            iNonEmptyCount += 1
          Else
            iEmptyCount += 1
          End If
        End If
      End If
      sLine = sr.ReadLine()
    Loop
    sr.Close()
  End Sub
  ''' <summary>
  ''' Only a cell that is exactly "0" after trimming counts as a zero. "0.0" and negative values
  ''' fall into neither count but still add to iNonNullValidCols, which counts all non-blank cells
  ''' in range.
  ''' </summary>
  Public Sub CountZerosInFile(ByRef sFilename As String, ByVal iColNumber As Integer, _
                                     ByVal bSkipHeaderLine As Boolean, _
                                     ByRef iZerosCount As Integer, ByRef iPositiveCount As Integer, _
                                     ByRef iValidCols As Integer, _
                                     ByRef iNonNullValidCols As Integer, _
                                     ByRef iLines As Integer)

    '*** Allow for Column not defined for some lines.  Not counting
    '*** "negative" zeros.

    iColNumber -= 1
    iZerosCount = 0
    iPositiveCount = 0
    iValidCols = 0
    iNonNullValidCols = 0
    iLines = 0
    Dim sLine As String

    Dim sr As New StreamReader(sFilename)
    sLine = sr.ReadLine()
    If bSkipHeaderLine AndAlso Not sLine Is Nothing Then
      sLine = sr.ReadLine()
    End If
    Dim sItem() As String

    Do While Not (sLine Is Nothing)
      If sLine <> "" Then
        iLines += 1
        sItem = sLine.Split(vbTab)
        If Not UBound(sItem) < iColNumber Then
          iValidCols += 1
          If sItem(iColNumber) <> "" Then
            Try
              If sItem(iColNumber).Trim = "0" Then
                iZerosCount += 1
              Else
                If Val(sItem(iColNumber)) > 0 Then
                  iPositiveCount += 1
                End If
              End If
              iNonNullValidCols += 1
            Catch ex As Exception

            End Try
          End If
        End If
      End If
      sLine = sr.ReadLine()
    Loop
    sr.Close()
  End Sub
  ''' <summary>
  ''' Returns the most frequent UBound of the split lines, which is one less than the field count.
  ''' Lines with 5 fields therefore give 4. Ties go to the smaller count because the test is strict.
  ''' An empty file returns 0.
  ''' </summary>
  Public Function i_MostCommonColumnCountInFileZI(ByRef sFilename As String) As Integer
    Dim sLine As String, sItem() As String
    Dim iLineCount(10000) As Integer
    Dim sr As New StreamReader(sFilename)
    sLine = sr.ReadLine()

    Do While Not (sLine Is Nothing)
      If sLine <> "" Then
        sItem = sLine.Split(vbTab)
        ' UBound values from 0 to 10000 fit the tally array. Lines with more fields are left out
        ' of the tally.
        If Not UBound(sItem) > 10000 Then
          iLineCount(UBound(sItem)) += 1
        End If
      End If
      sLine = sr.ReadLine()
    Loop
    sr.Close()

    Dim i_i As Integer, iMaxI As Integer, iMaxCount As Integer
    For i_i = 0 To 10000
      If iLineCount(i_i) > iMaxCount Then
        iMaxI = i_i
        iMaxCount = iLineCount(i_i)
      End If
    Next i_i

    Return iMaxI

  End Function

  ''' <summary>
  ''' iCol is 1-based on entry. An optional header is copied first and unchanged. Blank lines and
  ''' lines too short for the column are dropped from the output. The rest are stored from index 1
  ''' with a numeric key and their read order, which is then passed to SortAndWrite.
  ''' </summary>
  Public Sub SortFileOnColumnDouble(ByRef sInputFile As String, ByVal iCol As Integer, ByVal bContainsHeader As Boolean, ByVal bSortAscending As Boolean, ByRef sOutputFile As String)
    '*** Read in each line. If not to skip, output it
    '*** then sort and write

    Dim iLines As Integer = i_CountLinesInFile(sInputFile, False) + 1
    iCol -= 1

    '** assumes the first line number/column is present for all lines
    Dim sPresortedLine(iLines) As String
    Dim sLine As String, sItem() As String
    Dim iOrigPos(iLines) As Integer, iLineCount As Integer
    Dim fOnSortValues(iLines) As Double

    Dim sr As New StreamReader(sInputFile)
    Dim sw As New StreamWriter(sOutputFile)
    sLine = sr.ReadLine()
    If Not sLine Is Nothing Then
      If bContainsHeader Then
        sw.WriteLine(sLine)
        sLine = sr.ReadLine()
      End If
    End If

    Do While Not (sLine Is Nothing)
      If sLine <> "" Then
        sItem = sLine.Split(vbTab)
        If Not UBound(sItem) < iCol Then
          iLineCount += 1
          sPresortedLine(iLineCount) = sLine
          ' Val takes the leading number, so "12.5abc" gives 12.5, and text with no leading number
          ' gives 0.
          fOnSortValues(iLineCount) = Val(sItem(iCol))
          iOrigPos(iLineCount) = iLineCount
        End If
      End If

      sLine = sr.ReadLine()
    Loop
    sr.Close()

    ' The writer already holds the header when it is passed in, so the ordered lines follow it.
    SortAndWrite(sPresortedLine, fOnSortValues, iOrigPos, iLineCount, bSortAscending, sw)
    sw.Close()

  End Sub
  ''' <summary>
  ''' The integer-key version of the same routine.
  ''' </summary>
  Public Sub SortFileOnColumnIntegers(ByRef sInputFile As String, ByVal iCol As Integer, ByVal bContainsHeader As Boolean, ByVal bSortAscending As Boolean, ByRef sOutputFile As String)
    Dim iLines As Integer = i_CountLinesInFile(sInputFile, False) + 1
    iCol -= 1

    '** assumes the first line number/column is present for all lines
    Dim sPresortedLine(iLines) As String
    Dim sLine As String, sItem() As String
    Dim iOrigPos(iLines) As Integer, iLineCount As Integer
    Dim iOnSortValues(iLines) As Integer

    Dim sr As New StreamReader(sInputFile)
    Dim sw As New StreamWriter(sOutputFile)
    sLine = sr.ReadLine()
    If Not sLine Is Nothing Then
      If bContainsHeader Then
        sw.WriteLine(sLine)
        sLine = sr.ReadLine()
      End If
    End If

    Do While Not (sLine Is Nothing)
      If sLine <> "" Then
        sItem = sLine.Split(vbTab)
        If Not UBound(sItem) < iCol Then
          iLineCount += 1
          sPresortedLine(iLineCount) = sLine
          ' CInt rounds to even, so "2.5" gives 2 and "3.5" gives 4. A value outside Integer range
          ' throws, and nothing here catches it.
          iOnSortValues(iLineCount) = CInt(Val(sItem(iCol)))
          iOrigPos(iLineCount) = iLineCount
        End If
      End If

      sLine = sr.ReadLine()
    Loop
    sr.Close()

    SortAndWrite(sPresortedLine, iOnSortValues, iOrigPos, iLineCount, bSortAscending, sw)
    sw.Close()
  End Sub

End Module
