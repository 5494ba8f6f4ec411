' Splits a tab-separated record file into one output file per broad field code, checks the column
' layout of an assessment file, and merges assessment records with Scopus export files by
' normalized title or by DOI. Each merge first reads the whole assessment file into memory,
' building a tree of keys through i_GetTriePositionForString with parallel Less/More pointer
' arrays, plus a table that lists, for each tree position, the 1-based article numbers sharing
' that key, ended by the first 0. A recursive folder walk then streams every matching Scopus file,
' looks each key up without inserting, writes Scopus line plus assessment line to a combined file
' and marks the article as saved in a Boolean array shared by reference across all files. After
' the walk, every article never marked is written to a separate file.
Option Strict Off
Option Explicit On

Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices.Marshal
Imports System.IO
Imports System.Math
Partial Module WoSandScopus

    ''' <summary>
    ''' Writes copies of the input file named "10 " to "36 " plus its file name in the same folder,
    ''' one per field code; field code c goes to writer c - 10. Returns the number of distinct ids
    ''' added to the local id tree, which only grows for lines whose id was found in the lookup.
    ''' </summary>
    Public Function i_MakeBroadFieldFilesFromSingleFileByScopusIds(ByRef sInputFile As String, ByRef sScopusIdFieldLookupFile As String, ByRef frmSearch As Search) As Integer
        Dim sScopusIdsLookup(), sBroadWosScopusFields() As String
        Dim iScopusIdLessPtr(), iScopusIdMorePtr() As Integer
        Dim iScopusIdCount As Integer
        LoadFieldCodesForEachScopusId(sScopusIdFieldLookupFile, sScopusIdsLookup, sBroadWosScopusFields, iScopusIdLessPtr, iScopusIdMorePtr, iScopusIdCount)
        LookBusyAgain("Field codes read", frmSearch)

        ' Capacity for distinct ids; it doubles when full, e.g. 3,000,000 to 6,000,000, checked
        ' before each insert so the next position always fits.
        Dim iMaxRecords As Integer = 3000000
        Dim sScopusIdInTrie(iMaxRecords) As String
        Dim iWorkAuthorsLessPtr(iMaxRecords) As Integer
        Dim iWorkAuthorsMorePtr(iMaxRecords) As Integer
        ' One flag per field and id position, so an id already written to a field file is not
        ' written there again even if it appears on later lines.
        Dim bSciWorkAreaInCurrentRecord(26, iMaxRecords) As Boolean
        Dim iWorkAuthorsCount As Integer
        Dim iWorkAuthorsPtr, iSciWorkAreaCode As Integer
        Dim i, iWorkAuthorAreasCount, iLine As Integer
        Dim r As StreamReader
        Dim sLine As String
        Dim sParts(), sWorkAreas() As String
        Dim sWorkIds As String
        Dim sFolder As String = s_FolderOfFile(sInputFile) & "\"
        Dim sFileName As String = s_FileNameOfFile(sInputFile)
        Dim w(26) As StreamWriter
        For iSciWorkAreaCode = 0 To 26
            w(iSciWorkAreaCode) = New StreamWriter(sFolder & CStr(iSciWorkAreaCode + 10) & " " & sFileName)
        Next
        r = New StreamReader(sInputFile)
        ' The header line is copied to every output file; an empty input leaves each file with no
        ' lines.
        sLine = r.ReadLine
        If Not sLine Is Nothing Then
            For iSciWorkAreaCode = 0 To 26
                w(iSciWorkAreaCode).WriteLine(sLine)
            Next
            sLine = r.ReadLine
        End If
        While Not sLine Is Nothing
            sParts = sLine.Split(vbTab)
            ' Lines with fewer than seven tab-separated fields are ignored.
            If UBound(sParts) >= 6 Then
                sWorkIds = s_ScopusIdReverse(sParts(0))
                ' Lookup only; a result of 0 or less means the id has no field codes and the line
                ' is written nowhere.
                iWorkAuthorsPtr = i_GetTriePositionForString(sWorkIds, sScopusIdsLookup, iScopusIdLessPtr, iScopusIdMorePtr, iScopusIdCount, True)
                If iWorkAuthorsPtr > 0 Then
                    ' Duplicate codes within the "|"-separated list are removed, so a code listed
                    ' twice still gives one pass.
                    sWorkAreas = s_UniqueFieldsInList(sBroadWosScopusFields(iWorkAuthorsPtr), "|", 2)
                    iWorkAuthorAreasCount = UBound(sWorkAreas)
                    For i = 0 To iWorkAuthorAreasCount
                        iSciWorkAreaCode = Val(sWorkAreas(i)) - 10
                        If iWorkAuthorsCount = iMaxRecords Then
                            iMaxRecords *= 2
                            ' ReDim Preserve can only change the last dimension, which is why the
                            ' flag array keeps the field index first and the id position last.
                            ReDim Preserve sScopusIdInTrie(iMaxRecords)
                            ReDim Preserve iWorkAuthorsLessPtr(iMaxRecords)
                            ReDim Preserve iWorkAuthorsMorePtr(iMaxRecords)
                            ReDim Preserve bSciWorkAreaInCurrentRecord(26, iMaxRecords)
                        End If
                        ' The key for the local tree is built from the raw id with "scopus_id:"
                        ' removed and reversed; it differs from the lookup key and only has to be
                        ' consistent within this run.
                        sWorkIds = StrReverse(sParts(0).Replace("scopus_id:", ""))
                        ' Called with False, its result is used directly as a row in the flag
                        ' array, so it serves as the position of this id whether new or already
                        ' present.
                        iLine = i_GetTriePositionForString(sWorkIds, sScopusIdInTrie, iWorkAuthorsLessPtr, iWorkAuthorsMorePtr, iWorkAuthorsCount, False)
                        If bSciWorkAreaInCurrentRecord(iSciWorkAreaCode, iLine) Then
                            'RTfile already got written
                        Else
                            bSciWorkAreaInCurrentRecord(iSciWorkAreaCode, iLine) = True
                            w(iSciWorkAreaCode).WriteLine(sLine)

                        End If
                    Next
                End If
            End If
            sLine = r.ReadLine
        End While
        r.Close()
        ' Lets pending UI messages run before the writers are closed.
        Application.DoEvents()
        For iSciWorkAreaCode = 0 To 26
            w(iSciWorkAreaCode).Close()
        Next
        i_MakeBroadFieldFilesFromSingleFileByScopusIds = iWorkAuthorsCount
    End Function

    ''' <summary>
    ''' Compares each "|"-separated entry exactly and case-sensitively with sCountry. Example:
    ''' "UK|UK" gives True, "UK|France" gives False, and "UK|" gives False because the trailing
    ''' empty entry differs from "UK".
    ''' </summary>
    Public Function b_ScopusAuthorsAllFromSpecifiedCountry(ByRef sAuthorAffiliations As String, ByRef sCountry As String) As Boolean
        'Returns true if all authors are from the specific country
        If sAuthorAffiliations Is Nothing OrElse sAuthorAffiliations = "" Then Return False
        ' A value with no separator is a single country, compared directly.
        If sAuthorAffiliations.IndexOf("|") < 0 Then
            If sAuthorAffiliations = sCountry Then Return True
            Return False
        End If
        Dim aScopusCountries() As String = sAuthorAffiliations.Split("|")
        Dim iLastCountry As Integer = UBound(aScopusCountries)
        For j As Integer = 0 To iLastCountry
            If aScopusCountries(j) <> sCountry Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Walks a tab-separated assessment file and, for each layout problem, shows the line and
    ''' header and asks whether to stop; answering Yes closes the file and exits without the closing
    ''' summary.
    ''' </summary>
    Public Sub CheckRutraDataFormat(ByRef sRutraFile As String, ByVal bWithScopus As Boolean)
        Dim iScoreCol As Integer = 47
        Dim iUoACol As Integer = 1
        Dim iDoiCol As Integer = 19
        Dim iYearCol As Integer = 21
        ' With Scopus columns in front, each checked column shifts by 29: score 47 to 76, unit 1
        ' to 30, DOI 19 to 48, year 21 to 50.
        Dim iScopusCols As Integer = 29
        If bWithScopus Then
            iScoreCol += iScopusCols
            iUoACol += iScopusCols
            iDoiCol += iScopusCols
            iYearCol += iScopusCols
        End If
        Dim r As New StreamReader(sRutraFile)
        Dim sHdrLine As String = r.ReadLine
        Dim sHdr() As String = sHdrLine.Split(vbTab)
        Dim iCols As Integer = sHdr.Length
        Dim sParts() As String
        Dim sLine As String = r.ReadLine
        Dim i As Integer = 2
        While sLine IsNot Nothing
            sParts = sLine.Split(vbTab)
            ' The header's column count is the reference for every data line.
            If sParts.Length <> iCols Then
                If MsgBox("Line " & CStr(i) & " has " & CStr(sParts.Length + 1) & " cols instead of " &
                          CStr(iCols + 1) & vbCrLf & sLine & vbCrLf & vbCrLf &
                          sHdrLine & vbCrLf & vbCrLf & "Quit now?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    r.Close()
                    Exit Sub
                End If
            End If
            ' Lines with fewer columns than the header skip the field checks, so the fixed column
            ' positions are only read when present; lines with more columns are still checked.
            If sParts.Length >= iCols Then
                Select Case sParts(iScoreCol)
                    ' Only these exact strings pass, so " 3" or "3.0" is reported.
                    Case "0", "1", "2", "3", "4"
                    Case Else
                        If MsgBox("Line " & CStr(i) & " with " & CStr(sParts.Length + 1) & " cols has score " & sParts(iScoreCol) & " instead of 0,1,2,3,4" & vbCrLf & sLine & vbCrLf & vbCrLf & sHdrLine & vbCrLf & vbCrLf & "Quit now?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            r.Close()
                            Exit Sub
                        End If
                End Select
                Select Case sParts(iYearCol)
                    Case "2014", "2015", "2016", "2017", "2018", "2019", "2020", "2021"
                    Case Else
                        If MsgBox("Line " & CStr(i) & " with " & CStr(sParts.Length + 1) & " cols has year " & sParts(iYearCol) & " instead of 2014-21" & vbCrLf & sLine & vbCrLf & vbCrLf & sHdrLine & vbCrLf & vbCrLf & "Quit now?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            r.Close()
                            Exit Sub
                        End If
                End Select
                If sParts(iDoiCol).IndexOf("""") >= 0 OrElse sParts(iDoiCol).IndexOf("'") >= 0 Then
                    If MsgBox("Line " & CStr(i) & " with " & CStr(sParts.Length + 1) & " cols has illegal chars in DOI " & sParts(iDoiCol) & vbCrLf & sLine & vbCrLf & vbCrLf & sHdrLine & vbCrLf & vbCrLf & "Quit now?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        r.Close()
                        Exit Sub
                    End If
                End If
                ' Val returns 0 for text that does not start with a number, so a blank or
                ' non-numeric unit is reported as outside 1 to 34.
                If Val(sParts(iUoACol)) < 1 OrElse Val(sParts(iUoACol)) > 34 Then
                    If MsgBox("Line " & CStr(i) & " with " & CStr(sParts.Length + 1) & " cols has illegal UoA " & sParts(iUoACol) & vbCrLf & sLine & vbCrLf & vbCrLf & sHdrLine & vbCrLf & vbCrLf & "Quit now?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        r.Close()
                        Exit Sub
                    End If
                End If
            End If
            sLine = r.ReadLine
            i += 1
        End While
        r.Close()
        ' i - 1 is the number of lines read including the header: a header plus three data lines
        ' leaves i at 5 and reports 4.
        MsgBox(CStr(i - 1) & " lines including header. Line lengths, UoA, Score and some DOI chars checked.")
    End Sub

    ''' <summary>
    ''' Title merge: articles are numbered from 1 in file order, up to 50000 data lines, with up to
    ''' 101 article numbers per distinct title. Writes matches to the file ending "ScopusT.txt" and
    ''' unmatched articles to "NoScopusT.txt". Returns the number of data lines written to the
    ''' combined file.
    ''' </summary>
    Public Function i_MergeRutraWithScopusByTitle(ByRef sRutraFile As String, ByVal iRutraTitleCol As Integer, ByRef sScopusFolder As String, ByVal iScopusTitleCol As Integer, ByRef frmSearch As Search) As Integer
        'returns the number of records in the combined file at most with duplicates due to empty title and empty doi

        Dim iMaxRutraTitles As Integer = 50000
        Dim sRutraArticles(iMaxRutraTitles), sRutraTitles(iMaxRutraTitles) As String
        Dim iRutraArticleCount, iRutraTitleCount As Integer
        Dim iRutraTitleLessPtr(iMaxRutraTitles), iRutraTitleMorePtr(iMaxRutraTitles) As Integer
        ' Row per title position, columns list the articles with that title; 0 marks an empty slot
        ' and ends the list.
        Dim iRutraArticleMatchingTitle(iMaxRutraTitles, 100) As Integer
        ReadRutraAndTitles(sRutraFile, iRutraTitleCol, sRutraArticles, iRutraArticleCount, sRutraTitles, iRutraTitleLessPtr, iRutraTitleMorePtr, iRutraArticleMatchingTitle, iRutraTitleCount)
        ' Sized after reading so indexes 1 to iRutraArticleCount are valid; index 0 is unused.
        Dim bRutraArticleSaved(iRutraArticleCount) As Boolean
        Dim sRutraHdr As String = s_FirstLineOfFile(sRutraFile)
        ' The Scopus header is taken from a file matching the global Scopus file pattern anywhere
        ' under the folder, so all Scopus files are expected to share one layout.
        Dim sScopusHdr As String = s_FirstLineOfAnyTextFileInFolderOrSubfolders(sScopusFolder, sgScopusApiFilenamePattern, False)
        Dim wCombined As StreamWriter = New StreamWriter(s_FilenameNewEnding(sRutraFile, "ScopusT.txt"))
        ' Header order matches the data lines written by the one-file merge: Scopus columns first,
        ' then assessment columns.
        wCombined.WriteLine(sScopusHdr & vbTab & sRutraHdr)

        Dim iTitleMatchedArticles As Integer
        MergeRutraWithScopusByTitleAllFilesAndSubfolders(sScopusFolder, iScopusTitleCol, sRutraArticles, iRutraArticleCount, sRutraTitles, iRutraTitleLessPtr, iRutraTitleMorePtr, iRutraArticleMatchingTitle, iRutraTitleCount, bRutraArticleSaved, iTitleMatchedArticles, wCombined, frmSearch)
        wCombined.Close()

        Dim wNoScopus As StreamWriter = New StreamWriter(s_FilenameNewEnding(sRutraFile, "NoScopusT.txt"))
        wNoScopus.WriteLine(sRutraHdr)
        ' Articles still unmarked after the whole folder walk are the ones with no accepted Scopus
        ' match.
        For i As Integer = 1 To iRutraArticleCount
            If bRutraArticleSaved(i) Then
                ' don't print duplicates due to empty title and empty doi   
            Else
                wNoScopus.WriteLine(sRutraArticles(i))
            End If
        Next
        wNoScopus.Close()
        i_MergeRutraWithScopusByTitle = iTitleMatchedArticles
    End Function

    ''' <summary>
    ''' DOI merge, same flow as the title merge but keyed on cleaned lowercase DOIs, up to 150000
    ''' data lines and 35 article numbers per DOI. Writes to files ending "Scopus.txt" and
    ''' "NoScopus.txt".
    ''' </summary>
    Public Function i_MergeRutraWithScopusByDoi(ByRef sRutraFile As String, ByVal iRutraDoiCol As Integer, ByRef sScopusFolder As String, ByVal iScopusDoiCol As Integer, ByRef frmSearch As Search) As Integer
        'returns the number of records in the combined file at most with duplicates due to empty doi and empty doi

        Dim iMaxRutraDois As Integer = 150000
        Dim sRutraArticles(iMaxRutraDois), sRutraDOIs(iMaxRutraDois) As String
        Dim iRutraArticleCount, iRutraDoiCount As Integer
        Dim iRutraDoiLessPtr(iMaxRutraDois), iRutraDoiMorePtr(iMaxRutraDois) As Integer
        ' Each article is stored under at most one DOI, so once a DOI row is written all of its
        ' articles are marked and the row is skipped afterwards.
        Dim iRutraArticleMatchingDoi(iMaxRutraDois, 34) As Integer
        ReadRutraAndDois(sRutraFile, iRutraDoiCol, sRutraArticles, iRutraArticleCount, sRutraDOIs, iRutraDoiLessPtr, iRutraDoiMorePtr, iRutraArticleMatchingDoi, iRutraDoiCount)
        Dim bRutraArticleSaved(iRutraArticleCount) As Boolean
        Dim sRutraHdr As String = s_FirstLineOfFile(sRutraFile)
        Dim sScopusHdr As String = s_FirstLineOfAnyTextFileInFolderOrSubfolders(sScopusFolder, sgScopusApiFilenamePattern, False)
        Dim wCombined As StreamWriter = New StreamWriter(s_FilenameNewEnding(sRutraFile, "Scopus.txt"))
        wCombined.WriteLine(sScopusHdr & vbTab & sRutraHdr)

        Dim iDoiMatchedArticles As Integer
        MergeRutraWithScopusByDoiAllFilesAndSubfolders(sScopusFolder, iScopusDoiCol, sRutraArticles, iRutraArticleCount, sRutraDOIs, iRutraDoiLessPtr, iRutraDoiMorePtr, iRutraArticleMatchingDoi, iRutraDoiCount, bRutraArticleSaved, iDoiMatchedArticles, wCombined, frmSearch)
        wCombined.Close()

        Dim wNoScopus As StreamWriter = New StreamWriter(s_FilenameNewEnding(sRutraFile, "NoScopus.txt"))
        wNoScopus.WriteLine(sRutraHdr)
        For i As Integer = 1 To iRutraArticleCount
            If bRutraArticleSaved(i) Then
                ' don't print duplicates due to empty title and empty doi   
            Else
                wNoScopus.WriteLine(sRutraArticles(i))
            End If
        Next
        wNoScopus.Close()
        i_MergeRutraWithScopusByDoi = iDoiMatchedArticles
    End Function
    ''' <summary>
    ''' Processes matching files in this folder first, then each subfolder depth-first; the match
    ''' counter and saved flags carry across all of them.
    ''' </summary>
    Private Sub MergeRutraWithScopusByTitleAllFilesAndSubfolders(ByRef sScopusFolder As String, ByVal iScopusTitleCol As Integer, ByRef sRutraArticles() As String, ByRef iRutraArticleCount As Integer, ByRef sRutraTitles() As String, ByRef iRutraTitleLessPtr() As Integer, ByRef iRutraTitleMorePtr() As Integer, ByRef iRutraArticleMatchingTitle(,) As Integer, ByRef iRutraTitleCount As Integer, ByRef bRutraArticleSaved() As Boolean, ByRef iTitleMatchedArticles As Integer, ByRef swCombined As StreamWriter, ByRef frmSearch As Search)

        ' An empty result gives UBound -1, so the loop body does not run.
        Dim sScopusFiles() As String = Directory.GetFiles(sScopusFolder, sgScopusApiFilenamePattern)
        For i As Integer = 0 To UBound(sScopusFiles)
            MergeRutraWithScopusByTitleOneFile(sScopusFiles(i), iScopusTitleCol, sRutraArticles, iRutraArticleCount, sRutraTitles, iRutraTitleLessPtr, iRutraTitleMorePtr, iRutraArticleMatchingTitle, iRutraTitleCount, bRutraArticleSaved, iTitleMatchedArticles, swCombined)
            ' Shows the running match total after each file.
            LookBusyAgain(iTitleMatchedArticles & " matches: " & sScopusFiles(i), frmSearch)
        Next
        Dim sSubFolders() As String = Directory.GetDirectories(sScopusFolder)
        For i As Integer = 0 To UBound(sSubFolders)
            MergeRutraWithScopusByTitleAllFilesAndSubfolders(sSubFolders(i), iScopusTitleCol, sRutraArticles, iRutraArticleCount, sRutraTitles, iRutraTitleLessPtr, iRutraTitleMorePtr, iRutraArticleMatchingTitle, iRutraTitleCount, bRutraArticleSaved, iTitleMatchedArticles, swCombined, frmSearch)
        Next
    End Sub

    Private Sub MergeRutraWithScopusByDoiAllFilesAndSubfolders(ByRef sScopusFolder As String, ByVal iScopusDoiCol As Integer, ByRef sRutraArticles() As String, ByRef iRutraArticleCount As Integer, ByRef sRutraDOIs() As String, ByRef iRutraDoiLessPtr() As Integer, ByRef iRutraDoiMorePtr() As Integer, ByRef iRutraArticleMatchingDoi(,) As Integer, ByRef iRutraDoiCount As Integer, ByRef bRutraArticleSaved() As Boolean, ByRef iDoiMatchedArticles As Integer, ByRef swCombined As StreamWriter, ByRef frmSearch As Search)

        Dim sScopusFiles() As String = Directory.GetFiles(sScopusFolder, sgScopusApiFilenamePattern)
        For i As Integer = 0 To UBound(sScopusFiles)
            MergeRutraWithScopusByDoiOneFile(sScopusFiles(i), iScopusDoiCol, sRutraArticles, iRutraArticleCount, sRutraDOIs, iRutraDoiLessPtr, iRutraDoiMorePtr, iRutraArticleMatchingDoi, iRutraDoiCount, bRutraArticleSaved, iDoiMatchedArticles, swCombined)
            LookBusyAgain(iDoiMatchedArticles & " matches: " & sScopusFiles(i), frmSearch)
        Next
        Dim sSubFolders() As String = Directory.GetDirectories(sScopusFolder)
        For i As Integer = 0 To UBound(sSubFolders)
            MergeRutraWithScopusByDoiAllFilesAndSubfolders(sSubFolders(i), iScopusDoiCol, sRutraArticles, iRutraArticleCount, sRutraDOIs, iRutraDoiLessPtr, iRutraDoiMorePtr, iRutraArticleMatchingDoi, iRutraDoiCount, bRutraArticleSaved, iDoiMatchedArticles, swCombined, frmSearch)
        Next
    End Sub

    ''' <summary>
    ''' Reads one Scopus file and, for each row whose normalized title is in the assessment tree,
    ''' decides per listed article whether to accept the pairing, automatically or by asking the
    ''' user.
    ''' </summary>
    Private Sub MergeRutraWithScopusByTitleOneFile(ByRef sScopusFile As String, ByVal iScopusTitleCol As Integer, ByRef sRutraArticles() As String, ByRef iRutraArticleCount As Integer, ByRef sRutraTitles() As String, ByRef iRutraTitleLessPtr() As Integer, ByRef iRutraTitleMorePtr() As Integer, ByRef iRutraArticleMatchingTitle(,) As Integer, ByRef iRutraTitleCount As Integer, ByRef bRutraArticleSaved() As Boolean, ByRef iMatches As Integer, ByRef swCombined As StreamWriter)

        ' Holds the Scopus publication column, not a DOI column; it is compared with the
        ' assessment journal column.
        Dim iScopusDoiCol As Integer = igScopusApiPublicationCol
        ' In title mode, column 12 of the assessment line (its journal name) is checked against the
        ' Scopus publication name, whatever title column is passed in.
        Dim iRutraDoiCol As Integer = 12
        Dim rScopus As StreamReader = New StreamReader(sScopusFile)
        ' The first line is read and discarded as the header before the loop.
        Dim sScopusLine As String = rScopus.ReadLine ' skip header line
        Dim sScopus() As String
        Dim sRutra() As String
        Dim i, iTitlePosInTrie As Integer
        Dim bTitlesMatch As Boolean

        If Not sScopusLine Is Nothing Then sScopusLine = rScopus.ReadLine
        While Not sScopusLine Is Nothing
            sScopus = sScopusLine.Split(vbTab)
            ' Titles of 4 characters or fewer, before or after stripping to letters, are not
            ' looked up.
            If UBound(sScopus) >= iScopusTitleCol AndAlso sScopus(iScopusTitleCol).Length > 4 Then
                sScopus(iScopusTitleCol) = s_StripNonAlphabetCharsAndConvertToLowercase(sScopus(iScopusTitleCol))
                If sScopus(iScopusTitleCol).Length > 4 Then
                    ' Lookup only; 0 or less means no assessment article has this title.
                    iTitlePosInTrie = i_GetTriePositionForString(sScopus(iScopusTitleCol), sRutraTitles, iRutraTitleLessPtr, iRutraTitleMorePtr, iRutraTitleCount, True)
                    ' Only the first listed article's flag is checked; if it is saved, the whole
                    ' title row is skipped for this Scopus line.
                    If iTitlePosInTrie > 0 AndAlso Not bRutraArticleSaved(iRutraArticleMatchingTitle(iTitlePosInTrie, 0)) Then
                        i = 0
                        Do
                            If iRutraArticleMatchingTitle(iTitlePosInTrie, i) = 0 Then Exit Do
                            sRutra = sRutraArticles(iRutraArticleMatchingTitle(iTitlePosInTrie, i)).Split(vbTab)
                            sRutra(iRutraDoiCol) = s_StripNonAlphabetCharsAndConvertToLowercase(sRutra(iRutraDoiCol))
                            ' Normalizing again on each pass gives the same text, since the result
                            ' holds only lowercase letters.
                            sScopus(iScopusDoiCol) = s_StripNonAlphabetCharsAndConvertToLowercase(sScopus(iScopusDoiCol))
                            bTitlesMatch = False
                            ' Journals agree when equal after normalizing, or when both exceed 5
                            ' letters and one contains the other, e.g. "nature" inside
                            ' "naturecommunications".
                            If sRutra(iRutraDoiCol) = sScopus(iScopusDoiCol) Then
                                bTitlesMatch = True
                            ElseIf sRutra(iRutraDoiCol).Length > 5 AndAlso sScopus(iScopusDoiCol).Length > 5 AndAlso (sRutra(iRutraDoiCol).IndexOf(sScopus(iScopusDoiCol)) >= 0 OrElse sScopus(iScopusDoiCol).IndexOf(sRutra(iRutraDoiCol)) >= 0) Then
                                bTitlesMatch = True
                            End If
                            ' A title of "replies" is never accepted. Otherwise a title over 75
                            ' letters is accepted outright, one over 25 letters is accepted when
                            ' the journals agree, and any other case asks the user; OrElse means
                            ' the dialog appears only when the automatic rules fail. Example: a
                            ' 30-letter title with different journals prompts, an 80-letter title
                            ' does not.
                            If sScopus(iScopusTitleCol) <> "replies" AndAlso
                                (sScopus(iScopusTitleCol).Length > 75 OrElse (sScopus(iScopusTitleCol).Length > 25 AndAlso bTitlesMatch) OrElse
                                MsgBox(sScopus(iScopusTitleCol) & vbCrLf & sRutra(iRutraDoiCol) & vbCrLf & sScopus(iScopusDoiCol) & vbCrLf & sScopusLine & vbCrLf & vbCrLf & sRutraArticles(iRutraArticleMatchingTitle(iTitlePosInTrie, i)), MsgBoxStyle.YesNo, "Good match?") = MsgBoxResult.Yes) Then
                                swCombined.WriteLine(sScopusLine & vbTab & sRutraArticles(iRutraArticleMatchingTitle(iTitlePosInTrie, i)))
                                bRutraArticleSaved(iRutraArticleMatchingTitle(iTitlePosInTrie, i)) = True
                                iMatches += 1
                            End If
                            ' Continues to the next slot whether or not this pairing was accepted.
                            i += 1
                        Loop
                    End If
                End If
            End If
            sScopusLine = rScopus.ReadLine
        End While
        rScopus.Close()
    End Sub

    ''' <summary>
    ''' Reads one Scopus file and writes every article listed under a matching DOI with no
    ''' confirmation, marking each as saved.
    ''' </summary>
    Private Sub MergeRutraWithScopusByDoiOneFile(ByRef sScopusFile As String, ByVal iScopusDoiCol As Integer, ByRef sRutraArticles() As String, ByRef iRutraArticleCount As Integer, ByRef sRutraDOIs() As String, ByRef iRutraDoiLessPtr() As Integer, ByRef iRutraDoiMorePtr() As Integer, ByRef iRutraArticleMatchingDoi(,) As Integer, ByRef iRutraDoiCount As Integer, ByRef bRutraArticleSaved() As Boolean, ByRef iMatches As Integer, ByRef swCombined As StreamWriter)

        Dim rScopus As StreamReader = New StreamReader(sScopusFile)
        Dim sScopusLine As String = rScopus.ReadLine ' skip header line
        Dim sScopus() As String
        Dim i, iDoiPosInTrie As Integer

        If Not sScopusLine Is Nothing Then sScopusLine = rScopus.ReadLine
        While Not sScopusLine Is Nothing
            sScopus = sScopusLine.Split(vbTab)
            If UBound(sScopus) >= iScopusDoiCol AndAlso sScopus(iScopusDoiCol).Length > 4 Then
                ' Cleaned and lowercased in the same order as the assessment DOIs, so equal DOIs
                ' produce equal keys.
                sScopus(iScopusDoiCol) = s_CleanDoi(sScopus(iScopusDoiCol)).ToLower
                If sScopus(iScopusDoiCol).Length > 4 Then
                    iDoiPosInTrie = i_GetTriePositionForString(sScopus(iScopusDoiCol), sRutraDOIs, iRutraDoiLessPtr, iRutraDoiMorePtr, iRutraDoiCount, True)
                    ' A row whose first article is already saved was written earlier, so later
                    ' Scopus lines with the same DOI add nothing.
                    If iDoiPosInTrie > 0 AndAlso Not bRutraArticleSaved(iRutraArticleMatchingDoi(iDoiPosInTrie, 0)) Then
                        i = 0
                        Do
                            If iRutraArticleMatchingDoi(iDoiPosInTrie, i) = 0 Then Exit Do
                            swCombined.WriteLine(sScopusLine & vbTab & sRutraArticles(iRutraArticleMatchingDoi(iDoiPosInTrie, i)))
                            bRutraArticleSaved(iRutraArticleMatchingDoi(iDoiPosInTrie, i)) = True
                            iMatches += 1
                            i += 1
                        Loop
                    End If
                End If
            End If
            sScopusLine = rScopus.ReadLine
        End While
        rScopus.Close()
    End Sub

    ''' <summary>
    ''' Loads every data line, numbered from 1, and indexes its normalized title; articles sharing a
    ''' title go into the same row of the matching table.
    ''' </summary>
    Private Sub ReadRutraAndTitles(ByRef sRutraFile As String, ByVal iRutraTitleCol As Integer, ByRef sRutraArticles() As String, ByRef iRutraArticleCount As Integer, ByRef sRutraTitles() As String, ByRef iRutraTitleLessPtr() As Integer, ByRef iRutraTitleMorePtr() As Integer, ByRef iRutraArticleMatchingTitle(,) As Integer, ByRef iRutraTitleCount As Integer)

        Dim r As StreamReader = New StreamReader(sRutraFile)
        Dim sLine As String = r.ReadLine ' skip header line
        Dim i, iTitlePosInTrie As Integer
        If Not sLine Is Nothing Then sLine = r.ReadLine
        While Not sLine Is Nothing
            ' Lines with no tab, or whose first tab is the first character, are skipped and get no
            ' article number.
            If sLine.IndexOf(vbTab) > 0 Then
                iRutraArticleCount += 1
                ' Every kept line is stored and numbered even if its title is too short to index,
                ' so it can still reach the unmatched file.
                sRutraArticles(iRutraArticleCount) = sLine
                Dim sParts() As String = sLine.Split(vbTab)
                If sParts(iRutraTitleCol).Length > 4 Then 'ignore DOI is NULL and blank titles
                    sParts(iRutraTitleCol) = s_StripNonAlphabetCharsAndConvertToLowercase(sParts(iRutraTitleCol))
                    ' Length is rechecked after stripping, so a title such as "12345" is not
                    ' indexed. Scopus titles need over 4 letters too, so it could never match.
                    If sParts(iRutraTitleCol).Length > 4 Then
                    ' Inserting form; the returned position is used directly as the row for this
                    ' title.
                    iTitlePosInTrie = i_GetTriePositionForString(sParts(iRutraTitleCol), sRutraTitles, iRutraTitleLessPtr, iRutraTitleMorePtr, iRutraTitleCount, False)
                    i = 0
                    ' Appends after the last used slot: if articles 3 and 7 share a title, the row
                    ' reads 3, 7, 0.
                    While iRutraArticleMatchingTitle(iTitlePosInTrie, i) > 0
                        i += 1 ' find free array element
                    End While
                    iRutraArticleMatchingTitle(iTitlePosInTrie, i) = iRutraArticleCount
                    End If
                End If
            End If
            sLine = r.ReadLine
        End While
        r.Close()
    End Sub
    ''' <summary>
    ''' Keeps only characters in the ranges a to z and A to Z, lowercased, and drops digits, spaces,
    ''' punctuation and accented letters; Nothing gives "". Example: "The RNA-Seq (2nd ed.)" becomes
    ''' "thernaseqnded".
    ''' </summary>
    Public Function s_StripNonAlphabetCharsAndConvertToLowercase(ByRef sText As String) As String
        If sText Is Nothing Then Return ""
        Dim oTitleStrippedToLetters As New StringBuilder(sText.Length)
        For i As Integer = 0 To sText.Length - 1
            Dim sChar As String = sText.Substring(i, 1)
            If (sChar >= "a" AndAlso sChar <= "z") OrElse (sChar >= "A" AndAlso sChar <= "Z") Then
                oTitleStrippedToLetters.Append(sText.Substring(i, 1).ToLower)
            End If
        Next
        Return oTitleStrippedToLetters.ToString
    End Function

    ''' <summary>
    ''' Same as the title loader but keyed on DOIs, with up to 35 articles per DOI row.
    ''' </summary>
    Private Sub ReadRutraAndDois(ByRef sRutraFile As String, ByVal iRutraDoiCol As Integer, ByRef sRutraArticles() As String, ByRef iRutraArticleCount As Integer, ByRef sRutraDOIs() As String, ByRef iRutraDoiLessPtr() As Integer, ByRef iRutraDoiMorePtr() As Integer, ByRef iRutraArticleMatchingDoi(,) As Integer, ByRef iRutraDoiCount As Integer)

        Dim r As StreamReader = New StreamReader(sRutraFile)
        Dim sLine As String = r.ReadLine ' skip header line
        If Not sLine Is Nothing Then sLine = r.ReadLine
        While Not sLine Is Nothing
            If sLine.IndexOf(vbTab) > 0 Then
                iRutraArticleCount += 1
                sRutraArticles(iRutraArticleCount) = sLine
                Dim sParts() As String = sLine.Split(vbTab)
                ' Length is checked only before cleaning, so a DOI that cleaning shortens is still
                ' indexed.
                If sParts(iRutraDoiCol).Length > 4 Then 'ignore DOI is NULL and blank DOIs
                    sParts(iRutraDoiCol) = s_CleanDoi(sParts(iRutraDoiCol))
                    Dim j As Integer
                    ' Lowercased after cleaning, matching how Scopus DOIs are keyed during lookup.
                    Dim iDoiPosInTrie As Integer = i_GetTriePositionForString(sParts(iRutraDoiCol).ToLower, sRutraDOIs, iRutraDoiLessPtr, iRutraDoiMorePtr, iRutraDoiCount, False)
                    j = 0
                    ' Appends the article after the last used slot for this DOI.
                    While iRutraArticleMatchingDoi(iDoiPosInTrie, j) > 0
                        j += 1 ' find free array element
                    End While
                    iRutraArticleMatchingDoi(iDoiPosInTrie, j) = iRutraArticleCount
                End If
            End If
            sLine = r.ReadLine
        End While
        r.Close()
    End Sub

End Module
