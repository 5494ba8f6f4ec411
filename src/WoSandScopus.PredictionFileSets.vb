' Builds per-group summaries that compare AI-predicted quality classes with actual ones across
' sets of tab-separated prediction files. Filenames are parsed into method, UoA or panel, feature
' count, training set size, year span and iteration. RutraFilenameExtractAiInfoFromAllFiles turns
' these into per-file ids and ranks each file's training size within its experiment. The driver
' loops over UoA or panel, method, feature set and training-size rank; for each combination it
' marks the matching files in one shared flag array and passes the full list plus flags to
' ScopusAiActualVsPredictedFileAggregate. ScopusAiActualVsPredictedFile scores a single file per
' group by summing class weights.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Math

Partial Module WoSandScopus
    ''' <summary>
    ''' Reads one tab-separated prediction file and totals, per group key, the article count and the
    ''' weighted actual and predicted class scores. It then writes one row per group, either to a
    ''' new results file or to the writer passed in. Rows whose classes are not both in 1 to 3 are
    ''' not counted; they raise a message box instead.
    ''' </summary>
    Private Sub ScopusAiActualVsPredictedFile(ByRef sFile As String, ByVal iActualCol As Integer, ByVal iPredictedCol As Integer, ByVal iGroupCol As Integer, ByVal iGroupInfoCol As Integer, ByRef fClassWeights() As Double, ByVal iClassMax As Integer, ByRef sResultsFile As String, ByVal swOut As StreamWriter)
        ' Starting capacity of the parallel group arrays; they double whenever the group count
        ' reaches this size.
        Const iGroupInitial As Integer = 100000
        ' Static, so its value persists across calls to this method rather than being reset each
        ' time.
        Static bDisplayErrors As Boolean = True
        Dim iGroupSize As Integer = iGroupInitial
        Dim sGroup(iGroupSize) As String
        Dim sGroupInfo(iGroupSize) As String
        Dim iGroupId(iGroupSize) As Integer
        Dim iGroupInstance(iGroupSize) As Integer
        Dim iGroupCount(iGroupSize) As Integer
        Dim iGroups As Integer
        Dim fActualScoreTotal(iGroupSize) As Double
        Dim fPredictedScoreTotal(iGroupSize) As Double
        Dim srAiLine As StreamReader = New StreamReader(sFile)
        Dim sLine As String = srAiLine.ReadLine
        'Headings (if any)
        If sLine IsNot Nothing Then sLine = srAiLine.ReadLine
        Dim sLineParts() As String
        Dim sCell As String
        Dim iPredictedClass, iActualClass, iGroupPtr As Integer
        Do While sLine IsNot Nothing
            sLineParts = Split(sLine, vbTab)
            ' Only the predicted-column bound is checked here, so rows with fewer cells than that
            ' column are skipped silently.
            If UBound(sLineParts) >= iPredictedCol Then
                iPredictedClass = Val(sLineParts(iPredictedCol)) : iActualClass = Val(sLineParts(iActualCol))
                ' Classes outside 1 to 3 (Val gives 0 for non-numeric text) send the row to the
                ' error branch instead of the totals.
                If iActualClass > 0 And iPredictedClass > 0 And iActualClass <= 3 And iPredictedClass <= 3 Then
                    ' The group key is the group cell up to its first "|"; rows whose key comes
                    ' out empty are ignored.
                    sCell = s_ChopBeforeFirstString(sLineParts(iGroupCol), "|")
                    If sCell <> "" Then
                        ' Grow before the lookup so the trie can always write a new group into
                        ' slot iGroups without overflowing.
                        If iGroups = iGroupSize Then
                            iGroupSize *= 2
                            ReDim Preserve sGroup(iGroupSize), sGroupInfo(iGroupSize), iGroupId(iGroupSize), iGroupInstance(iGroupSize), iGroupCount(iGroupSize), fActualScoreTotal(iGroupSize), fPredictedScoreTotal(iGroupSize)
                        End If
                        Dim bAdded As Boolean = False
                        ' Finds or inserts the key in the trie held in
                        ' sGroup/iGroupId/iGroupInstance, passing the running group count by
                        ' reference.
                        iGroupPtr = Trie.i_GetTriePositionForString(sCell, sGroup, iGroupId, iGroupInstance, iGroups, bAdded)
                        ' Group info is stored only when the returned position equals the current
                        ' count, so it comes from the row that first produced that position.
                        If iGroupPtr = iGroups And iGroupInfoCol >= 0 Then sGroupInfo(iGroupPtr) = s_ChopBeforeFirstString(sLineParts(iGroupInfoCol), "|")
                        iGroupCount(iGroupPtr) += 1
                        ' Each article adds the weight of its predicted class and, on the next
                        ' line, of its actual class; the difference of the totals is the
                        ' prediction gain written out later.
                        fPredictedScoreTotal(iGroupPtr) += fClassWeights(iPredictedClass)
                        fActualScoreTotal(iGroupPtr) += fClassWeights(iActualClass)
                    End If
                Else
                    If bDisplayErrors Then
                        ' Answering Yes calls End, which terminates the whole application, not
                        ' just this method.
                        If MsgBox("Error with actual [" & sLineParts(iActualCol) & "] or predicted [" & sLineParts(iPredictedCol) & "] class in file " & sFile & " at line " & vbNewLine & vbNewLine & sLine & vbNewLine & vbNewLine & "Quit?", vbYesNo, "ScopusAiActualVsPredictedFile") = vbYes Then End
                    End If
                End If
            End If
            sLine = srAiLine.ReadLine
        Loop
        srAiLine.Close()

        ' With a results file name a new writer is opened and a header written. Otherwise rows go
        ' to the caller's swOut, with no header, so several files can share one output.
        If sResultsFile <> "" Then
            swOut = New StreamWriter(sResultsFile)
            swOut.WriteLine("Group" & vbTab & "Group info" & vbTab & "Articles" & vbTab & "Actual score" & vbTab & "Predicted score" & vbTab & "Prediction gain" & vbTab & "Actual score average" & vbTab & "Predicted score average" & vbTab & "Prediction gain average" & vbTab & "File (Note: score 1 for 3, .25 for 2 and 0 for 1.)")
        End If
        For lIndex As Integer = 1 To iGroups
            ' Example with weights 0, .25, 1 for classes 1, 2, 3: actual 3,3,2,1 totals 2.25 and
            ' predicted 3,2,2,2 totals 1.75. Gain is -0.50 and the averages over 4 articles are
            ' 0.5625, 0.4375 and -0.125.
            swOut.WriteLine(sGroup(lIndex) & vbTab & sGroupInfo(lIndex) & vbTab & iGroupCount(lIndex) & vbTab & Format(fActualScoreTotal(lIndex), "0.00") & vbTab & Format(fPredictedScoreTotal(lIndex), "0.00") & vbTab & Format(fPredictedScoreTotal(lIndex) - fActualScoreTotal(lIndex), "0.00") & vbTab & Format(fActualScoreTotal(lIndex) / iGroupCount(lIndex), "0.000000") & vbTab & Format(fPredictedScoreTotal(lIndex) / iGroupCount(lIndex), "0.000000") & vbTab & Format((fPredictedScoreTotal(lIndex) - fActualScoreTotal(lIndex)) / iGroupCount(lIndex), "0.000000") & vbTab & sFile)
        Next
        ' Only a writer opened here is closed; a writer supplied by the caller stays open.
        If sResultsFile <> "" Then swOut.Close()
    End Sub
    ''' <summary>
    ''' Runs the full summary once for each of the filename suffixes Ecr, G and I, in that order.
    ''' </summary>
    Public Sub ScopusRutraAiSummariseEcrInstitutionActualVsPredictedAcrossSetsOfFiles(ByRef sScopusRutraComboFolder As String, ByRef frmSearch As Search)
        ScopusRutraAiSummariseEcrInstitutionActualVsPredictedAcrossSetsOfFiles(sScopusRutraComboFolder, "Ecr", frmSearch)
        ScopusRutraAiSummariseEcrInstitutionActualVsPredictedAcrossSetsOfFiles(sScopusRutraComboFolder, "G", frmSearch)
        ScopusRutraAiSummariseEcrInstitutionActualVsPredictedAcrossSetsOfFiles(sScopusRutraComboFolder, "I", frmSearch)
    End Sub
    ''' <summary>
    ''' For one filename suffix, writes an aggregate summary file for every combination of UoA (1 to
    ''' 34) or panel (1 to 4), method, feature set and training-size rank found in the folder.
    ''' </summary>
    Public Sub ScopusRutraAiSummariseEcrInstitutionActualVsPredictedAcrossSetsOfFiles(ByRef sScopusRutraComboFolder As String, ByRef sType As String, ByRef frmSearch As Search)
        ' True means only files whose year label is "2014-18" are used and single-year files 2014
        ' to 2018 are excluded; other labels pass either way.
        Const bCombine2014to18 As Boolean = True

        Dim sFilenamePattern As String = "*_predIdsScopBy" & sType & ".txt"
        Dim sAiMethod() As String
        ' lIterationToSelect is never assigned, so it stays 0 and only files whose parsed
        ' iteration is 0 are selected.
        Dim iTrainingSetSize, iAiMethodToSelectId, iFeaturesToSelectId, lIterationToSelect As Integer
        Dim iUoaToSelect, iPanelToSelect As Integer
        Dim sYears() As String
        Dim lFeatures() As Integer
        Dim iIterations As Integer
        Dim sFiles() As String
        Dim lFileYearId(), lFileMethodId(), lFileUoa(), lFilePanel(), lFileFeaturesId(), lFileTrainingSetSizeOrder(), lFileIteration() As Integer
        Dim lFileTrainingSetSizeActual() As Integer

        ' Fills the method, year and feature lookup lists plus the parallel per-file id arrays,
        ' and sets iTrainingSetSize to the highest training-size rank seen.
        RutraFilenameExtractAiInfoFromAllFiles(sScopusRutraComboFolder, sFilenamePattern, sAiMethod, sYears, lFeatures, iTrainingSetSize, iIterations, sFiles, lFileYearId, lFileMethodId, lFileUoa, lFilePanel, lFileFeaturesId, lFileTrainingSetSizeActual, lFileTrainingSetSizeOrder, lFileIteration)
        ' One flag per file, reused for every combination; each call to
        ' RutraActualVsPredictedFilesSet overwrites every entry.
        Dim bUseFiles(UBound(sFiles)) As Boolean
        Dim sActualVsPredictedFiles() As String = sFiles
        Dim sAggregateFile As String

        ' UoA pass: the panel id is passed as 0, which matches files whose name gave a UoA,
        ' because the parser leaves the panel at 0 for those.
        For iUoaToSelect = 1 To 34
            For iAiMethodToSelectId = 0 To UBound(sAiMethod)
                For iFeaturesToSelectId = 0 To UBound(lFeatures)
                    For lTrainingSetSizeOrderPos As Integer = 1 To iTrainingSetSize
                        ' Sets bUseFiles so only files matching this method, feature set, rank,
                        ' iteration, UoA and panel, and passing the year rule, are flagged.
                        RutraActualVsPredictedFilesSet(iAiMethodToSelectId, iFeaturesToSelectId, lTrainingSetSizeOrderPos, lIterationToSelect, iUoaToSelect, 0, bCombine2014to18, sFiles, sYears, lFileMethodId, lFileUoa, lFilePanel, lFileFeaturesId, lFileYearId, lFileTrainingSetSizeOrder, lFileIteration, bUseFiles)
                        ' Example name: the folder plus "\SummaryEcr UoA5 method-" + method + "
                        ' ft-50 trainSize-2.txt".
                        sAggregateFile = sScopusRutraComboFolder & "\Summary" & sType & " UoA" & CStr(iUoaToSelect) & " method-" & sAiMethod(iAiMethodToSelectId) & " ft-" & lFeatures(iFeaturesToSelectId) & " trainSize-" & lTrainingSetSizeOrderPos & ".txt"
                        LookBusyAgain(sAggregateFile, frmSearch, 0, 0)
                        ' The aggregator always receives the full file list; the flags decide
                        ' which files it uses, and it is called even when no file matched.
                        ScopusAiActualVsPredictedFileAggregate(sActualVsPredictedFiles, bUseFiles, sAggregateFile)
                    Next
                Next
            Next
        Next

        ' Panel pass mirrors the UoA pass with UoA 0, which matches files whose name gave a panel
        ' letter A to D.
        For iPanelToSelect = 1 To 4
            For iAiMethodToSelectId = 0 To UBound(sAiMethod)
                For iFeaturesToSelectId = 0 To UBound(lFeatures)
                    For lTrainingSetSizeOrderPos As Integer = 1 To iTrainingSetSize
                        RutraActualVsPredictedFilesSet(iAiMethodToSelectId, iFeaturesToSelectId, lTrainingSetSizeOrderPos, lIterationToSelect, 0, iPanelToSelect, bCombine2014to18, sFiles, sYears, lFileMethodId, lFileUoa, lFilePanel, lFileFeaturesId, lFileYearId, lFileTrainingSetSizeOrder, lFileIteration, bUseFiles)
                        sAggregateFile = sScopusRutraComboFolder & "\Summary" & sType & " Panel" & CStr(iPanelToSelect) & " method-" & sAiMethod(iAiMethodToSelectId) & " ft-" & lFeatures(iFeaturesToSelectId) & " trainSize-" & lTrainingSetSizeOrderPos & ".txt"
                        LookBusyAgain(sAggregateFile, frmSearch, 0, 0)
                        ScopusAiActualVsPredictedFileAggregate(sActualVsPredictedFiles, bUseFiles, sAggregateFile)
                    Next
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' Sets bUseFiles(i) True only when file i passes the year rule and all six of its ids equal
    ''' the requested ones; every other file is set False.
    ''' </summary>
    Private Sub RutraActualVsPredictedFilesSet(ByVal iAiMethodToSelectId As Integer, ByVal iFeaturesToSelectId As Integer, ByVal iTrainingSetSizeOrderToSelect As Integer, ByVal iIterationToSelect As Integer, ByVal iUoaToSelect As Integer, ByVal iPanelToSelect As Integer, ByVal bCombine2014to18 As Boolean, ByRef sFiles() As String, ByRef sYearsUsed As String(), ByRef iFileMethodId As Integer(), ByRef iFileUoA As Integer(), ByRef iFilePanel As Integer(), ByRef iFileFeaturesId As Integer(), ByRef iFileYearId As Integer(), ByRef iFileTrainingSetSizeOrder As Integer(), ByRef iFileIteration As Integer(), ByRef bUseFiles As Boolean())
        Dim bFilesetFoundForInclusion As Boolean

        For iFile As Integer = 0 To UBound(sFiles)
            ' Looks up the file's year label through its year id. Example with combining on: a
            ' "2016" file is excluded, a "2014-18" file is kept and any other label is kept.
            Select Case sYearsUsed(iFileYearId(iFile))
                Case "2014", "2015", "2016", "2017", "2018"
                    If bCombine2014to18 Then
                        bFilesetFoundForInclusion = False
                    Else
                        bFilesetFoundForInclusion = True
                    End If
                Case "2014-18"
                    If bCombine2014to18 Then
                        bFilesetFoundForInclusion = True
                    Else
                        bFilesetFoundForInclusion = False
                    End If
                Case Else
                    bFilesetFoundForInclusion = True
            End Select

            If bFilesetFoundForInclusion Then
                If iAiMethodToSelectId = iFileMethodId(iFile) Then
                    If iFeaturesToSelectId = iFileFeaturesId(iFile) Then
                        If iTrainingSetSizeOrderToSelect = iFileTrainingSetSizeOrder(iFile) Then
                            If iIterationToSelect = iFileIteration(iFile) Then
                                If iUoaToSelect = iFileUoA(iFile) Then
                                    If iPanelToSelect = iFilePanel(iFile) Then
                                        bUseFiles(iFile) = True
                                    Else
                                        bUseFiles(iFile) = False
                                    End If
                                Else
                                    bUseFiles(iFile) = False
                                End If
                            Else
                                bUseFiles(iFile) = False
                            End If
                        Else
                            bUseFiles(iFile) = False
                        End If
                    Else
                        bUseFiles(iFile) = False
                    End If
                Else
                    bUseFiles(iFile) = False
                End If
            Else
                bUseFiles(iFile) = False
            End If
        Next
    End Sub
    ''' <summary>
    ''' Earlier driver that builds file lists per UoA or panel and method with
    ''' RutraActualPredictedFilesList and aggregates Ecr and Institution files separately.
    ''' </summary>
    Public Sub ScopusRutraAiSummariseEcrInstitutionActualVsPredictedAcrossSetsOfFiles_OLD(ByRef sScopusRutraComboFolder As String, ByRef frmSearch As Search)
        Dim sFilenamePattern As String = "*_predIdsScopByEcr.txt"
        Dim sAiMethod() As String
        Dim iTrainingSetSize As Integer
        Dim lUoA As Integer
        Dim lPanel As Integer
        Dim sYears() As String
        Dim lFeatures() As Integer
        Dim iIterations As Integer

        Dim sFiles() As String
        Dim lFileYearId(), lFileMethodId(), lFileUoa(), lFilePanel(), lFileFeaturesId(), lFileTrainingSetSizeActual(), lFileTrainingSetSizeOrder(), lFileIteration() As Integer
        ' Of everything this parse returns, only the method list is used below.
        RutraFilenameExtractAiInfoFromAllFiles(sScopusRutraComboFolder, sFilenamePattern, sAiMethod, sYears, lFeatures, iTrainingSetSize, iIterations, sFiles, lFileYearId, lFileMethodId, lFileUoa, lFilePanel, lFileFeaturesId, lFileTrainingSetSizeActual, lFileTrainingSetSizeOrder, lFileIteration)
        Dim sActualVsPredictedFiles() As String
        Dim sAggregateFile As String
        Dim bUseFiles(UBound(sFiles)) As Boolean
        ' All flags are True, so the aggregator uses every file in each list it receives.
        For lIndex As Integer = 0 To UBound(bUseFiles)
            bUseFiles(lIndex) = True
        Next
        For lUoA = 1 To 34
            For lMethod As Integer = 0 To UBound(sAiMethod)
                ' Replaces sActualVsPredictedFiles with the matching files; the Nothing check
                ' below skips aggregation when no list is produced.
                RutraActualPredictedFilesList(sScopusRutraComboFolder, "*_predIdsScopByEcr.txt", lUoA, 0, sAiMethod(lMethod), sActualVsPredictedFiles)
                sAggregateFile = sScopusRutraComboFolder & "\SummaryEcr UoA" & lUoA & " method-" & sAiMethod(lMethod) & ".txt"
                LookBusyAgain(sAggregateFile, frmSearch, 0, 0)
                If sActualVsPredictedFiles IsNot Nothing Then ScopusAiActualVsPredictedFileAggregate(sActualVsPredictedFiles, bUseFiles, sAggregateFile)
                RutraActualPredictedFilesList(sScopusRutraComboFolder, "*_predIdsScopByI.txt", lUoA, 0, sAiMethod(lMethod), sActualVsPredictedFiles)
                sAggregateFile = sScopusRutraComboFolder & "\SummaryInstitution UoA" & lUoA & " method-" & sAiMethod(lMethod) & ".txt"
                LookBusyAgain(sAggregateFile, frmSearch, 0, 0)
                If sActualVsPredictedFiles IsNot Nothing Then ScopusAiActualVsPredictedFileAggregate(sActualVsPredictedFiles, bUseFiles, sAggregateFile)
            Next
        Next

        For lPanel = 1 To 4
            For lMethod As Integer = 0 To UBound(sAiMethod)
                RutraActualPredictedFilesList(sScopusRutraComboFolder, "*_predIdsScopByEcr.txt", 0, lPanel, sAiMethod(lMethod), sActualVsPredictedFiles)
                ' Panel summaries name the panel by its letter from s_RefPanel, so panel 2 gives
                ' "PanelB".
                sAggregateFile = sScopusRutraComboFolder & "\SummaryEcr Panel" & s_RefPanel(lPanel) & " method-" & sAiMethod(lMethod) & ".txt"
                LookBusyAgain(sAggregateFile, frmSearch, 0, 0)
                If sActualVsPredictedFiles IsNot Nothing Then ScopusAiActualVsPredictedFileAggregate(sActualVsPredictedFiles, bUseFiles, sAggregateFile)
                RutraActualPredictedFilesList(sScopusRutraComboFolder, "*_predIdsScopByI.txt", 0, lPanel, sAiMethod(lMethod), sActualVsPredictedFiles)
                sAggregateFile = sScopusRutraComboFolder & "\SummaryInistitution Panel" & s_RefPanel(lPanel) & " method-" & sAiMethod(lMethod) & ".txt"
                LookBusyAgain(sAggregateFile, frmSearch, 0, 0)
                If sActualVsPredictedFiles IsNot Nothing Then ScopusAiActualVsPredictedFileAggregate(sActualVsPredictedFiles, bUseFiles, sAggregateFile)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Maps panel numbers 1 to 4 to letters A to D and returns an empty string for any other
    ''' number.
    ''' </summary>
    Public Function s_RefPanel(ByVal iPanel As Integer) As String
        Select Case iPanel
            Case 1 : Return ("A")
            Case 2 : Return ("B")
            Case 3 : Return ("C")
            Case 4 : Return ("D")
        End Select
        Return ("")
    End Function
    ''' <summary>
    ''' Collects the distinct method names from *_predIds.txt filenames, each taken as the text
    ''' between "20_" and the next space.
    ''' </summary>
    Private Sub RutraListAiMethodsFromFilenames(ByRef sScopusRutraComboFolder As String, ByRef sAiMethods() As String)
        Dim sFiles() As String = Directory.GetFiles(sScopusRutraComboFolder, "*_predIds.txt")
        ' Capacity of 101 method names; the array is trimmed to the count found at the end.
        ReDim sAiMethods(100)
        Dim sFilename, sFileMethod As String
        Dim iMethodPos, iFilenameStart, iFilenameEnd As Integer

        Dim iAiMethods As Integer = -1
        For iFileCount As Integer = 0 To UBound(sFiles)
            sFilename = s_FileNameOfFile(sFiles(iFileCount))
            iFilenameStart = sFilename.IndexOf("20_")
            ' A "20_" at position 0 is not accepted, since only positions above 0 pass.
            If iFilenameStart > 0 Then
                iFilenameEnd = sFilename.IndexOf(" ", iFilenameStart + 3)
                If iFilenameEnd > 0 Then
                    sFileMethod = sFilename.Substring(iFilenameStart + 3, iFilenameEnd - iFilenameStart - 3)
                    For iMethodPos = 0 To iAiMethods
                        ' An already-listed method is blanked so it is not added a second time.
                        If sAiMethods(iMethodPos) = sFileMethod Then
                            sFileMethod = "" : Exit For
                        End If
                    Next
                    If sFileMethod <> "" Then
                        iAiMethods += 1 : sAiMethods(iAiMethods) = sFileMethod
                    End If
                End If
            End If
        Next
        ' With no methods found, iAiMethods is -1 and the ReDim leaves an empty array.
        If iAiMethods < UBound(sAiMethods) Then ReDim Preserve sAiMethods(iAiMethods)
    End Sub
    ''' <summary>
    ''' Parses every filename in the folder that matches the pattern into parallel per-file arrays.
    ''' Method, feature count and year become ids into lookup lists, and each file gets a
    ''' training-size order: its rank by actual training size among files with the same method,
    ''' feature set, year, UoA, panel and iteration.
    ''' </summary>
    Private Sub RutraFilenameExtractAiInfoFromAllFiles(ByRef sFolder As String, ByRef sFilenamePattern As String, ByRef sAiMethods() As String, ByRef sYears() As String, ByRef iFeatures() As Integer, ByRef iTrainingSetSizesPerExperiment As Integer,
                                                      ByRef iIterations As Integer, ByRef sFiles() As String, ByRef iFileYearId() As Integer, ByRef iFileMethodId() As Integer, ByRef iFileUoA() As Integer, ByRef iFilePanel() As Integer, ByRef iFileFeaturesId() As Integer, ByRef iFileTrainingSetSizeActual() As Integer, ByRef iFileTrainingSetSizeOrder() As Integer, ByRef iFileIteration() As Integer)
        Const iMaxModels As Integer = 100
        Const iMaxFeatureSets As Integer = 20
        Const iMaxYears As Integer = 9
        Dim iModels As Integer = -1
        Dim iFeaturesets As Integer = -1
        Dim iYears As Integer = -1
        Dim iHighestIteration(100) As Integer

        iTrainingSetSizesPerExperiment = 0
        ' Lookup capacities: 101 methods, 21 feature sets and 10 year labels, trimmed after the
        ' scan.
        ReDim sAiMethods(iMaxModels), iFeatures(iMaxFeatureSets), sYears(iMaxYears)

        sFiles = Directory.GetFiles(sFolder, sFilenamePattern)
        ReDim iFileYearId(UBound(sFiles)), iFileMethodId(UBound(sFiles)), iFileFeaturesId(UBound(sFiles)), iFileTrainingSetSizeActual(UBound(sFiles)), iFileTrainingSetSizeOrder(UBound(sFiles)), iFileIteration(UBound(sFiles)), iFileUoA(UBound(sFiles)), iFilePanel(UBound(sFiles))
        Dim sMethod As String
        Dim iUoA, iPanel, iFeaturesetsId, iTrainingSetSizeActual, iIteration As Integer
        Dim sYear As String
        For lIndex As Integer = 0 To UBound(sFiles)
            RutraFilenameExtractAiInfo(sFiles(lIndex), sMethod, iUoA, iPanel, iFeaturesetsId, iTrainingSetSizeActual, sYear, iIteration)
            ' Each lookup call receives the running count by reference; the count left at -1
            ' afterwards means nothing was added.
            iFileMethodId(lIndex) = i_ArrayFindOrAddString(sMethod, sAiMethods, iModels)
            iFileFeaturesId(lIndex) = i_ArrayFindOrAddInteger(iFeaturesetsId, iFeatures, iFeaturesets)
            iFileTrainingSetSizeActual(lIndex) = iTrainingSetSizeActual
            iFileIteration(lIndex) = iIteration
            iFileUoA(lIndex) = iUoA
            iFilePanel(lIndex) = iPanel
            iFileYearId(lIndex) = i_ArrayFindOrAddString(sYear, sYears, iYears)
            ' iIterations keeps the largest iteration seen and sizes the last dimension of the
            ' rank counter below.
            If iIteration > iIterations Then iIterations = iIteration
        Next
        ' Lists end up as Nothing when empty, otherwise trimmed to the used length.
        If iModels = -1 Then sAiMethods = Nothing Else ReDim Preserve sAiMethods(iModels)
        If iFeaturesets = -1 Then iFeatures = Nothing Else ReDim Preserve iFeatures(iFeaturesets)
        If iYears = -1 Then sYears = Nothing Else ReDim Preserve sYears(iYears)

        ' Identity index array that the sort reorders by actual training size, so files can be
        ' visited in size order without moving the per-file arrays.
        Dim lOrderedFile(UBound(sFiles)) As Integer
        For lIndex As Integer = 0 To UBound(sFiles)
            lOrderedFile(lIndex) = lIndex
        Next
        Sort.QuickSortNumbersViaIndex(iFileTrainingSetSizeActual, lOrderedFile, 0, UBound(sFiles))
        ' One counter per method, feature set, year, UoA (0 to 34), panel (0 to 4) and iteration
        ' combination.
        Dim iRankCount(iModels, iFeaturesets, iYears, 34, 4, iIterations) As Integer
        Dim lMethodPos, lFeaturesetsPos, lYearPos As Integer
        For lIndex As Integer = 0 To UBound(sFiles)
            iUoA = iFileUoA(lOrderedFile(lIndex))
            iPanel = iFilePanel(lOrderedFile(lIndex))
            lFeaturesetsPos = iFileFeaturesId(lOrderedFile(lIndex))
            lMethodPos = iFileMethodId(lOrderedFile(lIndex))
            lYearPos = iFileYearId(lOrderedFile(lIndex))
            iIteration = iFileIteration(lOrderedFile(lIndex))

            ' Visiting in sorted order makes the counter a rank. Example: three files in one
            ' combination visited with sizes 100, 250, 500 get orders 1, 2 and 3.
            iRankCount(lMethodPos, lFeaturesetsPos, lYearPos, iUoA, iPanel, iIteration) += 1
            iFileTrainingSetSizeOrder(lOrderedFile(lIndex)) = iRankCount(lMethodPos, lFeaturesetsPos, lYearPos, iUoA, iPanel, iIteration)
            ' The largest rank is returned as the training-set count and bounds the driver's
            ' trainSize loop.
            If iFileTrainingSetSizeOrder(lOrderedFile(lIndex)) > iTrainingSetSizesPerExperiment Then iTrainingSetSizesPerExperiment = iFileTrainingSetSizeOrder(lOrderedFile(lIndex))
        Next
    End Sub
    ''' <summary>
    ''' Filename parser for names containing "-2014-18_". The method is the text after that marker
    ''' up to the next space, the nine characters skipped being the marker's length. The other
    ''' fields come from the " ft", " tr" and " it" markers.
    ''' </summary>
    Private Sub Rutra201418OnlyPredIdsScopFilenameExtractAiInfo(ByRef sFilenameAndPath As String, ByRef sAiMethod As String, ByRef iUoA As Integer, ByRef iPanel As Integer, ByRef iFeatures As Integer, ByRef iTrainingSetSize As Integer, ByRef sYears As String, ByRef iIteration As Integer)
        Const sYearSection As String = "-2014-18_"
        Dim sFilename As String = s_FileNameOfFile(sFilenameAndPath)

        Dim iPos1 As Integer = sFilename.IndexOf(sYearSection)
        sAiMethod = ""
        If iPos1 < 0 Then
            ' Without the year marker only the message is shown; the other ByRef outputs are not
            ' assigned in this case.
            MsgBox("-2014-18_ Not found " & sFilename)
        Else
            Dim iPos2 As Integer
            If iPos1 > 0 Then
                iPos2 = sFilename.IndexOf(" ", iPos1 + 9)
                If iPos2 > 0 Then sAiMethod = sFilename.Substring(iPos1 + 9, iPos2 - iPos1 - 9)
            End If
            iPos1 = sFilename.IndexOf("DoiOrTitle-")
            iUoA = 0 : iPanel = 0 : sYears = ""
            If iPos1 < 0 Then iPos1 = sFilename.IndexOf("Score0Pages-")
            If iPos1 > 0 Then
                ' Searching for "-" from the marker start finds the marker's own trailing hyphen,
                ' so the cell starts right after "DoiOrTitle-" or "Score0Pages-".
                iPos1 = sFilename.IndexOf("-", iPos1)
                iPos2 = sFilename.IndexOf(sYearSection, iPos1)
                If iPos2 > 0 Then
                    Dim lEnd As Integer
                    Dim sCell As String = sFilename.Substring(iPos1 + 1, iPos2 - iPos1 - 1)
                    ' Letters A to D set the panel and leave UoA at 0; anything else is read with
                    ' Val as a UoA. Example: "...Score0Pages-C-2014-18_..." gives panel 3.
                    Select Case sCell
                        Case "A" : iPanel = 1
                        Case "B" : iPanel = 2
                        Case "C" : iPanel = 3
                        Case "D" : iPanel = 4
                        Case Else : iUoA = Val(sCell)
                    End Select
                    lEnd = sFilename.IndexOf("_", iPos2 + 1)
                    ' The year runs from after the section's leading hyphen to the next
                    ' underscore, so here it comes out as "2014-18".
                    If lEnd > 0 Then sYears = sFilename.Substring(iPos2 + 1, lEnd - iPos2 - 1)
                End If
            End If
            iPos1 = sFilename.IndexOf(" ft")
            iFeatures = 0
            If iPos1 > 0 Then
                iPos2 = sFilename.IndexOf(" ", iPos1 + 3)
                ' Val reads the leading digits. Example: "... ft50 tr200 it3@..." gives 50
                ' features, training size 200 and iteration 3, the iteration ending at "@" rather
                ' than a space.
                If iPos2 > 0 Then iFeatures = Val(sFilename.Substring(iPos1 + 3, iPos2 - iPos1 - 3))
            End If
            iPos1 = sFilename.IndexOf(" tr")
            iTrainingSetSize = 0
            If iPos1 > 0 Then
                iPos2 = sFilename.IndexOf(" ", iPos1 + 3)
                If iPos2 > 0 Then iTrainingSetSize = Val(sFilename.Substring(iPos1 + 3, iPos2 - iPos1 - 3))
            End If
            iPos1 = sFilename.IndexOf(" it")
            iIteration = 0
            If iPos1 > 0 Then
                iPos2 = sFilename.IndexOf("@", iPos1 + 3)
                If iPos2 > 0 Then iIteration = Val(sFilename.Substring(iPos1 + 3, iPos2 - iPos1 - 3))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Parses one filename into method, UoA or panel, feature count, training size, year label and
    ''' iteration; each field keeps its zero or empty default when its marker is missing or not
    ''' above position 0.
    ''' </summary>
    Private Sub RutraFilenameExtractAiInfo(ByRef sFilenameAndPath As String, ByRef sAiMethod As String, ByRef iUoA As Integer, ByRef iPanel As Integer, ByRef iFeatures As Integer, ByRef iTrainingSetSize As Integer, ByRef sYears As String, ByRef iIteration As Integer)
        Dim sFilename As String = s_FileNameOfFile(sFilenameAndPath)
        Dim iPos1, iPos2 As Integer

        ' The method is the text between "20_" and the next space.
        iPos1 = sFilename.IndexOf("20_")
        sAiMethod = ""
        If iPos1 > 0 Then
            iPos2 = sFilename.IndexOf(" ", iPos1 + 3)
            If iPos2 > 0 Then sAiMethod = sFilename.Substring(iPos1 + 3, iPos2 - iPos1 - 3)
        End If
        iPos1 = sFilename.IndexOf("DoiOrTitle-")
        iUoA = 0 : iPanel = 0 : sYears = ""
        If iPos1 > 0 Then
            ' The UoA or panel cell ends at the first "-201" after "DoiOrTitle-" (11 characters),
            ' falling back to "-202" when there is none.
            iPos2 = sFilename.IndexOf("-201", iPos1 + 11)
            If iPos2 < 0 Then iPos2 = sFilename.IndexOf("-202", iPos1 + 11)
            If iPos2 > 0 Then
                Dim lEnd As Integer
                Dim sCell As String = sFilename.Substring(iPos1 + 11, iPos2 - iPos1 - 11)
                ' Example: "DoiOrTitle-12-2014-18_..." gives UoA 12 and year "2014-18", while
                ' "DoiOrTitle-B-2021_..." gives panel 2 and year "2021".
                Select Case sCell
                    Case "A" : iPanel = 1
                    Case "B" : iPanel = 2
                    Case "C" : iPanel = 3
                    Case "D" : iPanel = 4
                    Case Else : iUoA = Val(sCell)
                End Select
                lEnd = sFilename.IndexOf("_", iPos2 + 1)
                If lEnd > 0 Then sYears = sFilename.Substring(iPos2 + 1, lEnd - iPos2 - 1)
            End If
        End If
        iPos1 = sFilename.IndexOf(" ft")
        iFeatures = 0
        If iPos1 > 0 Then
            iPos2 = sFilename.IndexOf(" ", iPos1 + 3)
            If iPos2 > 0 Then iFeatures = Val(sFilename.Substring(iPos1 + 3, iPos2 - iPos1 - 3))
        End If
        iPos1 = sFilename.IndexOf(" tr")
        iTrainingSetSize = 0
        If iPos1 > 0 Then
            iPos2 = sFilename.IndexOf(" ", iPos1 + 3)
            If iPos2 > 0 Then iTrainingSetSize = Val(sFilename.Substring(iPos1 + 3, iPos2 - iPos1 - 3))
        End If
        iPos1 = sFilename.IndexOf(" it")
        iIteration = 0
        If iPos1 > 0 Then
            iPos2 = sFilename.IndexOf("@", iPos1 + 3)
            ' The iteration number is read up to "@", not up to a space as the feature and
            ' training-size numbers are.
            If iPos2 > 0 Then iIteration = Val(sFilename.Substring(iPos1 + 3, iPos2 - iPos1 - 3))
        End If
    End Sub
End Module
