' Links classifier prediction files to Scopus IDs and to full Scopus or Rutra result records. It
' also scores libsvm terms by chi-square across classes and builds journal JIF tables from a
' chosen year folder. Related files are paired by the root that s_ScopusAiRootFilename takes from
' each name, so a predictions file, its *_ScopusIDs.txt list and its *ScopusResults.txt file must
' share that root. Matching runs in two steps: IDs are joined onto predictions by row number into
' an ...Ids.txt file, then that file is joined with full records by reversed Scopus ID through a
' trie into ...Scop.txt. Static warning flags keep a declined warning off for the rest of the run,
' and several failures stop the whole application with End.
Partial Module WoSandScopus

    ''' <summary>
    ''' Counts, in one pass, how many lines of each class contain each term with a positive value.
    ''' It then scores every term with f_ChiSqClasses, orders the terms by score and writes term ID,
    ''' key name, score and per-class counts. Term IDs index iX directly, so they are expected to
    ''' stay within the key file's line count.
    ''' </summary>
    Private Sub ScopusApiAiCalculateChisquareForLibsvmFile(ByRef sLibsvmFile As String, ByRef sLibsvmKeyFile As String, ByVal iQuantiles As Integer, ByRef sChisqFile As String)
        'Calculates ChiSq for a libsvm (IR-style) data file (where the first value is the Y value)
        Dim iTermsMax As Integer = i_CountLinesInFile(sLibsvmKeyFile) + 1
        ' Work starts only when the key file has at least two lines, so iTermsMax is 3 or more.
        If iTermsMax < 3 Then Exit Sub
        Dim iClassTotal() As Integer = New Integer(iQuantiles) {}

        Dim sKey(iTermsMax) As String
        Dim iX(iQuantiles, iTermsMax) As Integer '[quantile, termid]
        Dim i As Integer, iTerm As Integer, iClass As Integer, iTopicCount As Integer
        Dim sr As New System.IO.StreamReader(sLibsvmFile)
        ' iTopicCount becomes the highest term ID seen in the data, and this sets the range that
        ' is scored and written, not the key file's size.
        iTopicCount = 0
        Dim sLine As String = sr.ReadLine()
        Dim sLine_Split() As String

        Dim sLineSplit() As String

        While Not sLine Is Nothing
            sLine_Split = sLine.Split(" ")
            ' Lines with nothing after the class value are skipped.
            If UBound(sLine_Split) < 1 Then
            Else

                ' A label outside 0..iQuantiles drops the whole line. Class 0 lines are counted in
                ' iClassTotal(0), but scoring and output use only classes 1 to iQuantiles.
                iClass = Val(sLine_Split(0))
                If iClass >= 0 AndAlso iClass <= iQuantiles Then
                    iClassTotal(iClass) += 1
                    For i = 1 To UBound(sLine_Split)
                        sLineSplit = sLine_Split(i).Split(":")
                        ' Only "term:value" pairs count. A term with value 0 still raises
                        ' iTopicCount but adds nothing to iX. Example: "1 5:1 9:0" adds 1 to
                        ' iX(1,5) and makes iTopicCount at least 9.
                        If UBound(sLineSplit) = 1 Then
                            iTerm = Val(sLineSplit(0))
                            Dim iTest As Integer = Val(sLineSplit(1))
                            If iTerm > iTopicCount Then iTopicCount = iTerm
                            If iTest > 0 Then iX(iClass, iTerm) += 1
                        End If
                    Next i
                End If
            End If
            sLine = sr.ReadLine()
        End While
        sr.Close()
        ' Lets the form repaint between the two file passes.
        Application.DoEvents()

        Dim dChiSq(iTopicCount) As Double
        Dim iTopicRank(iTopicCount) As Integer
        ' iTopicRank starts as the identity, so after sorting it lists term IDs in score order
        ' while dChiSq stays indexed by term ID, as the output reads dChiSq(iTopicRank(i)).
        For i = 1 To iTopicCount
            dChiSq(i) = f_ChiSqClasses(i, iX, iClassTotal, iQuantiles)
            iTopicRank(i) = i
        Next i
        Call QuickSortDoubleViaIndex(dChiSq, iTopicRank, 1, iTopicCount)

        ' Key lines are "id<tab>term"; lines with another field count or an id above iTopicCount
        ' are ignored, and a term without a key line gets an empty name.
        sr = New System.IO.StreamReader(sLibsvmKeyFile)
        sLine = sr.ReadLine()
        Dim sLineTabs() As String
        While Not sLine Is Nothing
            sLineTabs = sLine.Split(vbTab)
            If UBound(sLineTabs) = 1 Then
                iTerm = Val(sLineTabs(0))
                If iTerm >= 0 AndAlso iTerm <= iTopicCount Then sKey(iTerm) = sLineTabs(1)
            End If

            sLine = sr.ReadLine()
        End While
        sr.Close()

        Dim sw As New System.IO.StreamWriter(sChisqFile)
        ' A header row comes first, then an "All" row giving each class's line count, which are
        ' the denominators f_ChiSqClasses uses.
        sw.Write("ID" & vbTab & "Term" & vbTab & "Chisq")
        For i = 1 To iQuantiles
            sw.Write(vbTab & i)
        Next i
        sw.WriteLine()
        sw.Write("All" & vbTab & "NA" & vbTab & "NA")
        For i = 1 To iQuantiles
            sw.Write(vbTab & iClassTotal(i))
        Next i
        sw.WriteLine()

        ' Walks the sorted index from its last entry backwards, so the last-ranked term is written
        ' first.
        For i = iTopicCount To 1 Step -1
            sw.Write(iTopicRank(i) & vbTab & sKey(iTopicRank(i)) & vbTab & Format(dChiSq(iTopicRank(i)), "0.0"))
            For iClass = 1 To iQuantiles
                sw.Write(vbTab & iX(iClass, iTopicRank(i)))
            Next iClass
            sw.WriteLine()
        Next i

        sw.Close()
    End Sub

    ''' <summary>
    ''' Builds an iQuantiles-by-2 table for one term: column 1 holds the class lines that contain
    ''' the term, and column 2 holds the class lines without it. Example: class 2 has 40 lines and
    ''' 15 contain term 7, so row 2 is (15, 25). The table goes to f_ChiSqNxM with the bounds 1,
    ''' iQuantiles, 1, 2, and row 0 stays empty.
    ''' </summary>
    Private Function f_ChiSqClasses(ByVal iFeature As Integer, ByRef iQuantileFeatures(,) As Integer, ByRef iClassTotal() As Integer, ByVal iQuantiles As Integer) As Double
        Dim iXchisq(iQuantiles, 2) As Integer
        Dim i As Integer
        For i = 1 To iQuantiles
            iXchisq(i, 1) = iQuantileFeatures(i, iFeature)
            iXchisq(i, 2) = iClassTotal(i) - iXchisq(i, 1)
        Next i
        f_ChiSqClasses = f_ChiSqNxM(iXchisq, 1, iQuantiles, 1, 2)
    End Function

    ''' <summary>
    ''' Handles every *_pred.txt in GetFiles order and updates progress on frmSearch after each
    ''' file. Any single call can end the application when a needed file is missing.
    ''' </summary>
    Public Sub MatchPredictionsWithScopusIdsAndFullScopusFiles_AllFiles(ByRef sPredictionsFolder As String, ByRef sLibsvmScopusIdFolder As String, ByRef sScopusFullFolderWithYearSubfolders As String, ByRef sCombinedFilesFolder As String, ByRef frmSearch As Search)
        Dim sPredictionsFiles() As String = System.IO.Directory.GetFiles(sPredictionsFolder, "*_pred.txt")
        If UBound(sPredictionsFiles) < 0 Then Exit Sub
        For i As Integer = 0 To UBound(sPredictionsFiles)
            MatchPredictionsWithScopusIdsAndFullScopusFiles(sPredictionsFiles(i), sLibsvmScopusIdFolder, sScopusFullFolderWithYearSubfolders, sCombinedFilesFolder)
            LookBusyDoingArray(i, sPredictionsFiles, frmSearch)
        Next i
    End Sub

    ''' <summary>
    ''' Reduces a path to the key that related files share. For names containing
    ''' "Q_Outputs3ScopusDoiOrTitle" it keeps text up to "-2014-18", or else up to "-201" or "-202"
    ''' plus one character. Otherwise it keeps the text before the first underscore, or up to " 20"
    ''' plus one character, or the whole name. Example: "Physics_pred.txt" gives "Physics", and
    ''' "Physics 2019 data.txt" gives "Physics 201". A match at position 0 is ignored because each
    ''' test needs iPos &gt; 0.
    ''' </summary>
    Private Function s_ScopusAiRootFilename(ByRef sFilename As String) As String
        Dim sFileOnly As String = s_FileNameOfFile(sFilename)
        Dim iPos As Integer
        If sFileOnly.IndexOf("Q_Outputs3ScopusDoiOrTitle") >= 0 Then
            iPos = sFileOnly.IndexOf("-2014-18")
            If iPos > 0 Then
                Return sFileOnly.Substring(0, iPos + 8)
            End If
            iPos = sFileOnly.IndexOf("-201")
            If iPos > 0 Then
                Return sFileOnly.Substring(0, iPos + 5)
            End If
            iPos = sFileOnly.IndexOf("-202")
            If iPos > 0 Then
                Return sFileOnly.Substring(0, iPos + 5)
            End If
        End If
        iPos = sFileOnly.IndexOf("_")
        If iPos > 0 Then
            Return sFileOnly.Substring(0, iPos)
        Else
            iPos = sFileOnly.IndexOf(" 20")
            If iPos > 0 Then
                Return sFileOnly.Substring(0, iPos + 4)
            Else
                Return sFileOnly
            End If
        End If
    End Function

    ''' <summary>
    ''' Takes the first *_ScopusIDs.txt whose root equals the predictions root, joins IDs onto the
    ''' predictions, then joins that result with a full results file. The Ids name is the
    ''' predictions name with its extension chopped and "Ids.txt" appended, placed in
    ''' sCombinedFilesFolder, and the Scop name repeats this step with "Scop.txt".
    ''' </summary>
    Public Sub MatchPredictionsWithScopusIdsAndFullScopusFiles(ByRef sPredictionsFile As String, ByRef sLibsvmScopusIdFolder As String, ByRef sScopusFullFolderWithYearSubfolders As String, ByRef sCombinedFilesFolder As String)
        Dim sLibsvmScopusIdFiles() As String = System.IO.Directory.GetFiles(sLibsvmScopusIdFolder, "*_ScopusIDs.txt")
        ' With no ID lists at all, End stops the whole application, not just this file.
        If UBound(sLibsvmScopusIdFiles) < 0 Then
            MsgBox("No ScopusID files (*_ScopusIDs.txt) in Libsvm folder " & sLibsvmScopusIdFolder)
            End
        End If

        Dim sPredictionsRoot As String = s_ScopusAiRootFilename(sPredictionsFile)
        Dim sPredictionsWithIdsFile As String = sCombinedFilesFolder & "\" & s_FileNameOfFile(s_ChopFileNameExtension(sPredictionsFile) & "Ids.txt")
        Dim sPredictionsWidIdsAndScopusFile As String = s_ChopFileNameExtension(sPredictionsWithIdsFile) & "Scop.txt"
        For i As Integer = 0 To UBound(sLibsvmScopusIdFiles)
            If sPredictionsRoot = s_ScopusAiRootFilename(sLibsvmScopusIdFiles(i)) Then
                Call MatchPredictionsWithScopusIds(sPredictionsFile, sLibsvmScopusIdFiles(i), sPredictionsWithIdsFile)
                Call MatchPredictionsAndScopusIdsWithRelevantFullScopusFile(sPredictionsWithIdsFile, sScopusFullFolderWithYearSubfolders, sPredictionsWidIdsAndScopusFile)
                Exit Sub
            End If
        Next
        ' Reached only when no list shares the root, and the file is then left unprocessed.
        MsgBox("Failed to match predictions file" & vbCrLf & sPredictionsFile & vbCrLf & "with files of lists of Scopus IDs (*_ScopusIDs.txt) in Libsvm folder " & vbCrLf & sLibsvmScopusIdFolder, , "MatchPredictionsWithScopusIdsAndFullScopusFiles")
    End Sub

    ''' <summary>
    ''' Searches the given folder first, then each direct subfolder one level down, and takes the
    ''' first *ScopusResults.txt whose root matches. If nothing matches, Yes ends the application
    ''' and No skips this file.
    ''' </summary>
    Public Sub MatchPredictionsAndScopusIdsWithRelevantFullScopusFile(ByRef sPredictionsWidIdsFile As String, ByRef sScopusFullFolderWithYearSubfolders As String, ByRef sPredictionsWidIdsAndScopusFile As String)
        Dim sScopusFullFiles() As String = System.IO.Directory.GetFiles(sScopusFullFolderWithYearSubfolders, "*ScopusResults.txt")
        Dim sPredictionsRoot As String = s_ScopusAiRootFilename(sPredictionsWidIdsFile)
        For i As Integer = 0 To UBound(sScopusFullFiles)
            If sPredictionsRoot = s_ScopusAiRootFilename(sScopusFullFiles(i)) Then
                Call MatchPredictionsAndScopusIdsWithFullScopusOrRutraFile(sPredictionsWidIdsFile, sScopusFullFiles(i), sPredictionsWidIdsAndScopusFile)
                Exit Sub
            End If
        Next i
        Dim sScopusFullFolders() As String = System.IO.Directory.GetDirectories(sScopusFullFolderWithYearSubfolders)
        For iFolder As Integer = 0 To UBound(sScopusFullFolders)
            sScopusFullFiles = System.IO.Directory.GetFiles(sScopusFullFolders(iFolder), "*ScopusResults.txt")

            For i As Integer = 0 To UBound(sScopusFullFiles)
                If sPredictionsRoot = s_ScopusAiRootFilename(sScopusFullFiles(i)) Then
                    Call MatchPredictionsAndScopusIdsWithFullScopusOrRutraFile(sPredictionsWidIdsFile, sScopusFullFiles(i), sPredictionsWidIdsAndScopusFile)
                    Exit Sub
                End If
            Next i
        Next iFolder
        If MsgBox("Failed to match predictions with Scopus IDs file" & vbCrLf & sPredictionsWidIdsFile & vbCrLf & "with files of Scopus records (*ScopusResults.txt) in" & vbCrLf & sScopusFullFolderWithYearSubfolders & vbCrLf & "and subfolders" & vbCrLf & vbCrLf & "Give up?", MsgBoxStyle.YesNo, "MatchPredictionsAndScopusIdsWithRelevantFullScopusFile") = MsgBoxResult.Yes Then End
    End Sub

    ''' <summary>
    ''' Line n of the ID list, counting from 1, is the Scopus ID for the predictions row whose first
    ''' column is n. Each such row is written with its ID prepended, and the header gains a
    ''' "ScopusID" column, so the ID lands in column 0 for the later trie match.
    ''' </summary>
    Public Sub MatchPredictionsWithScopusIds(ByRef sPredictionsFile As String, ByRef sLibsvmScopusIdFile As String, ByRef sPredictionsWithIdsFile As String)
        Static bWarn As Boolean = True
        Dim iIDmax As Integer = i_CountLinesInFile(sLibsvmScopusIdFile)
        If iIDmax < 1 Then Exit Sub
        ' The extra slot holds the Nothing that ends the read loop, and iIDmax is then reset to
        ' the number of lines actually read.
        Dim sID(iIDmax + 1) As String
        Dim i As Integer = 1
        Dim sr As New System.IO.StreamReader(sLibsvmScopusIdFile)
        sID(i) = sr.ReadLine
        While Not sID(i) Is Nothing
            i += 1
            sID(i) = sr.ReadLine
        End While
        sr.Close()
        Application.DoEvents()
        iIDmax = i - 1

        sr = New System.IO.StreamReader(sPredictionsFile)
        Dim sw As New System.IO.StreamWriter(sPredictionsWithIdsFile)
        Dim sLine As String = sr.ReadLine
        If Not sLine Is Nothing Then sw.WriteLine("ScopusID" & vbTab & sLine)
        sLine = sr.ReadLine
        Dim sLineSplit() As String
        Dim iLineNum As Integer
        While Not sLine Is Nothing
            sLineSplit = sLine.Split(vbTab)
            ' Val gives 0 for a non-numeric first field, so header-like rows fall into the error
            ' branch.
            iLineNum = Val(sLineSplit(0))
            If iLineNum > 0 AndAlso iLineNum <= iIDmax Then
                sw.WriteLine(sID(iLineNum) & vbTab & sLine)
            Else
                ' bWarn is Static, so after one warning no later bad row is reported in this run.
                If bWarn Then
                    If sLineSplit(0) = "DocID" Then
                        MsgBox("MatchPredictionsWithScopusIds error: Duplicate records in predictions file" & iLineNum & " 0 or larger than no. of predictions " & iIDmax _
                               & vbCrLf & vbCrLf & sLine _
                               & vbCrLf & vbCrLf & sPredictionsFile _
                               & vbCrLf & vbCrLf & sLibsvmScopusIdFile _
                               & vbCrLf & vbCrLf & sPredictionsWithIdsFile)
                        bWarn = False
                    Else
                        MsgBox("MatchPredictionsWithScopusIds error: ID in predictions file" & iLineNum & " 0 or larger than no. of predictions " & iIDmax _
                               & vbCrLf & vbCrLf & sLine _
                               & vbCrLf & vbCrLf & sPredictionsFile _
                               & vbCrLf & vbCrLf & sLibsvmScopusIdFile _
                               & vbCrLf & vbCrLf & sPredictionsWithIdsFile)
                        bWarn = False
                    End If
                End If
                ' A second "DocID" header means another table follows, and everything from there
                ' on is dropped.
                If sLineSplit(0) = "DocID" Then Exit While
            End If
            sLine = sr.ReadLine
        End While
        sw.Close()
        sr.Close()
    End Sub

    ''' <summary>
    ''' Names with "scopusai" and without "rutra" take the Scopus join, whose output follows the
    ''' full file's row order. Every other name takes the Rutra join, whose output follows the
    ''' predictions file's order.
    ''' </summary>
    Public Sub MatchPredictionsAndScopusIdsWithFullScopusOrRutraFile(ByRef sPredictionsWithIdsInputFile As String, ByRef sScopusResultsFullFile As String, ByRef sScopusFullFileWithPredictions As String)
        Dim iType As Integer = 0
        If sPredictionsWithIdsInputFile.ToLower.IndexOf("scopusai") >= 0 Then iType = 1
        ' This test runs second, so it decides the type whenever both tests set it. A name with
        ' neither takes the Rutra route.
        If sPredictionsWithIdsInputFile.ToLower.IndexOf("rutra") >= 0 OrElse iType = 0 Then iType = 2
        If iType = 0 Then iType = Val(InputBox("What type of files do you have? 1=Scopus, 2=Rutra, 0=cancel", , "2"))
        If iType = 0 Then End
        If iType = 1 Then
            MatchPredictionsAndScopusIdsWithFullScopusFile(sPredictionsWithIdsInputFile, sScopusResultsFullFile, sScopusFullFileWithPredictions)
        Else
            Call MatchPredictionsAndScopusIdsWithFullRutraFile(sPredictionsWithIdsInputFile, sScopusResultsFullFile, sScopusFullFileWithPredictions)
        End If
    End Sub

    ''' <summary>
    ''' Indexes the full results file by reversed Scopus ID from column 0 in a trie. It then streams
    ''' the predictions-with-IDs file and writes each prediction row after its full record. All
    ''' arrays are sized from the full file's line count plus one.
    ''' </summary>
    Public Sub MatchPredictionsAndScopusIdsWithFullRutraFile(ByRef sPredictionsWithIdsInputFile As String, ByRef sRutraScopusResultsFullFile As String, ByRef sRutraScopusFullFileWithPredictions As String)
        Static bWarn As Boolean = True
        Dim iIdPos As Integer = 0
        Dim iIDmax As Integer = i_CountLinesInFile(sRutraScopusResultsFullFile) + 1
        If iIDmax < 1 Then Exit Sub
        Dim sID(iIDmax) As String
        Dim sScopusFullRecord(iIDmax) As String
        Dim iNextTriePos(iIDmax) As Integer
        Dim iChildren(iIDmax) As Integer
        Dim iCount As Integer
        Dim sr As New System.IO.StreamReader(sRutraScopusResultsFullFile)
        Dim sLine As String = sr.ReadLine
        ' Slot 0 keeps the full file's header so it can prefix the predictions header, and the
        ' header is not put in the trie.
        If Not sLine Is Nothing Then
            sScopusFullRecord(0) = sLine
            sLine = sr.ReadLine
        End If
        Dim sLineTabs() As String
        While Not sLine Is Nothing
            sLineTabs = sLine.Split(vbTab)
            ' Rows with fewer than four tab fields are not indexed. The slot returned for the
            ' reversed ID stores the whole row.
            If Not UBound(sLineTabs) < 3 Then
                sScopusFullRecord(i_GetTriePositionForString(s_ScopusIdReverse(sLineTabs(0)), sID, iNextTriePos, iChildren, iCount, False)) = sLine
            End If
            sLine = sr.ReadLine
        End While
        sr.Close()
        Application.DoEvents()

        sr = New System.IO.StreamReader(sPredictionsWithIdsInputFile)
        Dim sw As New System.IO.StreamWriter(sRutraScopusFullFileWithPredictions)
        sLine = sr.ReadLine
        If Not sLine Is Nothing Then
            sw.WriteLine(sScopusFullRecord(0) & vbTab & sLine)
            sLine = sr.ReadLine
        End If
        Dim iPos As Integer
        Dim iNoMatchingScopusIdCounter As Integer = 0
        Dim iMatchingScopusIdCounter As Integer = 0
        While Not sLine Is Nothing
            sLineTabs = sLine.Split(vbTab)
            iPos = i_GetTriePositionForString(s_ScopusIdReverse(sLineTabs(iIdPos)), sID, iNextTriePos, iChildren, iCount, True)
            ' A position above zero counts as a match. Each miss shows its own message box
            ' whatever bWarn is, and only the closing summary can be silenced.
            If iPos > 0 Then
                sw.WriteLine(sScopusFullRecord(iPos) & vbTab & sLine)
                iMatchingScopusIdCounter += 1
            Else
                iNoMatchingScopusIdCounter += 1
                MsgBox("MatchPredictionsAndScopusIdsWithFullRutraFile error: ID in predictions file! Scopus ID" & sLineTabs(0) _
                       & " in" & vbCrLf & sLine & vbCrLf & sPredictionsWithIdsInputFile & vbCrLf & "not found in " & vbCrLf & sPredictionsWithIdsInputFile)
            End If
            sLine = sr.ReadLine
        End While
        sw.Close()
        sr.Close()
        ' iCount comes from the trie after indexing and is shown as the expected number of
        ' matches.
        If iNoMatchingScopusIdCounter > 0 AndAlso bWarn Then
            If MsgBox(iNoMatchingScopusIdCounter & " Scopus IDs in predictions file" & vbCrLf & sRutraScopusResultsFullFile & vbCrLf & "not matching any Scopus IDs in Scopus full results file" & vbCrLf & sRutraScopusFullFileWithPredictions & vbCrLf _
                        & "But expected a single match for each one in the latter file, i.e: " & iCount & vbCrLf _
                        & "Perhaps more than one record in the latter file has the same Scopus ID? Show this warning again?", MsgBoxStyle.YesNo, iMatchingScopusIdCounter & " matches found") = MsgBoxResult.No Then bWarn = False
        End If
    End Sub

    ''' <summary>
    ''' Works the other way round from the Rutra join: the predictions-with-IDs file goes into the
    ''' trie and the full Scopus file is streamed. Output therefore follows the full file's order,
    ''' and full records with no prediction are left out. Here sScopusFullRecord is the trie's key
    ''' array and sID holds the prediction rows by slot.
    ''' </summary>
    Public Sub MatchPredictionsAndScopusIdsWithFullScopusFile(ByRef sPredictionsWithIdsInputFile As String, ByRef sScopusResultsFullFile As String, ByRef sScopusFullFileWithPredictions As String)
        Static bWarn As Boolean = True
        Dim iIdPos As Integer = 0
        Dim iIDmax As Integer = i_CountLinesInFile(sPredictionsWithIdsInputFile) + 1
        If iIDmax < 1 Then Exit Sub
        Dim sID(iIDmax) As String
        Dim sScopusFullRecord(iIDmax) As String
        Dim iNextTriePos(iIDmax) As Integer
        Dim iChildren(iIDmax) As Integer
        Dim iCount As Integer
        Dim sr As New System.IO.StreamReader(sPredictionsWithIdsInputFile)
        Dim sLine As String = sr.ReadLine
        If Not sLine Is Nothing Then
            sID(0) = sLine '1st record is column headers
            sLine = sr.ReadLine
        End If
        Dim sLineTabs() As String
        While Not sLine Is Nothing
            sLineTabs = sLine.Split(vbTab)
            If Not UBound(sLineTabs) < 3 Then
                ' Column 0 holds the ID that MatchPredictionsWithScopusIds prepended, and rows
                ' with fewer than four fields are not indexed.
                sID(i_GetTriePositionForString(s_ScopusIdReverse(sLineTabs(iIdPos)), sScopusFullRecord, iNextTriePos, iChildren, iCount, False)) = sLine
            End If
            sLine = sr.ReadLine
        End While
        sr.Close()
        Application.DoEvents()

        Dim sw As New System.IO.StreamWriter(sScopusFullFileWithPredictions)
        sr = New System.IO.StreamReader(sScopusResultsFullFile)
        sLine = sr.ReadLine
        If Not sLine Is Nothing Then
            ' Each output row is the full record followed by its prediction row, and the header is
            ' combined the same way.
            sw.WriteLine(sLine & vbTab & sID(0))
            sLine = sr.ReadLine
        End If
        Dim iPos As Integer
        Dim iMatchingScopusIdCounter As Integer = 0
        While Not sLine Is Nothing
            sLineTabs = sLine.Split(vbTab)
            iPos = i_GetTriePositionForString(s_ScopusIdReverse(sLineTabs(iIdPos)), sScopusFullRecord, iNextTriePos, iChildren, iCount, True)
            If iPos > 0 Then
                sw.WriteLine(sLine & vbTab & sID(iPos))
                iMatchingScopusIdCounter += 1
            End If
            sLine = sr.ReadLine
        End While
        sw.Close()
        sr.Close()
        ' Compares matched full records with iCount from the trie. A Scopus ID repeated in the
        ' full file raises the match count, since each copy finds the same slot.
        If iMatchingScopusIdCounter <> iCount AndAlso bWarn Then
            If MsgBox("Found " & iMatchingScopusIdCounter & " lines in" & vbCrLf & sScopusResultsFullFile & vbCrLf & "Matching Scopus ids in" & vbCrLf & sScopusFullFileWithPredictions & vbCrLf _
                   & "But expected a single match for each one in the latter file, i.e: " & iCount & vbCrLf _
                   & "Perhaps more than one record in the latter file has the same Scopus ID? Show this warning again?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then bWarn = False
        End If
    End Sub

    ''' <summary>
    ''' Sorts the subfolders and picks the one iRecentYearsToReplace places before the last.
    ''' Example: five folders (0..4) with iRecentYearsToReplace = 2 give iYear = 2, the third
    ''' folder. Its average JIFs are calculated and saved to the main folder. Each of its
    ''' *_ScopusResults.txt files then goes through JifsForRecentYearsReplaceWithOldYearsOneField,
    ''' all logging to one shared writer.
    ''' </summary>
    Public Sub JifsForRecentYearsReplaceWithOneYearOlderJifs(ByRef sScopusAiMainFolderInclSubfolders As String, ByVal iRecentYearsToReplace As Integer, ByRef frmSearch As Search)
        Dim sScopusAiFolders() As String = System.IO.Directory.GetDirectories(sScopusAiMainFolderInclSubfolders)
        ' UBound is the folder count minus 1, so this needs at least iRecentYearsToReplace + 1
        ' folders.
        If UBound(sScopusAiFolders) < iRecentYearsToReplace Then
            MsgBox("At least " & (iRecentYearsToReplace + 1) & " years Of data needed.")
            Exit Sub
        End If

        Call QuickSortStrings(sScopusAiFolders, 0, UBound(sScopusAiFolders), 0)
        Dim iYear As Integer = UBound(sScopusAiFolders) - iRecentYearsToReplace '0-based ordered list of folders
        Dim sYear As String = ""
        ' Fixed journal capacity shared by both JIF calls below.
        Dim iGlobalJournalMax As Integer = 100000
        Dim sGlobalJournalLc(iGlobalJournalMax) As String
        Dim sGlobalJournalJif(iGlobalJournalMax) As Integer
        Dim iGlobalJournalFields(iGlobalJournalMax) As Integer
        Dim sJifLcYear(iGlobalJournalMax) As String
        Dim iJifFieldsYear(iGlobalJournalMax) As Integer
        Dim iYearJournalMax As Integer
        ' Fills the journal arrays and iYearJournalMax, which the save that follows reads, so this
        ' call must come first.
        Call CalculateAverageJifsFromAllFiles(sScopusAiFolders(iYear), sGlobalJournalLc, sGlobalJournalJif, iGlobalJournalFields, sJifLcYear, iJifFieldsYear, iYearJournalMax, iGlobalJournalMax, frmSearch)
        Call SaveAverageJifsFromAllFiles(sScopusAiMainFolderInclSubfolders, s_FolderFinalOfDirectory(sScopusAiFolders(iYear)), sGlobalJournalLc, sJifLcYear, iJifFieldsYear, iYearJournalMax, frmSearch)

        Dim sOldScopusFileArray() As String = System.IO.Directory.GetFiles(sScopusAiFolders(iYear), "*_ScopusResults.txt")
        ' The log stays open across every file and is closed only after the loop.
        Dim swJifChangeLog As New System.IO.StreamWriter(sScopusAiMainFolderInclSubfolders & "\jifChangeLog" & sYear & ".log")
        swJifChangeLog.WriteLine("Year" & vbTab & "ScopusID" & vbTab & "OldJif" & vbTab & "NewJif/Journal" & vbTab & "Change (g=Global JIF, l = local JIF, u = unchanged)")
        For iFile As Integer = 0 To UBound(sOldScopusFileArray)
            Call JifsForRecentYearsReplaceWithOldYearsOneField(sScopusAiFolders, iYear, sOldScopusFileArray(iFile), sGlobalJournalLc, sGlobalJournalJif, iGlobalJournalFields, sJifLcYear, iYearJournalMax, swJifChangeLog, frmSearch)
        Next iFile
        swJifChangeLog.Close()
    End Sub

    ''' <summary>
    ''' Sorts an index 1..iGlobalJournalCount by journal name with QuickSortStringsViaIndex and
    ''' reads all three arrays through it, so each row's name, JIF and field count come from one
    ''' journal. The file is named from sYear and placed in sSaveFolder, and slot 0 of each array is
    ''' not written.
    ''' </summary>
    Private Sub SaveAverageJifsFromAllFiles(ByRef sSaveFolder As String, ByRef sYear As String, ByRef sGlobalJournalLc() As String, ByRef sGlobalJournalJif() As String, ByRef iGlobalJournalFields() As Integer, ByRef iGlobalJournalCount As Integer, ByRef frmSearch As Search)
        'Save average Jifs for each journal to more recent year's output folder
        Dim i As Integer
        Dim iJntoSorted(iGlobalJournalCount) As Integer
        For i = 1 To iGlobalJournalCount
            iJntoSorted(i) = i
        Next i
        Call QuickSortStringsViaIndex(sGlobalJournalLc, iJntoSorted, 1, iGlobalJournalCount)

        Dim swJifRecentYear As New System.IO.StreamWriter(sSaveFolder & "\" & sYear & "_JIFs.txt")
        swJifRecentYear.WriteLine("JournalLc" & vbTab & "Jif" & sYear & vbTab & "Fields")
        For i = 1 To iGlobalJournalCount
            swJifRecentYear.WriteLine(sGlobalJournalLc(iJntoSorted(i)) & vbTab & sGlobalJournalJif(iJntoSorted(i)) & vbTab & iGlobalJournalFields(iJntoSorted(i)))
        Next i
        swJifRecentYear.Close()
    End Sub

End Module
