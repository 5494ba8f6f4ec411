' Finds the world and group query files of a folder, with their long results files, and loads them
' or their raw data into tables. b_GetWorldAndGroupQueryAndLongFiles must run first: it groups the
' files by set name and fills the arrays the two loaders read. All of them share one layout, with
' world i in the first dimension and its groups at 1 to iFieldAndYearGroupFilesCount(i) in the
' second. Both loaders size their tables from these counts and stop at the first file that fails.
Option Strict Off
Option Explicit On

Imports System.IO

Partial Module ResultsFilesProcessing

    ''' <summary>
    ''' Finds the structured query files of a folder, each named set-group.txt with its long results
    ''' file set-group.&lt;anything&gt; long results.txt (the names s_QueryFilename links). The group
    ''' "world" of each set is its world file; the other groups of the same set are its group files,
    ''' stored from index 1. Returns False after a message when the folder holds no world file.
    ''' </summary>
    Public Function b_GetWorldAndGroupQueryAndLongFiles(ByRef sFolder As String, ByRef sFieldAndYearRootFileName() As String, _
            ByRef sFieldAndYearWorldQueryFiles() As String, ByRef sFieldAndYearWorldLongFiles() As String, _
            ByRef iFieldAndYearGroupFilesCount() As Integer, ByRef sFieldAndYearGroupQueryFiles(,) As String, _
            ByRef sFieldAndYearGroupLongFiles(,) As String) As Boolean
        ' Each long results file is a candidate, and s_QueryFilename gives the query file that
        ' belongs to it.
        Dim sLongFiles() As String = Directory.GetFiles(sFolder, "* long results.txt")
        Dim sQueryFile As String, sName As String
        Dim iWorld As Integer, iWorlds As Integer, i As Integer, iPtr As Integer
        ' The arrays run parallel to sLongFiles. An entry stays Nothing when its query file is
        ' missing or its name has no dash.
        Dim sSet(UBound(sLongFiles) + 1) As String, sGroup(UBound(sLongFiles) + 1) As String, sQuery(UBound(sLongFiles) + 1) As String

        For i = 0 To UBound(sLongFiles)
            sQueryFile = s_QueryFilename(sLongFiles(i))
            If sQueryFile <> "" AndAlso File.Exists(sQueryFile) Then
                sQuery(i) = sQueryFile
                sName = s_ChopFileNameExtension(s_FileNameOfFile(sQueryFile))
                ' The last dash is used so the set name may contain dashes. For example,
                ' "physics-2010-world" gives set "physics-2010" and group "world". A dash at
                ' position 0 or no dash leaves the entry empty.
                iPtr = sName.LastIndexOf("-")
                If iPtr > 0 Then
                    sSet(i) = sName.Substring(0, iPtr)
                    sGroup(i) = sName.Substring(iPtr + 1)
                    ' The worlds are counted first so the output arrays can be sized exactly. The
                    ' match ignores case.
                    If sGroup(i).ToLower = "world" Then iWorlds += 1
                End If
            End If
        Next i
        If iWorlds = 0 Then
            MsgBox("Error! No world query file (set-world.txt with its set-world. long results.txt) was found in " & sFolder, MsgBoxStyle.OkOnly)
            Return False
        End If

        ReDim sFieldAndYearRootFileName(iWorlds - 1), sFieldAndYearWorldQueryFiles(iWorlds - 1), sFieldAndYearWorldLongFiles(iWorlds - 1)
        ReDim iFieldAndYearGroupFilesCount(iWorlds - 1)
        ' The second dimension allows every file to be a group of one world, with index 0 unused.
        ReDim sFieldAndYearGroupQueryFiles(iWorlds - 1, UBound(sLongFiles) + 1), sFieldAndYearGroupLongFiles(iWorlds - 1, UBound(sLongFiles) + 1)
        iWorld = -1
        For i = 0 To UBound(sLongFiles)
            ' Skipped entries fail the sSet test. AndAlso then keeps ToLower from being called on
            ' a Nothing group.
            If sSet(i) <> "" AndAlso sGroup(i).ToLower = "world" Then
                iWorld += 1
                sFieldAndYearRootFileName(iWorld) = sSet(i)
                sFieldAndYearWorldQueryFiles(iWorld) = sQuery(i)
                sFieldAndYearWorldLongFiles(iWorld) = sLongFiles(i)
                ' Every entry is scanned again for the same set. An empty entry can't match,
                ' because sSet(i) is not empty here.
                For iPtr = 0 To UBound(sLongFiles)
                    If sSet(iPtr) = sSet(i) AndAlso sGroup(iPtr).ToLower <> "world" Then
                        ' The count is raised before storing, so groups fill indices 1 to count.
                        ' For example, a-world, a-uk and a-us give a count of 2, with a-uk and
                        ' a-us at 1 and 2 in file order.
                        iFieldAndYearGroupFilesCount(iWorld) += 1
                        sFieldAndYearGroupQueryFiles(iWorld, iFieldAndYearGroupFilesCount(iWorld)) = sQuery(iPtr)
                        sFieldAndYearGroupLongFiles(iWorld, iFieldAndYearGroupFilesCount(iWorld)) = sLongFiles(iPtr)
                    End If
                Next iPtr
            End If
        Next i
        Return True
    End Function

    ''' <summary>
    ''' Loads each world query file with its long results file, and its group files (from index 1),
    ''' into BingQueriesAndResults tables. Returns False after a message when a pair can't be read.
    ''' </summary>
    Public Function b_GetFieldAndYearGroupBingQueriesAndResults(ByRef sFieldAndYearWorldQueryFiles() As String, _
            ByRef sFieldAndYearWorldLongFiles() As String, ByRef iFieldAndYearGroupFilesCount() As Integer, _
            ByRef sFieldAndYearGroupQueryFiles(,) As String, ByRef sFieldAndYearGroupLongFiles(,) As String, _
            ByRef bqrFieldAndYearWorldBingQueriesAndResults() As BingQueriesAndResults, _
            ByRef bqrFieldAndYearGroupBingQueriesAndResults(,) As BingQueriesAndResults) As Boolean
        ' iMax starts at 1 so the group table has at least column 1 even when no world has groups.
        Dim i As Integer, j As Integer, iMax As Integer = 1

        For i = 0 To UBound(sFieldAndYearWorldQueryFiles)
            If iFieldAndYearGroupFilesCount(i) > iMax Then iMax = iFieldAndYearGroupFilesCount(i)
        Next i
        ReDim bqrFieldAndYearWorldBingQueriesAndResults(UBound(sFieldAndYearWorldQueryFiles))
        ReDim bqrFieldAndYearGroupBingQueriesAndResults(UBound(sFieldAndYearWorldQueryFiles), iMax)
        Try
            For i = 0 To UBound(sFieldAndYearWorldQueryFiles)
                bqrFieldAndYearWorldBingQueriesAndResults(i) = New BingQueriesAndResults
                ' A False from b_Initialise ends the load at once, and the entries after it stay
                ' Nothing.
                If Not bqrFieldAndYearWorldBingQueriesAndResults(i).b_Initialise(sFieldAndYearWorldQueryFiles(i), sFieldAndYearWorldLongFiles(i)) Then Return False
                For j = 1 To iFieldAndYearGroupFilesCount(i)
                    bqrFieldAndYearGroupBingQueriesAndResults(i, j) = New BingQueriesAndResults
                    If Not bqrFieldAndYearGroupBingQueriesAndResults(i, j).b_Initialise(sFieldAndYearGroupQueryFiles(i, j), sFieldAndYearGroupLongFiles(i, j)) Then Return False
                Next j
            Next i
        Catch ex As Exception
            ' An exception from any read is shown once and turned into False.
            MsgBox("Error! Can't read the query and long results files: " & ex.Message, MsgBoxStyle.OkOnly)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Loads column iIndicatorCol of each world raw data file, and of its group files (from index 1),
    ''' into IndicatorDataTables. Returns False after a message when a file can't be read.
    ''' </summary>
    Public Function b_GetFieldAndYearGroupData(ByRef sFieldAndYearWorldRawDataFiles() As String, _
            ByRef iFieldAndYearGroupFilesCount() As Integer, ByRef sFieldAndYearGroupRawDataFiles(,) As String, _
            ByVal iIndicatorCol As Integer, ByRef idtFieldAndYearWorldData() As IndicatorDataTable, _
            ByRef idtFieldAndYearGroupData(,) As IndicatorDataTable, ByRef frmSearch As Search) As Boolean
        ' iFieldAndYearGroupFilesCount must cover every index of the world file array, as the
        ' first function sets it up.
        Dim i As Integer, j As Integer, iMax As Integer = 1

        For i = 0 To UBound(sFieldAndYearWorldRawDataFiles)
            If iFieldAndYearGroupFilesCount(i) > iMax Then iMax = iFieldAndYearGroupFilesCount(i)
        Next i
        ReDim idtFieldAndYearWorldData(UBound(sFieldAndYearWorldRawDataFiles))
        ReDim idtFieldAndYearGroupData(UBound(sFieldAndYearWorldRawDataFiles), iMax)
        Try
            For i = 0 To UBound(sFieldAndYearWorldRawDataFiles)
                ' Only world files change the caption. DoEvents lets the form repaint before the
                ' read blocks.
                frmSearch.Text = "Reading " & sFieldAndYearWorldRawDataFiles(i)
                Application.DoEvents()
                idtFieldAndYearWorldData(i) = New IndicatorDataTable
                If Not idtFieldAndYearWorldData(i).b_Initialise(sFieldAndYearWorldRawDataFiles(i), iIndicatorCol) Then Return False
                For j = 1 To iFieldAndYearGroupFilesCount(i)
                    idtFieldAndYearGroupData(i, j) = New IndicatorDataTable
                    ' Every file is read at the same column, iIndicatorCol.
                    If Not idtFieldAndYearGroupData(i, j).b_Initialise(sFieldAndYearGroupRawDataFiles(i, j), iIndicatorCol) Then Return False
                Next j
            Next i
        Catch ex As Exception
            MsgBox("Error! Can't read the raw data files: " & ex.Message, MsgBoxStyle.OkOnly)
            Return False
        End Try
        Return True
    End Function

End Module
