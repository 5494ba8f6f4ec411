' Builds per-unit Scopus article id lists from a tab-separated article file and per-institution
' unit files. ReadRutra loads each article's id, institution, unit and score into parallel 1-based
' arrays, mapping every institution name to a trie position. The listing methods then look up each
' unit file's institutions in that trie without adding names and match articles to them by
' position. RefPickNarticlesInTopAndBottomHeis sets how many articles to take from each end of a
' score-sorted institution list. ListScopusIdsOfNBy2Articles writes the chosen ids, drawing a
' random subset through ListScopusSample where only part of an institution is chosen.
Option Strict Off
Option Explicit On
Imports System.IO
Partial Module PageScraping

    ''' <summary>
    ''' Fills the arrays from index 1, leaving index 0 unused; iArticleCount is added to from its
    ''' incoming value, so callers pass it at zero, as the fresh locals in
    ''' ListScopusIdsOfNArticles_All_files are.
    ''' </summary>
    Public Sub ReadRutra(ByRef sRutraFilename As String, ByVal iScopusIdCol As Integer, ByVal iHeiCol As Integer, ByVal iUoACol As Integer, ByVal iScoreCol As Integer, ByRef sScopusID() As String, ByRef iHei() As Integer, ByRef iUoA() As Integer, ByRef fScore() As Double, ByRef iArticleCount As Integer, ByRef sHeiName() As String, ByRef iHeiNameLessPtr() As Integer, ByRef iHeiNameMorePtr() As Integer, ByRef iHeiCount As Integer)

        Dim sFileString As String = ""
        Dim sVarTxt() As String
        Dim iArraySize As Integer

        ' Sized from the file's line count so every data row fits at indices from 1.
        iArraySize = i_CountLinesInFile(sRutraFilename, False) ' get no. of articles in file

        ReDim sScopusID(iArraySize)
        ReDim iHei(iArraySize)
        ReDim iUoA(iArraySize)
        ReDim fScore(iArraySize)

        ' The trie arrays have fixed room for 1000 institution names, whatever the file size.
        ReDim sHeiName(1000)      ' Arrays for Trie
        ReDim iHeiNameLessPtr(1000)
        ReDim iHeiNameMorePtr(1000)

        Dim sr As New StreamReader(sRutraFilename)
        sFileString = sr.ReadLine()     ' Ignore first line (headings)
        ' The second read happens only if the file was not empty, so the loop starts on the first
        ' data row and an empty file yields no articles.
        If Not sFileString Is Nothing Then sFileString = sr.ReadLine()
        While Not sFileString Is Nothing
            sVarTxt = sFileString.Split(vbTab)

            ' Rows with fewer than iScoreCol+1 tab fields, such as blank or truncated lines, are
            ' skipped and not counted as articles.
            If UBound(sVarTxt) >= iScoreCol Then

                iArticleCount = iArticleCount + 1
                sScopusID(iArticleCount) = sVarTxt(iScopusIdCol).Replace("SCOPUS_ID:", "")
                ' Val returns 0 for text that doesn't begin with a number, so a bad unit or score
                ' becomes 0 rather than raising.
                iUoA(iArticleCount) = Val(sVarTxt(iUoACol))
                fScore(iArticleCount) = Val(sVarTxt(iScoreCol))

                ' Double quotes are stripped so quoted and unquoted names reach the same trie
                ' entry; the unit files trim their names the same way before lookup, so names must
                ' otherwise match exactly.
                iHei(iArticleCount) = i_GetTriePositionForString(sVarTxt(iHeiCol).Trim(Chr(34)), sHeiName, iHeiNameLessPtr, iHeiNameMorePtr, iHeiCount, False)

            End If

            sFileString = sr.ReadLine()
        End While
        sr.Close()

    End Sub

    ''' <summary>
    ''' Reads the article file once and reuses its arrays and trie for every unit.
    ''' </summary>
    Public Sub ListScopusIdsOfNArticles_All_files(ByRef sRutraFilename As String,
                                                 ByVal iScopusIdCol As Integer,
                                                 ByVal iHeiCol As Integer,
                                                 ByVal iUoACol As Integer,
                                                 ByVal iScoreCol As Integer,
                                                 ByVal bMakeCompleteSetToo As Boolean,
                                                 ByRef sUoa1Filename As String,
                                                 ByRef frmSearch As Search)

        Dim sScopusID() As String
        Dim iHei() As Integer
        Dim iUoA() As Integer
        Dim iArticleCount As Integer
        Dim fScore() As Double
        Dim sHeiName() As String
        Dim iHeiNameLessPtr() As Integer
        Dim iHeiNameMorePtr() As Integer
        Dim iHeiCount As Integer

        LookBusyAgain("Reading rutra", frmSearch, 0, 0)
        ReadRutra(sRutraFilename, iScopusIdCol, iHeiCol, iUoACol, iScoreCol, sScopusID, iHei, iUoA, fScore, iArticleCount, sHeiName, iHeiNameLessPtr, iHeiNameMorePtr, iHeiCount)
        ' Saves institution names 1 to iHeiCount beside the article file, with the ending
        ' _HEIs.txt.
        SaveArrayAsFile(sHeiName, 1, iHeiCount, True, False, s_FilenameNewEnding(sRutraFilename, "_HEIs.txt"))

        ' Units are fixed at 1 to 34; unit x's file name comes from replacing "UoA_1", e.g.
        ' Data_UoA_1.txt becomes Data_UoA_17.txt, and a name without "UoA_1" is reused unchanged
        ' for every unit.
        For x As Integer = 1 To 34
            ListScopusIdsOfNBy2Articles(sUoa1Filename.Replace("UoA_1", "UoA_" & x), x, sScopusID, iHei, iUoA, fScore, iArticleCount, sHeiName, iHeiNameLessPtr, iHeiNameMorePtr, iHeiCount)
            LookBusyAgain("UoA " & x, frmSearch, 0, 0)
            If bMakeCompleteSetToo Then
                ListScopusIdsAndDepartmentalAverageScoresOfAllArticles(sUoa1Filename.Replace("UoA_1", "UoA_" & x), x, sScopusID, iHei, iUoA, fScore, iArticleCount, sHeiName, iHeiNameLessPtr, iHeiNameMorePtr, iHeiCount)
            End If
        Next x


    End Sub

    ''' <summary>
    ''' Writes every article of the selected unit whose institution appears in the unit file, with
    ''' that institution's departmental average score, to a file ending _all_Ids.txt.
    ''' </summary>
    Public Sub ListScopusIdsAndDepartmentalAverageScoresOfAllArticles(ByRef sUoaFilename As String, ByVal iUoASelected As Integer, ByRef sScopusID() As String, ByRef iHei() As Integer, ByRef iUoA() As Integer, ByRef fScore() As Double, ByRef iArticleCount As Integer, ByRef sHeiName() As String, ByRef iHeiNameLessPtr() As Integer, ByRef iHeiNameMorePtr() As Integer, ByRef iHeiCount As Integer)

        Dim sUoaFile1Name As String = s_FilenameNewEnding(sUoaFilename, "_all_Ids.txt")
        Dim sDeptNames() As String
        Dim sSiteNames() As String
        Dim iDeptArticleCounts() As Integer
        Dim fDeptScores() As Double
        Dim iTopArticlesCount() As Integer
        Dim iHeiCount1, iHeiCount2 As Integer
        Dim iHeiCodes() As Integer
        Dim iHei2Int1 As Integer
        Dim iHei2Code1 As Integer

        ReadFileStringIntegerDoubleInteger(sUoaFilename, sDeptNames, sSiteNames, iDeptArticleCounts, fDeptScores, iTopArticlesCount, iHeiCount1)
        ReDim iHeiCodes(iHeiCount1)

        ' iHei2Code1 advances on every row, so iHeiCodes(k) stays aligned with row k and
        ' fDeptScores(iHei2Int1) below reads that same row.
        For z As Integer = 1 To iHeiCount1
            sSiteNames(z) = sSiteNames(z).Trim(Chr(34))                                     ' Remove superfluous inverted commas
            iHei2Code1 += 1
            iHeiCodes(iHei2Code1) = i_GetTriePositionForString(sSiteNames(z), sHeiName, iHeiNameLessPtr, iHeiNameMorePtr, iHeiCount, True)
            ' The trie call passes True here and a negative result is treated as not found; the
            ' message only warns, the loop continues and the negative code stays in iHeiCodes.
            If (iHeiCodes(iHei2Code1) < 0) Then MsgBox("Can't find institution in Rutra file!" & vbCrLf & sSiteNames(z))
        Next z


        Dim fs0 As New StreamWriter(sUoaFile1Name)
        fs0.WriteLine("Scopus_Id" & vbTab & "Hei" & vbTab & "Av score" & vbTab & "Score")


        ' Each article is checked against every listed institution and written once for each entry
        ' its trie position matches.
        For iArticleCounter As Integer = 1 To iArticleCount
            If iUoA(iArticleCounter) = iUoASelected Then
                For iHei2Int1 = 1 To iHei2Code1
                    If iHei(iArticleCounter) = iHeiCodes(iHei2Int1) Then
                        fs0.WriteLine(sScopusID(iArticleCounter) & vbTab & sHeiName(iHei(iArticleCounter)) & vbTab & Format(fDeptScores(iHei2Int1), "0.000") & vbTab & Format(fScore(iArticleCounter), "0.000"))
                    End If
                Next iHei2Int1
            End If
        Next iArticleCounter

        fs0.Close()

    End Sub

    ''' <summary>
    ''' Writes every article of institutions whose selection count equals their article count, then
    ''' random samples for up to two institutions that are only partly selected.
    ''' </summary>
    Public Sub ListScopusIdsOfNBy2Articles(ByRef sUoaFilename As String, _
                                           ByVal iUoASelected As Integer, _
                                           ByRef sScopusID() As String, _
                                           ByRef iHei() As Integer, _
                                           ByRef iUoA() As Integer, _
                                           ByRef fScore() As Double, _
                                           ByRef iArticleCount As Integer, _
                                           ByRef sHeiName() As String, _
                                           ByRef iHeiNameLessPtr() As Integer, _
                                           ByRef iHeiNameMorePtr() As Integer, _
                                           ByRef iHeiCount As Integer)
        ' Copy article Scopus ids into a ref <file>Ids.txt < from...>

        Dim sUoaFile1Name As String = s_FilenameNewEnding(sUoaFilename, "_Ids.txt")
        Dim sDeptNames() As String
        Dim sSiteNames() As String
        Dim iDeptArticleCounts() As Integer
        Dim fDeptScores() As Double
        Dim iTopArticlesCount() As Integer
        Dim iHeiCount1, iHeiCount2 As Integer
        Dim iHeiCodes() As Integer
        Dim iHei2Int1 As Integer
        Dim iHei2Code1 As Integer
        Dim fDeptScoresTop() As String
        Dim iArticleNoDoneTopToMakeN, iHei2Code3Top, iArticleNoToMakeNTop As Integer
        Dim fDeptScoresBottom() As String
        Dim iArticleNoDoneBottomToMakeN, iHei2Code3Bottom, iArticleNoToMakeNBottom As Integer


        ReadFileStringIntegerDoubleInteger(sUoaFilename, sDeptNames, sSiteNames, iDeptArticleCounts, fDeptScores, iTopArticlesCount, iHeiCount1)
        ReDim iHeiCodes(iHeiCount1)

        For z As Integer = 1 To iHeiCount1
            sSiteNames(z) = sSiteNames(z).Trim(Chr(34))                                     ' Remove superfluous inverted commas
            ' Only rows with a positive article count receive a code, so iHeiCodes is compacted
            ' and iHei2Int1 below counts kept rows, not file rows.
            If iDeptArticleCounts(z) > 0 Then        ' test: inc new depts with no top articles
                iHei2Code1 += 1
                iHeiCodes(iHei2Code1) = i_GetTriePositionForString(sSiteNames(z), sHeiName, iHeiNameLessPtr, iHeiNameMorePtr, iHeiCount, True)
                If (iHeiCodes(iHei2Code1) < 0) Then MsgBox("Can't find institution in Rutra file!" & vbCrLf & sSiteNames(z))
            End If
        Next z


        ' Each buffer holds up to 10000 lines, stored from index 1.
        ReDim fDeptScoresTop(10000)
        ReDim fDeptScoresBottom(10000)

        Dim fs0 As New StreamWriter(sUoaFile1Name)
        fs0.WriteLine("Scopus_Id" & vbTab & "Hei" & vbTab & "Av score" & vbTab & "Score")


        For iArticleCounter As Integer = 1 To iArticleCount
            If iUoA(iArticleCounter) = iUoASelected Then
                For iHei2Int1 = 1 To iHei2Code1
                    If iHei(iArticleCounter) = iHeiCodes(iHei2Int1) Then
                        ' Institutions with a selection count of zero contribute nothing.
                        If iTopArticlesCount(iHei2Int1) > 0 Then
                            ' The whole department is selected, so the line is written at once;
                            ' Exit For stops checking further codes for this article.
                            If iDeptArticleCounts(iHei2Int1) = iTopArticlesCount(iHei2Int1) Then
                                fs0.WriteLine(sScopusID(iArticleCounter) & vbTab & sHeiName(iHei(iArticleCounter)) & vbTab & Format(fDeptScores(iHei2Int1), "0.000") & vbTab & Format(fScore(iArticleCounter), "0.000"))
                                Exit For
                            ElseIf iHei2Code3Top = 0 OrElse iHei2Code3Top = iHeiCodes(iHei2Int1) Then
                                iHei2Code3Top = iHeiCodes(iHei2Int1)
                                iArticleNoToMakeNTop = iTopArticlesCount(iHei2Int1)
                                iArticleNoDoneTopToMakeN += 1
                                fDeptScoresTop(iArticleNoDoneTopToMakeN) = sScopusID(iArticleCounter) & vbTab & sHeiName(iHei(iArticleCounter)) & vbTab & Format(fDeptScores(iHei2Int1), "0.000") & vbTab & Format(fScore(iArticleCounter), "0.000")
                            ElseIf iHei2Code3Bottom = 0 OrElse iHei2Code3Bottom = iHeiCodes(iHei2Int1) Then
                                iHei2Code3Bottom = iHeiCodes(iHei2Int1)
                                iArticleNoToMakeNBottom = iTopArticlesCount(iHei2Int1)
                                iArticleNoDoneBottomToMakeN += 1
                                fDeptScoresBottom(iArticleNoDoneBottomToMakeN) = sScopusID(iArticleCounter) & vbTab & sHeiName(iHei(iArticleCounter)) & vbTab & Format(fDeptScores(iHei2Int1), "0.000") & vbTab & Format(fScore(iArticleCounter), "0.000")
                            Else
                                ' A third distinct partly selected institution only triggers a
                                ' warning, and its article is left out.
                                MsgBox("Error! Three top and bottom institutions")
                            End If
                        End If
                    End If
                Next iHei2Int1
            End If
        Next iArticleCounter


        ' The samples are appended after the fully selected articles; an empty buffer adds
        ' nothing.
        ListScopusSample(iArticleNoDoneTopToMakeN, fDeptScoresTop, iArticleNoToMakeNTop, fs0)
        ListScopusSample(iArticleNoDoneBottomToMakeN, fDeptScoresBottom, iArticleNoToMakeNBottom, fs0)
        fs0.Close()


    End Sub

    ''' <summary>
    ''' Gives each stored line a Rnd key and sorts the indices by key, which yields a random order;
    ''' the first iNumberToSample lines in that order are written, so iNumberToSample is expected
    ''' not to exceed iTopSampleCount.
    ''' </summary>
    Private Sub ListScopusSample(ByVal iTopSampleCount As Integer, ByRef sTopSample() As String, ByVal iNumberToSample As Integer, ByRef swOut As StreamWriter)

        Dim fRnd() As Double
        Dim iRndOrder() As Integer
        ' An empty buffer writes nothing, even when iNumberToSample is nonzero.
        If iTopSampleCount > 0 Then
            ReDim fRnd(iTopSampleCount)
            ReDim iRndOrder(iTopSampleCount)
            For i As Integer = 1 To iTopSampleCount
                iRndOrder(i) = i
                fRnd(i) = Rnd()
            Next i
            QuickSortDoubleViaIndex(fRnd, iRndOrder, 1, iTopSampleCount)
            For i As Integer = 1 To iNumberToSample
                swOut.WriteLine(sTopSample(iRndOrder(i)))
            Next i
        End If

    End Sub

    Public Sub RefPickNarticlesInTopAndBottomHeis_AllFiles(ByRef sUoa1Filename As String, ByVal iTopCount As Integer, ByRef frmSearch As Search)

        For x As Integer = 1 To 34
            ' The replaced text includes ".txt", so only a name ending in UoA_1.txt changes, e.g.
            ' into UoA_12.txt.
            RefPickNarticlesInTopAndBottomHeis(sUoa1Filename.Replace("UoA_1.txt", "UoA_" & x & ".txt"), iTopCount)
        Next x

    End Sub

    ''' <summary>
    ''' Ranks institutions by departmental score, then sets how many articles to take from each end
    ''' so each end totals iTopCount, writing the table to a file ending _&lt;N&gt;x2.txt, e.g.
    ''' _5x2.txt for 5.
    ''' </summary>
    Public Sub RefPickNarticlesInTopAndBottomHeis(ByRef sUoa1Filename As String, ByVal iTopCount As Integer)

        Dim sUoaFile1Name As String = s_FilenameNewEnding(sUoa1Filename, "_" & iTopCount & "x2.txt")
        Dim sDeptNames() As String
        Dim sSiteNames() As String
        Dim iDeptArticleCounts() As Integer
        Dim fDeptScores() As Double
        Dim iHeiCount As Integer
        Dim iArticleCountTotal As Integer
        Dim iSortOrder() As Integer
        Dim iTopArticlesCount() As Integer
        Dim iNumberToPick As Integer

        ReadFileStringIntegerDouble(sUoa1Filename, sDeptNames, sSiteNames, iDeptArticleCounts, fDeptScores, iHeiCount)
        ReDim iSortOrder(iHeiCount)
        ReDim iTopArticlesCount(iHeiCount)

        For z As Integer = 1 To iHeiCount
            iSortOrder(z) = z
        Next z
        ' After this, iSortOrder lists the row numbers in score order, and the rest of the method
        ' reads every row through it.
        QuickSortDoubleViaIndex(fDeptScores, iSortOrder, 1, iHeiCount)

        ' Greedy fill from the first sorted position: with quota 10 and article counts 4, 5, 3, 6
        ' in sorted order it takes 4 (total 4), 5 (total 9), then 1 of 3 (total 10); the last
        ' keeps 0 from ReDim, so at most one institution is partly taken.
        For z As Integer = 1 To iHeiCount
            If iArticleCountTotal < iTopCount Then
                If iDeptArticleCounts(iSortOrder(z)) + iArticleCountTotal <= iTopCount Then     ' if the remaining quota can accommodate all the dept's articles
                    iNumberToPick = iDeptArticleCounts(iSortOrder(z))
                Else                                            ' else only some of the dept's articles can be accommodated
                    iNumberToPick = (iTopCount - iArticleCountTotal)
                End If
                iTopArticlesCount(iSortOrder(z)) = iNumberToPick
                iArticleCountTotal = iArticleCountTotal + iNumberToPick
            End If
        Next z

        ' The total is reset so the same quota fills from the other end; when the two ends
        ' overlap, this pass overwrites the first pass's count for the institutions they share.
        iArticleCountTotal = 0
        For z As Integer = iHeiCount To 1 Step -1
            If iArticleCountTotal < iTopCount Then
                If iDeptArticleCounts(iSortOrder(z)) + iArticleCountTotal <= iTopCount Then     ' if the remaining quota can accommodate all the dept's articles
                    iNumberToPick = iDeptArticleCounts(iSortOrder(z))
                Else                                            ' else only some of the dept's articles can be accommodated
                    iNumberToPick = (iTopCount - iArticleCountTotal)
                End If
                iTopArticlesCount(iSortOrder(z)) = iNumberToPick
                iArticleCountTotal = iArticleCountTotal + iNumberToPick
            End If
        Next z


        Dim fs0 As New StreamWriter(sUoaFile1Name)
        ' The heading row uses sDeptNames entries 0 to 2 plus "Select", and data rows follow in
        ' sorted order.
        fs0.WriteLine(sDeptNames(0) & vbTab & sDeptNames(1) & vbTab & sDeptNames(2) & vbTab & "Select")

        For z As Integer = 1 To iHeiCount
            fs0.WriteLine(sSiteNames(iSortOrder(z)) & vbTab & iDeptArticleCounts(iSortOrder(z)) & vbTab & Format(fDeptScores(iSortOrder(z)), "0.000") & vbTab & iTopArticlesCount(iSortOrder(z)))
        Next z
        fs0.Close()


    End Sub


End Module
