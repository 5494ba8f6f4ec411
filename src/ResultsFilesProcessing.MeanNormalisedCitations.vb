' Computes mean normalised log(citation + 1) scores and writes them out, either from web search
' results or from raw indicator data files. Each public routine first collects its input files: a
' folder of long results files with their query files, world files with their group files, a
' filtered folder listing, or a single file. It then loads them into parallel arrays of
' BingQueriesAndResults or IndicatorDataTable through a b_Get... loader. Last, it calls the
' calculation, the full-data printer and the report printer, always in that order. A loader
' returning False ends the routine quietly, and the single-file routines wrap their input in
' one-element arrays so the same array-based routines handle both cases.
Imports System.IO


Partial Module ResultsFilesProcessing

    '-----------------------------------------------------------
    ' Torvovik calralors: GROUP FILES
    '-----------------------------------------------------------
    '
    ' Calculate mean normalised log citation total plus one.
    '
    Public Sub CalculategMNCSForWebSearchesInFolder(ByRef sFolderLongAndQueryFiles As String, _
            ByRef sSaveDataFile As String, ByRef sSaveReportFile As String)

        ' Some temp variables appear in the following lines:
        Dim sQueryFiles() As String
        Dim sSearchNames() As String
        ' Directory.GetFiles returns an empty array when nothing matches, so UBound is -1 and the
        ' routine ends before any array is sized.
        Dim sLongResultsFiles() As String = Directory.GetFiles(sFolderLongAndQueryFiles, "* long results.txt")
        If UBound(sLongResultsFiles) < 0 Then Exit Sub

        ' Both arrays are sized to match sLongResultsFiles, so index i refers to the same search
        ' in every array passed on below.
        ReDim sQueryFiles(UBound(sLongResultsFiles))
        ReDim sSearchNames(UBound(sLongResultsFiles))
        ' Initialise all the arrays about the failed search, etc.
        Dim iFailedSearches(UBound(sLongResultsFiles)) As Integer
        ' These arrays start unallocated and are handed to the loader, which fills them.
        Dim sYearCols(,) As String
        Dim sFieldPerGroupCols(,) As String
        Dim i As Integer
        Dim BingQueryDataAndResults() As BingQueriesAndResults
        Dim allYearGroups(,) As BingQueriesAndResults

        ' Every query file is checked before any data is loaded, so one missing file stops the
        ' whole run with a message and no output.
        For i = 0 To UBound(sLongResultsFiles)
            sSearchNames(i) = s_QueryFilename(sLongResultsFiles(i))
            sQueryFiles(i) = sSearchNames(i)
            If Not File.Exists(sSearchNames(i)) Then
                MsgBox("Error! Can't find query file for long results file" & vbCrLf & sLongResultsFiles(i) & _
                        "Expected filename:" & vbCrLf & sSearchNames(i), MsgBoxStyle.OkOnly)
                Exit Sub
            End If
            ' Each search starts with a failure count of zero before the loader sees the array.
            iFailedSearches(i) = 0
        Next i

        ' Only after this loader succeeds are the year columns and result arrays ready for the
        ' calculation and print steps, which depend on them.
        If b_GetFieldAndYearGroupBingQueriesAndResults(sSearchNames, sLongResultsFiles, iFailedSearches, _
                sYearCols, sFieldPerGroupCols, _
                BingQueryDataAndResults, allYearGroups) = False Then Exit Sub

        ' Calculate the basic normalised citation scores.
        Call CalculateWorldNormalisedLogCitationPlusOneForLoadedWebSearches(sSearchNames, iFailedSearches, sYearCols, _
                BingQueryDataAndResults, allYearGroups)

        ' This is one of the main functions for this task.
        Call PrintAllDataForLoadedWebSearches(sSearchNames, iFailedSearches, sYearCols, _
                BingQueryDataAndResults, allYearGroups, sSaveDataFile)

        ' This is an alternative and more traditional output format.
        Call PrintReportForLoadedWebSearches(sFolderLongAndQueryFiles, sSearchNames, iFailedSearches, _
                sYearCols, BingQueryDataAndResults, allYearGroups, False, _
                sSaveDataFile, sSaveReportFile)

    End Sub
    '
    '-----------------------------------------------------------

    '-----------------------------------------------------------
    ' Torvovik calralors: GROUP FILES
    '-----------------------------------------------------------
    '
    ' Deals with both world files and group files in the same folder.
    '
    Public Sub CalculategMNCSForColumnInFilesInFolderStructuredFilenames(ByRef sFolderRawDataFiles As String, _
            ByVal iIndicatorCol As Integer, _
            ByRef sValidWorldFileNameEndingsPipeSeparated As String, _
            ByRef sValidWorldOrGroupFileNameEnding As String, _
            ByRef sSaveDataFile As String, ByRef sSaveReportFile As String, _
            ByRef frmSearch As Search)

        Dim sWorldFilenames() As String
        Dim sWorldGroupFilenames() As String
        Dim iWorldGroupFileType() As Integer
        Dim sWorldGroupRowGroupTitles(,) As String

        ' Split the input using pipes "|" to create an array.
        Dim sValidWorldFileNameEndings() As String = sValidWorldFileNameEndingsPipeSeparated.Split(CType("|", Char))

        ' Prepare progress bar for loading the data.
        frmSearch.Text = "Finding world files and associated group files in " & sFolderRawDataFiles
        ' The bar runs from 0 to 4, one step for each stage below: reading (1), analysing (2),
        ' saving raw data (3) and making reports (4).
        frmSearch.progSearchProgressBar.Maximum = 4
        frmSearch.progSearchProgressBar.Visible = True
        frmSearch.progSearchProgressBar.Value = 0
        ' DoEvents lets the form repaint its caption and bar before the long step that follows.
        Application.DoEvents()

        ' Delete leading or trailing spaces from each item, otherwise these can fool the nexts steps.
        Dim iEnding As Integer
        Dim allGroupData() As IndicatorDataTable
        Dim allYearGroups(,) As IndicatorDataTable
        For iEnding = 0 To UBound(sValidWorldFileNameEndings)
            ' Trimming means an input such as "a | b" yields the endings "a" and "b" rather than
            ' "a " and " b".
            sValidWorldFileNameEndings(iEnding) = sValidWorldFileNameEndings(iEnding).Trim
        Next iEnding

        ' Identify the world and associated group files in the folder.
        If b_GetWorldAndGroupFilesInFolder(sFolderRawDataFiles, sValidWorldFileNameEndings, _
                sValidWorldOrGroupFileNameEnding, _
                sWorldFilenames, sWorldGroupFilenames, iWorldGroupFileType, sWorldGroupRowGroupTitles) = False Then Exit Sub

        ' Without any world file there is nothing to load, so the routine stops here.
        If UBound(sWorldFilenames) < 0 Then Exit Sub

        ' Read in all the group data...
        frmSearch.Text = "Reading " & CStr(UBound(sWorldFilenames) + 1) & " world files and associated group files..."
        frmSearch.progSearchProgressBar.Value = 1
        Application.DoEvents()

        ' Create and initialise an array.
        If b_GetFieldAndYearGroupData(sWorldGroupFilenames, iWorldGroupFileType, sWorldGroupRowGroupTitles, _
                iIndicatorCol, allGroupData, allYearGroups, _
                frmSearch) = False Then Exit Sub

        ' The loader has filled allGroupData and allYearGroups, so the normalised scores can be
        ' computed from them now.
        frmSearch.Text = "Analysing " & CStr(UBound(sWorldFilenames) + 1) & " world files and associated group files..."
        frmSearch.progSearchProgressBar.Value = 2
        Application.DoEvents()
        Call CalculateWorldNormalisedLogCitationPlusOneForLoadedRawData(sWorldGroupFilenames, _
                iWorldGroupFileType, sWorldGroupRowGroupTitles, _
                allGroupData, allYearGroups)

        ' Saving runs after the calculation so the written data includes the computed scores.
        frmSearch.Text = "Saving raw data " & CStr(UBound(sWorldFilenames) + 1) & " world files and associated group files..."
        frmSearch.progSearchProgressBar.Value = 3
        Application.DoEvents()
        Call PrintAllDataForLoadedRawData(sWorldGroupFilenames, _
                iWorldGroupFileType, sWorldGroupRowGroupTitles, _
                allGroupData, allYearGroups, sSaveDataFile)

        frmSearch.Text = "Making reports for " & CStr(UBound(sWorldFilenames) + 1) & " world files and associated group files..."
        frmSearch.progSearchProgressBar.Value = 4
        Application.DoEvents()
        ' This call passes True for its Boolean argument, where the other entry points in this
        ' file pass False.
        Call PrintReportForLoadedRawData(sFolderRawDataFiles, _
                sWorldGroupFilenames, iWorldGroupFileType, sWorldGroupRowGroupTitles, _
                allGroupData, allYearGroups, True, _
                sSaveDataFile, sSaveReportFile)

        ' The bar is hidden only on this path; the early exits above leave it as it was.
        frmSearch.progSearchProgressBar.Visible = False
    End Sub
    '
    '-----------------------------------------------------------

    '-----------------------------------------------------------
    ' Torvovik calralors: GROUP FILES
    '-----------------------------------------------------------
    '
    ' Processing the files separately.
    '
    Public Sub MakeArrayOfAllFilesWithExceptions(ByRef sPath As String, ByRef sFilenamePattern As String, _
            ByRef sExceptions() As String, ByRef sListOfFilesFound() As String)
        ' Works in two passes: the first counts the files that survive the exclusions, the second
        ' copies them into an array of exactly that size, keeping GetFiles order.
        Dim i As Integer
        Dim j As Integer

        Dim iFilesFound As Integer

        ' Get all the candidate files...
        Dim sCandFiles() As String = Directory.GetFiles(sPath, sFilenamePattern)

        ' Rebuild list without the exceptions.
        If UBound(sCandFiles) < 0 Then
            ' With no candidates the caller gets the empty array from GetFiles, not Nothing.
            sListOfFilesFound = sCandFiles
            Exit Sub
        End If

        Dim bException As Boolean

        ' Find out how many remain...
        For i = 0 To UBound(sCandFiles)
            ' A candidate is excluded when any exception string appears anywhere in its full path,
            ' using a case-sensitive match; for example "\Report.txt" excludes "C:\d\Report.txt"
            ' but not "C:\d\MyReport.txt".
            bException = False
            For j = 0 To UBound(sExceptions)
                If sCandFiles(i).IndexOf(sExceptions(j)) >= 0 Then
                    bException = True
                    Exit For
                End If
            Next j
            If Not bException Then
                iFilesFound = iFilesFound + 1
            End If
        Next i

        ' When candidates exist but all are excluded, the result is Nothing rather than an empty
        ' array, so callers must test for both.
        If (iFilesFound = 0) Then
            ' No files to analyse.
            sListOfFilesFound = Nothing
            Exit Sub
        End If

        ' The array is sized from the first pass, so the second pass must apply exactly the same
        ' exception test or indexes would run past its end.
        ReDim sListOfFilesFound(iFilesFound - 1)

        ' Now put them into the new array sListOfFilesFound().
        iFilesFound = 0
        ' The counter is reused as the next free slot, so kept files fill positions 0, 1, 2… in
        ' the order GetFiles returned them.
        For i = 0 To UBound(sCandFiles)

            bException = False
            For j = 0 To UBound(sExceptions)
                If sCandFiles(i).IndexOf(sExceptions(j)) >= 0 Then
                    bException = True
                    Exit For
                End If
            Next j

            If Not bException Then
                iFilesFound = iFilesFound + 1
                sListOfFilesFound(iFilesFound - 1) = sCandFiles(i)
            End If

        Next i
    End Sub
    ''' <summary>
    ''' Treats every matching file in the folder as its own data set, with no world or group
    ''' pairing, and leaves out the AllData.txt and Report.txt files.
    ''' </summary>
    Public Sub CalculategMNCSForColumnInDataFilesInFolderFilesSeparately(ByRef sFolderRawDataFiles As String, _
         ByRef sFilenamePattern As String, _
            ByVal iIndicatorCol As Integer, _
               ByRef sSaveDataFile As String, ByRef sSaveReportFile As String, _
            ByRef frmSearch As Search)

        Dim sDataFilenamesDummy() As String
        Dim sDataFilenames() As String
        Dim iDataFileTypeDummy() As Integer
        Dim sDummyRowGroupTitles(,) As String
        Dim i As Integer
        ' The leading backslash makes each exception match only a whole file name at the end of a
        ' path segment, not a longer name that ends the same way.
        Dim sListOfExceptions() As String = {"\AllData.txt", "\Report.txt"}

        MakeArrayOfAllFilesWithExceptions(sFolderRawDataFiles, sFilenamePattern, sListOfExceptions, sDataFilenames)

        ' Covers both empty results of MakeArrayOfAllFilesWithExceptions: Nothing when every file
        ' was excluded, and an empty array when none matched.
        If sDataFilenames Is Nothing OrElse UBound(sDataFilenames) < 0 Then Exit Sub
        ReDim sDataFilenamesDummy(UBound(sDataFilenames))
        ' Every file gets type 0, the same value the single-file routine uses.
        ReDim iDataFileTypeDummy(UBound(sDataFilenames))
        Dim allGroupData() As IndicatorDataTable
        Dim allYearGroups(,) As IndicatorDataTable

        For i = 0 To UBound(sDataFilenames)
            sDataFilenamesDummy(i) = sDataFilenames(i)
            iDataFileTypeDummy(i) = 0
        Next i

        ' At least one file is known to exist here, so element 0 can be shown in the caption.
        frmSearch.Text = "Loading " & CStr(UBound(sDataFilenames) + 1) & " files like " & sDataFilenames(0)
        Application.DoEvents()

        ' Create and initialise an array.
        If Not b_GetFieldAndYearGroupData(sDataFilenames, iDataFileTypeDummy, _
                sDummyRowGroupTitles, iIndicatorCol, _
                allGroupData, allYearGroups, frmSearch) Then Exit Sub

        LookBusyAgain("Calculate MNLCS ", frmSearch, 0, 0)

        Call CalculateWorldNormalisedLogCitationPlusOneForLoadedRawData(sDataFilenames, _
                iDataFileTypeDummy, sDummyRowGroupTitles, allGroupData, allYearGroups)
        Call PrintAllDataForLoadedRawData(sDataFilenames, _
                iDataFileTypeDummy, sDummyRowGroupTitles, allGroupData, allYearGroups, _
                sSaveDataFile)
        ' The folder is passed as the first argument, together with the same file list used for
        ' loading and calculating.
        Call PrintReportForLoadedRawData(sFolderRawDataFiles, _
                sDataFilenames, iDataFileTypeDummy, sDummyRowGroupTitles, _
                allGroupData, allYearGroups, False, _
                sSaveDataFile, sSaveReportFile)

    End Sub
    '
    '-----------------------------------------------------------

    '-----------------------------------------------------------
    ' Torvovik calralors: GROUP FILES
    '-----------------------------------------------------------
    '
    ' *** MEAN NORMALISED LOG (CITATION +1) ***
    '
    Public Sub CalculategMNCSForColumnInFile(ByRef sRawDataFile As String, ByVal iIndicatorCol As Integer, _
            ByRef sSaveDataFile As String, ByRef sSaveReportFile As String, _
            ByRef frmSearch As Search)

        ' Create temporary single-element arrays to read in the data...
        Dim sRawDataFiles(0) As String
        ' One-element arrays let a single file go through the same array-based loader, calculation
        ' and printers as the folder routines.
        Dim iRawDataFileType(0) As Integer
        ' No row group titles are set, so this array is passed with its elements left empty.
        Dim sDummyRowGroupTitles(1, 1) As String
        sRawDataFiles(0) = sRawDataFile
        iRawDataFileType(0) = 0
        Dim allGroupData() As IndicatorDataTable
        Dim allYearGroups(,) As IndicatorDataTable

        ' Create and initialise an array.
        If Not b_GetFieldAndYearGroupData(sRawDataFiles, iRawDataFileType, _
                sDummyRowGroupTitles, iIndicatorCol, _
                allGroupData, allYearGroups, frmSearch) Then Exit Sub

        Call CalculateWorldNormalisedLogCitationPlusOneForLoadedRawData(sRawDataFiles, _
                 iRawDataFileType, sDummyRowGroupTitles, allGroupData, allYearGroups)
        Call PrintAllDataForLoadedRawData(sRawDataFiles, _
                iRawDataFileType, sDummyRowGroupTitles, allGroupData, allYearGroups, _
                sSaveDataFile)
        ' The raw data file itself takes the place that the folder routines fill with a folder
        ' path.
        Call PrintReportForLoadedRawData(sRawDataFile, _
                sRawDataFiles, iRawDataFileType, sDummyRowGroupTitles, _
                allGroupData, allYearGroups, False, _
                sSaveDataFile, sSaveReportFile)

    End Sub
    '
    '-----------------------------------------------------------

    '-----------------------------------------------------------
    ' Torvovik calralors: SEARCHES
    '-----------------------------------------------------------
    '
    Public Sub CalculategMNCSForWebSearchesInFile(ByRef sQueryFile As String, _
            ByRef sLongResultsFile As String, _
            ByRef sSaveDataFile As String, ByRef sSaveReportFile As String)

        ' Create temporary single-element arrays to read in the data...
        Dim sQueryFiles(0) As String
        ' As in the folder routine, the search name is the query file's name, so one search is
        ' processed at index 0.
        Dim sSearchNames(0) As String
        Dim sLongResultsFiles(0) As String
        Dim iFailedSearches(0) As Integer
        ' Both are given a starting size here, but the loader receives them and may fill or
        ' replace them.
        Dim sYearCols(1, 1) As String
        Dim sFieldPerGroupCols(1, 1) As String
        sQueryFiles(0) = sQueryFile
        sSearchNames(0) = sQueryFile
        sLongResultsFiles(0) = sLongResultsFile
        ' The single search starts with no failures before loading.
        iFailedSearches(0) = 0
        Dim BingQueryDataAndResults() As BingQueriesAndResults
        Dim allYearGroups(,) As BingQueriesAndResults

        If b_GetFieldAndYearGroupBingQueriesAndResults(sSearchNames, sLongResultsFiles, iFailedSearches, _
                sYearCols, sFieldPerGroupCols, _
                BingQueryDataAndResults, allYearGroups) = False Then Exit Sub

        Call CalculateWorldNormalisedLogCitationPlusOneForLoadedWebSearches(sSearchNames, iFailedSearches, _
                sYearCols, BingQueryDataAndResults, allYearGroups)
        Call PrintAllDataForLoadedWebSearches(sSearchNames, iFailedSearches, _
                sYearCols, BingQueryDataAndResults, allYearGroups, _
                sSaveDataFile)

        ' The long results file takes the place that the folder routine fills with the folder
        ' path.
        Call PrintReportForLoadedWebSearches(sLongResultsFile, sSearchNames, iFailedSearches, _
                sYearCols, BingQueryDataAndResults, allYearGroups, _
                False, sSaveDataFile, sSaveReportFile)

    End Sub

    '-----------------------------------------------------------
End Module
