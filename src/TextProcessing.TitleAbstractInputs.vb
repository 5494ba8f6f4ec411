' Prepares text for later processing in four jobs. It clears runs of repeated or near-repeated
' blocks or lines, using a sort index that maps sorted positions back to original positions; it
' decides by fixed rules or asks the user. It turns tab-separated "_ScopusResults" files into
' three-line title/Abstract text files in numbered folders, and writes an index of IDs, filenames
' and scores. It splits such text files into title-only, abstract-only and cleaned copies. For
' peer-review JSON it first gathers review data into shared arrays and a record file, then sorts
' the article numbers through an index before the parsed articles are converted.
Imports System.IO

Partial Module TextProcessing
    ''' <summary>
    ''' Decides whether to blank every entry of one run, which is sorted positions iSameStart to
    ''' iSameEnd read through iSortIndex. Blanking writes "" at the original positions. Rules set b;
    ''' an undecided Similar run is settled by the number and pair checks further down, so the
    ''' Yes/No/Cancel prompt is only ever reached for IDENTICAL runs. Cancel runs End and stops the
    ''' whole program.
    ''' </summary>
    Private Sub RemoveSimilarBlocksIfNecessary(ByRef sBlock() As String, ByRef iSortIndex() As Integer _
                                               , ByVal iSameStart As Integer, ByVal iSameEnd As Integer _
                                               , ByVal iBlockFromStartOrEnd As Integer, ByVal sStartOrEnd As String _
                                               , ByVal iMinIdenticalLinesToRemove As Integer _
                                               , ByRef sFilename As String)
        'OK if sTotalFileLine is "" then don't need to justify removing, do silently
        'OK if sTotalFileLine is short sentence of certain titles, lack of figs in middle of doc identical sentence
        'not OK of similar number in middle of cued reference

        Dim b As Boolean
        Dim sSnippet As String
        Dim j As Integer
        ' An empty first entry means there is nothing to remove, so the method returns quietly and
        ' changes nothing.
        If sBlock(iSortIndex(iSameStart)) = "" Then Exit Sub
        Dim sBlockHeadder As String = "Similar"
        ' Only the first and last entries of the run are compared; when they are equal the run is
        ' treated as IDENTICAL.
        If sBlock(iSortIndex(iSameStart)) = sBlock(iSortIndex(iSameEnd)) Then sBlockHeadder = "IDENTICAL"

        If sBlockHeadder = "IDENTICAL" Then
            ' These header texts are always removed. Any other identical text needs enough copies:
            ' iSameStart 10 to iSameEnd 14 gives 5 entries, which is removed when
            ' iMinIdenticalLinesToRemove is 5 or less.
            Select Case sBlock(iSortIndex(iSameStart))
                Case "Research Paper", "Research Article", "Research Note"
                    b = True
                Case Else
                    If (iSameEnd - iSameStart + 1) >= iMinIdenticalLinesToRemove Then b = True
            End Select
            ' A run that is the first block from the page start or end is removed whatever its
            ' count.
            If iBlockFromStartOrEnd = 1 Then b = True
        Else
            ' Similar runs whose two end entries both begin as figure or table captions are kept
            ' without asking, because captions differ only by their numbers.
            If sBlock(iSortIndex(iSameStart)).IndexOf("Figure ") = 0 _
            AndAlso sBlock(iSortIndex(iSameEnd)).IndexOf("Figure ") = 0 Then Exit Sub
            If sBlock(iSortIndex(iSameStart)).IndexOf("Fig. ") = 0 _
            AndAlso sBlock(iSortIndex(iSameEnd)).IndexOf("Fig. ") = 0 Then Exit Sub
            If sBlock(iSortIndex(iSameStart)).IndexOf("Fig ") = 0 _
            AndAlso sBlock(iSortIndex(iSameEnd)).IndexOf("Fig ") = 0 Then Exit Sub
            If sBlock(iSortIndex(iSameStart)).IndexOf("Table ") = 0 _
            AndAlso sBlock(iSortIndex(iSameEnd)).IndexOf("Table ") = 0 Then Exit Sub
            If sBlock(iSortIndex(iSameStart)).IndexOf("TABLE ") = 0 _
            AndAlso sBlock(iSortIndex(iSameEnd)).IndexOf("TABLE ") = 0 Then Exit Sub
            ' These two markers force removal of a Similar run; the marker checks below apply to
            ' IDENTICAL runs as well.
            If sBlock(iSortIndex(iSameStart)).IndexOf("Quantitative Science Studies") = 0 Then b = True
            If sBlock(iSortIndex(iSameStart)).IndexOf("rofesional de la ") >= 0 _
            AndAlso sBlock(iSortIndex(iSameEnd)).IndexOf("rofesional de la ") >= 0 Then b = True
        End If
        ' Running header and footer texts force removal when both end entries contain them. A
        ' marker checked with "= 0" must start the entry; one checked with ">= 0" may appear
        ' anywhere in it.
        If sBlock(iSortIndex(iSameStart)).IndexOf("©") >= 0 _
        AndAlso sBlock(iSortIndex(iSameEnd)).IndexOf("©") >= 0 Then b = True
        If sBlock(iSortIndex(iSameStart)).IndexOf("Downloaded from") >= 0 _
        AndAlso sBlock(iSortIndex(iSameEnd)).IndexOf("Downloaded from") >= 0 Then b = True
        If sBlock(iSortIndex(iSameStart)).IndexOf("Journal of ") = 0 _
        AndAlso sBlock(iSortIndex(iSameEnd)).IndexOf("Journal of ") = 0 Then b = True
        If sBlock(iSortIndex(iSameStart)).IndexOf("Journal of Altmetrics") >= 0 _
        AndAlso sBlock(iSortIndex(iSameEnd)).IndexOf("Journal of Altmetrics") >= 0 Then b = True
        If sBlock(iSortIndex(iSameStart)).IndexOf("HARGREAVE") >= 0 _
        AndAlso sBlock(iSortIndex(iSameEnd)).IndexOf("HARGREAVE") >= 0 Then b = True
        If sBlock(iSortIndex(iSameStart)).IndexOf("NATURE COMMUNICATIONS") >= 0 _
        AndAlso sBlock(iSortIndex(iSameEnd)).IndexOf("NATURE COMMUNICATIONS") >= 0 Then b = True
        If sBlock(iSortIndex(iSameStart)).IndexOf("thelancet.com") >= 0 _
        AndAlso sBlock(iSortIndex(iSameEnd)).IndexOf("thelancet.com") >= 0 Then b = True
        If sBlock(iSortIndex(iSameStart)).IndexOf("www.nature.com") >= 0 _
        AndAlso sBlock(iSortIndex(iSameEnd)).IndexOf("www.nature.com") >= 0 Then b = True

        For j = iSameStart To iSameEnd
            If sBlock(iSortIndex(j)) <> "" Then Exit For
            If j = iSameEnd Then Exit Sub
        Next j
        ' Still undecided Similar runs are checked by first character. Runs that start with
        ' different letters are kept with no prompt. Runs that start with a digit are removed when
        ' every entry is shorter than 6 characters and the first entry's Val is at least 1, so
        ' "12", "13", "14" are removed. An empty end entry makes Substring throw; the Catch
        ' swallows the error and b stays as it was.
        If sBlockHeadder = "Similar" And Not b Then
            Try
                Dim sFirstChar1 As String = sBlock(iSortIndex(iSameStart)).Substring(0, 1)
                Dim sFirstChar2 As String = sBlock(iSortIndex(iSameEnd)).Substring(0, 1)
                Select Case sFirstChar1
                    Case "a" To "z", "A" To "Z"
                        If sFirstChar1 <> sFirstChar2 Then Exit Sub
                    Case "1" To "9"
                        b = True
                        For j = iSameStart To iSameEnd
                            If sBlock(iSortIndex(j)).Length >= 6 Then b = False : Exit For
                            If Val(sBlock(iSortIndex(iSameStart))) < 1 Then b = False : Exit For
                        Next j
                        If b Then
                            'ok except amibiguity of years
                        Else
                            'not OK if there are repeated references, tables or figures in wrong order; assume whole document is deleted
                            'or OK if list of numbers only e.g. cued discussions.
                        End If
                End Select
            Catch ex As Exception
            End Try
        End If

        ' Each neighbouring pair must pass b_StringsIdenticalApartFromNumberAtStartOrEnd. The
        ' first pair that fails ends the method with nothing removed; if every pair passes, the
        ' run is removed.
        If sBlockHeadder = "Similar" And Not b Then
            'check they are similar
            For j = iSameStart + 1 To iSameEnd
                If Not b_StringsIdenticalApartFromNumberAtStartOrEnd(sBlock(iSortIndex(j - 1)), sBlock(iSortIndex(j))) Then Exit Sub
            Next j
            b = True
        End If

        If b Then
            For j = iSameStart To iSameEnd
                sBlock(iSortIndex(j)) = ""
            Next j
        Else
            ' Sets the context for the fourth preview example: one block before and one after.
            ' There is none before a run that is first from the page "start", and none after one
            ' first from the page "END"; both comparisons are case-sensitive.
            Dim iStart As Integer = 1 'line preceeding unknown content
            If sStartOrEnd = "start" AndAlso iBlockFromStartOrEnd = 1 Then iStart = 0
            Dim iEnd As Integer = 1 'line after unknown content
            If sStartOrEnd = "END" AndAlso iBlockFromStartOrEnd = 1 Then iEnd = 0
            Dim iLines As Integer = iSameEnd - iSameStart + 1


            RemoveSimilarBlocksIfNecessary_make_snippet(sBlock, iSortIndex, iSameStart, iSameEnd, iStart, iEnd, sSnippet)

            ' For example, "Delete 6 IDENTICAL blocks 2 block(s) from page starts?" followed by
            ' the preview. Yes blanks the run, No keeps it, and Cancel ends the application at
            ' once.
            Dim response As MsgBoxResult = MsgBox("Delete " & iLines & " " & sBlockHeadder & _
                " blocks " & iBlockFromStartOrEnd & " block(s) from page " & sStartOrEnd & "s?" & vbCrLf & sSnippet _
                , MsgBoxStyle.YesNoCancel, s_FileNameOfFile(sFilename))
            Select Case response
                Case MsgBoxResult.Yes
                    For j = iSameStart To iSameEnd
                        sBlock(iSortIndex(j)) = ""
                    Next
                Case MsgBoxResult.No
                    Exit Sub
                Case MsgBoxResult.Cancel
                    End
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Builds the preview text from the entries at sorted positions iSameStart, +2, +3 and +4, then
    ''' iSameEnd. Each position is mapped through iSortIndex, and only the fourth example takes in
    ''' the context blocks. Each range is clamped to the bounds of sBlock. After each example the
    ''' text is cut to a growing limit of 1000, 2000, 3000, 4000 and finally 5000 characters, so the
    ''' earlier examples cannot crowd out the later ones.
    ''' </summary>
    Private Sub RemoveSimilarBlocksIfNecessary_make_snippet(ByRef sBlock() As String, ByRef iSortIndex() As Integer _
                                                            , ByVal iSameStart As Integer, ByVal iSameEnd As Integer _
                                                            , ByVal iMinLinesBefore As Integer, ByVal iMinLinesAfter As Integer _
                                                            , ByRef sSnippet As String)
        Dim i As Integer
        ' The value 5000 is the final character limit; the earlier cut points are multiples of it
        ' divided by 5.
        Dim iMinRemoveLines As Integer = 5000
        sSnippet = "               -----Example 1-----"
        Dim iStartIndex As Integer = iSortIndex(iSameStart)
        Dim iEndIndex As Integer = iSortIndex(iSameStart)
        If iStartIndex < 0 Then iStartIndex = 0
        If iEndIndex > UBound(sBlock) Then iEndIndex = UBound(sBlock)
        For i = iStartIndex To iEndIndex
            sSnippet = sSnippet & vbCrLf & sBlock(i)
        Next
        If sSnippet.Length > iMinRemoveLines / 5 Then
            sSnippet = sSnippet.Substring(0, CInt(iMinRemoveLines / 5))
        End If

        sSnippet = sSnippet & vbCrLf & "               -----Example 2----"
        iStartIndex = iSortIndex(iSameStart + 2)
        iEndIndex = iSortIndex(iSameStart + 2)
        If iStartIndex < 0 Then iStartIndex = 0
        If iEndIndex > UBound(sBlock) Then iEndIndex = UBound(sBlock)
        For i = iStartIndex To iEndIndex
            sSnippet = sSnippet & vbCrLf & sBlock(i)
        Next
        If sSnippet.Length > 2 * iMinRemoveLines / 5 Then
            sSnippet = sSnippet.Substring(0, CInt(2 * iMinRemoveLines / 5))
        End If

        sSnippet = sSnippet & vbCrLf & "               -----Example 3-----"
        iStartIndex = iSortIndex(iSameStart + 3)
        iEndIndex = iSortIndex(iSameStart + 3)
        If iStartIndex < 0 Then iStartIndex = 0
        If iEndIndex > UBound(sBlock) Then iEndIndex = UBound(sBlock)
        For i = iStartIndex To iEndIndex
            sSnippet = sSnippet & vbCrLf & sBlock(i)
        Next
        If sSnippet.Length > 3 * iMinRemoveLines / 5 Then
            sSnippet = sSnippet.Substring(0, CInt(3 * iMinRemoveLines / 5))
        End If

        sSnippet = sSnippet & vbCrLf & "          -----Example 4 [incl. a block before and after]-"
        ' This is the only example widened by iMinLinesBefore and iMinLinesAfter. With an original
        ' index of 40 and 1 and 1, it shows blocks 39 to 41, each separated by a blank line.
        iStartIndex = iSortIndex(iSameStart + 4) - iMinLinesBefore
        iEndIndex = iSortIndex(iSameStart + 4) + iMinLinesAfter
        If iStartIndex < 0 Then iStartIndex = 0
        If iEndIndex > UBound(sBlock) Then iEndIndex = UBound(sBlock)
        For i = iStartIndex To iEndIndex
            sSnippet = sSnippet & vbCrLf & vbCrLf & sBlock(i)
        Next
        If sSnippet.Length > 4 * iMinRemoveLines / 5 Then
            sSnippet = sSnippet.Substring(0, CInt(4 * iMinRemoveLines / 5))
        End If

        sSnippet = sSnippet & vbCrLf & "               -----Example 5------"
        iStartIndex = iSortIndex(iSameEnd)
        iEndIndex = iSortIndex(iSameEnd)
        If iStartIndex < 0 Then iStartIndex = 0
        If iEndIndex > UBound(sBlock) Then iEndIndex = UBound(sBlock)
        For i = iStartIndex To iEndIndex
            sSnippet = sSnippet & vbCrLf & sBlock(i)
        Next
        If sSnippet.Length > iMinRemoveLines Then
            sSnippet = sSnippet.Substring(0, iMinRemoveLines)
        End If
    End Sub


    ''' <summary>
    ''' Handles a run of identical lines at sorted positions iSameStart to i-1, so i is one past the
    ''' end. For example, iSameStart 20 and i 24 give 4 lines. The preview shows three lines either
    ''' side of the first and last copies in original order. Lines containing "Downloaded from" or
    ''' "©" are blanked without asking; other lines are put to the user. Cancel ends the program.
    ''' </summary>
    Private Sub RemoveDuplicateLinesIfNecessary(ByRef sFileLine() As String, ByRef iSortIndex() As Integer, ByVal iSameStart As Integer, ByVal i As Integer, ByRef sFilename As String)
        Dim j As Integer, iLinesInSnippet As Integer, sSnippet As String

        iLinesInSnippet = i - iSameStart
        sSnippet = "-----first example--------"
        Dim iBefore As Integer = iSortIndex(iSameStart) - 3
        Dim iAfter As Integer = iSortIndex(iSameStart) + 3
        If iBefore < 0 Then iBefore = 0
        If iAfter > UBound(sFileLine) Then iAfter = UBound(sFileLine)
        For j = iBefore To iAfter
            sSnippet = sSnippet & vbCrLf & sFileLine(j)
        Next
        sSnippet = sSnippet & vbCrLf & "-----last example---------"
        iBefore = iSortIndex(i - 1) - 3
        iAfter = iSortIndex(i - 1) + 3
        If iBefore < 0 Then iBefore = 0
        If iAfter > UBound(sFileLine) Then iAfter = UBound(sFileLine)
        For j = iBefore To iAfter
            sSnippet = sSnippet & vbCrLf & sFileLine(j)
        Next
        If sFileLine(iSortIndex(iSameStart)).IndexOf("Downloaded from") >= 0 OrElse sFileLine(iSortIndex(iSameStart)).IndexOf("©") >= 0 Then
            'delete all copies 
            For j = iSameStart To i - 1
                sFileLine(iSortIndex(j)) = ""
            Next j
        Else
            Dim response As MsgBoxResult = MsgBox("Delete ALL " & iLinesInSnippet & " identical lines?" & vbCrLf _
                                                  & sFileLine(iSortIndex(iSameStart)) & vbCrLf & vbCrLf & sSnippet & vbCrLf & vbCrLf _
                                                  & "----in file-----" & vbCrLf & s_FileNameOfFile(sFilename), MsgBoxStyle.YesNoCancel, "NO copies of line will be left")
            Select Case response
                Case MsgBoxResult.Yes
                    'delete all copies 
                    For j = iSameStart To i - 1
                        sFileLine(iSortIndex(j)) = ""
                    Next j
                Case MsgBoxResult.No
                    Exit Sub
                Case MsgBoxResult.Cancel
                    End
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Creates folders 1 to 34 under the target folder, then writes "ai index.txt" into the source
    ''' folder. Each "*_ScopusResults.txt" file whose name yields a UoA above 0 and a year from 2014
    ''' to 2020 is converted into its numbered folder. The Finally block closes the index even if a
    ''' conversion throws.
    ''' </summary>
    Public Sub ConvertRutraToTitleAbstractInputs(ByRef sSourceFolder As String, ByRef sTargetFolder As String, ByRef frmSearch As Search)
        Dim iUoA As Integer, sTargetUoAFolder As String, j As Integer
        For iUoA = 1 To 34
            sTargetUoAFolder = sTargetFolder & "\" & iUoA
            If Not Directory.Exists(sTargetUoAFolder) Then Directory.CreateDirectory(sTargetUoAFolder)
        Next iUoA
        Dim iYear As Integer
        Dim swIndex As New StreamWriter(sSourceFolder & "\ai index.txt")
        Try
        swIndex.WriteLine("Scopus_ID" & vbTab & "Filename" & vbTab & "Score")
        Dim sFiles() As String = Directory.GetFiles(sSourceFolder, "*_ScopusResults.txt")
        For j = 0 To UBound(sFiles)
            ' This reuses iUoA, overwriting the folder loop's counter with the value parsed from
            ' the filename; the value is 0 when the name does not fit the pattern.
            RutraGetYearAndUoaFromFilename(s_FileNameOfFile(sFiles(j)), iUoA, iYear)
            LookBusyDoingArray(j, sFiles, frmSearch)
            If iUoA > 0 AndAlso iYear >= 2014 AndAlso iYear <= 2020 Then
                ConvertRutraFileToTitleAbstractInputs(sFiles(j), sTargetFolder & "\" & iUoA & "\", swIndex)
                Application.DoEvents()
            End If
        Next j
        Finally
            swIndex.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The name must split on "-" into exactly four parts; the second is read as the UoA and the
    ''' third as the year, via Val. For example, "a-12-2017-b_ScopusResults.txt" gives UoA 12 and
    ''' year 2017. Any other part count, or a non-numeric part, leaves 0 and the caller skips the
    ''' file. A conversion that throws also resets both to 0.
    ''' </summary>
    Private Sub RutraGetYearAndUoaFromFilename(ByRef sFile As String, ByRef iUoA As Integer, ByRef iYear As Integer)
        iUoA = 0
        iYear = 0

        Dim sParts() As String = sFile.Split("-")
        If UBound(sParts) <> 3 Then Exit Sub
        Try
            iUoA = Val(sParts(1))
            iYear = Val(sParts(2))
        Catch ex As Exception
            iUoA = 0
            iYear = 0
        End Try
    End Sub


    ''' <summary>
    ''' Skips the header row, then reads each row of at least 77 tab-separated columns. Column 1 is
    ''' the title, column 11 the abstract and column 76 the score. The ID is column 0 from character
    ''' 10 on, and it is taken only when column 0 is longer than 11. A new file holds the title,
    ''' "Abstract" and the abstract, which is the layout MakeTitleOnlyAndAbstractOnlyVersionsOfPaper
    ''' checks for.
    ''' </summary>
    Public Sub ConvertRutraFileToTitleAbstractInputs(ByRef sRutraFile As String, ByRef sTargetUoAFolder As String, ByRef swIndex As StreamWriter)
        Dim srRutra As New StreamReader(sRutraFile)
        Try
        Dim sLine As String = srRutra.ReadLine
        Dim iTitleIndex As Integer = 1
        Dim iAbstractIndex As Integer = 11
        Dim iScoreIndex As Integer = 76
        If sLine IsNot Nothing Then sLine = srRutra.ReadLine
        While sLine IsNot Nothing
            Dim sLineParts() As String = sLine.Split(vbTab)
            If UBound(sLineParts) >= iScoreIndex Then
                If sLineParts(0).Length > 11 Then
                    Dim sID As String = sLineParts(0).Substring(10)
                    Dim sFilename As String = sTargetUoAFolder & sID & ".txt"
                    ' An existing file is never overwritten, so the first row for an ID wins. Rows
                    ' whose file exists, or whose title or abstract is empty, still get an index
                    ' row with an empty filename and their score.
                    If Not File.Exists(sFilename) AndAlso sLineParts(iTitleIndex) <> "" AndAlso sLineParts(iAbstractIndex) <> "" Then
                        Dim sText As String = sLineParts(iTitleIndex) & vbCrLf & "Abstract" & vbCrLf & sLineParts(iAbstractIndex)
                        SaveTextToFile(sText, sTargetUoAFolder & sID & ".txt", False)
                        swIndex.WriteLine(sID & vbTab & sTargetUoAFolder & sID & ".txt" & vbTab & sLineParts(iScoreIndex))
                    Else
                        swIndex.WriteLine(sID & vbTab & "" & vbTab & sLineParts(iScoreIndex))
                    End If
                End If
            End If
            sLine = srRutra.ReadLine
        End While
        Finally
            srRutra.Close()
        End Try
    End Sub

    ''' <summary>
    ''' For every .txt file directly in sFolder (subfolders are not searched), writes a same-named
    ''' file into each of the truncatedCleaned, abstract and title subfolders, which are created if
    ''' needed.
    ''' </summary>
    Public Sub MakeTitleOnlyAndAbstractOnlyVersionsOfPapers(ByRef sFolder As String, ByVal bAddSpacesAfterFullStopsInAbstract As Boolean _
                                , ByRef frmSearch As Search)
        Dim sTruncated As String = sFolder & "\truncatedCleaned"
        If Not Directory.Exists(sTruncated) Then Directory.CreateDirectory(sTruncated)
        Dim sAbstract As String = sFolder & "\abstract"
        If Not Directory.Exists(sAbstract) Then Directory.CreateDirectory(sAbstract)
        Dim sTitle As String = sFolder & "\title"
        If Not Directory.Exists(sTitle) Then Directory.CreateDirectory(sTitle)
        Dim j As Integer, sFile As String
        Dim sFiles() As String = Directory.GetFiles(sFolder, "*.txt")
        For j = 0 To UBound(sFiles)
            sFile = "\" & s_FileNameOfFile(sFiles(j))
            MakeTitleOnlyAndAbstractOnlyVersionsOfPaper(sFiles(j), bAddSpacesAfterFullStopsInAbstract, sTruncated & sFile, sAbstract & sFile, sTitle & sFile)
            LookBusyDoingArray(j, sFiles, frmSearch)
        Next j
    End Sub

    Private Sub MakeTitleOnlyAndAbstractOnlyVersionsOfPaper(ByRef sFile As String, ByVal bAddSpacesAfterFullStopsInAbstract As Boolean _
                                                            , ByRef sTruncatedFile As String, ByRef sAbstractFile As String _
                                                            , ByRef sTitleFile As String)
        Dim srFile As StreamReader = Nothing
        Dim sLine As String
        Dim swTruncatedFile As StreamWriter = Nothing
        Dim swAbstractFile As StreamWriter = Nothing
        Dim swTitleFile As StreamWriter = Nothing
        ' The streams start as Nothing, so the Finally block closes only those that were opened,
        ' even if a later constructor fails.
        Try
        srFile = New StreamReader(sFile)
        swTruncatedFile = New StreamWriter(sTruncatedFile)
        swAbstractFile = New StreamWriter(sAbstractFile)
        swTitleFile = New StreamWriter(sTitleFile)

        sLine = srFile.ReadLine
        Dim iLine As Integer
        While sLine IsNot Nothing
            iLine += 1
            CleanTextOfUnwantedCharactersPeerRead(sLine)
            If iLine = 1 Then
                swTitleFile.Write(sLine)
                swAbstractFile.WriteLine(sLine)
            End If
            If iLine = 2 Then
                If sLine <> "Abstract" Then
                    MsgBox("Warning! Second line of file should be <Abstract>" & vbCrLf & sLine)
                End If
            End If
            If iLine = 2 Then swAbstractFile.WriteLine(sLine)
            If iLine = 3 Then If bAddSpacesAfterFullStopsInAbstract Then AddSpaceAfterFullStopUnlessNumberOrURL(sLine)
            If iLine = 3 Then swAbstractFile.Write(sLine)
            If sLine <> "" Then swTruncatedFile.WriteLine(sLine)
            sLine = srFile.ReadLine()
        End While
        Finally
            If srFile IsNot Nothing Then srFile.Close()
            If swTruncatedFile IsNot Nothing Then swTruncatedFile.Close()
            If swAbstractFile IsNot Nothing Then swAbstractFile.Close()
            If swTitleFile IsNot Nothing Then swTitleFile.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Slots 1 to 10000 hold the articles; slot 0 is unused. The review JSONs are extracted into
    ''' these arrays and written in extraction order to "Review record.txt". Then an identity index
    ''' 1..n is built, and the article numbers are sorted through it. Finally the sorted numbers and
    ''' the index are passed on so that the parsed articles can be matched to their titles and
    ''' abstracts.
    ''' </summary>
    Public Sub ConvertJsonArticlesToPlainTextAndSubfolders(ByRef sFolder As String, ByRef frmSearch As Search)
        Dim iMaxArticles As Integer = 10000
        Dim iArticleFileNumber(iMaxArticles) As Integer
        Dim sTitle(iMaxArticles) As String, sAbstract(iMaxArticles) As String, sRecommendations(iMaxArticles) As String, iScore(iMaxArticles) As Integer
        Dim iArticleCount As Integer
        ExtractPeerReviewReviewsIncludingSubfolders(sFolder, iArticleFileNumber, sTitle, sAbstract, iScore, sRecommendations, iArticleCount, frmSearch)
        Dim sw As StreamWriter
        sw = New StreamWriter(sFolder & "\Review record.txt")
        sw.WriteLine("ArticleFileNumber" & vbTab & "Score" & vbTab & "Recommendations" & vbTab & "Title" & vbTab & "Abstract")
        Dim j As Integer
        For j = 1 To iArticleCount
            sw.WriteLine(iArticleFileNumber(j) & vbTab & iScore(j) & vbTab & sRecommendations(j) & vbTab & sTitle(j) & vbTab & sAbstract(j))
        Next j
        sw.Close()
        ' Sized iArticleCount so that positions 1 to iArticleCount exist, matching the 1-based
        ' article slots; zero articles leave the loop empty.
        Dim iIndex(iArticleCount) As Integer
        For j = 1 To iArticleCount
            iIndex(j) = j
        Next j
        Sort.QuickSortIntegersViaIndex(iArticleFileNumber, iIndex, 1, iArticleCount)
        ConvertJsonArticlesToPlainTextIncludingSubfolders(sFolder, iArticleFileNumber, iIndex, sTitle, sAbstract, iArticleCount, frmSearch)

    End Sub
    ''' <summary>
    ''' Works depth first, handling the subfolders before the folder's own files. iArticleCount is
    ''' shared ByRef across all the calls and is raised before each slot is filled, so the articles
    ''' fill slots 1, 2, 3 and so on.
    ''' </summary>
    Public Sub ExtractPeerReviewReviewsIncludingSubfolders(ByRef sFolder As String _
                                                            , ByRef iArticleFileNumber() As Integer, ByRef sTitle() As String, ByRef sAbstract() As String _
                                                           , ByRef iScore() As Integer, ByRef sRecommendations() As String _
                                                           , ByRef iArticleCount As Integer, ByRef frmSearch As Search)
        Dim j As Integer, sSubFolders() As String = Directory.GetDirectories(sFolder, "*.*")
        For j = 0 To UBound(sSubFolders)
            ExtractPeerReviewReviewsIncludingSubfolders(sSubFolders(j) _
                                                , iArticleFileNumber, sTitle, sAbstract, iScore, sRecommendations, iArticleCount, frmSearch)
        Next j
        Dim sFiles() As String
        sFiles = Directory.GetFiles(sFolder, "*.json")
        ' Only folders whose path contains "reviews_raw" at a position after 0 add articles; their
        ' subfolders are still searched regardless.
        If sFolder.IndexOf("reviews_raw") > 0 Then
            For j = 0 To UBound(sFiles)
                iArticleCount += 1
                ExtractReviewScoresFromPeerReviewJson(sFiles(j) _
                                                             , iArticleFileNumber(iArticleCount) _
                                                             , sTitle(iArticleCount), sAbstract(iArticleCount) _
                                                             , iScore(iArticleCount) _
                                                             , sRecommendations(iArticleCount))
                LookBusyDoingArray(j, sFiles, frmSearch)
            Next j
        End If
    End Sub
    ''' <summary>
    ''' Walks the same folder tree as ExtractPeerReviewReviewsIncludingSubfolders, but converts JSON
    ''' files only in folders whose path contains "parsed_pdfs" after position 0. Every file
    ''' receives the full sorted arrays and the index.
    ''' </summary>
    Public Sub ConvertJsonArticlesToPlainTextIncludingSubfolders(ByRef sFolder As String _
                                                            , ByRef iArticleFileNumber() As Integer, ByRef iIndex() As Integer, ByRef sTitle() As String, ByRef sAbstract() As String _
                                                           , ByRef iArticleCount As Integer, ByRef frmSearch As Search)
        Dim j As Integer, sSubFolders() As String = Directory.GetDirectories(sFolder, "*.*")
        For j = 0 To UBound(sSubFolders)
            ConvertJsonArticlesToPlainTextIncludingSubfolders(sSubFolders(j) _
                            , iArticleFileNumber, iIndex, sTitle, sAbstract, iArticleCount, frmSearch)
        Next j
        Dim sFiles() As String
        sFiles = Directory.GetFiles(sFolder, "*.json")
        If sFolder.IndexOf("parsed_pdfs") > 0 Then
            For j = 0 To UBound(sFiles)
                ConvertJsonArticleToPlainText(sFiles(j) _
                                                         , iArticleFileNumber, iIndex _
                                                         , sTitle, sAbstract _
                                                         , iArticleCount)
                LookBusyDoingArray(j, sFiles, frmSearch)
            Next j
        End If
    End Sub
    ''' <summary>
    ''' Reads the whole JSON file. The article number is the Val of the file name without its
    ''' extension, so "123.json" gives 123 and a non-numeric name gives 0. The title is put into
    ''' title case. Both the title and the abstract are looked up from position 10 onward.
    ''' </summary>
    Private Sub ExtractReviewScoresFromPeerReviewJson(ByRef sJsonFile As String _
                                                        , ByRef iArticleFileNumber As Integer _
                                                        , ByRef sTitle As String, ByRef sAbstract As String _
                                                        , ByRef iScore As Integer _
                                                        , ByRef sRecommendations As String)
        Dim sOriginalReviewText As String = s_ReadFile(sJsonFile)
        iArticleFileNumber = Val(s_FileNameOfFileWithoutExtension(sJsonFile))

        sTitle = s_ToTitleCase(twitter.s_GetJsonValue(sOriginalReviewText, "title", 10, sOriginalReviewText.Length - 1))
        sAbstract = twitter.s_GetJsonValue(sOriginalReviewText, "abstract", 10, sOriginalReviewText.Length - 1)

        ' The score search starts two characters before the last "SCORE" in the text, or at 0 when
        ' there is none.
        Dim iMax As Integer = Math.Max(sOriginalReviewText.LastIndexOf("SCORE") - 2, 0)
        Dim sReview As String, sScore As String
        sScore = twitter.s_GetJsonValue(sOriginalReviewText, "SCORE", iMax, sOriginalReviewText.Length - 1)
        Try
            iScore = Val(sScore)
        Catch ex As Exception
        End Try
        If iScore = 0 Then iScore += 0

        ' Each quoted "RECOMMENDATION" key yields its value, cut to two characters and joined with
        ' commas; values "4" and "3" give "4,3". The next search starts 16 characters on, which is
        ' the length of the quoted key. A key at position 0 ends the loop.
        Dim iFirst As Integer = sOriginalReviewText.IndexOf("""RECOMMENDATION""")
        sRecommendations = ""
        While iFirst > 0
            sReview = twitter.s_GetJsonValue(sOriginalReviewText, "RECOMMENDATION", iFirst - 2, sOriginalReviewText.Length - 1)
            If sReview.Length > 2 Then sReview = sReview.Substring(0, 2)
            If sRecommendations = "" Then
                sRecommendations = sReview
            Else
                sRecommendations = sRecommendations & "," & sReview
            End If
            iFirst = sOriginalReviewText.IndexOf("""RECOMMENDATION""", iFirst + 16)
        End While
    End Sub

End Module
