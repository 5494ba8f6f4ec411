Option Strict Off
Option Explicit On

Imports System.IO

Partial Module WoSandScopus

    ''' <summary>
    ''' The arrays are not cleared here, so values from earlier files stay and a later file
    ''' overwrites the same cell. All arrays must already be large enough for every dataset, method,
    ''' year, feature and train-size index this file produces.
    ''' </summary>
    Private Sub PythonScopusAiAccuracyReadFromFileIntoQuintupleArrays(ByRef sFile As String, bIsRutra As Boolean, iYearZero As Integer, iYearMax As Integer, ByRef sMethod() As String, ByRef iMethodLessPtr() As Integer, ByRef iMethodMorePtr() As Integer, ByRef iMethodCount As Integer, ByRef sDataset() As String, ByRef iDatasetLessPtr() As Integer, ByRef iDatasetMorePtr() As Integer, ByRef iDatasetCount As Integer, ByRef sFeatures() As String, ByRef sTrainSize As String(), ByRef fAccuracy As Double(,,,,), ByRef fAccuracySd As Double(,,,,), ByRef fAccuracyL95 As Double(,,,,), ByRef fAccuracyU95 As Double(,,,,), ByRef fAccuracyL As Double(,,,,), ByRef fAccuracyU As Double(,,,,), ByRef fMad As Double(,,,,), ByRef fMadSd As Double(,,,,), ByRef fMadL95 As Double(,,,,), ByRef fMadU95 As Double(,,,,), ByRef fMadL As Double(,,,,), ByRef fMadU As Double(,,,,), ByRef fTime As Double(,,,,), ByRef fDatasetBaselineAcc As Double(,), ByRef fDatasetBaselineMad As Double(,), ByRef iDatasetArticles As Integer(,), ByRef frmSearch As Search)
        'Takes a model output scores file eg 'All files and methods analysis 2009-18.txt'
        'For one or more precomputed article feature sets
        'Reads the precomputed model accuracies for each subject and many classifier methods into quintuple arrays
        'Should also read the model baseline accuracies and mads
        'Summarises the model accuracies and baseline MADs
        'Suitable to compile data across files - variables not initialised

        'May 2020:
        'Dynamic the array dataset field size
        'And reads the model train set size
        'Also the feature selection method

        'ARRAY INFORMATION
        'fAccuracy(x,m,y,f,t) - scaled data comparing datasets, methods, years, feature sets, training set sizes
        'iDatasetArticles(x,y) - total articles published each year in each dataset
        'fDatasetBaselineAcc(x,y), fDatasetBaselineMad(x,y) - baselines for comparing models to, in each dataset and year
        'sMethod(m) hash-store of model names, with m a zero-indexed numerical pointer to sMethod() table
        'sFeatures(f) hash-storing all possible article feature sets, matching the filenames used to store the precomputed models

        Dim iDatasetSuffixLength As Integer = 5
        Dim iStartCalibrationCols As Integer = 5
        Dim sDataName As String
        Dim iFeatureSetCount As Integer = 4     'Cols in file - for reading into arrays, not how many processed
        Dim parts As String(), headers As String(), titles As String()
        Dim iMethod As Integer
        Dim iDataset As Integer
        Dim dImport As Double
        Dim i As Integer
        Dim sDefaultClassifierName As String = ""
        ' Method names from a file whose name contains "o.txt" get "o" appended. This keeps them
        ' in separate trie entries from the same methods read from other files. A match at
        ' position 0 is not counted.
        If sFile.IndexOf("o.txt") > 0 Then sDefaultClassifierName = "o"

        Dim sFiletype As String = s_PythonScopusAiAccuracyFiletype(sFile)
        If sFiletype = "time" Then
            ' Time files have one fewer leading column and no baseline column. Both the
            ' dataset-name column and the first value column move left by one.
            iFeatureSetCount = iFeatureSetCount - 1
            iStartCalibrationCols = iStartCalibrationCols - 1
        End If

        Dim iYear As Integer
        If Not bIsRutra Then
            'year from filename - the two digits after the last " 20"
            Dim syear As String = "20" & sFile.Substring(sFile.LastIndexOf(" 20") + 3, 2)
            iYear = CInt(Val(syear) - iYearZero)
        End If

        'Open this one file for reading
        Dim srFileAccuracyScores As StreamReader = New StreamReader(sFile)
        Try

        ' The first row holds the feature-set name for each column and the second the train size.
        Dim line As String = srFileAccuracyScores.ReadLine()
        headers = line.Split(CChar(vbTab))
        ' After this, line holds the titles row and the loop below starts on it. It is skipped
        ' only if it begins with "Method", so a titles row that does not start that way is read as
        ' data. An input with fewer than two lines throws on Split.
        line = srFileAccuracyScores.ReadLine()
        titles = line.Split(CChar(vbTab))
        ' iColTotal is the last column index of the header row. A data row with fewer columns
        ' throws when parts(i) is read.
        Dim iColTotal As Integer = UBound(headers)
        Dim iFeatureCols(iColTotal) As Integer
        Dim iTrainSizeCols(iColTotal) As Integer

        'Work out what columns to process
        For i = iStartCalibrationCols To iColTotal
            ' The feature and train-size lists are passed ByRef and shared across files. The
            ' returned indices select the fourth and fifth array dimensions for each column.
            iFeatureCols(i) = TextProcessing.i_FindElementInZeroIndexedArrayOrAddIt(headers(i), sFeatures)
            iTrainSizeCols(i) = TextProcessing.i_FindElementInZeroIndexedArrayOrAddIt(titles(i), sTrainSize)
        Next i

        While Not line Is Nothing
            ' Only rows that begin with "Method" are skipped as headers. A row with "Method"
            ' elsewhere in it is still read as data.
            If line.IndexOf("Method") <> 0 Then
                parts = line.Split(CChar(vbTab))

                'For each line;
                'Extract yr/dataset suffix; which year and field to look at
                If bIsRutra Then
                    ' Example: "-2017-" in the line gives "2017", which with iYearZero 2013 is
                    ' index 4.
                    Dim syear As String = "20" & line.Substring(line.LastIndexOf("-20") + 3, 2) '2014-18-02-Uoa9.txt
                    iYear = CInt(Val(syear) - iYearZero)
                    ' For 2014-18 files the year index becomes 2021 minus iYearZero, which is 8
                    ' when iYearZero is 2013. This only fits because Rutra runs give the year axis
                    ' an upper bound of 9.
                    If line.LastIndexOf("-2014-18") > 0 Then iYear = 2021 - iYearZero      'Special case of 2014-18 to 2021
                    sDataName = parts(iFeatureSetCount).Replace("Q_Outputs3ScopusDoiOrTitle-", "")
                    ' The dataset name is the text up to the first "-" after the prefix is
                    ' removed. A name with no "-" makes Substring throw.
                    sDataName = sDataName.Substring(0, sDataName.IndexOf("-"))
                    sDataName = s_RefUoaOrPanel(sDataName)
                Else      'UK files
                    ' The last 5 characters are removed; for example, a 12-character value keeps
                    ' its first 7. A value shorter than 5 characters throws.
                    sDataName = parts(iFeatureSetCount).Substring(0, parts(iFeatureSetCount).Length - iDatasetSuffixLength)
                End If

                'Extract type of file (accuracy, mad, mad_below_baseline)
                '(filetype determined earlier)
                'Extract accuracy, (adjuated, q1, q3 if exist) to main accuracy array
                '(with name like '... accuracy_mean_adj.txt')
                '(method, feature set, train set, uoa, year, score)
                'Extract mad, mad_below_baseline, mad_sd, mad_q1, mad_q3

                'Get the model, train set size and dataset index
                Dim sMethodAndFeature As String = parts(0) & sDefaultClassifierName
                iMethod = Trie.i_GetTriePositionForString(sMethodAndFeature, sMethod, iMethodLessPtr, iMethodMorePtr, iMethodCount, False)
                'Place accuracy, sd, L95, U95, L, U, mad, sd, L95, U95, L, U and time values into just one array each

                iDataset = Trie.i_GetTriePositionForString(sDataName, sDataset, iDatasetLessPtr, iDatasetMorePtr, iDatasetCount, False)

                ' Val returns 0 for text that is blank or not numeric. Because of the > 0 test,
                ' such a value never overwrites a baseline already read from an earlier file.
                If sFiletype = "mad" Then
                    dImport = Val(parts(3))
                    If dImport > 0 Then fDatasetBaselineMad(iDataset, iYear) = dImport
                ElseIf sFiletype = "time" Then
                    ' Column 3 holds the dataset name in time files, so no baseline is read from
                    ' it.
                    dImport = 0
                ElseIf sFiletype = "accuracy" Then
                    dImport = Val(parts(3))
                    If dImport > 0 Then fDatasetBaselineAcc(iDataset, iYear) = dImport
                End If
                ' This is overwritten by every file that has this dataset and year, so the last
                ' file read wins. CInt rounds any fraction.
                iDatasetArticles(iDataset, iYear) = CInt(Val(parts(1)))

                For i = iStartCalibrationCols To iColTotal
                    ' Each file fills only the array for its own filetype. A filetype not listed
                    ' here writes nothing. Non-numeric cells are stored as 0, not as a missing
                    ' value.
                    Select Case sFiletype
                        Case "accuracy" : fAccuracy(iDataset, iMethod, iYear, iFeatureCols(i), iTrainSizeCols(i)) = Val(parts(i))
                        Case "accuracy sd" : fAccuracySd(iDataset, iMethod, iYear, iFeatureCols(i), iTrainSizeCols(i)) = Val(parts(i))
                        Case "accuracy least" : fAccuracyL(iDataset, iMethod, iYear, iFeatureCols(i), iTrainSizeCols(i)) = Val(parts(i))
                        Case "accuracy least95" : fAccuracyL95(iDataset, iMethod, iYear, iFeatureCols(i), iTrainSizeCols(i)) = Val(parts(i))
                        Case "accuracy most" : fAccuracyU(iDataset, iMethod, iYear, iFeatureCols(i), iTrainSizeCols(i)) = Val(parts(i))
                        Case "accuracy most95" : fAccuracyU95(iDataset, iMethod, iYear, iFeatureCols(i), iTrainSizeCols(i)) = Val(parts(i))

                        Case "time" : fTime(iDataset, iMethod, iYear, iFeatureCols(i), iTrainSizeCols(i)) = Val(parts(i))

                        Case "mad" : fMad(iDataset, iMethod, iYear, iFeatureCols(i), iTrainSizeCols(i)) = Val(parts(i))
                        Case "mad sd" : fMadSd(iDataset, iMethod, iYear, iFeatureCols(i), iTrainSizeCols(i)) = Val(parts(i))
                        Case "mad least" : fMadL(iDataset, iMethod, iYear, iFeatureCols(i), iTrainSizeCols(i)) = Val(parts(i))
                        Case "mad least95" : fMadL95(iDataset, iMethod, iYear, iFeatureCols(i), iTrainSizeCols(i)) = Val(parts(i))
                        Case "mad most" : fMadU(iDataset, iMethod, iYear, iFeatureCols(i), iTrainSizeCols(i)) = Val(parts(i))
                        Case "mad most95" : fMadU95(iDataset, iMethod, iYear, iFeatureCols(i), iTrainSizeCols(i)) = Val(parts(i))
                    End Select

                Next
            End If
            line = srFileAccuracyScores.ReadLine()
        End While
        Finally
            srFileAccuracyScores.Close()
        End Try
    End Sub

    ''' <summary>
    ''' GetDirectories lists only immediate subfolders, so deeper folders are not analysed.
    ''' </summary>
    Public Sub AnalysePythonScopusAiAccuracyFilesInFolderAndSubfolders(ByRef sFolder As String, bIsRutra As Boolean, bAlsoSubfolders As Boolean, ByRef frmSearch As Search)
        'As per below, but looks in subfolders as well - preferred
        'sFolders are each on one drive, same directory below C: that has UK and then Rutra output folders
        ' ie F:\Outputs\Ai\Ai feature importance\

        'March 2020: Adapted to handle multiple precomputed feature sets
        'Takes a folder path with subfolders at the UK/Rutra, update, method path
        'Loops thru and calls python_scopus_ai_accuracy sub on each of those subfolders

        AnalysePythonScopusAiAccuracyFilesInFolder(sFolder, bIsRutra, frmSearch)

        If bAlsoSubfolders Then
            Dim sFolders As String() = Directory.GetDirectories(sFolder)
            ' With no subfolders the loop would also do nothing; this only exits early.
            If UBound(sFolders) < 0 Then Exit Sub
            For k As Integer = 0 To sFolders.Length - 1
                AnalysePythonScopusAiAccuracyFilesInFolder(sFolders(k), bIsRutra, frmSearch)
            Next
        End If

    End Sub

    Public Sub AnalysePythonScopusAiAccuracyFilesInFolder(ByRef sFolder As String, bIsRutra As Boolean, ByRef frmSearch As Search)
        'Takes an output folder path
        'Loops thru and calls python_scopus_ai_accuracy_files_one_column sub on each of those &train-feature sets

        Dim lFiles As String() = Directory.GetFiles(sFolder, "All files and methods *.txt")
        ' With no matching files, nothing is written.
        If UBound(lFiles) < 0 Then Exit Sub
        Dim sLine As String = modBasicFileOperations.s_FirstLineOfFile(lFiles(0))
        Dim parts As String() = sLine.Split(CChar(vbTab))
        ' The run count comes from the first file's header: for example, a last column index of 7
        ' gives 3 runs. The other files are assumed to have the same layout, and GetFiles does not
        ' promise which file comes first.
        Dim iTrainFeaturesSetTotal As Integer = UBound(parts) - 4
        For iTrainFeaturesSet As Integer = 1 To iTrainFeaturesSetTotal
            ' The set number is passed as text and converted back with CInt when the files are
            ' read.
            AnalysePythonScopusAiAccuracyFilesOneColumn(sFolder, CStr(iTrainFeaturesSet), bIsRutra, frmSearch)
        Next
    End Sub

    Private Sub AnalysePythonScopusAiAccuracyFilesOneColumn(ByRef sFolder As String, iTrainFeaturesSet As String, bIsRutra As Boolean, ByRef frmSearch As Search)
        'Age: 2019
        'Takes a folder path
        'Summarises the model accuracy for each file into pivot tables
        'Each row has the data from a file

        Dim lFiles As String() = Directory.GetFiles(sFolder, "All files and methods *.txt")
        ' Capacity is twice the number of distinct column-0 values in the first file only. All
        ' files together must fit within it.
        Dim iAxis0MasterLength As Integer = TextProcessing.i_UniqueValuesInColumn(lFiles(0), 0, True) * 2
        Dim scMaster0(iAxis0MasterLength) As String
        Dim iLessMaster0(iAxis0MasterLength) As Integer, iMoreMaster0(iAxis0MasterLength) As Integer, iAxis0MasterCount As Integer

        ' The capacity is at least 340. Column 5 is read with 5 characters chopped off, the same
        ' suffix length the reader removes from UK dataset names.
        Dim iAxis1MasterLength As Integer = Math.Max(340, TextProcessing.i_UniqueValuesInColumnChoppingEnd(lFiles(0), 5, 5, True) * 2)
        Dim scMaster1(iAxis1MasterLength) As String
        Dim iLessMaster1(iAxis1MasterLength) As Integer, iMoreMaster1(iAxis1MasterLength) As Integer, iAxis1MasterCount As Integer

        'For ai time, mad and accuracy, update 2 train 2 features years 5 train sizes
        Dim iYearZero As Integer = 2013
        Dim iAxis2ColEnd As Integer = 7
        ' This bound must be at least 8 so the 2021 special case (index 8) fits.
        If bIsRutra Then iAxis2ColEnd = 9

        Dim fMaster0 As Double(,,) = New Double(iAxis1MasterLength, iAxis0MasterLength, iAxis2ColEnd) {}            'method/dataset, year/train set, feature sets end, train sizes end
        Dim fMaster1 As Double(,,) = New Double(iAxis1MasterLength, iAxis0MasterLength, iAxis2ColEnd) {}
        Dim fMaster2 As Double(,,) = New Double(iAxis1MasterLength, iAxis0MasterLength, iAxis2ColEnd) {}
        Dim fMaster3 As Double(,,) = New Double(iAxis1MasterLength, iAxis0MasterLength, iAxis2ColEnd) {}
        Dim fMaster4 As Double(,,) = New Double(iAxis1MasterLength, iAxis0MasterLength, iAxis2ColEnd) {}

        Dim fDataset0 As Double(,) = New Double(iAxis1MasterLength, iAxis2ColEnd) {}
        Dim fDataset1 As Double(,) = New Double(iAxis1MasterLength, iAxis2ColEnd) {}
        Dim iDataset As Integer(,) = New Integer(iAxis1MasterLength, iAxis2ColEnd) {}

        ' Every master array is filled with this marker so unset cells differ from a real 0.
        ' fDataset0, fDataset1 and iDataset are not filled and stay 0.
        Dim dMissingData As Double = -99999.0
        Dim i As Integer

        'In format of method name, year, uoa, set
        'For impact3, needs to be method name, year, set (title)
        'Need a lookup table to get the publication year from the uoa - done

        '8 sub-arrays for the different output types. each bigger than needed
        Dim fMaster00 As Double(,,) = New Double(iAxis1MasterLength, iAxis0MasterLength, iAxis2ColEnd) {}            'method/dataset, year/train set, feature sets end, train sizes end
        Dim fMaster01 As Double(,,) = New Double(iAxis1MasterLength, iAxis0MasterLength, iAxis2ColEnd) {}
        Dim fMaster02 As Double(,,) = New Double(iAxis1MasterLength, iAxis0MasterLength, iAxis2ColEnd) {}
        Dim fMaster03 As Double(,,) = New Double(iAxis1MasterLength, iAxis0MasterLength, iAxis2ColEnd) {}
        Dim fMaster04 As Double(,,) = New Double(iAxis1MasterLength, iAxis0MasterLength, iAxis2ColEnd) {}
        Dim fMaster05 As Double(,,) = New Double(iAxis1MasterLength, iAxis0MasterLength, iAxis2ColEnd) {}
        Dim fMaster06 As Double(,,) = New Double(iAxis1MasterLength, iAxis0MasterLength, iAxis2ColEnd) {}
        Dim fMaster07 As Double(,,) = New Double(iAxis1MasterLength, iAxis0MasterLength, iAxis2ColEnd) {}

        Stats.SetMissingValuesInTripleArray(fMaster0, 0, iAxis1MasterLength, 0, iAxis0MasterLength, 0, iAxis2ColEnd, dMissingData)
        Stats.SetMissingValuesInTripleArray(fMaster1, 0, iAxis1MasterLength, 0, iAxis0MasterLength, 0, iAxis2ColEnd, dMissingData)
        Stats.SetMissingValuesInTripleArray(fMaster2, 0, iAxis1MasterLength, 0, iAxis0MasterLength, 0, iAxis2ColEnd, dMissingData)
        Stats.SetMissingValuesInTripleArray(fMaster3, 0, iAxis1MasterLength, 0, iAxis0MasterLength, 0, iAxis2ColEnd, dMissingData)
        Stats.SetMissingValuesInTripleArray(fMaster00, 0, iAxis1MasterLength, 0, iAxis0MasterLength, 0, iAxis2ColEnd, dMissingData)
        Stats.SetMissingValuesInTripleArray(fMaster01, 0, iAxis1MasterLength, 0, iAxis0MasterLength, 0, iAxis2ColEnd, dMissingData)
        Stats.SetMissingValuesInTripleArray(fMaster02, 0, iAxis1MasterLength, 0, iAxis0MasterLength, 0, iAxis2ColEnd, dMissingData)
        Stats.SetMissingValuesInTripleArray(fMaster03, 0, iAxis1MasterLength, 0, iAxis0MasterLength, 0, iAxis2ColEnd, dMissingData)
        Stats.SetMissingValuesInTripleArray(fMaster04, 0, iAxis1MasterLength, 0, iAxis0MasterLength, 0, iAxis2ColEnd, dMissingData)
        Stats.SetMissingValuesInTripleArray(fMaster05, 0, iAxis1MasterLength, 0, iAxis0MasterLength, 0, iAxis2ColEnd, dMissingData)
        Stats.SetMissingValuesInTripleArray(fMaster06, 0, iAxis1MasterLength, 0, iAxis0MasterLength, 0, iAxis2ColEnd, dMissingData)
        Stats.SetMissingValuesInTripleArray(fMaster07, 0, iAxis1MasterLength, 0, iAxis0MasterLength, 0, iAxis2ColEnd, dMissingData)
        Stats.SetMissingValuesInTripleArray(fMaster4, 0, iAxis1MasterLength, 0, iAxis0MasterLength, 0, iAxis2ColEnd, dMissingData)

        Dim sUpdate As String, sTrainSize As String
        Dim bOnlyIfTrainFeaturesRunForTrainYears As Boolean = False
        ' This must run before the reading loop so the seeded axis-1 entries exist before files
        ' add their own.
        If bIsRutra Then SetupRutraFileOrder(scMaster1, iLessMaster1, iMoreMaster1, iAxis1MasterCount)

        'Cycle thru all the files to get data values
        'Add to main arrays; pivot tables m and d
        For i = 0 To lFiles.Length - 1
            ' sUpdate and sTrainSize are not set before this call. They are used in every output
            ' file name below.
            Call ReadScopusAiOutputFile(lFiles(i), CInt(iTrainFeaturesSet), bIsRutra, iYearZero, iAxis2ColEnd, scMaster0, iLessMaster0, iMoreMaster0, iAxis0MasterCount, scMaster1, iLessMaster1, iMoreMaster1, iAxis1MasterCount, fMaster0, fMaster2, fMaster00, fMaster01, fMaster02, fMaster03, fMaster1, fMaster3, fMaster04, fMaster05, fMaster06, fMaster07, fMaster4, fDataset0, fDataset1, iDataset, sUpdate, sTrainSize, bOnlyIfTrainFeaturesRunForTrainYears)

            Call LookBusyAgain(CStr(i + 1) & "/" & CStr(lFiles.Length) & " " & lFiles(i) & " read", frmSearch, 0, 0)
        Next

        ' This must come after the reading loop because the reads can change the flag. The arrays
        ' keep their upper bound of 9; only the range that is summarised shrinks to 8.
        If bIsRutra And Not bOnlyIfTrainFeaturesRunForTrainYears Then iAxis2ColEnd = 8

        ' Each call writes one measure from the same arrays, selected by the string. For example,
        ' sUpdate "2" and sTrainSize "3" give "Ai 2t 3f compiled mad.txt".
        Call SummarisePythonScopusAiAccuracyFiles(iYearZero, iAxis2ColEnd, scMaster0, iAxis0MasterCount, scMaster1, iAxis1MasterCount, fMaster0, fMaster2, fMaster00, fMaster01, fMaster02, fMaster03, fMaster1, fMaster3, fMaster04, fMaster05, fMaster06, fMaster07, fMaster4, fDataset0, fDataset1, iDataset, dMissingData, "time", sUpdate, sTrainSize, sFolder & "\Ai " & sUpdate & "t " & sTrainSize & "f compiled time.txt")
        Call SummarisePythonScopusAiAccuracyFiles(iYearZero, iAxis2ColEnd, scMaster0, iAxis0MasterCount, scMaster1, iAxis1MasterCount, fMaster0, fMaster2, fMaster00, fMaster01, fMaster02, fMaster03, fMaster1, fMaster3, fMaster04, fMaster05, fMaster06, fMaster07, fMaster4, fDataset0, fDataset1, iDataset, dMissingData, "accuracy", sUpdate, sTrainSize, sFolder & "\Ai " & sUpdate & "t " & sTrainSize & "f compiled accuracy.txt")
        Call SummarisePythonScopusAiAccuracyFiles(iYearZero, iAxis2ColEnd, scMaster0, iAxis0MasterCount, scMaster1, iAxis1MasterCount, fMaster0, fMaster2, fMaster00, fMaster01, fMaster02, fMaster03, fMaster1, fMaster3, fMaster04, fMaster05, fMaster06, fMaster07, fMaster4, fDataset0, fDataset1, iDataset, dMissingData, "accuracy sd", sUpdate, sTrainSize, sFolder & "\Ai " & sUpdate & "t " & sTrainSize & "f compiled sd.txt")
        Call SummarisePythonScopusAiAccuracyFiles(iYearZero, iAxis2ColEnd, scMaster0, iAxis0MasterCount, scMaster1, iAxis1MasterCount, fMaster0, fMaster2, fMaster00, fMaster01, fMaster02, fMaster03, fMaster1, fMaster3, fMaster04, fMaster05, fMaster06, fMaster07, fMaster4, fDataset0, fDataset1, iDataset, dMissingData, "accuracy L", sUpdate, sTrainSize, sFolder & "\Ai " & sUpdate & "t " & sTrainSize & "f compiled accuracy L.txt")
        Call SummarisePythonScopusAiAccuracyFiles(iYearZero, iAxis2ColEnd, scMaster0, iAxis0MasterCount, scMaster1, iAxis1MasterCount, fMaster0, fMaster2, fMaster00, fMaster01, fMaster02, fMaster03, fMaster1, fMaster3, fMaster04, fMaster05, fMaster06, fMaster07, fMaster4, fDataset0, fDataset1, iDataset, dMissingData, "accuracy L95", sUpdate, sTrainSize, sFolder & "\Ai " & sUpdate & "t " & sTrainSize & "f compiled accuracy L95.txt")
        Call SummarisePythonScopusAiAccuracyFiles(iYearZero, iAxis2ColEnd, scMaster0, iAxis0MasterCount, scMaster1, iAxis1MasterCount, fMaster0, fMaster2, fMaster00, fMaster01, fMaster02, fMaster03, fMaster1, fMaster3, fMaster04, fMaster05, fMaster06, fMaster07, fMaster4, fDataset0, fDataset1, iDataset, dMissingData, "accuracy U", sUpdate, sTrainSize, sFolder & "\Ai " & sUpdate & "t " & sTrainSize & "f compiled accuracy U.txt")
        Call SummarisePythonScopusAiAccuracyFiles(iYearZero, iAxis2ColEnd, scMaster0, iAxis0MasterCount, scMaster1, iAxis1MasterCount, fMaster0, fMaster2, fMaster00, fMaster01, fMaster02, fMaster03, fMaster1, fMaster3, fMaster04, fMaster05, fMaster06, fMaster07, fMaster4, fDataset0, fDataset1, iDataset, dMissingData, "accuracy U95", sUpdate, sTrainSize, sFolder & "\Ai " & sUpdate & "t " & sTrainSize & "f compiled accuracy U95.txt")
        Call SummarisePythonScopusAiAccuracyFiles(iYearZero, iAxis2ColEnd, scMaster0, iAxis0MasterCount, scMaster1, iAxis1MasterCount, fMaster0, fMaster2, fMaster00, fMaster01, fMaster02, fMaster03, fMaster1, fMaster3, fMaster04, fMaster05, fMaster06, fMaster07, fMaster4, fDataset0, fDataset1, iDataset, dMissingData, "accuracy_prop_above_baseline", sUpdate, sTrainSize, sFolder & "\Ai " & sUpdate & "t " & sTrainSize & "f compiled accuracy_above_baseline.txt")
        Call SummarisePythonScopusAiAccuracyFiles(iYearZero, iAxis2ColEnd, scMaster0, iAxis0MasterCount, scMaster1, iAxis1MasterCount, fMaster0, fMaster2, fMaster00, fMaster01, fMaster02, fMaster03, fMaster1, fMaster3, fMaster04, fMaster05, fMaster06, fMaster07, fMaster4, fDataset0, fDataset1, iDataset, dMissingData, "mad", sUpdate, sTrainSize, sFolder & "\Ai " & sUpdate & "t " & sTrainSize & "f compiled mad.txt")
        Call SummarisePythonScopusAiAccuracyFiles(iYearZero, iAxis2ColEnd, scMaster0, iAxis0MasterCount, scMaster1, iAxis1MasterCount, fMaster0, fMaster2, fMaster00, fMaster01, fMaster02, fMaster03, fMaster1, fMaster3, fMaster04, fMaster05, fMaster06, fMaster07, fMaster4, fDataset0, fDataset1, iDataset, dMissingData, "mad_below_baseline", sUpdate, sTrainSize, sFolder & "\Ai " & sUpdate & "t " & sTrainSize & "f compiled mad_below_baseline.txt")
        Call SummarisePythonScopusAiAccuracyFiles(iYearZero, iAxis2ColEnd, scMaster0, iAxis0MasterCount, scMaster1, iAxis1MasterCount, fMaster0, fMaster2, fMaster00, fMaster01, fMaster02, fMaster03, fMaster1, fMaster3, fMaster04, fMaster05, fMaster06, fMaster07, fMaster4, fDataset0, fDataset1, iDataset, dMissingData, "mad sd", sUpdate, sTrainSize, sFolder & "\Ai " & sUpdate & "t " & sTrainSize & "f compiled mad sd.txt")
        Call SummarisePythonScopusAiAccuracyFiles(iYearZero, iAxis2ColEnd, scMaster0, iAxis0MasterCount, scMaster1, iAxis1MasterCount, fMaster0, fMaster2, fMaster00, fMaster01, fMaster02, fMaster03, fMaster1, fMaster3, fMaster04, fMaster05, fMaster06, fMaster07, fMaster4, fDataset0, fDataset1, iDataset, dMissingData, "mad L", sUpdate, sTrainSize, sFolder & "\Ai " & sUpdate & "t " & sTrainSize & "f compiled mad L.txt")
        Call SummarisePythonScopusAiAccuracyFiles(iYearZero, iAxis2ColEnd, scMaster0, iAxis0MasterCount, scMaster1, iAxis1MasterCount, fMaster0, fMaster2, fMaster00, fMaster01, fMaster02, fMaster03, fMaster1, fMaster3, fMaster04, fMaster05, fMaster06, fMaster07, fMaster4, fDataset0, fDataset1, iDataset, dMissingData, "mad L95", sUpdate, sTrainSize, sFolder & "\Ai " & sUpdate & "t " & sTrainSize & "f compiled mad L95.txt")
        Call SummarisePythonScopusAiAccuracyFiles(iYearZero, iAxis2ColEnd, scMaster0, iAxis0MasterCount, scMaster1, iAxis1MasterCount, fMaster0, fMaster2, fMaster00, fMaster01, fMaster02, fMaster03, fMaster1, fMaster3, fMaster04, fMaster05, fMaster06, fMaster07, fMaster4, fDataset0, fDataset1, iDataset, dMissingData, "mad U", sUpdate, sTrainSize, sFolder & "\Ai " & sUpdate & "t " & sTrainSize & "f compiled mad U.txt")
        Call SummarisePythonScopusAiAccuracyFiles(iYearZero, iAxis2ColEnd, scMaster0, iAxis0MasterCount, scMaster1, iAxis1MasterCount, fMaster0, fMaster2, fMaster00, fMaster01, fMaster02, fMaster03, fMaster1, fMaster3, fMaster04, fMaster05, fMaster06, fMaster07, fMaster4, fDataset0, fDataset1, iDataset, dMissingData, "mad U95", sUpdate, sTrainSize, sFolder & "\Ai " & sUpdate & "t " & sTrainSize & "f compiled mad U95.txt")
    End Sub

End Module
