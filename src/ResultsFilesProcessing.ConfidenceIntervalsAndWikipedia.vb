' Summarises tab-separated result files into per-group statistics, either N, mean, sample SD and
' 95% t limits, or each group's mean as a ratio to the world group's mean with quotient limits. It
' also dumps and world-normalises loaded indicator tables and search result sets, pairs world
' files with their group files in a folder, derives companion filenames, and rewrites or splits
' Wikipedia result files by the first label of the Wikipedia host. Both summary routines first
' build a trie of group names from the grouping column, then reread the file to accumulate counts,
' sums and sums of squares per group and column. The world/group arrays used by the printing and
' normalisation routines share the file-year index and 1-based group slots that
' b_GetWorldAndGroupFilesInFolder fills.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Partial Module ResultsFilesProcessing

    ''' <summary>
    ''' Produces, for every group and data column, the ratio of the group mean to the world group's
    ''' mean, with limits from ConfidenceIntervalForSampleQuotient at 0.05. Column numbers arrive
    ''' 1-based, and because the grouping column is ByRef the caller's variable is left 0-based
    ''' after the call. Output goes to whichever of swOut and sbOut is not Nothing; swOut is neither
    ''' opened nor closed here. Columns whose header contains Lognorm print NA in all four fields.
    ''' </summary>
    Public Sub PrintConfidenceIntervalsForWorldNormalisedFileColumns_wrong(ByRef sTabSepDataFile As String, ByRef iGroupByNameCol As Integer, ByVal iFirstDataCol As Integer, ByRef swOut As StreamWriter, ByRef sbOut As System.Text.StringBuilder)
        'calculates the N, mean and confidence limits for each group column and world-relative column in a tab-separated data file
        'assumes the first row with the data contains the variable labels, so it discards this

        Dim sr As StreamReader
        Dim iRow As Integer
        Dim i As Integer
        Dim sLine As String
        Dim sLabel As String = ""
        Dim s_Output As String
        Dim sVariableLabels() As String = {}
        Dim sThisLineVariables() As String = {}
        Dim dGroupRowSum(,) As Double
        Dim dGroupRowSquareSum(,) As Double
        Dim dGroupRowMean(,) As Double
        Dim dGroupRowVariance(,) As Double
        ' Despite the name, this holds the ratio of each group mean to the world group mean, not a
        ' logarithm.
        Dim dLogGroupRowMean(,) As Double
        Dim dL95CiLogMean(,) As Double
        Dim dU95CiLogMean(,) As Double
        Dim iRowN(,) As Integer
        Dim dRowValue As Double
        Dim iRowPosition As Integer
        '----
        Dim sGroups() As String = {}
        ' Filled by ReadTrieOfColumnValues and then passed to i_GetTriePositionForString for each
        ' data row; iGroupsCount sizes the first dimension of every result array.
        Dim iGroupsTriePosition() As Integer = {}
        Dim iGroupsChildTriesList() As Integer = {}
        Dim iGroupsCount As Integer
        Dim iMaxChildTriesGroupsTriePosition As Integer
        Dim iNumberOfWorldGroup As Integer

        ' Converts the 1-based column numbers to 0-based indexes into the split line arrays; a
        ' first data column of 3 becomes index 2, so result column k holds file field k + 2.
        iGroupByNameCol -= 1
        iFirstDataCol -= 1

        'find out how many paralel rows of group data are provided
        Call ReadTrieOfColumnValues(sTabSepDataFile, iGroupByNameCol, sGroups, iGroupsTriePosition, iGroupsChildTriesList, iGroupsCount, iMaxChildTriesGroupsTriePosition)

        ' Lets the Windows Forms message loop run after the group trie is built, keeping the
        ' interface responsive before the file is read again.
        System.Windows.Forms.Application.DoEvents()

        ' The header line supplies the labels and fixes the width of every result array, so it
        ' must have at least as many fields as any data row whose cells are to be counted.
        sr = New StreamReader(sTabSepDataFile)
        sLine = sr.ReadLine
        If sLine IsNot Nothing Then
            sLabel = sLine
            sVariableLabels = sLine.Split(vbTab)
            sLine = sr.ReadLine
        End If
        ' Group positions are used from 1 to iGroupsCount, so row 0 of each array is never touched
        ' by the loops below; the second dimension spans the header's data columns.
        ReDim dGroupRowSum(iGroupsCount, UBound(sVariableLabels) - iFirstDataCol)
        ReDim dGroupRowSquareSum(iGroupsCount, UBound(sVariableLabels) - iFirstDataCol)
        ReDim iRowN(iGroupsCount, UBound(sVariableLabels) - iFirstDataCol)
        Do While sLine IsNot Nothing
            sThisLineVariables = sLine.Split(vbTab)
            ' Rows too short to reach the first data column are skipped. Blank cells are not
            ' counted, but any other text goes through Val, so a non-numeric cell counts as 0 and
            ' still adds to N. A cell past the header width throws on the array index inside the
            ' Try and is dropped without changing N or the sums.
            If UBound(sThisLineVariables) >= iFirstDataCol Then
                ' Looks up the row's group name in the trie built above to get its row in the
                ' accumulator arrays.
                iRowPosition = i_GetTriePositionForString(sThisLineVariables(iGroupByNameCol), sGroups, iGroupsTriePosition, iGroupsChildTriesList, iGroupsCount, False)
                For iRow = iFirstDataCol To UBound(sThisLineVariables)
                    If sThisLineVariables(iRow) <> "" Then
                        Try
                            dRowValue = Val(sThisLineVariables(iRow))
                            iRowN(iRowPosition, iRow - iFirstDataCol) += 1
                            dGroupRowSum(iRowPosition, iRow - iFirstDataCol) += dRowValue
                            dGroupRowSquareSum(iRowPosition, iRow - iFirstDataCol) += dRowValue * dRowValue
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()

        ' First derived pass: mean = sum / N, and the spread is sqrt((sumsq - sum^2/N)/(N - 1)),
        ' so the variance array actually holds the sample standard deviation. For the values 2 and
        ' 4: sum 6, sumsq 20, N 2 gives (20 - 36/2)/1 = 2, so 1.414. N = 1 gives NaN, and N = 0
        ' makes the mean 0/0, also NaN.
        ReDim dGroupRowMean(iGroupsCount, UBound(sVariableLabels) - iFirstDataCol)
        ReDim dGroupRowVariance(iGroupsCount, UBound(sVariableLabels) - iFirstDataCol)
        ReDim dL95CiLogMean(iGroupsCount, UBound(sVariableLabels) - iFirstDataCol)
        For i = 1 To iGroupsCount
            For iRow = iFirstDataCol To UBound(sVariableLabels)
                dGroupRowMean(i, iRow - iFirstDataCol) = dGroupRowSum(i, iRow - iFirstDataCol) / iRowN(i, iRow - iFirstDataCol)
                If iRowN(i, iRow - iFirstDataCol) = 1 Then
                    dGroupRowVariance(i, iRow - iFirstDataCol) = Double.NaN
                    dL95CiLogMean(i, iRow - iFirstDataCol) = Double.NaN
                    dL95CiLogMean(i, iRow - iFirstDataCol) = Double.NaN
                Else
                    dGroupRowVariance(i, iRow - iFirstDataCol) = Math.Sqrt((dGroupRowSquareSum(i, iRow - iFirstDataCol) - ((dGroupRowSum(i, iRow - iFirstDataCol) ^ 2) / iRowN(i, iRow - iFirstDataCol))) / (iRowN(i, iRow - iFirstDataCol) - 1))
                End If
            Next
        Next

        ' Finds the world group's row among the group names. Its mean and spread are the
        ' denominators for every group's ratio, including the world group's own, which therefore
        ' comes out as 1 whenever its mean is positive.
        iNumberOfWorldGroup = i_NumberOfWorldGroup(sGroups, iGroupsCount)

        ReDim dLogGroupRowMean(iGroupsCount, UBound(sVariableLabels) - iFirstDataCol)
        ReDim dU95CiLogMean(iGroupsCount, UBound(sVariableLabels) - iFirstDataCol)
        ' Second derived pass: recomputes the means, then for each cell with N other than 1
        ' divides by the world mean only when that mean is positive; otherwise the ratio and both
        ' limits are NaN. Example: a group mean of 6 over a world mean of 4 gives 1.5.
        For i = 1 To iGroupsCount
            For iRow = iFirstDataCol To UBound(sVariableLabels)
                dGroupRowMean(i, iRow - iFirstDataCol) = dGroupRowSum(i, iRow - iFirstDataCol) / iRowN(i, iRow - iFirstDataCol)
                If iRowN(i, iRow - iFirstDataCol) = 1 Then
                    dGroupRowVariance(i, iRow - iFirstDataCol) = Double.NaN
                    dLogGroupRowMean(i, iRow - iFirstDataCol) = Double.NaN
                    dL95CiLogMean(i, iRow - iFirstDataCol) = Double.NaN
                    dU95CiLogMean(i, iRow - iFirstDataCol) = Double.NaN
                Else
                    If dGroupRowMean(iNumberOfWorldGroup, iRow - iFirstDataCol) > 0 Then
                        dLogGroupRowMean(i, iRow - iFirstDataCol) = dGroupRowMean(i, iRow - iFirstDataCol) / dGroupRowMean(iNumberOfWorldGroup, iRow - iFirstDataCol)
                        ' Passes both means, both spreads and both Ns with alpha 0.05; the last
                        ' two arguments are this cell's lower and upper limit slots.
                        Call ConfidenceIntervalForSampleQuotient(dGroupRowMean(i, iRow - iFirstDataCol), dGroupRowVariance(i, iRow - iFirstDataCol), iRowN(i, iRow - iFirstDataCol), dGroupRowMean(iNumberOfWorldGroup, iRow - iFirstDataCol), dGroupRowVariance(iNumberOfWorldGroup, iRow - iFirstDataCol), iRowN(iNumberOfWorldGroup, iRow - iFirstDataCol), 0.05, dL95CiLogMean(i, iRow - iFirstDataCol), dU95CiLogMean(i, iRow - iFirstDataCol))
                    Else
                        dLogGroupRowMean(i, iRow - iFirstDataCol) = Double.NaN
                        dL95CiLogMean(i, iRow - iFirstDataCol) = Double.NaN
                        dU95CiLogMean(i, iRow - iFirstDataCol) = Double.NaN
                    End If
                End If
            Next
        Next

        ' Header row: the group column, then four fields per data column (N, ratio, lower and
        ' upper limit), each named by the column label plus a suffix.
        s_Output = "Group"
        For iRow = iFirstDataCol To UBound(sVariableLabels)
            s_Output &= vbTab & sVariableLabels(iRow) & "_N" & vbTab & sVariableLabels(iRow) & "_MNLCS" & vbTab & sVariableLabels(iRow) & "_Lower95" & vbTab & sVariableLabels(iRow) & "_Upper95"
        Next
        ' When the grouping column yields a single empty group name, that row is labelled All
        ' instead of blank.
        If iGroupsCount = 1 AndAlso sGroups(1) = "" Then
            sGroups(1) = "All"
        End If
        If swOut IsNot Nothing Then
            swOut.WriteLine(s_Output)
        End If
        If sbOut IsNot Nothing Then
            sbOut.AppendLine(s_Output)
        End If
        For i = 1 To iGroupsCount
            s_Output = sGroups(i)
            For iRow = iFirstDataCol To UBound(sVariableLabels)
                ' Values are written with six decimals through Format. Columns whose label
                ' contains Lognorm still take part in the sums but print NA, which keeps the
                ' four-field layout of the header.
                If sVariableLabels(iRow).IndexOf("Lognorm") < 0 Then
                    s_Output &= vbTab & iRowN(i, iRow - iFirstDataCol) & vbTab & Format(dLogGroupRowMean(i, iRow - iFirstDataCol), "0.000000") & vbTab & Format(dL95CiLogMean(i, iRow - iFirstDataCol), "0.000000") & vbTab & Format(dU95CiLogMean(i, iRow - iFirstDataCol), "0.000000")
                Else
                    s_Output &= vbTab & "NA" & vbTab & "NA" & vbTab & "NA" & vbTab & "NA"
                End If
            Next
            If swOut IsNot Nothing Then
                swOut.WriteLine(s_Output)
            End If
            If sbOut IsNot Nothing Then
                sbOut.AppendLine(s_Output)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Gives, per group and data column, N, mean, sample SD and a two-sided 95% t interval. It uses
    ''' the same two passes as the world-normalised version: a group trie built from the grouping
    ''' column, then counts, sums and sums of squares accumulated over the file. Both column numbers
    ''' are 1-based on entry, and the grouping column's ByRef variable is left decremented. Rows go
    ''' to swOut and/or sbOut when they are not Nothing, and swOut stays open for the caller.
    ''' </summary>
    Public Sub PrintConfidenceIntervalsForFileColumns(ByRef sTabSepDataFile As String, ByRef iGroupByNameCol As Integer, ByVal iFirstDataCol As Integer, ByRef swOut As StreamWriter, ByRef sbOut As System.Text.StringBuilder)
        'calculates the N, mean and confidence limits for each column in a tab-separated data file
        'assumes the first row with the data contains the variable labels, so it discards this

        Dim sr As StreamReader
        Dim iRow As Integer
        Dim i As Integer
        Dim sLine As String
        Dim sLabel As String = ""
        Dim s_Output As String
        Dim sVariableLabels() As String = {}
        Dim sThisLineVariables() As String = {}
        Dim dGroupRowSum(,) As Double
        Dim dGroupRowSquareSum(,) As Double
        Dim dGroupRowMean(,) As Double
        Dim dGroupRowSd(,) As Double
        Dim dL95CiMean(,) As Double
        Dim dU95CiMean(,) As Double
        Dim iRowN(,) As Integer
        Dim dRowValue As Double
        Dim iRowPosition As Integer
        '----
        Dim sGroups() As String = {}
        Dim iGroupsTriePosition() As Integer = {}
        Dim iGroupsChildTriesList() As Integer = {}
        Dim iGroupsCount As Integer
        Dim iMaxChildTriesGroupsTriePosition As Integer

        iGroupByNameCol -= 1
        iFirstDataCol -= 1

        'find out how many paralel rows of group data are provided
        Call ReadTrieOfColumnValues(sTabSepDataFile, iGroupByNameCol, sGroups, iGroupsTriePosition, iGroupsChildTriesList, iGroupsCount, iMaxChildTriesGroupsTriePosition)

        System.Windows.Forms.Application.DoEvents()


        ' The first line is the header; its field count sets the result width, and data cells past
        ' it raise an index error inside the Try and are not counted.
        sr = New StreamReader(sTabSepDataFile)
        sLine = sr.ReadLine
        If sLine IsNot Nothing Then
            sLabel = sLine
            sVariableLabels = sLine.Split(vbTab)
            sLine = sr.ReadLine
        End If
        ReDim dGroupRowSum(iGroupsCount, UBound(sVariableLabels) - iFirstDataCol)
        ReDim dGroupRowSquareSum(iGroupsCount, UBound(sVariableLabels) - iFirstDataCol)
        ReDim iRowN(iGroupsCount, UBound(sVariableLabels) - iFirstDataCol)
        Do While sLine IsNot Nothing
            sThisLineVariables = sLine.Split(vbTab)
            ' Skips rows shorter than the first data column; empty cells are not counted, while
            ' unparseable text is read by Val as 0 and counted.
            If UBound(sThisLineVariables) >= iFirstDataCol Then
                iRowPosition = i_GetTriePositionForString(sThisLineVariables(iGroupByNameCol), sGroups, iGroupsTriePosition, iGroupsChildTriesList, iGroupsCount, False)
                For iRow = iFirstDataCol To UBound(sThisLineVariables)
                    If sThisLineVariables(iRow) <> "" Then
                        Try
                            dRowValue = Val(sThisLineVariables(iRow))
                            iRowN(iRowPosition, iRow - iFirstDataCol) += 1
                            dGroupRowSum(iRowPosition, iRow - iFirstDataCol) += dRowValue
                            dGroupRowSquareSum(iRowPosition, iRow - iFirstDataCol) += dRowValue * dRowValue
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()

        ReDim dGroupRowMean(iGroupsCount, UBound(sVariableLabels) - iFirstDataCol)
        ReDim dGroupRowSd(iGroupsCount, UBound(sVariableLabels) - iFirstDataCol)
        ReDim dL95CiMean(iGroupsCount, UBound(sVariableLabels) - iFirstDataCol)
        ReDim dU95CiMean(iGroupsCount, UBound(sVariableLabels) - iFirstDataCol)
        ' For N of 2 or more, the limits are mean ± t(N - 1, 0.05) × SD / sqrt(N), with
        ' f_TTabulated supplying t. For the values 2 and 4: the mean is 3 and the SD sqrt(2), so
        ' the half-width is t × sqrt(2)/sqrt(2) = t. N = 1 leaves the SD and both limits NaN; N =
        ' 0 makes the mean 0/0, which is NaN.
        For i = 1 To iGroupsCount
            For iRow = iFirstDataCol To UBound(sVariableLabels)
                dGroupRowMean(i, iRow - iFirstDataCol) = dGroupRowSum(i, iRow - iFirstDataCol) / iRowN(i, iRow - iFirstDataCol)
                If iRowN(i, iRow - iFirstDataCol) = 1 Then
                    dGroupRowSd(i, iRow - iFirstDataCol) = Double.NaN
                    dL95CiMean(i, iRow - iFirstDataCol) = Double.NaN
                    dU95CiMean(i, iRow - iFirstDataCol) = Double.NaN
                Else
                    dGroupRowSd(i, iRow - iFirstDataCol) = Math.Sqrt((dGroupRowSquareSum(i, iRow - iFirstDataCol) - (((dGroupRowSum(i, iRow - iFirstDataCol)) ^ 2) / iRowN(i, iRow - iFirstDataCol))) / (iRowN(i, iRow - iFirstDataCol) - 1))
                    dL95CiMean(i, iRow - iFirstDataCol) = dGroupRowMean(i, iRow - iFirstDataCol) - (f_TTabulated(iRowN(i, iRow - iFirstDataCol) - 1, 0.05) * dGroupRowSd(i, iRow - iFirstDataCol)) / Math.Sqrt(iRowN(i, iRow - iFirstDataCol))
                    dU95CiMean(i, iRow - iFirstDataCol) = dGroupRowMean(i, iRow - iFirstDataCol) + (f_TTabulated(iRowN(i, iRow - iFirstDataCol) - 1, 0.05) * dGroupRowSd(i, iRow - iFirstDataCol)) / Math.Sqrt(iRowN(i, iRow - iFirstDataCol))
                End If
            Next
        Next

        ' Five fields per data column (N, Mean, SD, Lower95, Upper95), in the same order as each
        ' data row below.
        s_Output = "Group"
        For iRow = iFirstDataCol To UBound(sVariableLabels)
            s_Output &= vbTab & sVariableLabels(iRow) & "_N" & vbTab & sVariableLabels(iRow) & "_Mean" & vbTab & sVariableLabels(iRow) & "_SD" & vbTab & sVariableLabels(iRow) & "_Lower95" & vbTab & sVariableLabels(iRow) & "_Upper95"
        Next
        ' A single blank group name is shown as All.
        If iGroupsCount = 1 AndAlso sGroups(1) = "" Then
            sGroups(1) = "All"
        End If
        If swOut IsNot Nothing Then
            swOut.WriteLine(s_Output)
        End If
        If sbOut IsNot Nothing Then
            sbOut.AppendLine(s_Output)
        End If
        ' One line per group, in trie position order from 1 to iGroupsCount.
        For i = 1 To iGroupsCount
            s_Output = sGroups(i)
            For iRow = iFirstDataCol To UBound(sVariableLabels)
                s_Output &= vbTab & iRowN(i, iRow - iFirstDataCol) & vbTab & Format(dGroupRowMean(i, iRow - iFirstDataCol), "0.000000") & vbTab & Format(dGroupRowSd(i, iRow - iFirstDataCol), "0.000000") & vbTab & Format(dL95CiMean(i, iRow - iFirstDataCol), "0.000000") & vbTab & Format(dU95CiMean(i, iRow - iFirstDataCol), "0.000000")
            Next
            If swOut IsNot Nothing Then
                swOut.WriteLine(s_Output)
            End If
            If sbOut IsNot Nothing Then
                sbOut.AppendLine(s_Output)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes one header, taken from the first world table, then for each file-year its world table
    ''' followed by its group tables in slots 1 to the group count, all to sSaveDataFile, which is
    ''' overwritten. The world filename array sets how many file-years are written. With no world
    ''' files, the method returns before the output file is created.
    ''' </summary>
    Public Sub PrintAllDataForLoadedRawData(ByRef sFieldAndYearWorldRawDataFiles() As String, ByRef iFieldAndYearGroupFilesCount() As Integer, ByRef sFieldAndYearGroupRawDataFiles(,) As String, ByRef idtFieldAndYearWorldData() As IndicatorDataTable, ByRef idtFieldAndYearGroupData(,) As IndicatorDataTable, ByRef sSaveDataFile As String)
        Dim i_FileAndYear As Integer
        Dim iGroupFile As Integer
        Dim swOut As StreamWriter

        If UBound(sFieldAndYearWorldRawDataFiles) < 0 Then
            Exit Sub
        End If

        swOut = New StreamWriter(sSaveDataFile)
        idtFieldAndYearWorldData(0).PrintDataHeader(swOut)
        For i_FileAndYear = 0 To UBound(sFieldAndYearWorldRawDataFiles)
            idtFieldAndYearWorldData(i_FileAndYear).PrintAllData(swOut)
            For iGroupFile = 1 To iFieldAndYearGroupFilesCount(i_FileAndYear)
                idtFieldAndYearGroupData(i_FileAndYear, iGroupFile).PrintAllData(swOut)
            Next
        Next
        swOut.Close()
    End Sub

    ''' <summary>
    ''' Same layout as PrintAllDataForLoadedRawData, but for loaded search result sets: a header
    ''' from the first world set, then each file-year's world set followed by its groups 1 to the
    ''' count, all written to sSaveDataFile. Nothing is written when there are no world query files.
    ''' </summary>
    Public Sub PrintAllDataForLoadedWebSearches(ByRef sFieldAndYearWorldQueryFiles() As String, ByRef iFieldAndYearGroupFilesCount() As Integer, ByRef sFieldAndYearGroupQueryFiles(,) As String, ByRef bqrFieldAndYearWorldBingQueriesAndResults() As BingQueriesAndResults, ByRef bqrFieldAndYearGroupBingQueriesAndResults(,) As BingQueriesAndResults, ByRef sSaveDataFile As String)
        Dim i_FileAndYear As Integer
        Dim iGroupFile As Integer
        Dim swOut As StreamWriter

        If UBound(sFieldAndYearWorldQueryFiles) < 0 Then
            Exit Sub
        End If

        swOut = New StreamWriter(sSaveDataFile)
        bqrFieldAndYearWorldBingQueriesAndResults(0).PrintDataHeader(swOut)
        For i_FileAndYear = 0 To UBound(sFieldAndYearWorldQueryFiles)
            bqrFieldAndYearWorldBingQueriesAndResults(i_FileAndYear).PrintAllData(swOut)
            For iGroupFile = 1 To iFieldAndYearGroupFilesCount(i_FileAndYear)
                bqrFieldAndYearGroupBingQueriesAndResults(i_FileAndYear, iGroupFile).PrintAllData(swOut)
            Next
        Next
        swOut.Close()
    End Sub

    ''' <summary>
    ''' For each file-year, takes the mean and SD of log(count+1) from the world table. It applies
    ''' them, with the world table's non-zero count and data count, to the world table and to each
    ''' of its group tables, so groups are scored on the world's scale rather than their own.
    ''' </summary>
    Public Sub CalculateWorldNormalisedLogCitationPlusOneForLoadedRawData(ByRef sFieldAndYearWorldRawDataFiles() As String, ByRef iFieldAndYearGroupFilesCount() As Integer, ByRef sFieldAndYearGroupRawDataFiles(,) As String, ByRef idtFieldAndYearWorldRawData() As IndicatorDataTable, ByRef idtFieldAndYearGroupRawData(,) As IndicatorDataTable)
        Dim i_FileAndYear As Integer
        Dim iGroupFile As Integer
        Dim db_MeanOfLogWorldCount As Double
        Dim db_SdOfLogWorldCount As Double

        'calculate the normalised log(citation+1) score for each web page

        For i_FileAndYear = 0 To UBound(sFieldAndYearWorldRawDataFiles)
            'first calculate the world Lgcp1 mean and s.d. for this file-year
            db_MeanOfLogWorldCount = idtFieldAndYearWorldRawData(i_FileAndYear).f_ArithmeticMeanOfLogCountPlusOne()
            ' Both statistics are read before the world table's own scores are calculated, and the
            ' same values are reused for every group of this file-year.
            db_SdOfLogWorldCount = idtFieldAndYearWorldRawData(i_FileAndYear).f_StandardDeviationOfLogCountPlusOne()
            'now generate the normalised Lgcp1 values for this pair of world and group files and update the col values
            Call idtFieldAndYearWorldRawData(i_FileAndYear).CalculateNormalisedScores(db_MeanOfLogWorldCount, db_SdOfLogWorldCount, idtFieldAndYearWorldRawData(i_FileAndYear).i_NumberOfNonZeroValues, idtFieldAndYearWorldRawData(i_FileAndYear).icDataCount)
            For iGroupFile = 1 To iFieldAndYearGroupFilesCount(i_FileAndYear)
                Call idtFieldAndYearGroupRawData(i_FileAndYear, iGroupFile).CalculateNormalisedScores(db_MeanOfLogWorldCount, db_SdOfLogWorldCount, idtFieldAndYearWorldRawData(i_FileAndYear).i_NumberOfNonZeroValues, idtFieldAndYearWorldRawData(i_FileAndYear).icDataCount)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Repeats the raw-data world normalisation for cycles 1 to 5 of each search result set. Each
    ''' cycle's world mean and SD are computed for that cycle and passed, with the cycle number and
    ''' the world set's non-zero and query counts, to the world set and to each of its group sets.
    ''' </summary>
    Public Sub CalculateWorldNormalisedLogCitationPlusOneForLoadedWebSearches(ByRef sFieldAndYearWorldQueryFiles() As String, ByRef iFieldAndYearGroupFilesCount() As Integer, ByRef sFieldAndYearGroupQueryFiles(,) As String, ByRef bqrFieldAndYearWorldBingQueriesAndResults() As BingQueriesAndResults, ByRef bqrFieldAndYearGroupBingQueriesAndResults(,) As BingQueriesAndResults)
        Dim i_FileAndYear As Integer
        Dim iGroupFile As Integer
        Dim iCycle As Integer
        Dim db_MeanOfLogWorldCount As Double
        Dim db_SdOfLogWorldCount As Double

        'calculate the normalised log(citation+1) score for each web page

        For iCycle = 1 To 5
            For i_FileAndYear = 0 To UBound(sFieldAndYearWorldQueryFiles)
                'first calculate the world Lgcp1 mean and s.d. for this file-year
                db_MeanOfLogWorldCount = bqrFieldAndYearWorldBingQueriesAndResults(i_FileAndYear).f_ArithmeticMeanOfLogCountPlusOne(iCycle)
                db_SdOfLogWorldCount = bqrFieldAndYearWorldBingQueriesAndResults(i_FileAndYear).f_StandardDeviationOfLogCountPlusOne(iCycle)
                'now generate the normalised Lgcp1 values for this pair of world and group files and update the col values
                Call bqrFieldAndYearWorldBingQueriesAndResults(i_FileAndYear).CalculateNormalisedScores(iCycle, db_MeanOfLogWorldCount, db_SdOfLogWorldCount, bqrFieldAndYearWorldBingQueriesAndResults(i_FileAndYear).i_NumberOfNonZeroValues, bqrFieldAndYearWorldBingQueriesAndResults(i_FileAndYear).icQueryListCount)
                For iGroupFile = 1 To iFieldAndYearGroupFilesCount(i_FileAndYear)
                    Call bqrFieldAndYearGroupBingQueriesAndResults(i_FileAndYear, iGroupFile).CalculateNormalisedScores(iCycle, db_MeanOfLogWorldCount, db_SdOfLogWorldCount, bqrFieldAndYearWorldBingQueriesAndResults(i_FileAndYear).i_NumberOfNonZeroValues, bqrFieldAndYearWorldBingQueriesAndResults(i_FileAndYear).icQueryListCount)
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Finds the world files in a folder and, for each one, the group files sharing its root name,
    ''' filling the ByRef arrays in parallel by file-year index. It shows a message and returns
    ''' False when the folder has no .txt files, when no world pattern matches, or when any world
    ''' file has no group file. On True, every file-year has at least one group, stored in slots 1
    ''' to its count.
    ''' </summary>
    Public Function b_GetWorldAndGroupFilesInFolder(ByRef sFolderRawDataFiles As String, ByRef sValidWorldFileNameEndings() As String, ByRef sValidWorldOrGroupFileNameEnding As String, ByRef sFieldAndYearRootFileName() As String, ByRef sFieldAndYearWorldRawDataFiles() As String, ByRef iFieldAndYearGroupFilesCount() As Integer, ByRef sFieldAndYearGroupRawDataFiles(,) As String) As Boolean
        Dim i_FileAndYear As Integer
        Dim iGroupFile As Integer
        Dim sAllRawDataFiles() As String
        Dim sNewFieldAndYearGroupRawDataFiles() As String
        Dim bFileUsed As Boolean
        Dim iEnding As Integer
        Dim iCheckEnding As Integer
        Dim sRequiredFileEndings As String

        sAllRawDataFiles = System.IO.Directory.GetFiles(sFolderRawDataFiles, "*.txt")
        If UBound(sAllRawDataFiles) < 0 Then
            MsgBox("Error! No files ending in .txt were found in " & sFolderRawDataFiles, MsgBoxStyle.OkOnly, Nothing)
            Return False
        End If

        'Get all the world raw data filenames (First check the more specific filename before the more general)

        'for each world, or world and tag file pair, there can be 0 or more group raw data files

        iEnding = 0
        ' World patterns are tried in order, and the search stops at the first one that matches
        ' any file, so later patterns are not used once an earlier one succeeds;
        ' sRequiredFileEndings collects the patterns tried, for the error message.
        sRequiredFileEndings = sValidWorldFileNameEndings(iEnding)
        sFieldAndYearWorldRawDataFiles = System.IO.Directory.GetFiles(sFolderRawDataFiles, sValidWorldFileNameEndings(iEnding))

        Do While iEnding < UBound(sValidWorldFileNameEndings) AndAlso UBound(sFieldAndYearWorldRawDataFiles) < 0
            iEnding += 1
            sRequiredFileEndings &= " or " & sValidWorldFileNameEndings(iEnding)
            sFieldAndYearWorldRawDataFiles = System.IO.Directory.GetFiles(sFolderRawDataFiles, sValidWorldFileNameEndings(iEnding))
        Loop

        If UBound(sFieldAndYearWorldRawDataFiles) < 0 Then
            MsgBox("Error! No query files ending in " & sRequiredFileEndings & " were found in " & sFolderRawDataFiles, MsgBoxStyle.OkOnly, Nothing)
            Return False
        End If

        ' The second dimension is an upper bound: every .txt file that is not a world file could
        ' belong to one world, plus one because group slots start at 1. ReDim also leaves every
        ' group count at zero.
        ReDim sFieldAndYearGroupRawDataFiles(UBound(sFieldAndYearWorldRawDataFiles), UBound(sAllRawDataFiles) - UBound(sFieldAndYearWorldRawDataFiles) + 1)
        ReDim iFieldAndYearGroupFilesCount(UBound(sFieldAndYearWorldRawDataFiles))
        ReDim sFieldAndYearRootFileName(UBound(sFieldAndYearWorldRawDataFiles))
        ' The root name drops the pattern's length minus one, treating the pattern's leading * as
        ' the one wildcard character, then drops the folder. For C:\d\Bio_world.txt and the
        ' pattern *_world.txt: 18 - 11 + 1 = 8 keeps C:\d\Bio, and cutting after the last
        ' backslash leaves Bio.
        For i_FileAndYear = 0 To UBound(sFieldAndYearWorldRawDataFiles)

            'strip off the required world file ending and find the root filename
            sFieldAndYearRootFileName(i_FileAndYear) = sFieldAndYearWorldRawDataFiles(i_FileAndYear).Substring(0, sFieldAndYearWorldRawDataFiles(i_FileAndYear).Length - sValidWorldFileNameEndings(iEnding).Length + 1).Substring(sFieldAndYearWorldRawDataFiles(i_FileAndYear).LastIndexOfAny({"\"c, "/"c}) + 1)
            'stripped off the actual string for the Label_Year which was originally at the end of the filename and the .txt extension

            'now get any possible matching group files, and make sure that this group filename does not also match any of the world file endings
            'unfortunately this is a confusingly hideous way of doing a NOT starts with
            sNewFieldAndYearGroupRawDataFiles = System.IO.Directory.GetFiles(sFolderRawDataFiles, sFieldAndYearRootFileName(i_FileAndYear) & sValidWorldOrGroupFileNameEnding)

            ' Candidates come from the root plus sValidWorldOrGroupFileNameEnding. A candidate is
            ' rejected when its lowercased name contains any world ending, with asterisks removed,
            ' past position 0; this excludes the world file itself and files of other world sets.
            ' Accepted files fill slots 1, 2 and so on for this file-year.
            For iGroupFile = 0 To UBound(sNewFieldAndYearGroupRawDataFiles)
                bFileUsed = False
                For iCheckEnding = 0 To UBound(sValidWorldFileNameEndings)
                    If sNewFieldAndYearGroupRawDataFiles(iGroupFile).ToLower.IndexOf(sValidWorldFileNameEndings(iCheckEnding).ToLower.Replace("*", "")) > 0 Then
                        bFileUsed = True
                        Exit For
                    End If
                Next iCheckEnding
                If bFileUsed = False Then
                    'if the file is for another world file then ignore it
                    iFieldAndYearGroupFilesCount(i_FileAndYear) += 1
                    sFieldAndYearGroupRawDataFiles(i_FileAndYear, iFieldAndYearGroupFilesCount(i_FileAndYear)) = sNewFieldAndYearGroupRawDataFiles(iGroupFile)
                End If
            Next iGroupFile
            ' A world file with no accepted group file ends the whole scan, with earlier
            ' file-years already filled in the ByRef arrays.
            If iFieldAndYearGroupFilesCount(i_FileAndYear) = 0 Then
                MsgBox("No group files error! At least one group file starting with filename " & sFieldAndYearRootFileName(i_FileAndYear) & " and associated with the world file " & sFieldAndYearWorldRawDataFiles(i_FileAndYear) & " must be in " & sFolderRawDataFiles, MsgBoxStyle.OkOnly, Nothing)
                Return False
            End If
        Next i_FileAndYear

        Return True

    End Function

    ''' <summary>
    ''' Finds the last dot in the name returned by s_ChopFileNameExtension, keeps the original name
    ''' up to that dot, and appends . Bing short results.txt. A dot at index 0, or no dot at all,
    ''' gives an empty string. The index is taken from the chopped name but applied to the original,
    ''' so the chopped name must be a prefix of the original.
    ''' </summary>
    Public Function s_ShortResultsFilename(ByRef sLongResultsFilename As String) As String
        Dim iDotPosn As Integer

        iDotPosn = s_ChopFileNameExtension(sLongResultsFilename).LastIndexOf(".")
        If iDotPosn <= 0 Then
            Return ""
        End If
        s_ShortResultsFilename = sLongResultsFilename.Substring(0, iDotPosn) & ". Bing short results.txt"
    End Function

    ''' <summary>
    ''' Makes the same cut as s_ShortResultsFilename, but gives the remaining stem a .txt extension;
    ''' an empty string means no usable dot was found.
    ''' </summary>
    Public Function s_QueryFilename(ByRef sLongResultsFilename As String) As String
        Dim iDotPosn As Integer

        iDotPosn = s_ChopFileNameExtension(sLongResultsFilename).LastIndexOf(".")
        If iDotPosn <= 0 Then
            Return ""
        End If
        s_QueryFilename = sLongResultsFilename.Substring(0, iDotPosn) & ".txt"
    End Function

    ''' <summary>
    ''' The URL rewrite runs before the split, so when both are requested the split reads the
    ''' already rewritten files.
    ''' </summary>
    Public Sub WikipediaCitationFiltering(ByRef sFilenames() As String, ByVal bConvertMobileToStandardURLs As Boolean, ByVal bSplitResultsByCountry As Boolean)

        If bConvertMobileToStandardURLs = True Then
            Call ConvertWikipediaMobileToStandardURLs(sFilenames)
        End If

        If bSplitResultsByCountry = True Then
            Call SplitWikipediaResultsByCountry(sFilenames)
        End If

    End Sub

    ''' <summary>
    ''' Rewrites each file in place. The original is moved to its chopped name plus
    ''' originalwiki.log, after deleting any earlier copy, since File.Move refuses an existing
    ''' destination. A new file is then written under the original name, and the backup is kept.
    ''' </summary>
    Public Sub ConvertWikipediaMobileToStandardURLs(ByRef sFilenames() As String)
        Dim iFile As Integer
        Dim sTempFilename As String
        Dim sInLine As String
        Dim sInLineParts() As String
        Dim sr_Original As StreamReader
        Dim sw_Converted As StreamWriter

        For iFile = 0 To UBound(sFilenames)
            sTempFilename = s_ChopFileNameExtension(sFilenames(iFile)) & "originalwiki.log"
            If File.Exists(sTempFilename) = True Then
                File.Delete(sTempFilename)
            End If
            File.Move(sFilenames(iFile), sTempFilename)

            sr_Original = New StreamReader(sTempFilename)
            sw_Converted = New StreamWriter(sFilenames(iFile))
            sInLine = sr_Original.ReadLine
            Do While sInLine IsNot Nothing
                ' Only lines whose first tab-separated field contains .m.wikipedia.org past
                ' position 0 are changed, and then every occurrence on the whole line is replaced,
                ' including in later fields. All other lines are copied unchanged, so the line
                ' count is kept.
                If sInLine.IndexOf(".m.wikipedia.org") > 0 Then
                    sInLineParts = sInLine.Split(vbTab)
                    If sInLineParts(0).IndexOf(".m.wikipedia.org") > 0 Then
                        sInLine = sInLine.Replace(".m.wikipedia.org", ".wikipedia.org")
                        sw_Converted.WriteLine(sInLine)
                    Else
                        sw_Converted.WriteLine(sInLine)
                    End If
                Else
                    sw_Converted.WriteLine(sInLine)
                End If
                sInLine = sr_Original.ReadLine
            Loop
            sr_Original.Close()
            ' The reader and writer are both closed, with DoEvents between them, before the next
            ' file is moved.
            System.Windows.Forms.Application.DoEvents()
            sw_Converted.Close()
            System.Windows.Forms.Application.DoEvents()
        Next
    End Sub

    ''' <summary>
    ''' For each file, copies every Wikipedia line into a subfolder of the file's folder named after
    ''' the host's first label, under the same filename, then writes a matrix of line counts per
    ''' file and label. Labels are numbered by a trie shared across all files, so a label keeps the
    ''' same column and folder throughout; the fixed arrays allow positions up to 400.
    ''' </summary>
    Public Sub SplitWikipediaResultsByCountry(ByRef sFilenames() As String)
        Dim sInLine As String
        Dim sInLineParts() As String
        Dim sWikipediaCountryExtension As String
        Dim iDot As Integer
        Dim sPathOfQueryFile As String
        Dim asQueryFileFilenames() As String
        Dim sr_FileIn As StreamReader
        Dim sFolderPath As String
        Dim iFilenamePassing As Integer
        Dim iQueryFilePassing As Integer
        '--
        Dim sDomains(400) As String
        Dim iCharStartInDomainTrie(400) As Integer
        Dim iCharEndInDomainTrie(400) As Integer
        Dim iDomainCount As Integer
        Dim iDomainPosition As Integer
        Dim sw_DomainFileOut(400) As StreamWriter
        ' Per file and label: 0 means no writer has been opened for that pair yet; otherwise it is
        ' the number of lines written. This matrix is also the summary output.
        Dim iDomainFileExists(400, UBound(sFilenames)) As Integer
        Dim sShortFilename As String
        Dim sFolderFilename As String
        Dim sQueryFilename As String

        For iFilenamePassing = 0 To UBound(sFilenames)

            'first put a copy of each bing txt file into a similarly named folder
            sPathOfQueryFile = s_PathOfFile(sFilenames(iFilenamePassing))
            ' Listed before any subfolder is made; these .txt files are the ones copied into each
            ' new label folder.
            asQueryFileFilenames = Directory.GetFiles(sPathOfQueryFile, "*.txt")

            'now do the first filtering of the results into domain files

            sr_FileIn = New StreamReader(sFilenames(iFilenamePassing))

            'create the Wikipedia results domain name files and the subfolders for the query files
            sInLine = sr_FileIn.ReadLine
            Do While sInLine IsNot Nothing
                sInLineParts = sInLine.Split(vbTab)
                ' Only lines whose first field contains .wikipedia.org past position 0 are routed;
                ' all other lines appear in no output.
                If sInLineParts(0).IndexOf(".wikipedia.org") > 0 Then
                    sWikipediaCountryExtension = ""
                    sWikipediaCountryExtension = s_DomainNameOfURL(sInLineParts(0), False, False)

                    ' Keeps the text before the first dot of the returned domain, so a domain of
                    ' en.wikipedia.org yields en; a domain with no dot, or one starting with a
                    ' dot, is used whole.
                    iDot = sWikipediaCountryExtension.IndexOf(".")
                    If iDot > 0 Then
                        sWikipediaCountryExtension = sWikipediaCountryExtension.Substring(0, iDot)
                    End If
                    'create the filtered domain result file for this Wikipedia extension
                    iDomainPosition = i_GetTriePositionForString(sWikipediaCountryExtension, sDomains, iCharStartInDomainTrie, iCharEndInDomainTrie, iDomainCount, False)
                    ' On the first line for this label in this file, the folder is ensured. Only
                    ' when the folder is newly created is every .txt from the query folder copied
                    ' in, except names containing " long results.txt", deleting any same-named
                    ' copy first. An existing folder gets no copies. Then this file's output is
                    ' opened there.
                    If iDomainFileExists(iDomainPosition, iFilenamePassing) = 0 Then
                        sFolderFilename = sPathOfQueryFile & "\" & sWikipediaCountryExtension
                        If Directory.Exists(sFolderFilename) = False Then
                            Directory.CreateDirectory(sFolderFilename)
                            For iQueryFilePassing = 0 To UBound(asQueryFileFilenames)
                                sQueryFilename = s_FileNameOfFile(asQueryFileFilenames(iQueryFilePassing))
                                If sQueryFilename.IndexOf(" long results.txt") < 0 Then
                                    sShortFilename = sFolderFilename & "\" & sQueryFilename
                                    If File.Exists(sShortFilename) = True Then
                                        File.Delete(sShortFilename)
                                        System.Windows.Forms.Application.DoEvents()
                                    End If
                                    File.Copy(asQueryFileFilenames(iQueryFilePassing), sShortFilename)
                                End If
                            Next
                        End If
                        ' The writer slot belongs to the label and is reused for each input file;
                        ' it is closed after the file is read, so each pass opens a fresh one, and
                        ' StreamWriter overwrites any output left by an earlier run.
                        sw_DomainFileOut(iDomainPosition) = New StreamWriter(sFolderFilename & "\" & s_FileNameOfFile(sFilenames(iFilenamePassing)))
                        iDomainFileExists(iDomainPosition, iFilenamePassing) = 1
                    Else
                        iDomainFileExists(iDomainPosition, iFilenamePassing) += 1
                    End If
                    sw_DomainFileOut(iDomainPosition).WriteLine(sInLine)
                End If
                sInLine = sr_FileIn.ReadLine
            Loop
            sr_FileIn.Close()
            System.Windows.Forms.Application.DoEvents()
            ' Closes only the writers opened for this file, which its non-zero counts identify.
            For iDomainPosition = 1 To iDomainCount
                If iDomainFileExists(iDomainPosition, iFilenamePassing) > 0 Then
                    sw_DomainFileOut(iDomainPosition).Close()
                    System.Windows.Forms.Application.DoEvents()
                End If
            Next
            System.Windows.Forms.Application.DoEvents()
        Next

        'print out the summary filename-domain matrix
        sw_DomainFileOut(0) = New StreamWriter(sPathOfQueryFile & "\domainsummary.log")
        ' The summary is written to the folder of the last input file processed, through writer
        ' slot 0, which the label loops never use because they start at 1. It has a header of File
        ' and then each label, followed by one row per input file with its line counts.
        sw_DomainFileOut(0).Write("File")
        For iDomainPosition = 1 To iDomainCount
            sw_DomainFileOut(0).Write(vbTab & sDomains(iDomainPosition))
        Next
        sw_DomainFileOut(0).WriteLine()
        For iFilenamePassing = 0 To UBound(sFilenames)
            sw_DomainFileOut(0).Write(sFilenames(iFilenamePassing))
            For iDomainPosition = 1 To iDomainCount
                sw_DomainFileOut(0).Write(vbTab & iDomainFileExists(iDomainPosition, iFilenamePassing))
            Next
            sw_DomainFileOut(0).WriteLine()
        Next
        sw_DomainFileOut(0).Close()
    End Sub

End Module
