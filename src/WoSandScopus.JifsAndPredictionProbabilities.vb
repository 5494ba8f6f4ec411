' Averages journal impact values (JIFs) across Scopus field files, rewrites later-year result
' files with JIFs from an index year or from that average, and summarises document
' prediction-probability files across folder trees. Each JIF reader fills a trie of standardised
' lowercase journal names, with parallel arrays holding each name's JIF. The averaging pass merges
' those per-file tries into global arrays passed by reference. The replacement pass then checks
' each row against the index-year trie first and the global trie second, and writes one log line
' per row. The summary routines group result files by values parsed from their names and write one
' line per group, plus per-group detail files.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Math
Partial Module WoSandScopus

    ''' <summary>
    ''' Builds a global trie of every journal name found in the field files of sScopusAiFolder,
    ''' keeping a running mean JIF and a file count per name. The global arrays and
    ''' iGlobalJournalMax must already be allocated to at least iGlobalJournalMax, because they are
    ''' only grown here.
    ''' </summary>
    Private Sub CalculateAverageJifsFromAllFiles(ByRef sScopusAiFolder As String, ByRef sGlobalJournalLc() As String, ByRef iGlobalJournalLcLessPtr() As Integer, ByRef iGlobalJournalLcMorePtr() As Integer, ByRef sGlobalJournalJif() As String, ByRef iGlobalJournalFields() As Integer, ByRef iGlobalJournalLcCount As Integer, ByRef iGlobalJournalMax As Integer, ByRef frmSearch As Search)

        ' Starting capacity for each file's local trie; JifsReadOneField doubles it as needed.
        Dim iJournalMax As Integer = 1000
        Dim i, iJournalLcCount, iField, iGlobalPtr As Integer
        Dim sScopusFiles() As String = Directory.GetFiles(sScopusAiFolder, sgScopusApiFilenamePattern)
        Dim fGlobalJif, fNewJif As Double

        For c As Integer = 0 To UBound(sScopusFiles)
            ' Declared inside the loop, so each file gets new empty arrays and a name from one
            ' file cannot carry another file's JIF.
            Dim sJournalLc(iJournalMax), sJournalJif(iJournalMax) As String
            Dim iJournalLcLessPtr(iJournalMax), iJournalLcMorePtr(iJournalMax) As Integer
            LookBusyAgain("Reading jifs: " & sScopusFiles(c), frmSearch, (c + 1), UBound(sScopusFiles) + 1)
            ' Resetting the count restarts local positions, so entries 1 to iJournalLcCount belong
            ' to this file only.
            iJournalLcCount = 0
            JifsReadOneField(sScopusFiles(c), sJournalLc, iJournalLcLessPtr, iJournalLcMorePtr, sJournalJif, iJournalLcCount, iJournalMax)
            For i = 1 To iJournalLcCount
                ' The count before the lookup; a returned position above it is treated as a name
                ' just added to the global trie.
                iGlobalPtr = iGlobalJournalLcCount
                ' Growth happens before the trie call, so there is room for one more entry;
                ' doubling keeps all five parallel arrays the same size.
                If iGlobalJournalLcCount = iGlobalJournalMax Then
                    iGlobalJournalMax = iGlobalJournalMax * 2
                    ReDim Preserve sGlobalJournalLc(iGlobalJournalMax), iGlobalJournalLcLessPtr(iGlobalJournalMax), iGlobalJournalLcMorePtr(iGlobalJournalMax), sGlobalJournalJif(iGlobalJournalMax), iGlobalJournalFields(iGlobalJournalMax)
                End If
                iField = i_GetTriePositionForString(sJournalLc(i), sGlobalJournalLc, iGlobalJournalLcLessPtr, iGlobalJournalLcMorePtr, iGlobalJournalLcCount, False)
                ' A newly added name takes this file's JIF as is; an existing name gets its mean
                ' updated.
                If iField > iGlobalPtr Then
                    sGlobalJournalJif(iField) = sJournalJif(i)
                    iGlobalJournalFields(iField) = 1
                Else
                    ' Rebuilds the sum from mean times count, adds the new value and divides by
                    ' the new count; e.g. a mean of 2.0 over 1 file plus a new 4.0 gives (2.0 +
                    ' 4.0) / 2 = 3.000000.
                    fGlobalJif = Val(sGlobalJournalJif(iField)) * iGlobalJournalFields(iField)
                    fNewJif = Val(sJournalJif(i))
                    fGlobalJif = fGlobalJif + fNewJif
                    iGlobalJournalFields(iField) += 1
                    fGlobalJif = fGlobalJif / iGlobalJournalFields(iField)
                    ' Stored as text with six decimals, so the next merge reads it back through
                    ' Val.
                    sGlobalJournalJif(iField) = Format(fGlobalJif, "0.000000")
                End If
            Next

        Next

    End Sub

    ''' <summary>
    ''' Loads the JIFs of one index-year field file, then rewrites the matching field file in each
    ''' later year folder, using index-year JIFs first and global averages second. Folders with no
    ''' match are only logged.
    ''' </summary>
    Private Sub JifsForRecentYearsReplaceWithOldYearsOneField(ByRef sYearSubfolders() As String, ByVal iIndexYearFolder As Integer, ByRef sNarrowFieldsIndexYearFile As String, ByRef sGlobalJournalLc() As String, ByRef iGlobalJournalLcLessPtr() As Integer, ByRef iGlobalJournalLcMorePtr() As Integer, ByRef sGlobalJournalJif() As String, ByRef iGlobalJournalLcCount As Integer, ByRef swLog As StreamWriter, ByRef frmSearch As Search)

        Dim iJournalMax As Integer = 1000
        Dim sJournalLc(iJournalMax), sJournalJif(iJournalMax) As String
        Dim iJournalLcLessPtr(iJournalMax), iJournalLcMorePtr(iJournalMax), iJournalLcCount As Integer
        Dim sUOA, sIndexYearMatchingFile As String

        ' The local count starts at zero, so this trie holds only the index-year file's journals.
        JifsReadOneField(sNarrowFieldsIndexYearFile, sJournalLc, iJournalLcLessPtr, iJournalLcMorePtr, sJournalJif, iJournalLcCount, iJournalMax)
        ' The ByVal parameter doubles as the loop variable and starts one past the index folder,
        ' so only folders after it in sYearSubfolders are rewritten.
        For iIndexYearFolder = iIndexYearFolder + 1 To UBound(sYearSubfolders)
            ' The folder's final name is logged and passed on as the year label for each log line.
            sUOA = s_FolderFinalOfDirectory(sYearSubfolders(iIndexYearFolder))
            sIndexYearMatchingFile = s_ScopusApiFindMatchingFile(sNarrowFieldsIndexYearFile, sYearSubfolders(iIndexYearFolder))
            ' A Nothing result from s_ScopusApiFindMatchingFile compares equal to "" in Visual
            ' Basic, so a missing match takes the logging branch.
            If sIndexYearMatchingFile <> "" Then
                JifsReplaceJifsInOneField(sJournalLc, iJournalLcLessPtr, iJournalLcMorePtr, sJournalJif, iJournalLcCount, sGlobalJournalLc, iGlobalJournalLcLessPtr, iGlobalJournalLcMorePtr, sGlobalJournalJif, iGlobalJournalLcCount, sIndexYearMatchingFile, sUOA, swLog)
            Else
                swLog.WriteLine(sUOA & vbTab & sNarrowFieldsIndexYearFile & vbTab & vbTab & vbTab & "unmatched in " & sUOA)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Gives a comparable journal key: trimmed, lowercased, with "&amp;amp;" and " &amp; " replaced
    ''' by " and "; e.g. " Ecology &amp; Evolution" becomes "ecology and evolution". Nothing or ""
    ''' gives "".
    ''' </summary>
    Public Function s_JournalNameLcStandardised(ByRef sJournalName As String) As String

        If sJournalName Is Nothing OrElse sJournalName = "" Then Return ""
        Dim sJournalNameLc As String = sJournalName.Trim.ToLower

        If sJournalNameLc.IndexOf("&amp;") >= 0 Then sJournalNameLc = sJournalNameLc.Replace("&amp;", " and ")
        If sJournalNameLc.IndexOf(" & ") >= 0 Then sJournalNameLc = sJournalNameLc.Replace(" & ", " and ")

        Return sJournalNameLc

    End Function

    ''' <summary>
    ''' Returns the first "*_ScopusResults.txt" file in sScopusFolder whose name shares its first
    ''' eight characters with sScopusFile, in Directory.GetFiles order. Both names must have at
    ''' least eight characters, or Substring throws. If nothing matches, the function ends without
    ''' assigning a result and returns Nothing.
    ''' </summary>
    Public Function s_ScopusApiFindMatchingFile(ByRef sScopusFile As String, ByRef sScopusFolder As String) As String

        Dim sScopusYearMonth As String
        Dim sScopusFilesFound() As String

        Dim sScopusFileNamePart As String = s_FileNameOfFileWithoutExtension(sScopusFile)
        sScopusYearMonth = sScopusFileNamePart.Substring(0, 8)

        sScopusFilesFound = Directory.GetFiles(sScopusFolder, "*_ScopusResults.txt")
        For c As Integer = 0 To UBound(sScopusFilesFound)

            If sScopusYearMonth = s_FileNameOfFileWithoutExtension(sScopusFilesFound(c)).Substring(0, 8) Then Return sScopusFilesFound(c)

        Next

    End Function

    ''' <summary>
    ''' Reads a tab-separated file into the given trie, taking the journal name from column 2 and
    ''' the JIF from column 6. iJournalLcCount and iJournalMax are updated for the caller.
    ''' </summary>
    Private Sub JifsReadOneField(ByRef sScopusApiNarrowFieldFile As String, ByRef sJournalLc() As String, ByRef iJournalLcLessPtr() As Integer, ByRef iJournalLcMorePtr() As Integer, ByRef sJournalJif() As String, ByRef iJournalLcCount As Integer, ByRef iJournalMax As Integer)

        Const iFLD_JIF As Integer = 6
        Const iFLD_JOURNAL As Integer = 2
        ' Column 6 is the highest index used, so a row needs at least seven columns.
        Dim iFLD_MINNUMBER As Integer = Max(iFLD_JIF, iFLD_JOURNAL)
        Dim sCols() As String
        Dim sLine, sJournalNameLc As String
        Dim iJournalPtr As Integer

        Dim srJournalJifs As New StreamReader(sScopusApiNarrowFieldFile)
        sLine = srJournalJifs.ReadLine
        ' The first line is a header and is read past without being parsed.
        If sLine IsNot Nothing Then sLine = srJournalJifs.ReadLine
        While sLine IsNot Nothing
            sCols = Split(sLine, vbTab)
            If UBound(sCols) >= iFLD_MINNUMBER Then
                ' Doubles capacity before the trie call, so a new name always has a slot.
                If iJournalLcCount = iJournalMax Then
                    iJournalMax = iJournalMax * 2
                    ReDim Preserve sJournalLc(iJournalMax), iJournalLcLessPtr(iJournalMax), iJournalLcMorePtr(iJournalMax), sJournalJif(iJournalMax)
                End If
                sJournalNameLc = s_JournalNameLcStandardised(sCols(iFLD_JOURNAL))
                iJournalPtr = i_GetTriePositionForString(sJournalNameLc, sJournalLc, iJournalLcLessPtr, iJournalLcMorePtr, iJournalLcCount, False)
                ' The JIF is set when the returned position equals the count, which holds for a
                ' name just added. It also holds for the most recently added name appearing again,
                ' so that repeat overwrites its JIF, while repeats of older names keep the first
                ' value.
                If iJournalPtr = iJournalLcCount Then
                    sJournalJif(iJournalPtr) = sCols(iFLD_JIF)
                End If
            End If
            sLine = srJournalJifs.ReadLine
        End While
        srJournalJifs.Close()

    End Sub

    ''' <summary>
    ''' Returns the file name without extension, cut to iChars characters; shorter names are
    ''' returned whole, e.g. "2014" for iChars 4 from "2014_ScopusResults.txt".
    ''' </summary>
    Public Function s_FirstNCharsOfFilename(ByRef sFilename As String, ByVal iChars As Integer) As String

        Dim sFirstNChars, sFileName0 As String

        sFileName0 = s_FileNameOfFileWithoutExtension(sFilename)
        If sFileName0.Length <= iChars Then
            sFirstNChars = sFileName0
        Else
            sFirstNChars = sFileName0.Substring(0, iChars)
        End If
        Return sFirstNChars

    End Function

    ''' <summary>
    ''' Rewrites one results file in place, replacing column 6 with the JIF from the local trie or
    ''' else from the global trie. Each data row gets a log line marked "l", "g" or "u" for local,
    ''' global or unmatched. The file is renamed to a backup, read from there, and written to the
    ''' original path.
    ''' </summary>
    Private Sub JifsReplaceJifsInOneField(ByRef sJournalLc() As String, ByRef iJournalLcLessPtr() As Integer, ByRef iJournalLcMorePtr() As Integer, ByVal sJournalJif() As String, ByRef iJournalCount As Integer, ByRef sGlobalJournalLc() As String, ByRef iGlobalJournalLcLessPtr() As Integer, ByRef iGlobalJournalLcMorePtr() As Integer, ByRef sGlobalJournalJif() As String, ByRef iGlobalJournalLcCount As Integer, ByRef sScopusApiNarrowFieldFile As String, ByRef sYear As String, ByRef swLog As StreamWriter)

        Const iFLD_JIF As Integer = 6
        Const iFLD_JOURNAL As Integer = 2
        Dim iFLD_MINNUMBER As Integer = Max(iFLD_JIF, iFLD_JOURNAL)
        Dim sCols() As String
        Dim sLine As String
        Dim iJournalPtr, iGlobalJournalPtr As Integer

        Dim sScopusApiNarrowFieldFileSaved As String = s_FilenameNewEnding(sScopusApiNarrowFieldFile, ".bak")
        ' File.Move throws if the backup name already exists, so a leftover backup from an earlier
        ' run stops this file.
        File.Move(sScopusApiNarrowFieldFile, sScopusApiNarrowFieldFileSaved)
        Dim srJournalJifs As New StreamReader(sScopusApiNarrowFieldFileSaved)
        Dim swJournalJifsRevised As New StreamWriter(sScopusApiNarrowFieldFile)
        sLine = srJournalJifs.ReadLine
        ' The header line is copied unchanged.
        If sLine IsNot Nothing Then
            swJournalJifsRevised.WriteLine(sLine)
            sLine = srJournalJifs.ReadLine
        End If
        While sLine IsNot Nothing
            sCols = Split(sLine, vbTab)
            If UBound(sCols) >= iFLD_MINNUMBER Then
                ' The standardised name replaces the original journal text in the rewritten row as
                ' well as being used as the lookup key.
                sCols(iFLD_JOURNAL) = s_JournalNameLcStandardised(sCols(iFLD_JOURNAL))
                ' Called with True here, unlike the readers; only a positive position is treated
                ' as a match.
                iJournalPtr = i_GetTriePositionForString(sCols(iFLD_JOURNAL), sJournalLc, iJournalLcLessPtr, iJournalLcMorePtr, iJournalCount, True)
                If iJournalPtr > 0 Then
                    ' Log columns: year label, document ID without its "SCOPUS_ID:" prefix, old
                    ' JIF, new JIF, source flag.
                    swLog.WriteLine(sYear & vbTab & sCols(0).Replace("SCOPUS_ID:", "") & vbTab & sCols(iFLD_JIF) & vbTab & sJournalJif(iJournalPtr) & vbTab & "l")
                    sCols(iFLD_JIF) = sJournalJif(iJournalPtr)
                Else
                    iGlobalJournalPtr = i_GetTriePositionForString(sCols(iFLD_JOURNAL), sGlobalJournalLc, iGlobalJournalLcLessPtr, iGlobalJournalLcMorePtr, iGlobalJournalLcCount, True)
                    If iGlobalJournalPtr > 0 Then
                        swLog.WriteLine(sYear & vbTab & sCols(0).Replace("SCOPUS_ID:", "") & vbTab & sCols(iFLD_JIF) & vbTab & sGlobalJournalJif(iGlobalJournalPtr) & vbTab & "g")
                        sCols(iFLD_JIF) = sGlobalJournalJif(iGlobalJournalPtr)
                    Else
                        ' Unmatched rows keep their old JIF; the log shows the first four
                        ' characters of the file name and the journal key in place of a new JIF.
                        swLog.WriteLine(sYear & vbTab & sCols(0).Replace("SCOPUS_ID:", "") & vbTab & sCols(iFLD_JIF) & vbTab & s_FirstNCharsOfFilename(sScopusApiNarrowFieldFile, 4) & ":" & sCols(iFLD_JOURNAL) & vbTab & "u")
                    End If
                End If
            End If
            ' Every line after the header is written, including rows too short to parse, so the
            ' row count is preserved.
            WriteArrayToTabSeparatedFile(sCols, swJournalJifsRevised)
            sLine = srJournalJifs.ReadLine
        End While
        srJournalJifs.Close()
        swJournalJifsRevised.Close()

        System.Windows.Forms.Application.DoEvents()
        ' The backup is deleted only after the rewritten file is confirmed to exist.
        If File.Exists(sScopusApiNarrowFieldFile) Then File.Delete(sScopusApiNarrowFieldFileSaved)

    End Sub

    ''' <summary>
    ''' Summarises this folder, then recurses depth-first into each subfolder. The summary is
    ''' written to the folder path plus " prob4percentiles.txt", so it sits beside the folder rather
    ''' than inside it; e.g. folder "D:\runs\a" gives "D:\runs\a prob4percentiles.txt".
    ''' </summary>
    Public Sub ScopusApiSummarisePredictionProbabilitiesAllFilesAndSubfolders(ByRef sScopusDocumentProbabilityFolderInclSubfolders As String, ByRef frmSearch As Search)

        Dim sScopusDocumentProbabilityFolderSubfolders() As String

        ScopusApiSummarisePredictionProbabilitiesAllFiles(sScopusDocumentProbabilityFolderInclSubfolders, sScopusDocumentProbabilityFolderInclSubfolders & " prob4percentiles.txt", frmSearch)
        frmSearch.Text = sScopusDocumentProbabilityFolderInclSubfolders
        System.Windows.Forms.Application.DoEvents()
        sScopusDocumentProbabilityFolderSubfolders = Directory.GetDirectories(sScopusDocumentProbabilityFolderInclSubfolders)
        If UBound(sScopusDocumentProbabilityFolderSubfolders) < 0 Then Exit Sub
        For c As Integer = 0 To UBound(sScopusDocumentProbabilityFolderSubfolders)
            ScopusApiSummarisePredictionProbabilitiesAllFilesAndSubfolders(sScopusDocumentProbabilityFolderSubfolders(c), frmSearch)
        Next

    End Sub

    ''' <summary>
    ''' Groups the prediction files of one folder by method, years, UoA or panel, trainset size and
    ''' feature count, and writes one summary line per group to sSaveFile.
    ''' </summary>
    Private Sub ScopusApiSummarisePredictionProbabilitiesAllFiles(ByRef sScopusDocumentProbabilityFolder As String, ByRef sSaveFile As String, ByRef frmSearch As Search)

        Dim sDocProbFiles() As String = Directory.GetFiles(sScopusDocumentProbabilityFolder, "*_DocProbPred.txt")
        Dim sMethods(), sYears(), sUoAOrPanels() As String
        Dim iIndexes(), iTrainsetSizes(), iFeatures(), iIterations() As Integer
        Dim iFirstPerformanceRow, iLastRow As Integer
        Dim swOut As StreamWriter

        ' UBound <= 0 means zero or one file, so the log-probability pattern is tried. A folder
        ' still holding fewer than two matching files is skipped and gets no summary file.
        If UBound(sDocProbFiles) <= 0 Then sDocProbFiles = Directory.GetFiles(sScopusDocumentProbabilityFolder, "*_DocLogProbPred.txt")
        If UBound(sDocProbFiles) <= 0 Then Exit Sub

        ReDim sMethods(UBound(sDocProbFiles)), sYears(UBound(sDocProbFiles)), sUoAOrPanels(UBound(sDocProbFiles))
        ReDim iIndexes(UBound(sDocProbFiles)), iTrainsetSizes(UBound(sDocProbFiles)), iFeatures(UBound(sDocProbFiles)), iIterations(UBound(sDocProbFiles))
        For c As Integer = 0 To UBound(sDocProbFiles)
            ' Parsed values stay at each file's original position; iIndexes maps sorted order back
            ' to those positions.
            RutraFilenameExtractInfo(sDocProbFiles(c), sMethods(c), sYears(c), sUoAOrPanels(c), iTrainsetSizes(c), iFeatures(c), iIterations(c))
            iIndexes(c) = c
        Next
        ' Ordered by file name, so the grouping below depends on files with equal parameters
        ' sorting next to each other.
        QuickSortStringsViaIndex(sDocProbFiles, iIndexes, 0, UBound(sDocProbFiles))
        LookBusyAgain(sScopusDocumentProbabilityFolder, frmSearch, 0, 0)

        swOut = New StreamWriter(sSaveFile)
        swOut.WriteLine("File (e.g.)" & vbTab & "Method" & vbTab & "Years" & vbTab & "UoAOrPanel" & vbTab & "TrainsetSize" & vbTab & "Features" & vbTab & "Files" & vbTab & "80% accuracy articles" & vbTab & "85% accuracy articles" & vbTab & "90% accuracy articles" & vbTab & "95% accuracy articles")

        For iLastRow = 0 To UBound(sDocProbFiles)
            ' A group ends at the last file or where the next sorted file differs in any compared
            ' value. The iteration number is not compared, so all iterations of one setting are
            ' pooled; e.g. sorted files with iterations 1 and 2 of one setting followed by a
            ' different method form groups [0,1] and [2].
            If iLastRow = UBound(sDocProbFiles) OrElse sMethods(iIndexes(iLastRow)) <> sMethods(iIndexes(iLastRow + 1)) OrElse sYears(iIndexes(iLastRow)) <> sYears(iIndexes(iLastRow + 1)) OrElse sUoAOrPanels(iIndexes(iLastRow)) <> sUoAOrPanels(iIndexes(iLastRow + 1)) OrElse iTrainsetSizes(iIndexes(iLastRow)) <> iTrainsetSizes(iIndexes(iLastRow + 1)) OrElse iFeatures(iIndexes(iLastRow)) <> iFeatures(iIndexes(iLastRow + 1)) Then
                ScopusApiAccuracyVsDocumentClassProbabilitiesForMultipleIterationsWithSameParameters(sScopusDocumentProbabilityFolder, sDocProbFiles, iIndexes, iFirstPerformanceRow, iLastRow, sMethods(iIndexes(iLastRow)), sYears(iIndexes(iLastRow)), sUoAOrPanels(iIndexes(iLastRow)), iTrainsetSizes(iIndexes(iLastRow)), iFeatures(iIndexes(iLastRow)), swOut)
                LookBusyAgain(sDocProbFiles(iIndexes(iLastRow)), frmSearch, iLastRow, UBound(sDocProbFiles))
                ' iFirstPerformanceRow starts at zero and then points just past the group that was
                ' written.
                iFirstPerformanceRow = iLastRow + 1
            End If
        Next

        swOut.Close()

    End Sub

    ''' <summary>
    ''' Processes the sorted positions iFirstFile to iLastFile as one parameter group. It writes a
    ''' summary line holding, for each accuracy threshold from 0.80 to 0.95, a figure across the
    ''' group's files from the per-file article counts. It also writes per-document and per-percent
    ''' detail files named after the group's first file.
    ''' </summary>
    Private Sub ScopusApiAccuracyVsDocumentClassProbabilitiesForMultipleIterationsWithSameParameters(ByRef sScopusDocumentProbabilityFolder As String, ByRef sFiles() As String, ByRef iIndex() As Integer, ByVal iFirstFile As Integer, ByVal iLastFile As Integer, ByRef sMethod As String, ByRef sYears As String, ByRef sUoAOrPanel As String, ByVal iTrainsetSize As Integer, ByVal iFeatures As Integer, ByRef swOut As StreamWriter)

        Const ciArray As Integer = 100000
        Dim iCorrectPredictionByNumberOfArticles(ciArray), iArticlesInClass(ciArray), iIteration, iMaxDocuments, iAllFilesMaxDocuments As Integer
        Dim fJoinedProportions(3, ciArray) As Double
        Dim iFiles As Integer
        Dim iNArticlesAboveThreshold(,) As Integer
        Dim fCorrectPredictionByNumberOfArticlesSorted() As Double
        Dim sCorrectPredictionByNumberOfArticlesFile, sCorrectPredictionByPercentilesFile As String
        Const iARTS80PERC As Integer = 0
        Const iARTS85PERC As Integer = 1
        Const iARTS90PERC As Integer = 2
        Const iARTS95PERC As Integer = 3

        iFiles = iLastFile - iFirstFile + 1
        ' Indexed by the original file position and holds that file's document count from
        ' ReadDocumentClassProbabilities.
        Dim iDocsCategoryKey(UBound(sFiles)) As Integer
        ' One row per file in the group, addressed as iIteration - iFirstFile, with up to ciArray
        ' document positions.
        Dim fAllFilesClassificationProbabilities(iFiles, ciArray) As Double
        Dim fCorrectPredictionThresholds(UBound(sFiles), 1000) As Double
        For iIteration = iFirstFile To iLastFile

            ReadDocumentClassProbabilities(sFiles(iIndex(iIteration)), iCorrectPredictionByNumberOfArticles, iArticlesInClass, fJoinedProportions, iMaxDocuments, ciArray, fAllFilesClassificationProbabilities, iFiles)
            System.Windows.Forms.Application.DoEvents()
            iDocsCategoryKey(iIndex(iIteration)) = iMaxDocuments
            If iMaxDocuments > iAllFilesMaxDocuments Then iAllFilesMaxDocuments = iMaxDocuments
            ' Each file fills its own row, so files in the group do not overwrite each other's
            ' results.
            CalculateDocumentClassProbabilitiesByThreshold(iIteration - iFirstFile, iCorrectPredictionByNumberOfArticles, iArticlesInClass, fJoinedProportions, iMaxDocuments, fAllFilesClassificationProbabilities, fCorrectPredictionThresholds)

        Next

        ' Rows run from 0 to the group size, one more than used; the column summary below reads
        ' only rows 0 to iLastFile - iFirstFile.
        ReDim iNArticlesAboveThreshold(iLastFile - iFirstFile + 1, 3), fCorrectPredictionByNumberOfArticlesSorted(3)
        For iIteration = iFirstFile To iLastFile
            ' Each count is the highest document position whose stored value reaches the
            ' threshold, bounded by that file's own document count.
            iNArticlesAboveThreshold(iIteration - iFirstFile, iARTS80PERC) = i_NumberOfArticlesPredictedWithProbabilityAboveThreshold(fAllFilesClassificationProbabilities, iIteration - iFirstFile, iDocsCategoryKey(iIndex(iIteration)), 0.8)
            iNArticlesAboveThreshold(iIteration - iFirstFile, iARTS85PERC) = i_NumberOfArticlesPredictedWithProbabilityAboveThreshold(fAllFilesClassificationProbabilities, iIteration - iFirstFile, iDocsCategoryKey(iIndex(iIteration)), 0.85)
            iNArticlesAboveThreshold(iIteration - iFirstFile, iARTS90PERC) = i_NumberOfArticlesPredictedWithProbabilityAboveThreshold(fAllFilesClassificationProbabilities, iIteration - iFirstFile, iDocsCategoryKey(iIndex(iIteration)), 0.9)
            iNArticlesAboveThreshold(iIteration - iFirstFile, iARTS95PERC) = i_NumberOfArticlesPredictedWithProbabilityAboveThreshold(fAllFilesClassificationProbabilities, iIteration - iFirstFile, iDocsCategoryKey(iIndex(iIteration)), 0.95)
        Next

        For iIteration = iARTS80PERC To iARTS95PERC
            ' Each threshold column is reduced to one figure over the group's rows for the summary
            ' line.
            fCorrectPredictionByNumberOfArticlesSorted(iIteration) = f_SampleMeanIntByCol(iNArticlesAboveThreshold, iIteration, 0, iLastFile - iFirstFile, -1)
        Next

        'Write Summary line
        swOut.WriteLine(sFiles(iIndex(iFirstFile)) & vbTab & sMethod & vbTab & sYears & vbTab & sUoAOrPanel & vbTab & iTrainsetSize & vbTab & iFeatures _
                    & vbTab & iLastFile - iFirstFile + 1 _
                    & vbTab & Format(fCorrectPredictionByNumberOfArticlesSorted(iARTS80PERC), "0.00") _
                    & vbTab & Format(fCorrectPredictionByNumberOfArticlesSorted(iARTS85PERC), "0.00") _
                    & vbTab & Format(fCorrectPredictionByNumberOfArticlesSorted(iARTS90PERC), "0.00") _
                    & vbTab & Format(fCorrectPredictionByNumberOfArticlesSorted(iARTS95PERC), "0.00") _
                    )

        ' Both detail files take their names from the group's first file, so each group gets its
        ' own pair.
        sCorrectPredictionByNumberOfArticlesFile = s_FilenameNewEnding(sFiles(iIndex(iFirstFile)), " PredVsAccuracyByDoc.txt")
        SaveScopusApiAccuracyVsDocumentClassProbabilitiesByDocIndexed(sFiles, iIndex, iFirstFile, iLastFile, iDocsCategoryKey, iAllFilesMaxDocuments, fAllFilesClassificationProbabilities, 100, sCorrectPredictionByNumberOfArticlesFile)
        sCorrectPredictionByPercentilesFile = s_FilenameNewEnding(sFiles(iIndex(iFirstFile)), " PredVsAccuracyByPercent.txt")
        SaveScopusApiAccuracyVsDocumentClassProbabilitiesByPercentIndexed(sFiles, iIndex, iFirstFile, iLastFile, iDocsCategoryKey, fCorrectPredictionThresholds, 100, sCorrectPredictionByPercentilesFile)

    End Sub

    ''' <summary>
    ''' Scans row iFile from position iDocCount down to 0 and returns the first position whose value
    ''' is at least fProportionCorrect. E.g. values 1.0, 0.9, 0.85, 0.7 at positions 0 to 3, with
    ''' iDocCount 3 and threshold 0.85, give 2. If no position qualifies, the function ends without
    ''' assigning a result and returns 0, the same as a match at position 0.
    ''' </summary>
    Public Function i_NumberOfArticlesPredictedWithProbabilityAboveThreshold(ByRef fCorrectPredictionByNumberOfArticlesNotIndexed(,) As Double, ByRef iFile As Integer, ByRef iDocCount As Integer, ByRef fProportionCorrect As Double) As Integer

        Dim iThreshold As Integer

        For iThreshold = iDocCount To 0 Step -1
            If fCorrectPredictionByNumberOfArticlesNotIndexed(iFile, iThreshold) >= fProportionCorrect Then
                Return iThreshold
            End If
        Next

    End Function

    ''' <summary>
    ''' Parses names shaped like "prefix-UoA-Years_Method trN ftN itN@rest", searching for each
    ''' marker after the previous one. Any missing marker blanks the outputs; sYears is not assigned
    ''' on those paths.
    ''' </summary>
    Private Sub RutraFilenameExtractInfo(ByRef sFilename As String, ByRef sMethod As String, ByRef sYears As String, ByRef sUoAOrPanel As String, ByRef iTrainsetSize As Integer, ByRef iFeatures As Integer, ByRef iIteration As Integer)

        'cannot, however, assume that this is the same trainset size from file to file (some files may have had trainset size forced upwards: could get trainset size here)

        Dim sFileNamePart As String = s_FileNameOfFileWithoutExtension(sFilename)
        Dim iHyphen1Pos As Integer = sFileNamePart.IndexOf("-")
        Dim iHyphen2Pos As Integer
        Dim iUnderscorePos As Integer
        Dim iTrSPercentPos As Integer
        Dim iTrSSCPos As Integer
        Dim iItPos As Integer
        Dim iAtPos As Integer
        Dim sTrainSetSize As String

        ' First hyphen; the text before it is not used.
        If iHyphen1Pos < 0 Then
            sMethod = "" : sUoAOrPanel = "" : iTrainsetSize = 0 : iFeatures = 0 : iIteration = 0
            Exit Sub
        Else
            iHyphen2Pos = sFileNamePart.IndexOf("-", iHyphen1Pos + 1)
            If iHyphen2Pos < 0 Then
                sMethod = "" : sUoAOrPanel = "" : iTrainsetSize = 0 : iFeatures = 0 : iIteration = 0
                Exit Sub
            Else
                iUnderscorePos = sFileNamePart.IndexOf("_", iHyphen2Pos + 1)
                If iUnderscorePos < 0 Then
                    sMethod = "" : sUoAOrPanel = "" : iTrainsetSize = 0 : iFeatures = 0 : iIteration = 0
                    Exit Sub
                Else
                    ' " tr", " ft" and " it" are three characters long, which is why the number
                    ' substrings below start three characters after each marker.
                    iTrSPercentPos = sFileNamePart.IndexOf(" tr", iUnderscorePos + 1)
                    If iTrSPercentPos < 0 Then
                        sMethod = "" : sUoAOrPanel = "" : iTrainsetSize = 0 : iFeatures = 0 : iIteration = 0
                        Exit Sub
                    Else
                        iTrSSCPos = sFileNamePart.IndexOf(" ft", iTrSPercentPos + 1)
                        If iTrSSCPos < 0 Then
                            sMethod = "" : sUoAOrPanel = "" : iTrainsetSize = 0 : iFeatures = 0 : iIteration = 0
                            Exit Sub
                        Else
                            iItPos = sFileNamePart.IndexOf(" it", iTrSSCPos + 1)
                            If iItPos < 0 Then
                                sMethod = "" : sUoAOrPanel = "" : iTrainsetSize = 0 : iFeatures = 0 : iIteration = 0
                                Exit Sub
                            Else
                                iAtPos = sFileNamePart.IndexOf("@", iItPos + 1)
                                If iAtPos < 0 Then
                                    sMethod = "" : sUoAOrPanel = "" : iTrainsetSize = 0 : iFeatures = 0 : iIteration = 0
                                    Exit Sub
                                Else
                                    ' E.g. "x-UoA3-2014_svm tr50 ft1000 it2@a" gives UoA "UoA3",
                                    ' years "2014", method "svm", trainset 50, features 1000,
                                    ' iteration 2; Val reads each leading number.
                                    sUoAOrPanel = sFileNamePart.Substring(iHyphen1Pos + 1, iHyphen2Pos - iHyphen1Pos - 1)
                                    sYears = sFileNamePart.Substring(iHyphen2Pos + 1, iUnderscorePos - iHyphen2Pos - 1)
                                    sMethod = sFileNamePart.Substring(iUnderscorePos + 1, iTrSPercentPos - iUnderscorePos - 1)
                                    sTrainSetSize = sFileNamePart.Substring(iTrSPercentPos + 3, iTrSSCPos - iTrSPercentPos - 3)
                                    iTrainsetSize = Val(sTrainSetSize)
                                    iFeatures = Val(sFileNamePart.Substring(iTrSSCPos + 3, iItPos - iTrSSCPos - 3))
                                    iIteration = Val(sFileNamePart.Substring(iItPos + 3, iAtPos - iItPos - 3))
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs the by-method accuracy pass on this folder, then recurses depth-first into each
    ''' subfolder.
    ''' </summary>
    Public Sub ScopusApiAccuracyVsDocumentClassProbabilitiesAllFilesAndSubfolders(ByRef sScopusDocumentProbabilityFolderInclSubfolders As String, ByRef frmSearch As Search)

        Dim sScopusDocumentProbabilityFolderSubfolders() As String

        ScopusApiAccuracyVsDocumentClassProbabilitiesAllFiles(sScopusDocumentProbabilityFolderInclSubfolders, frmSearch)
        frmSearch.Text = sScopusDocumentProbabilityFolderInclSubfolders
        System.Windows.Forms.Application.DoEvents()
        sScopusDocumentProbabilityFolderSubfolders = Directory.GetDirectories(sScopusDocumentProbabilityFolderInclSubfolders)
        If UBound(sScopusDocumentProbabilityFolderSubfolders) < 0 Then Exit Sub
        For c As Integer = 0 To UBound(sScopusDocumentProbabilityFolderSubfolders)
            ScopusApiAccuracyVsDocumentClassProbabilitiesAllFilesAndSubfolders(sScopusDocumentProbabilityFolderSubfolders(c), frmSearch)
        Next

    End Sub

    ''' <summary>
    ''' Returns the text between the first underscore and the next space, e.g. "svm" from
    ''' "UoA3-2014_svm tr50". It returns "" if there is no underscore, the underscore is last, or no
    ''' space follows it.
    ''' </summary>
    Private Function s_ScopusAiAlgorithmFromFilename(ByRef sScopusAiResultsFile As String) As String

        Dim sFileNamePart As String = s_FileNameOfFileWithoutExtension(sScopusAiResultsFile)
        Dim iUnderscorePos As Integer = sFileNamePart.IndexOf("_")

        If iUnderscorePos < 0 Or iUnderscorePos >= sFileNamePart.Length - 1 Then
            Return ""
        Else
            'assume underscore is not the final character in the filename
            Dim iSpacePos As Integer = sFileNamePart.IndexOf(" ", iUnderscorePos + 1)
            If iSpacePos < 0 Then Return ""
            Return sFileNamePart.Substring(iUnderscorePos + 1, iSpacePos - iUnderscorePos - 1)
        End If

    End Function

    ''' <summary>
    ''' Returns the text before the first underscore. The whole name is returned when there is no
    ''' underscore or it is the first character, e.g. "_svm" stays "_svm".
    ''' </summary>
    Private Function s_ScopusAiFieldNameFromFilename(ByRef sScopusAiResultsFile As String) As String

        Dim sFileNamePart As String = s_FileNameOfFileWithoutExtension(sScopusAiResultsFile)
        Dim iUnderscorePos As Integer = sFileNamePart.IndexOf("_")

        If iUnderscorePos <= 0 Then
            Return sFileNamePart
        Else
            Return sFileNamePart.Substring(0, iUnderscorePos)
        End If

    End Function

    ''' <summary>
    ''' Splits one folder's prediction files into runs sharing the algorithm name from
    ''' s_ScopusAiAlgorithmFromFilename. Each run's files are sorted by name and processed together.
    ''' As above, fewer than two matching files means the folder is skipped.
    ''' </summary>
    Private Sub ScopusApiAccuracyVsDocumentClassProbabilitiesAllFiles(ByRef sScopusDocumentProbabilityFolder As String, ByRef frmSearch As Search)

        Dim sDocProbFiles() As String = Directory.GetFiles(sScopusDocumentProbabilityFolder, "*_DocProbPred.txt")
        Dim sMethods() As String
        Dim iIndexes(), iCountSameMethod() As Integer

        If UBound(sDocProbFiles) <= 0 Then sDocProbFiles = Directory.GetFiles(sScopusDocumentProbabilityFolder, "*_DocLogProbPred.txt")
        If UBound(sDocProbFiles) <= 0 Then Exit Sub

        ReDim sMethods(UBound(sDocProbFiles)), iIndexes(UBound(sDocProbFiles)), iCountSameMethod(UBound(sDocProbFiles))
        For c As Integer = 0 To UBound(sDocProbFiles)
            sMethods(c) = s_ScopusAiAlgorithmFromFilename(sDocProbFiles(c))
            iIndexes(c) = c
        Next
        ' After this the code reads sMethods through iIndexes as ordered, so equal methods occupy
        ' consecutive positions.
        QuickSortStringsViaIndex(sMethods, iIndexes, 0, UBound(sDocProbFiles))
        LookBusyAgain(sScopusDocumentProbabilityFolder, frmSearch, 0, 0)

        ' Counting from the end gives each position the length of its run from there onward. E.g.
        ' ordered methods a, a, b give counts 2, 1, 1, so the first position of each run holds the
        ' run's full length.
        iCountSameMethod(iIndexes(UBound(sDocProbFiles))) = 1
        For c As Integer = UBound(sDocProbFiles) - 1 To 0 Step -1
            If sMethods(iIndexes(c)) = sMethods(iIndexes(c + 1)) Then
                iCountSameMethod(iIndexes(c)) = iCountSameMethod(iIndexes(c + 1)) + 1
            Else
                iCountSameMethod(iIndexes(c)) = 1
            End If
        Next

        Dim sFiles() As String
        For c As Integer = 0 To UBound(sDocProbFiles)
            ' Only the first position of each run starts work; later positions of the run are
            ' covered by the copy below.
            If c = 0 OrElse sMethods(iIndexes(c)) <> sMethods(iIndexes(c - 1)) Then
                ReDim sFiles(iCountSameMethod(iIndexes(c)) - 1)
                LookBusyAgain(sMethods(iIndexes(c)) & " " & sScopusDocumentProbabilityFolder, frmSearch, 0, 0)
                For i As Integer = 0 To iCountSameMethod(iIndexes(c)) - 1
                    ' Copies the run's files from consecutive ordered positions starting at c.
                    sFiles(i) = sDocProbFiles(iIndexes(c + i))
                Next
                QuickSortStrings(sFiles, 0, UBound(sFiles), 0)
                ScopusApiAccuracyVsDocumentClassProbabilitiesSelectedFiles(sScopusDocumentProbabilityFolder, sFiles, sMethods(iIndexes(c)), frmSearch)
                System.Windows.Forms.Application.DoEvents()
            End If
        Next

    End Sub

End Module
