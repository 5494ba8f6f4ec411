' Adds derived columns to tab-separated Scopus API export files and builds related per-folder and
' per-country files. The author columns come from two passes: per-year AuthorMnlcs.txt tables are
' merged into one shared set of author arrays (a reversed-id trie plus parallel count and score
' arrays), and then every matching export file is rewritten in place with statistics for its first
' author and its most prolific author. The journal routines load a journal-to-value table into a
' trie and append one value column per row, walking folder trees depth-first. Each in-place
' rewrite moves the file to a backup, streams it back line by line with extra cells, and then
' deletes the backup.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Partial Module WoSandScopus

    ''' <summary>
    ''' For each row with a non-empty author-id column, adds the paper's NLCS value, one article and
    ''' a fractional author share to every distinct author listed. Author ids are stored reversed in
    ''' the trie, so any lookup must reverse them the same way to find them.
    ''' </summary>
    Private Sub ScopusApiLoadAuthorNlcsAndPubsForOneFile(ByRef sScopusFile As String,
        ByRef sScopusIdReversed() As String, ByRef iScopusIdReversedLessPtr() As Integer,
        ByRef iScopusIdReversedMorePtr() As Integer, ByRef iScopusIdReversedCount As Integer,
        ByRef fScopusIdNlcs() As Single, ByRef sAuthorIdReversed() As String, ByRef iAuthorIdReversedLessPtr() As Integer,
        ByRef iAuthorIdReversedMorePtr() As Integer, ByRef iAuthorIdReversedCount As Integer, ByRef iAuthorArticleCount() As Integer,
        ByRef fAuthorFractionalAuthorCount() As Single, ByRef fAuthorNlcsSum() As Single, ByRef iAuthorIdMax As Integer)

        ' The first line is read and discarded as the header, so data handling starts from the
        ' second line.
        Dim stRead As IO.StreamReader = New IO.StreamReader(sScopusFile)
        Dim sLine As String = stRead.ReadLine
        If sLine IsNot Nothing Then sLine = stRead.ReadLine
        Dim sLineSplit(), sAuthorIds() As String
        Dim iAuthorCount, iScopusId, iAuthorId, i As Integer
        Dim fAuthorNlcs As Single
        Do While sLine IsNot Nothing
            sLineSplit = sLine.Split(vbTab)
            If UBound(sLineSplit) >= igScopusApiAuthorIdsCol Then
                If sLineSplit(igScopusApiAuthorIdsCol) <> "" Then
                    ' The Scopus id is lowercased, stripped of its "scopus_id:" prefix and
                    ' reversed, which must match how keys were put into sScopusIdReversed or the
                    ' lookup returns 0.
                    sLineSplit(0) = StrReverse((sLineSplit(0)).ToLower.Replace("scopus_id:", ""))
                    iScopusId = i_GetTriePositionForString(sLineSplit(0), sScopusIdReversed, iScopusIdReversedLessPtr,
                        iScopusIdReversedMorePtr, iScopusIdReversedCount, True)
                    ' A paper whose id is not in the NLCS trie still counts, with a neutral NLCS
                    ' of 1 added to each of its authors.
                    If iScopusId > 0 Then fAuthorNlcs = fScopusIdNlcs(iScopusId) Else fAuthorNlcs = 1
                    sAuthorIds = sLineSplit(igScopusApiAuthorIdsCol).Split("|")
                    ' Sorting puts repeated author ids next to each other so they can be skipped
                    ' by comparing neighbours. With one or two ids, any duplicate is already
                    ' adjacent, so no sort is needed.
                    If UBound(sAuthorIds) > 1 Then
                        Sort.QuickSortStrings(sAuthorIds, 0, UBound(sAuthorIds), 0)
                    End If
                    ' Counts distinct ids first, because every author's fractional share needs the
                    ' final total before any share is added.
                    iAuthorCount = 0
                    For i = 0 To UBound(sAuthorIds)
                        If i = 0 OrElse sAuthorIds(i) <> sAuthorIds(i - 1) Then iAuthorCount = iAuthorCount + 1
                    Next i
                    For i = 0 To UBound(sAuthorIds)
                        If i = 0 OrElse sAuthorIds(i) <> sAuthorIds(i - 1) Then
                            ' All six parallel arrays are doubled together before the trie call,
                            ' so an entry the insert may add always has a slot. Example: with a
                            ' count and limit of 1000000, every array grows to index 2000000.
                            If iAuthorIdReversedCount = iAuthorIdMax Then
                                iAuthorIdMax = iAuthorIdMax * 2
                                ReDim Preserve sAuthorIdReversed(iAuthorIdMax)
                                ReDim Preserve iAuthorIdReversedLessPtr(iAuthorIdMax)
                                ReDim Preserve iAuthorIdReversedMorePtr(iAuthorIdMax)
                                ReDim Preserve iAuthorArticleCount(iAuthorIdMax)
                                ReDim Preserve fAuthorFractionalAuthorCount(iAuthorIdMax)
                                ReDim Preserve fAuthorNlcsSum(iAuthorIdMax)
                            End If
                            ' The final False argument is used where the result is taken directly
                            ' as an array index, unlike the True calls elsewhere that check for 0.
                            iAuthorId = i_GetTriePositionForString(StrReverse(sAuthorIds(i)), sAuthorIdReversed, iAuthorIdReversedLessPtr,
                                iAuthorIdReversedMorePtr, iAuthorIdReversedCount, False)
                            iAuthorArticleCount(iAuthorId) += 1
                            ' Example: ids "a|b|a" sort to a,a,b, which gives iAuthorCount 2, so a
                            ' and b each get 0.5 and a is not counted twice.
                            fAuthorFractionalAuthorCount(iAuthorId) += 1 / iAuthorCount
                            fAuthorNlcsSum(iAuthorId) += fAuthorNlcs
                        End If
                    Next i
                End If
            End If
            sLine = stRead.ReadLine
        Loop
        stRead.Close()
    End Sub

    ''' <summary>
    ''' Builds the merged author statistics for the chosen year range once, then rewrites every
    ''' matching file in the top folder and its immediate subfolders. It returns the sum that the
    ''' per-file calls report.
    ''' </summary>
    Public Function i_ScopusApiAddAuthorStatsColsToEndOfFiles(ByRef sScopusApiFolder As String, iFirstYear As Integer, iLastYear As Integer,
                                                           ByRef sScopusFilesFolder As String, ByRef frmSearch As Search) As Integer
        ' A marker file records that the columns were added, so a rerun can be stopped before the
        ' same columns are appended a second time. Answering Yes returns 0 and changes nothing.
        Dim sAuthorInfoAddedFile As String = sScopusFilesFolder & "\author info added"
        If IO.File.Exists(sAuthorInfoAddedFile) Then
            If MsgBox("Author info already added. Quit?", vbYesNo) = vbYes Then Return 0
        End If

        Dim sFilenamePattern As String = sgScopusApiFilenamePattern
        Dim iAuthorIdReversedCount As Integer
        ' The starting capacity of one million can double while the tables are read, so iAuthorMax
        ' is passed by reference.
        Dim iAuthorMax As Integer = 1000000
        Dim sAuthorIdReversed(iAuthorMax) As String
        Dim iAuthorIdReversedLessPtr(iAuthorMax) As Integer
        Dim iAuthorIdReversedMorePtr(iAuthorMax) As Integer
        Dim iAuthorArticles(iAuthorMax) As Integer
        Dim fAuthorFractionalCount(iAuthorMax) As Single
        Dim fAuthorMnlcs(iAuthorMax) As Single
        ' The loader fills the arrays, the author count and the capacity. The rewrite calls below
        ' then only look entries up and never add any.
        AuthorMnlcsReadFilesCumulatively(sScopusApiFolder, iFirstYear, iLastYear, sAuthorIdReversed, iAuthorIdReversedLessPtr, iAuthorIdReversedMorePtr,
                                         iAuthorArticles, iAuthorIdReversedCount, fAuthorFractionalCount, fAuthorMnlcs, iAuthorMax, frmSearch)

        Dim iFiles As Integer
        iFiles += i_ScopusApiAddAuthorStatsColsToEndOfFilesInFolder(sScopusFilesFolder, sFilenamePattern, sAuthorIdReversed,
                                         iAuthorIdReversedLessPtr, iAuthorIdReversedMorePtr, iAuthorArticles, iAuthorIdReversedCount,
                                         fAuthorFractionalCount, fAuthorMnlcs, frmSearch)
        ' Only one level of subfolders is visited. Deeper folders are not searched.
        Dim sScopusFolder() As String = IO.Directory.GetDirectories(sScopusFilesFolder)
        Dim i As Integer
        For i = 0 To UBound(sScopusFolder)
            iFiles += i_ScopusApiAddAuthorStatsColsToEndOfFilesInFolder(sScopusFolder(i), sFilenamePattern, sAuthorIdReversed,
                                             iAuthorIdReversedLessPtr, iAuthorIdReversedMorePtr, iAuthorArticles, iAuthorIdReversedCount,
                                             fAuthorFractionalCount, fAuthorMnlcs, frmSearch)
        Next i
        ' The marker is written only after every folder has been processed.
        SaveTextToFile("Author info added added " & iFirstYear & " to " & iLastYear, sAuthorInfoAddedFile, False)
        Return iFiles
    End Function


    ''' <summary>
    ''' Rewrites each file in one folder that matches the pattern, updates the progress display
    ''' after each file, and adds up the values the files report.
    ''' </summary>
    Private Function i_ScopusApiAddAuthorStatsColsToEndOfFilesInFolder(ByRef sScopusFilesFolder As String, ByRef sFilenamePattern As String,
                                    ByRef sAuthorIdReversed() As String, ByRef iAuthorIdReversedLessPtr() As Integer,
                                    ByRef iAuthorIdReversedMorePtr() As Integer, ByRef iAuthorArticles() As Integer,
                                    ByVal iAuthorCount As Integer, ByRef fAuthorFractionalCount() As Single,
                                    ByRef fAuthorMnlcs() As Single, ByRef frmSearch As Search) As Integer
        Dim sFiles() As String = IO.Directory.GetFiles(sScopusFilesFolder, sFilenamePattern)
        Dim i, iFiles As Integer
        For i = 0 To UBound(sFiles)
            iFiles += i_ScopusApiAddAuthorStatsColsToEndOfFile(sFiles(i), sAuthorIdReversed, iAuthorIdReversedLessPtr,
                                    iAuthorIdReversedMorePtr, iAuthorArticles, iAuthorCount, fAuthorFractionalCount, fAuthorMnlcs)
            LookBusyDoingArray(i, sFiles, frmSearch)
        Next i
        Return iFiles
    End Function
    ''' <summary>
    ''' Appends six columns to one export file: papers, fractional papers and mean NLCS for the
    ''' listed author with the most papers, and then the same three for the first listed author.
    ''' </summary>
    Private Function i_ScopusApiAddAuthorStatsColsToEndOfFile(ByRef sScopusFile As String,
            ByRef sAuthorIdReversed() As String, ByRef iAuthorIdReversedLessPtr() As Integer, ByRef iAuthorIdReversedMorePtr() As Integer,
            ByRef iAuthorArticles() As Integer, iAuthorCount As Integer, ByRef fAuthorFractionalCount() As Single, ByRef fAuthorMnlcs() As Single) As Integer
        ' Static keeps the confirmation for the rest of the run, so only the first file triggers
        ' the prompt. Any answer other than Yes ends the whole application through End.
        Static bSureQ As Boolean
        If Not bSureQ Then
            If MsgBox("OK to ADD author info columns to the end of " & sScopusFile, vbYesNoCancel) = vbYes Then
                bSureQ = True
            Else
                End
            End If
        End If

        Dim sScopusFileBak As String = sScopusFile & "_bak"
        ' The original is renamed first and the new file is written under the original name. A
        ' failure partway through therefore leaves the data in the _bak file.
        IO.File.Move(sScopusFile, sScopusFileBak)
        Dim stRead As IO.StreamReader = New IO.StreamReader(sScopusFileBak)
        Dim stWrite As IO.StreamWriter = New IO.StreamWriter(sScopusFile)
        Dim sLine As String = stRead.ReadLine()
        If sLine IsNot Nothing Then
            stWrite.WriteLine(sLine & vbTab & "MaxAuthorPapers" & vbTab & "MaxAuthorFracPapers" & vbTab &
                "MaxAuthorMnlcs" & vbTab & "FirstAuthorPapers" & vbTab & "FirstAuthorFracPapers" & vbTab & "FirstAuthorMnlcs")
            sLine = stRead.ReadLine
        End If
        Dim sLineSplit(), sAuthorIds() As String
        Dim iAuthorId, iFirstAuthorId, iMaxAuthorId, iMyAuthorId, iFiles As Integer
        Do While sLine IsNot Nothing
            sLineSplit = sLine.Split(vbTab)
            If UBound(sLineSplit) >= igScopusApiAuthorIdsCol Then
                If sLineSplit(igScopusApiAuthorIdsCol) = "" Then
                    iFirstAuthorId = 0
                    iFiles = iFiles - 1
                Else
                    sAuthorIds = sLineSplit(igScopusApiAuthorIdsCol).Split("|")
                    ' The lookup passes True and treats 0 as an author absent from the merged
                    ' tables.
                    iFirstAuthorId = i_GetTriePositionForString(StrReverse(sAuthorIds(0)), sAuthorIdReversed, iAuthorIdReversedLessPtr,
                                iAuthorIdReversedMorePtr, iAuthorCount, True)
                End If
                If iFirstAuthorId > 0 Then
                    ' Starting from the first author, each later author replaces the current
                    ' choice only with strictly more articles, so ties keep the earlier author.
                    ' Example: counts 5,9,9 pick the second author.
                    iMaxAuthorId = iFirstAuthorId
                    If UBound(sAuthorIds) >= 0 Then
                        For iAuthorId = 1 To UBound(sAuthorIds)
                            iMyAuthorId = i_GetTriePositionForString(StrReverse(sAuthorIds(iAuthorId)), sAuthorIdReversed, iAuthorIdReversedLessPtr,
                                        iAuthorIdReversedMorePtr, iAuthorCount, True)
                            ' Co-authors missing from the tables are skipped rather than compared.
                            If iMyAuthorId > 0 Then
                                If iAuthorArticles(iMyAuthorId) > iAuthorArticles(iMaxAuthorId) Then iMaxAuthorId = iMyAuthorId
                            End If
                        Next
                    End If
                    stWrite.WriteLine(sLine & vbTab & iAuthorArticles(iMaxAuthorId) & vbTab & Format(fAuthorFractionalCount(iMaxAuthorId), "0.000") &
                                       vbTab & Format(fAuthorMnlcs(iMaxAuthorId), "0.000") & vbTab &
                        iAuthorArticles(iFirstAuthorId) & vbTab & Format(fAuthorFractionalCount(iFirstAuthorId), "0.000") & vbTab & Format(fAuthorMnlcs(iFirstAuthorId), "0.000")
                                      )
                Else
                    ' When the first author is unknown, or the author cell is empty, all six cells
                    ' get 1 instead of looked-up values.
                    stWrite.WriteLine(sLine & vbTab & 1 & vbTab & 1 & vbTab & 1 & vbTab & 1 & vbTab & 1 & vbTab & 1)
                    iFiles += 1
                End If
            End If
            sLine = stRead.ReadLine
        Loop
        stRead.Close()
        stWrite.Close()
        Windows.Forms.Application.DoEvents()
        ' The backup is removed only if the rewritten file exists.
        If IO.File.Exists(sScopusFile) Then IO.File.Delete(sScopusFileBak)
        Return iFiles
    End Function
    ''' <summary>
    ''' Merges the AuthorMnlcs.txt tables for each year from iFirstYear to iLastYear into the shared
    ''' arrays, in year order. A missing year shows a message and stops the loop, and the years
    ''' already merged stay in the arrays.
    ''' </summary>
    Public Sub AuthorMnlcsReadFilesCumulatively(ByRef sScopusApiFolder As String, iFirstYear As Integer, iLastYear As Integer,
            ByRef sAuthorIdReversed() As String, ByRef iAuthorIdReversedLessPtr() As Integer, ByRef iAuthorIdReversedMorePtr() As Integer,
            ByRef iAuthorArticles() As Integer, ByRef iAuthorCount As Integer,
            ByRef fAuthorFractionalCount() As Single, ByRef fAuthorMnlcs() As Single, ByRef iAuthorMax As Integer, ByRef frmSearch As Search)
        Dim i As Integer
        Dim sFile As String
        For i = iFirstYear To iLastYear
            sFile = s_ScopusApiYearSubfolder(sScopusApiFolder, i) & "\AuthorMnlcs.txt"
            If Not IO.File.Exists(sFile) Then
                MsgBox("Can't read file " & sFile & vbCrLf & "This file must be created by a starred option in the ScopusApi|Careers menu.")
                Exit For
            End If
            AuthorMnlcsReadFilesAdd(sFile, sAuthorIdReversed, iAuthorIdReversedLessPtr, iAuthorIdReversedMorePtr,
                                         iAuthorArticles, iAuthorCount, fAuthorFractionalCount, fAuthorMnlcs, iAuthorMax)
            LookBusyAgain(iAuthorCount & " authors up to " & i & " AuthorMnlcs.txt read", frmSearch, 0, 0)
        Next i

    End Sub

    ''' <summary>
    ''' Reads one AuthorMnlcs.txt table, whose columns are author id, article count, fractional
    ''' count and mean NLCS after one header line. It adds each row to the author arrays, so the
    ''' same author across several years builds up totals.
    ''' </summary>
    Private Sub AuthorMnlcsReadFilesAdd(ByRef sAuthorMnlcsFile As String, ByRef sAuthorIdReversed() As String,
                                        ByRef iAuthorIdReversedLessPtr() As Integer, ByRef iAuthorIdReversedMorePtr() As Integer,
                                        ByRef iAuthorArticles() As Integer, ByRef iAuthorCount As Integer,
                                        ByRef fAuthorFractionalCount() As Single,
                                        ByRef fAuthorMnlcs() As Single,
                                        ByRef iAuthorMax As Integer)

        Dim stRead As IO.StreamReader = New IO.StreamReader(sAuthorMnlcsFile)
        Dim sLine As String = stRead.ReadLine()
        If sLine IsNot Nothing Then sLine = stRead.ReadLine()
        Dim sLineSplit() As String
        Dim iAuthorId, iMyArticles As Integer
        Dim fMyMnlcs As Single
        Do While sLine IsNot Nothing
            sLineSplit = sLine.Split(vbTab)
            ' The check runs before every insert so the six parallel arrays keep the same bound as
            ' the trie grows.
            If iAuthorCount = iAuthorMax Then
                iAuthorMax = iAuthorMax * 2
                ReDim Preserve sAuthorIdReversed(iAuthorMax)
                ReDim Preserve iAuthorIdReversedLessPtr(iAuthorMax)
                ReDim Preserve iAuthorIdReversedMorePtr(iAuthorMax)
                ReDim Preserve iAuthorArticles(iAuthorMax)
                ReDim Preserve fAuthorFractionalCount(iAuthorMax)
                ReDim Preserve fAuthorMnlcs(iAuthorMax)
            End If
            iAuthorId = i_GetTriePositionForString(StrReverse(sLineSplit(0)), sAuthorIdReversed, iAuthorIdReversedLessPtr,
                                                       iAuthorIdReversedMorePtr, iAuthorCount, False)
            ' Val returns 0 for text that is not numeric, so a malformed count adds nothing.
            iMyArticles = Val(sLineSplit(1))
            fMyMnlcs = Val(sLineSplit(3))
            ' A zero article count marks an author not yet seen, so the first row's values are
            ' copied in unchanged.
            If iAuthorArticles(iAuthorId) = 0 Then
                iAuthorArticles(iAuthorId) = iMyArticles
                fAuthorFractionalCount(iAuthorId) = Val(sLineSplit(2))
                fAuthorMnlcs(iAuthorId) = fMyMnlcs
            Else
                ' The mean NLCS is combined weighted by article count. Example: 4 articles at 2.0
                ' plus 1 at 7.0 give (8+7)/5 = 3.0.
                fAuthorMnlcs(iAuthorId) = (fAuthorMnlcs(iAuthorId) * iAuthorArticles(iAuthorId) + iMyArticles * fMyMnlcs) /
                                          (iAuthorArticles(iAuthorId) + iMyArticles)
                ' The article total is updated only after the weighted mean, which needs the old
                ' count.
                iAuthorArticles(iAuthorId) += iMyArticles
                fAuthorFractionalCount(iAuthorId) += Val(sLineSplit(2))
            End If
            sLine = stRead.ReadLine()
        Loop
        stRead.Close()
    End Sub

    ''' <summary>
    ''' Finds the year's subfolder by the name pattern "&lt;year&gt; in *" and returns the first
    ''' match, or an empty string when none matches.
    ''' </summary>
    Private Function s_ScopusApiYearSubfolder(ByRef sScopusApiFolder As String, iYear As Integer) As String
        Dim sYearSubfolder() As String = IO.Directory.GetDirectories(sScopusApiFolder, iYear & " in *")
        If UBound(sYearSubfolder) >= 0 Then
            Return sYearSubfolder(0)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Starts the journal-value build in each immediate subfolder of sFolder. Files sitting
    ''' directly in sFolder are not processed here.
    ''' </summary>
    Public Sub MakeJifsForScopusApiFiles(ByRef sFolder As String, ByRef frmSearch As Search)
        Dim sFolders() As String = IO.Directory.GetDirectories(sFolder)
        Dim i As Integer
        For i = 0 To UBound(sFolders)
            MakeJifsForScopusApiFilesInFolderAndSubfolders(sFolders(i), frmSearch)
        Next i
    End Sub
    ''' <summary>
    ''' Recursing before handling the current folder means the deepest folders are done first. A
    ''' folder with no matching files produces no output.
    ''' </summary>
    Private Sub MakeJifsForScopusApiFilesInFolderAndSubfolders(ByRef sFolder As String, ByRef frmSearch As Search)
        Dim sFolders() As String = IO.Directory.GetDirectories(sFolder)
        Dim i As Integer
        For i = 0 To UBound(sFolders)
            MakeJifsForScopusApiFilesInFolderAndSubfolders(sFolders(i), frmSearch)
        Next i
        Dim sScopusApiFiles() As String = IO.Directory.GetFiles(sFolder, sgScopusApiFilenamePattern)
        If UBound(sScopusApiFiles) >= 0 Then
            ' These arrays start with room for 100000 journals and are passed, with their limit,
            ' to the averaging routine.
            Dim iAverageFreqMax As Integer = 100000
            Dim sJournal(iAverageFreqMax) As String
            Dim iSitesTotal(iAverageFreqMax) As Integer
            Dim iFiles(iAverageFreqMax) As Integer
            Dim sAllFilesJournal(iAverageFreqMax) As String
            Dim iAllFilesJournalFiles(iAverageFreqMax) As Integer
            Dim iJournalsFound As Integer
            CalculateAverageJifsFromAllFiles(sFolder, sJournal, iSitesTotal, iFiles, sAllFilesJournal, iAllFilesJournalFiles, iJournalsFound, iAverageFreqMax, frmSearch)
            ' The results are saved using the parent path and final name component of this folder,
            ' as the helper functions return them.
            SaveAverageJifsFromAllFiles(s_FolderParent(sFolder), s_FolderFinalOfDirectory(sFolder), sJournal, sAllFilesJournal, iAllFilesJournalFiles, iJournalsFound, frmSearch)
        End If
    End Sub
    ''' <summary>
    ''' Appends one column to every matching file in a folder tree, named after the value file
    ''' without its extension. The value table is reloaded in each folder that has matching files.
    ''' </summary>
    Public Sub ScopusAddJifColumnToFileEndsAllFilesInFolderAndSubfolders(ByRef sJifFile As String, ByRef sFolder As String, ByRef frmSearch As Search)
        Dim sFolders() As String = IO.Directory.GetDirectories(sFolder)
        Dim i As Integer
        For i = 0 To UBound(sFolders)
            ScopusAddJifColumnToFileEndsAllFilesInFolderAndSubfolders(sJifFile, sFolders(i), frmSearch)
        Next i
        Dim sScopusApiFiles() As String = IO.Directory.GetFiles(sFolder, sgScopusApiFilenamePattern)
        If UBound(sScopusApiFiles) < 0 Then Return
        Dim sJifName As String = s_FileNameOfFileWithoutExtension(sJifFile)
        Dim sJournal(), sJIFColValues() As String, iJournalLessPtr(), iJournalMorePtr() As Integer, fJournalJif() As Double
        Dim iJournalCount, iJIFColCount As Integer
        ' Columns 0 and 1 of the value file give the journal key and its numeric value.
        Trie.ReadTrieOfColumnValuesAndDouble(sJifFile, 0, 1, sJournal, iJournalLessPtr, iJournalMorePtr, fJournalJif, iJournalCount, iJIFColCount)
        For i = 0 To UBound(sScopusApiFiles)
            ScopusAddJifColumnToFileEndsOfFile(sJifName, sJournal, iJournalLessPtr, iJournalMorePtr, fJournalJif, iJournalCount, sScopusApiFiles(i))
            LookBusyProcessingArray(sScopusApiFiles, i, frmSearch)
        Next i
    End Sub
    ''' <summary>
    ''' Rewrites one file with the journal's value appended to each row, looking the journal up by
    ''' the exact text in the publication column.
    ''' </summary>
    Private Sub ScopusAddJifColumnToFileEndsOfFile(ByRef sJifName As String, ByRef sJournal() As String,
         ByRef iJournalLessPtr() As Integer, ByRef iJournalMorePtr() As Integer, ByRef fJournalJif() As Double,
         iJournalCount As Integer, ByRef sScopusFile As String)
        Dim sScopusFileBak As String = s_FilenameNewEnding(sScopusFile, ".bak")
        ' The backup is named by swapping the file ending for .bak. Reading from the backup while
        ' writing under the original name avoids reading and writing the same file.
        IO.File.Move(sScopusFile, sScopusFileBak)
        Windows.Forms.Application.DoEvents()
        Dim stRead As IO.StreamReader = New IO.StreamReader(sScopusFileBak)
        Dim stWrite As IO.StreamWriter = New IO.StreamWriter(sScopusFile)
        Dim sLine As String = stRead.ReadLine()
        If sLine IsNot Nothing Then
            stWrite.WriteLine(sLine & vbTab & sJifName)
            sLine = stRead.ReadLine
        End If
        Dim sLineSplit() As String, iJournalPosition As Integer
        Do While sLine IsNot Nothing
            sLineSplit = sLine.Split(vbTab)
            ' A row with too few columns to reach the publication column is not written to the new
            ' file.
            If UBound(sLineSplit) >= igScopusApiPublicationCol Then
                iJournalPosition = i_GetTriePositionForString(sLineSplit(igScopusApiPublicationCol), sJournal, iJournalLessPtr, iJournalMorePtr, iJournalCount, True)
                If iJournalPosition > 0 Then
                    stWrite.WriteLine(sLine & vbTab & Format(fJournalJif(iJournalPosition), "0.000000"))
                Else
                    ' An unmatched journal still gets a trailing empty cell, so the rows keep the
                    ' same number of columns.
                    stWrite.WriteLine(sLine & vbTab)
                End If
            End If
            sLine = stRead.ReadLine
        Loop
        stRead.Close()
        stWrite.Close()
        IO.File.Delete(sScopusFileBak)
        Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Reads the first line of the correlations file through ReadScopusCorrelationFile, passing
    ''' "JIF" as the value to focus on.
    ''' </summary>
    Public Sub ScopusCorrelationsAnalyse(ByRef sCorrelationsFile As String, ByRef frmSearch As Search)
        Dim iCorrelationMax As Integer = 400
        Dim iFirstQColPosition(iCorrelationMax), iSecondQColPosition(iCorrelationMax) As Integer
        ReadScopusCorrelationFile(sCorrelationsFile, "JIF")
    End Sub
    Private Sub ReadScopusCorrelationFile(ByRef sCorrelationsFile As String, ByRef sValueToFocusOn As String)
        Dim stRead As IO.StreamReader = New IO.StreamReader(sCorrelationsFile)
        Dim sLine As String = stRead.ReadLine
        stRead.Close()
    End Sub
    ''' <summary>
    ''' Splits numbered narrow-field files into 27 broad-field files for one country. Each output
    ''' holds the chosen columns, and each id appears at most once per broad field.
    ''' </summary>
    Public Function i_MakeBroadFieldFilesFromStandardNamedNarrowFiles(ByRef sFolder As String, ByRef sFilenamePattern As String,
                                        ByRef sCountry As String, ByRef sColList As String,
                                        iAbstractCol As Integer, iAbstractCharsMin As Integer, bAlsoProcessSubfolders As Boolean, ByRef frmSearch As Search) As Integer
        Dim iMaxNumberOfAuthorsYet As Integer = 3000000
        Dim sAuthorId(iMaxNumberOfAuthorsYet) As String, iAuthorIdLessPtr(iMaxNumberOfAuthorsYet) As Integer, iAuthorIdMorePtr(iMaxNumberOfAuthorsYet) As Integer
        Dim iAuthorCount As Integer
        ' The first dimension is the broad-field index from 0 to 26 and the second is the id's
        ' trie position. ReDim Preserve below can grow only the second.
        Dim bAuthorSelected(26, iMaxNumberOfAuthorsYet) As Boolean
        Dim iCardFields() As Integer = i_ArrayOfIntegerFromListOfInteger(sColList, ",", -1)
        ' The last entry of the column list is the highest column index required, so rows shorter
        ' than that are skipped. This assumes sColList ends with its largest column.
        Dim iSortColMax As Integer = iCardFields(UBound(iCardFields))
        Dim iAuthor As Integer
        Dim i As Integer, sFiles() As String = IO.Directory.GetFiles(sFolder, sFilenamePattern)
        ' The outputs go in the folder of the first matching file, named country plus index, for
        ' example "UK5.txt".
        Dim sCountryFolder As String = s_FolderOfFile(sFiles(0)) & "\"
        Dim stWrite(26) As IO.StreamWriter
        For i = 0 To 26
            stWrite(i) = New IO.StreamWriter(sCountryFolder & sCountry & i & ".txt")
        Next i
        Dim stRead As IO.StreamReader
        Dim iDivision As Integer
        Dim sLine As String, sLineSplit() As String
        For j As Integer = 0 To UBound(sFiles)
            stRead = New IO.StreamReader(sFiles(j))
            LookBusyDoingArray(j, sFiles, frmSearch)
            ' The broad field comes from the first two characters of the file name minus 10.
            ' Example: a file named "23..." goes to output 13.
            iDivision = Val(s_FileNameOfFile(sFiles(j)).Substring(0, 2)) - 10
            sLine = stRead.ReadLine
            If sLine IsNot Nothing Then sLineSplit = sLine.Split(vbTab)
            ' Only the first file's header is copied, reduced to the chosen columns, into all 27
            ' outputs.
            If j = 0 AndAlso sLine IsNot Nothing Then
                For i = 0 To 26
                    WriteArrayColsToTabSeparatedFile(sLineSplit, iCardFields, stWrite(i))
                Next i
            End If
            If sLine IsNot Nothing Then sLine = stRead.ReadLine
            Do While sLine IsNot Nothing
                sLineSplit = sLine.Split(vbTab)
                If UBound(sLineSplit) >= iSortColMax Then
                    ' Only rows for which b_ScopusAuthorsAllFromSpecifiedCountry returns True for
                    ' the country column are kept.
                    If b_ScopusAuthorsAllFromSpecifiedCountry(sLineSplit(igScopusApiCountryCol), sCountry) Then
                        If iMaxNumberOfAuthorsYet = iAuthorCount Then
                            iMaxNumberOfAuthorsYet = iMaxNumberOfAuthorsYet * 2
                            ReDim Preserve sAuthorId(iMaxNumberOfAuthorsYet)
                            ReDim Preserve iAuthorIdLessPtr(iMaxNumberOfAuthorsYet)
                            ReDim Preserve iAuthorIdMorePtr(iMaxNumberOfAuthorsYet)
                            ReDim Preserve bAuthorSelected(26, iMaxNumberOfAuthorsYet)
                        End If
                        ' The column-0 id, with its "scopus_id:" prefix removed and reversed, is
                        ' inserted into the trie. iAuthorCount grows with each new id and is the
                        ' function's result.
                        iAuthor = i_GetTriePositionForString(StrReverse(sLineSplit(0).Replace("scopus_id:", "")), sAuthorId, iAuthorIdLessPtr, iAuthorIdMorePtr, iAuthorCount, False)
                        ' The flag is per broad field, so the same id can still be written once to
                        ' each of several outputs.
                        If Not bAuthorSelected(iDivision, iAuthor) Then
                            bAuthorSelected(iDivision, iAuthor) = True
                            WriteArrayColsToTabSeparatedFile(sLineSplit, iCardFields, stWrite(iDivision))
                        End If
                    End If
                End If
                sLine = stRead.ReadLine
            Loop
            stRead.Close()
            Windows.Forms.Application.DoEvents()
        Next
        For i = 0 To 26
            stWrite(i).Close()
        Next
        Return iAuthorCount
    End Function
    ''' <summary>
    ''' Copies the input file with a "Pages" column added, looking up each row's id in a table
    ''' loaded from the lookup file and leaving the cell empty when the id is not found.
    ''' </summary>
    Public Sub ScopusIdAddInfoColMatchingScopusReverseId(ByRef sInputFile As String, ByRef sScopusIdFieldLookupFile As String, ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim sId() As String, iPapers() As Integer, iIdLessPtr() As Integer, iIdMorePtr() As Integer, iIdCount As Integer
        LoadPageCountForEachScopusId(sScopusIdFieldLookupFile, sId, iPapers, iIdLessPtr, iIdMorePtr, iIdCount)
        LookBusyAgain("Info file read", frmSearch, 0, 0)
        Dim iAuthorMax As Integer = 3000000
        Dim sAuthorId(iAuthorMax) As String, iAuthorIdLessPtr(iAuthorMax) As Integer, iAuthorIdMorePtr(iAuthorMax) As Integer
        Dim bAuthorSelected(26, iAuthorMax) As Boolean
        Dim stWrite As IO.StreamWriter = New IO.StreamWriter(sSaveFile)
        Dim stRead As IO.StreamReader = New IO.StreamReader(sInputFile)
        Dim sLine As String = stRead.ReadLine()
        Dim sLineSplit() As String
        If sLine IsNot Nothing Then
            ' The header gets the new column name, so the data rows below line up with it.
            stWrite.WriteLine(sLine & vbTab & "Pages")
            sLine = stRead.ReadLine
        End If
        Dim i As Integer
        Do While sLine IsNot Nothing
            sLineSplit = sLine.Split(vbTab)
            ' Rows with fewer than seven columns are not copied to the output.
            If UBound(sLineSplit) >= 6 Then
                ' s_ScopusIdReverse turns the column-0 id into the key form used by the lookup
                ' trie, and a result of 0 means no match.
                i = i_GetTriePositionForString(s_ScopusIdReverse(sLineSplit(0)), sId, iIdLessPtr, iIdMorePtr, iIdCount, True)
                If i > 0 Then
                    stWrite.WriteLine(sLine & vbTab & iPapers(i))
                Else
                    stWrite.WriteLine(sLine & vbTab)
                End If
            End If
            sLine = stRead.ReadLine()
        Loop
        stRead.Close()
        stWrite.Close()
    End Sub

End Module
