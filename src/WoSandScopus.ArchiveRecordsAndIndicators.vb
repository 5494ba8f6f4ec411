' Matches sample article records against a folder-per-year archive of tab-separated text files,
' and collects per-field indicator values from report files kept in the same year folders. The
' searches and report readers find a year's folder through s_ScopusApiFolderMatchingYear, which
' ends the program when that folder is missing. Each record matcher streams every text file of
' every year in the range and skips each file's header line. It then looks each record's key up in
' a sorted sample list and copies the matching line into that sample's output slot. The report
' readers fill year-by-field arrays whose columns hold field codes 1000 to 3616 offset by 1000,
' and the savers write those arrays as tab-separated tables with one column per year; a separate
' routine builds a tree-number lookup file from a vocabulary file using a trie.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO
Imports System.IO

Partial Module WoSandScopus

    ''' <summary>
    ''' Matches records by their identifier, which is the first tab-separated field with the
    ''' "SCOPUS_ID:" prefix removed. It is searched for in sSampleScopusID with 1 and
    ''' iSampleScopusIDCount as the bounds, so sample entries start at position 1. A positive result
    ''' is a position in the sorted order, and iSampleScopusIDIndex maps it back to the sample's own
    ''' slot. That slot receives the whole record line and the year read from the file name.
    ''' </summary>
    Private Sub FindRecordOfArticlesByScopusID(ByRef sScopusArchiveRootFolder As String, ByRef sSampleScopusID() As String, ByRef iSampleScopusIDIndex() As Integer, ByVal iSampleScopusIDCount As Integer, ByVal iFirstYear As Integer, ByVal iLastYear As Integer, ByRef sSampleMatchingScopusLine() As String, ByRef sSampleMatchingFields() As String, ByRef frmSearch As Search)
        ' Static, so the running match count keeps growing across every call in the session, and
        ' the header line is captured from the first file read in each call.
        Static iMatchedCount As Integer
        Dim bFirst As Boolean = True
        Dim iYear As Integer
        Dim iArticleFile As Integer
        Dim iFileYear As Integer
        Dim iMatching As Integer
        Dim sFiles() As String
        Dim sFolders() As String
        Dim sScopusFileLine As String
        Dim sScopusFileFields() As String
        Dim srScopusFile As StreamReader

        For iYear = iFirstYear To iLastYear
            ' Each year folder must contain at least one subfolder; only the first one returned is
            ' read, and all of its .txt files are searched.
            sFolders = Directory.GetDirectories(s_ScopusApiFolderMatchingYear(sScopusArchiveRootFolder, iYear), "*.*")
            sFiles = Directory.GetFiles(sFolders(0), "*.txt")
            frmSearch.Text = "Matching files with ScopusAPI complete data from: " & CStr(iYear)
            ' DoEvents lets the form repaint its caption during the long scan; without it the
            ' status text would not change until the search ends.
            Application.DoEvents()
            For iArticleFile = 0 To UBound(sFiles)
                ' The year comes from the first four characters of the file name read with Val, so
                ' a file named 2015abc.txt gives 2015, and a name without a leading number gives
                ' 0.
                iFileYear = Val(s_FileNameOfFile(sFiles(iArticleFile)).Substring(0, 4))
                srScopusFile = New StreamReader(sFiles(iArticleFile))
                frmSearch.Text = CStr(iFileYear) & "/3616: " & CStr(iYear) & " matched " & CStr(iMatchedCount)
                Application.DoEvents()
                sScopusFileLine = srScopusFile.ReadLine
                If bFirst Then
                    sSampleMatchingScopusLine(0) = sScopusFileLine
                    bFirst = False
                End If
                ' Skips the header so it is never looked up as a record; an empty file yields
                ' Nothing and the loop below does not run.
                If sScopusFileLine IsNot Nothing Then
                    sScopusFileLine = srScopusFile.ReadLine
                End If
                While sScopusFileLine IsNot Nothing
                    sScopusFileFields = sScopusFileLine.Split(Chr(9))
                    iMatching = Sort.i_FastFindStringInIndexSortedList(sScopusFileFields(0).Replace("SCOPUS_ID:", ""), sSampleScopusID, iSampleScopusIDIndex, 1, iSampleScopusIDCount)
                    If iMatching > 0 Then
                        ' If the same identifier appears in several files, the later line replaces
                        ' the earlier one, while the next line keeps a trace of every file year.
                        sSampleMatchingScopusLine(iSampleScopusIDIndex(iMatching)) = sScopusFileLine
                        ' Appends rather than assigns, so a record found in files for 2015 and
                        ' 2016 ends with "2015|2016|" added to whatever the slot already held.
                        sSampleMatchingFields(iSampleScopusIDIndex(iMatching)) &= iFileYear & "|"
                        iMatchedCount += 1
                    End If
                    sScopusFileLine = srScopusFile.ReadLine
                End While
                ' Each file is closed before the next one is opened, so only one reader is open at
                ' a time.
                srScopusFile.Close()
            Next iArticleFile
        Next iYear

    End Sub

    ''' <summary>
    ''' Same scan as FindRecordOfArticlesByScopusID, but the key is the DOI column given by
    ''' igScopusApiDoiCol, and output slots are found through iSampleScopusDoiIndex in the same way.
    ''' </summary>
    Private Sub FindRecordOfArticlesByScopusDoi(ByRef sScopusArchiveRootFolder As String, ByRef sSampleScopusDoi() As String, ByRef iSampleScopusDoiIndex() As Integer, ByVal iSampleScopusDoiCount As Integer, ByVal iFirstYear As Integer, ByVal iLastYear As Integer, ByRef sSampleMatchingScopusLine() As String, ByRef sSampleMatchingFields() As String, ByRef frmSearch As Search)
        Static iMatchedCount As Integer
        Dim bFirst As Boolean = True
        Dim iYear As Integer
        Dim iArticleFile As Integer
        Dim iFileYear As Integer
        Dim iMatching As Integer
        Dim sFiles() As String
        Dim sFolders() As String
        Dim sScopusFileLine As String
        Dim sScopusFileFields() As String
        Dim srScopusFile As StreamReader
        Dim iScopusApiDoiCol As Integer = igScopusApiDoiCol

        For iYear = iFirstYear To iLastYear
            sFolders = Directory.GetDirectories(s_ScopusApiFolderMatchingYear(sScopusArchiveRootFolder, iYear), "*.*")
            sFiles = Directory.GetFiles(sFolders(0), "*.txt")
            frmSearch.Text = "Matching files with ScopusAPI complete data from: " & CStr(iYear)
            Application.DoEvents()
            For iArticleFile = 0 To UBound(sFiles)
                iFileYear = Val(s_FileNameOfFile(sFiles(iArticleFile)).Substring(0, 4))
                srScopusFile = New StreamReader(sFiles(iArticleFile))
                frmSearch.Text = CStr(iFileYear) & "/3616: " & CStr(iYear) & " matched " & CStr(iMatchedCount)
                Application.DoEvents()
                sScopusFileLine = srScopusFile.ReadLine
                If bFirst Then
                    sSampleMatchingScopusLine(0) = sScopusFileLine
                    bFirst = False
                End If
                If sScopusFileLine IsNot Nothing Then
                    sScopusFileLine = srScopusFile.ReadLine
                End If
                While sScopusFileLine IsNot Nothing
                    sScopusFileFields = sScopusFileLine.Split(Chr(9))
                    ' Lines with fewer columns than the DOI column are skipped, as are lines whose
                    ' DOI is empty, so records without a DOI never reach the search.
                    If UBound(sScopusFileFields) >= iScopusApiDoiCol Then
                        If sScopusFileFields(igScopusApiDoiCol) <> "" Then
                            ' The field is passed to CleanDoi, then lowercased and trimmed before
                            ' the search, so sSampleScopusDoi entries only match when they are
                            ' held in that same form.
                            CleanDoi(sScopusFileFields(igScopusApiDoiCol))
                            iMatching = Sort.i_FastFindStringInIndexSortedList(sScopusFileFields(igScopusApiDoiCol).ToLower.Trim, sSampleScopusDoi, iSampleScopusDoiIndex, 1, iSampleScopusDoiCount)
                            If iMatching > 0 Then
                                sSampleMatchingScopusLine(iSampleScopusDoiIndex(iMatching)) = sScopusFileLine
                                sSampleMatchingFields(iSampleScopusDoiIndex(iMatching)) &= iFileYear & "|"
                                iMatchedCount += 1
                            End If
                        End If
                    End If
                    sScopusFileLine = srScopusFile.ReadLine
                End While
                srScopusFile.Close()
            Next iArticleFile
        Next iYear

    End Sub

    ''' <summary>
    ''' Keys on the numeric identifier instead. The samples are a Long array searched directly
    ''' between positions 1 and iSampleScopusIDCount, and the returned position is itself the output
    ''' slot. sSampleMatchingScopusLine therefore lines up with iSampleScopusID rather than with an
    ''' index array. No file years are recorded.
    ''' </summary>
    Private Sub FindRecordOfArticlesByScopusIDInt64(ByRef sScopusArchiveRootFolder As String, ByRef iSampleScopusID() As Long, ByVal iSampleScopusIDCount As Integer, ByVal iFirstYear As Integer, ByVal iLastYear As Integer, ByRef sSampleMatchingScopusLine() As String, ByRef frmSearch As Search)
        Static iMatchedCount As Integer
        Dim bFirst As Boolean = True
        Dim iYear As Integer
        Dim iArticleFile As Integer
        Dim iFileYear As Integer
        Dim iMatching As Integer
        Dim sFiles() As String
        Dim sFolders() As String
        Dim sScopusFileLine As String
        Dim sScopusFileFields() As String
        Dim srScopusFile As StreamReader
        Static iScopusId As Long

        For iYear = iFirstYear To iLastYear
            sFolders = Directory.GetDirectories(s_ScopusApiFolderMatchingYear(sScopusArchiveRootFolder, iYear), "*.*")
            sFiles = Directory.GetFiles(sFolders(0), "*.txt")
            frmSearch.Text = "Matching files with ScopusAPI complete data from: " & CStr(iYear)
            Application.DoEvents()
            For iArticleFile = 0 To UBound(sFiles)
                iFileYear = Val(s_FileNameOfFile(sFiles(iArticleFile)).Substring(0, 4))
                srScopusFile = New StreamReader(sFiles(iArticleFile))
                frmSearch.Text = CStr(iFileYear) & "/3616: " & CStr(iYear) & " matched " & CStr(iMatchedCount)
                Application.DoEvents()
                sScopusFileLine = srScopusFile.ReadLine
                If bFirst Then
                    sSampleMatchingScopusLine(0) = sScopusFileLine
                    bFirst = False
                End If
                If sScopusFileLine IsNot Nothing Then
                    sScopusFileLine = srScopusFile.ReadLine
                End If
                While sScopusFileLine IsNot Nothing
                    sScopusFileFields = sScopusFileLine.Split(Chr(9))
                    Try
                        ' Substring(10) drops the first ten characters, the length of the
                        ' "SCOPUS_ID:" prefix, so "SCOPUS_ID:123" gives 123. A first field shorter
                        ' than ten characters throws and is caught as 0, and Val of non-numeric
                        ' text also gives 0.
                        iScopusId = Val(sScopusFileFields(0).Substring(10))
                    Catch ex As Exception
                        iScopusId = 0
                    End Try
                    ' Zero means no usable identifier, so such lines are not searched.
                    If iScopusId > 0 Then
                        iMatching = Sort.i_FastFindInt64InSortedList(iScopusId, iSampleScopusID, 1, iSampleScopusIDCount)
                        If iMatching > 0 Then
                            sSampleMatchingScopusLine(iMatching) = sScopusFileLine
                            iMatchedCount += 1
                        End If
                    End If
                    sScopusFileLine = srScopusFile.ReadLine
                End While
                srScopusFile.Close()
            Next iArticleFile
        Next iYear

    End Sub

    ''' <summary>
    ''' Fills row iYear - iFirstYear of fYearFieldIndicator for each year, from the first
    ''' Report*.txt file found directly in that year's folder, taking column iIndicatorCol of its
    ''' table.
    ''' </summary>
    Private Sub ReadIndicatorStatisticsFromResultsFilesInSubfolders(ByRef sScopusArchiveRootFolder As String, ByVal iFirstYear As Integer, ByVal iLastYear As Integer, ByRef iIndicatorCol As Integer, ByRef fYearFieldIndicator(,) As Double)
        Dim iYear As Integer
        Dim sFiles() As String
        Dim sFolder As String

        For iYear = iFirstYear To iLastYear
            sFolder = s_ScopusApiFolderMatchingYear(sScopusArchiveRootFolder, iYear)
            sFiles = Directory.GetFiles(sFolder, "Report*.txt")
            ' UBound of an empty result is -1, so this tests for at least one report file.
            If UBound(sFiles) >= 0 Then
                LookupValuesFromResultsIndicatorTableByField(sFiles(0), iIndicatorCol, iYear - iFirstYear, fYearFieldIndicator)
            Else
                ' A missing report is shown to the user; Yes ends the whole program with End, and
                ' No moves on, leaving that year's row unchanged.
                If MsgBox("Report*.txt file missing from " & sFolder & "!" & vbCrLf & _
                    "Make these files using the Reports menu, Calculate MNLCS... submenu for each folder separately." & vbCrLf & _
                    "Give up?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    End
                End If
            End If
        Next iYear

    End Sub

    ''' <summary>
    ''' Finds the year folder by the pattern "&lt;year&gt; in *", for example "2015 in *" under the
    ''' root; when several match, the first one returned is used. With no match it shows a message
    ''' and ends the program, so callers never receive an empty path.
    ''' </summary>
    Public Function s_ScopusApiFolderMatchingYear(ByRef sScopusArchiveRootFolder As String, ByVal iYear As Integer) As String
        Dim sFolders() As String
        sFolders = Directory.GetDirectories(sScopusArchiveRootFolder, CStr(iYear) & " in *")
        If UBound(sFolders) < 0 Then
            MsgBox("Can't find folder: " & sScopusArchiveRootFolder & "\" & CStr(iYear) & " in *")
            End
        End If
        s_ScopusApiFolderMatchingYear = sFolders(0)
    End Function

    ''' <summary>
    ''' Appends "\Scopus" to the year folder without checking that the subfolder exists.
    ''' </summary>
    Public Function s_ScopusApiMainFilesFolderMatchingYear(ByRef sScopusArchiveRootFolder As String, ByVal iYear As Integer) As String
        Dim sFolder As String
        sFolder = s_ScopusApiFolderMatchingYear(sScopusArchiveRootFolder, iYear)
        s_ScopusApiMainFilesFolderMatchingYear = sFolder & "\Scopus"
    End Function

    ''' <summary>
    ''' Builds a year-by-field table of one indicator plus the two columns that follow it in each
    ''' report, named L95 and U95 in the output, and writes it to sSaveFile. The arrays have rows 0
    ''' to iLastYear - iFirstYear and columns 0 to 2616, one per field code from 1000 to 3616.
    ''' </summary>
    Public Sub MakeFileOfResultsFileIndicatorsFromFoldersOfScopusApiFiles(ByVal iIndicatorCol As Integer, ByRef sScopusArchiveRootFolder As String, ByVal iFirstYear As Integer, ByVal iLastYear As Integer, ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim fYearFieldIndicator(iLastYear - iFirstYear, 2616) As Double
        Dim fYearFieldIndicatorL95(iLastYear - iFirstYear, 2616) As Double
        Dim fYearFieldIndicatorU95(iLastYear - iFirstYear, 2616) As Double
        frmSearch.Text = "Reading indicator files Result.txt from subfolders of" & sScopusArchiveRootFolder
        Application.DoEvents()
        ' Reading must finish before saving, because the save writes only fields with a positive
        ' value in some year of fYearFieldIndicator.
        ReadIndicatorStatisticsAndCiFromResultsFilesInSubfolders(sScopusArchiveRootFolder, iFirstYear, iLastYear, iIndicatorCol, fYearFieldIndicator, fYearFieldIndicatorL95, fYearFieldIndicatorU95)
        SaveIndicatorStatisticsAndCisFromResultsFilesInSubfolders(fYearFieldIndicator, fYearFieldIndicatorL95, fYearFieldIndicatorU95, iFirstYear, iLastYear, sSaveFile)
        frmSearch.Text = "Matching files with ScopusAPI complete data from:" & sScopusArchiveRootFolder
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Unlike ReadIndicatorStatisticsFromResultsFilesInSubfolders, a year whose folder has no
    ''' Report*.txt is skipped without a prompt, so its row stays at zero in all three arrays.
    ''' </summary>
    Private Sub ReadIndicatorStatisticsAndCiFromResultsFilesInSubfolders(ByRef sScopusArchiveRootFolder As String, ByVal iFirstYear As Integer, ByVal iLastYear As Integer, ByRef iIndicatorCol As Integer, ByRef fYearFieldIndicator(,) As Double, ByRef fYearFieldIndicatorL95(,) As Double, ByRef fYearFieldIndicatorU95(,) As Double)
        Dim iYear As Integer
        Dim sFiles() As String

        For iYear = iFirstYear To iLastYear
            sFiles = Directory.GetFiles(s_ScopusApiFolderMatchingYear(sScopusArchiveRootFolder, iYear), "Report*.txt")
            If UBound(sFiles) >= 0 Then
                LookupValuesAndCiFromResultsIndicatorTableByField(sFiles(0), iIndicatorCol, iYear - iFirstYear, fYearFieldIndicator, fYearFieldIndicatorL95, fYearFieldIndicatorU95)
            End If
        Next iYear

    End Sub

    ''' <summary>
    ''' Writes a header of Field and Name, one column per year, then an L95 and U95 pair per year;
    ''' each data row follows the same order, with values formatted to three decimals.
    ''' </summary>
    Private Sub SaveIndicatorStatisticsAndCisFromResultsFilesInSubfolders(ByRef fYearFieldIndicator(,) As Double, ByRef fYearFieldIndicatorL95(,) As Double, ByRef fYearFieldIndicatorU95(,) As Double, ByVal iFirstYear As Integer, ByVal iLastYear As Integer, ByRef sSaveFile As String)
        Dim iFieldDotYear As Integer
        Dim iYear As Integer
        Dim fIndicatorSum As Double
        Dim bNonZero As Boolean
        Dim srSaveFile As StreamWriter

        ' Creates sSaveFile, or overwrites it if it already exists.
        srSaveFile = New StreamWriter(sSaveFile)
        srSaveFile.Write("Field" & Chr(9) & "Name")
        For iYear = iFirstYear To iLastYear
            srSaveFile.Write(Chr(9) & iYear)
        Next iYear
        For iYear = iFirstYear To iLastYear
            srSaveFile.Write(Chr(9) & iYear & "L95" & Chr(9) & iYear & "U95")
        Next iYear
        srSaveFile.WriteLine()
        ' Each column index maps to field code index + 1000, so column 5 is written as field 1005
        ' with its category name.
        For iFieldDotYear = 0 To 2616
            ' A field is written only if at least one year has a value above zero; fields whose
            ' values are all zero or negative are left out entirely.
            bNonZero = False
            For iYear = 0 To iLastYear - iFirstYear
                If fYearFieldIndicator(iYear, iFieldDotYear) > 0 Then
                    bNonZero = True
                    Exit For
                End If
            Next iYear
            If bNonZero Then
                srSaveFile.Write(CStr(iFieldDotYear + 1000) & Chr(9) & s_ScopusCategoryName(iFieldDotYear + 1000))
                For iYear = 0 To iLastYear - iFirstYear
                    srSaveFile.Write(Chr(9) & Format(fYearFieldIndicator(iYear, iFieldDotYear), "0.000"))
                Next iYear
                For iYear = 0 To iLastYear - iFirstYear
                    srSaveFile.Write(Chr(9) & Format(fYearFieldIndicatorL95(iYear, iFieldDotYear), "0.000") & Chr(9) & Format(fYearFieldIndicatorU95(iYear, iFieldDotYear), "0.000"))
                Next iYear
                srSaveFile.WriteLine()
            End If
        Next iFieldDotYear
        srSaveFile.Close()

    End Sub

    ''' <summary>
    ''' Fills fAvergeLog from a tab-separated file after skipping its header: column 0, read with
    ''' Val, is the array index and column 2 is the value. A row "1005&lt;tab&gt;x&lt;tab&gt;0.25"
    ''' therefore sets fAvergeLog(1005) to 0.25. Rows with fewer than three columns are ignored, and
    ''' the array must already be large enough for the largest index.
    ''' </summary>
    Private Sub ReadFieldAverageLogCitations(ByRef sFieldsFile As String, ByRef fAvergeLog() As Double)
        Dim srFile As StreamReader
        Dim sLine As String
        Dim sFields() As String
        Dim iIndex As Integer

        srFile = New StreamReader(sFieldsFile)
        sLine = srFile.ReadLine
        If sLine IsNot Nothing Then
            sLine = srFile.ReadLine
        End If
        While sLine IsNot Nothing
            sFields = sLine.Split(Chr(9))
            If UBound(sFields) >= 2 Then
                ' Val gives 0 for a non-numeric first column, so such rows write to slot 0.
                iIndex = Val(sFields(0))
                fAvergeLog(iIndex) = Val(sFields(2))
            End If
            sLine = srFile.ReadLine
        End While
        srFile.Close()
    End Sub

    ''' <summary>
    ''' Same layout as SaveIndicatorStatisticsAndCisFromResultsFilesInSubfolders but with only the
    ''' yearly indicator columns; fields with no positive value in any year are omitted.
    ''' </summary>
    Private Sub SaveIndicatorStatisticsFromResultsFilesInSubfolders(ByRef fYearFieldIndicator(,) As Double, ByVal iFirstYear As Integer, ByVal iLastYear As Integer, ByRef sSaveFile As String)
        Dim iFieldDotYear As Integer
        Dim iYear As Integer
        Dim fIndicatorSum As Double
        Dim bNonZero As Boolean
        Dim srSaveFile As StreamWriter

        srSaveFile = New StreamWriter(sSaveFile)
        srSaveFile.Write("Field" & Chr(9) & "Name")
        For iYear = iFirstYear To iLastYear
            srSaveFile.Write(Chr(9) & iYear)
        Next iYear
        srSaveFile.WriteLine()
        For iFieldDotYear = 0 To 2616
            bNonZero = False
            For iYear = 0 To iLastYear - iFirstYear
                If fYearFieldIndicator(iYear, iFieldDotYear) > 0 Then
                    bNonZero = True
                    Exit For
                End If
            Next iYear
            If bNonZero Then
                srSaveFile.Write(CStr(iFieldDotYear + 1000) & Chr(9) & s_ScopusCategoryName(iFieldDotYear + 1000))
                For iYear = 0 To iLastYear - iFirstYear
                    srSaveFile.Write(Chr(9) & Format(fYearFieldIndicator(iYear, iFieldDotYear), "0.000"))
                Next iYear
                srSaveFile.WriteLine()
            End If
        Next iFieldDotYear
        srSaveFile.Close()

    End Sub

    ''' <summary>
    ''' Reads one report. Lines are ignored until one contains the subheading, and from then on each
    ''' line with a tab is a table row until a line starting with "========" ends the table. The
    ''' first four characters of a row's first column give the field code. Codes 1000 to 3616 store
    ''' column iTableCol into column code - 1000 of row iYearFieldRow, so a row starting "1702"
    ''' fills column 702, and other codes are skipped.
    ''' </summary>
    Private Sub LookupValuesFromResultsIndicatorTableByField(ByRef sResultsTableFile As String, ByVal iTableCol As Integer, ByVal iYearFieldRow As Integer, ByRef fYearFieldIndicator(,) As Double)
        Const sFieldSubheading As String = "Set (e.g.,Field/Year)"
        Dim sLine As String
        Dim bSearching As Boolean = True
        Dim sFields() As String
        Dim iField As Integer
        Dim srFile As StreamReader

        srFile = New StreamReader(sResultsTableFile)
        sLine = srFile.ReadLine
        While sLine IsNot Nothing
            If bSearching Then
                If sLine.IndexOf(sFieldSubheading) >= 0 Then
                    bSearching = False
                End If
            Else
                ' IndexOf = 0 means the separator must begin the line; a separator elsewhere in a
                ' line does not end the table.
                If sLine.IndexOf("========") = 0 Then
                    Exit While
                End If
                ' Lines without a tab, such as blank lines or titles, are skipped rather than
                ' parsed.
                If sLine.IndexOf(vbTab) >= 0 Then
                    sFields = sLine.Split(Chr(9))
                    Try
                        iField = Val(sFields(0).Substring(0, 4))
                        If iField >= 1000 Then
                            If iField <= 3616 Then
                                fYearFieldIndicator(iYearFieldRow, iField - 1000) = Val(sFields(iTableCol))
                            End If
                        End If
                    Catch ex As Exception
                        ' Reached when the first column is shorter than four characters or
                        ' iTableCol is past the end of the row; the user can end the program or
                        ' continue with the next line.
                        If MsgBox("Error processing " & sResultsTableFile & vbCrLf & ex.Message & vbCrLf & _
                            "Give up?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            End
                        End If
                    End Try
                End If
            End If
            sLine = srFile.ReadLine
        End While

        srFile.Close()
    End Sub

    ''' <summary>
    ''' As LookupValuesFromResultsIndicatorTableByField, but also takes the lower and upper bounds
    ''' from the two columns after iTableCol.
    ''' </summary>
    Private Sub LookupValuesAndCiFromResultsIndicatorTableByField(ByRef sResultsTableFile As String, ByVal iTableCol As Integer, ByVal iYearFieldRow As Integer, ByRef fYearFieldIndicator(,) As Double, ByRef fYearFieldIndicatorL95(,) As Double, ByRef fYearFieldIndicatorU95(,) As Double)
        Const sFieldSubheading As String = "Set (e.g.,Field/Year)"
        Dim sLine As String
        Dim bSearching As Boolean = True
        Dim sFields() As String
        Dim iField As Integer
        Dim srFile As StreamReader

        srFile = New StreamReader(sResultsTableFile)
        sLine = srFile.ReadLine
        While sLine IsNot Nothing
            If bSearching Then
                If sLine.IndexOf(sFieldSubheading) >= 0 Then
                    bSearching = False
                End If
            Else
                If sLine.IndexOf("========") = 0 Then
                    Exit While
                End If
                If sLine.IndexOf(vbTab) >= 0 Then
                    sFields = sLine.Split(Chr(9))
                    ' Reset before parsing so the handler sees this row's code, or 0 if it could
                    ' not be read, rather than the previous row's code.
                    iField = 0
                    Try
                        iField = Val(sFields(0).Substring(0, 4))
                        If iField >= 1000 Then
                            If iField <= 3616 Then
                                fYearFieldIndicator(iYearFieldRow, iField - 1000) = Val(sFields(iTableCol))
                                fYearFieldIndicatorL95(iYearFieldRow, iField - 1000) = Val(sFields(iTableCol + 1))
                                fYearFieldIndicatorU95(iYearFieldRow, iField - 1000) = Val(sFields(iTableCol + 2))
                            End If
                        End If
                    Catch ex As Exception
                        ' The prompt is suppressed only when the code is in range and its value
                        ' was already stored as non-zero. This covers a row that has the value but
                        ' lacks one or both bound columns, and any bound not reached keeps its
                        ' earlier content. OrElse short-circuits, so the array is indexed only
                        ' after both range checks pass.
                        If iField < 1000 OrElse iField > 3616 OrElse fYearFieldIndicator(iYearFieldRow, iField - 1000) = 0 Then
                            If MsgBox("Error processing " & sResultsTableFile & vbCrLf & ex.Message & vbCrLf & _
                                "Give up?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                End
                            End If
                        End If
                    End Try
                End If
            End If
            sLine = srFile.ReadLine
        End While

        srFile.Close()
    End Sub

    ''' <summary>
    ''' Builds a lookup file from a tab-separated vocabulary file whose tree column may hold several
    ''' tree numbers separated by "|". Each non-empty tree number is inserted into a trie through
    ''' Trie.i_GetTriePositionForString, and the returned position receives that row's id and
    ''' descriptor. The positions are then written out in order, one line each, with tree string, id
    ''' and descriptor.
    ''' </summary>
    Public Sub MeshMakeTreeLookup(ByRef sSuperheadingsFile As String, ByVal iMeshIdCol As Integer, ByVal iMeshDescriptorCol As Integer, ByVal iMeshTreeCol As Integer, ByRef sSaveFile As String, ByRef frmSearch As Search)
        ' Starting capacity; the five parallel arrays grow together once it is reached.
        Dim iMaxSuperheadings As Integer = 200000
        Dim sSuperheadings(iMaxSuperheadings) As String
        Dim sMasIdForSuperheadings(iMaxSuperheadings) As String
        Dim sDescriptorForSuperheadings(iMaxSuperheadings) As String
        Dim iChildForSuperheadings(iMaxSuperheadings) As Integer
        Dim iSiblingForSuperheadings(iMaxSuperheadings) As Integer
        Dim iSuperheadingIndex As Integer
        Dim sLine As String
        Dim sFields() As String
        Dim iTreeSubField As Integer
        Dim sSubFields() As String
        Dim iSuperheadingPosition As Integer
        Dim srFile As StreamReader
        Dim swSave As StreamWriter

        srFile = New StreamReader(sSuperheadingsFile)
        sLine = srFile.ReadLine
        If sLine IsNot Nothing Then
            sLine = srFile.ReadLine
        End If
        While sLine IsNot Nothing
            sFields = sLine.Split(Chr(9))
            If UBound(sFields) >= iMeshTreeCol Then
                sSubFields = sFields(iMeshTreeCol).Split(Chr(124))
                For iTreeSubField = 0 To UBound(sSubFields)
                    ' Checked before each insertion: when the used count reaches capacity, all
                    ' five parallel arrays are doubled with ReDim Preserve, for example from
                    ' 200000 to 400000, keeping existing entries at their positions.
                    If iSuperheadingIndex = iMaxSuperheadings Then
                        iMaxSuperheadings *= 2
                        ReDim Preserve sSuperheadings(iMaxSuperheadings)
                        ReDim Preserve sMasIdForSuperheadings(iMaxSuperheadings)
                        ReDim Preserve sDescriptorForSuperheadings(iMaxSuperheadings)
                        ReDim Preserve iChildForSuperheadings(iMaxSuperheadings)
                        ReDim Preserve iSiblingForSuperheadings(iMaxSuperheadings)
                    End If
                    If sSubFields(iTreeSubField) <> "" Then
                        ' iSuperheadingIndex is passed by reference and later read as the number
                        ' of used positions. If a tree number yields a position already filled,
                        ' the later row's id and descriptor replace the earlier ones.
                        iSuperheadingPosition = Trie.i_GetTriePositionForString(sSubFields(iTreeSubField), sSuperheadings, iChildForSuperheadings, iSiblingForSuperheadings, iSuperheadingIndex, False)
                        ' The id and descriptor columns are read without a bounds check, so each
                        ' row must reach them as well as the tree column.
                        sMasIdForSuperheadings(iSuperheadingPosition) = sFields(iMeshIdCol)
                        sDescriptorForSuperheadings(iSuperheadingPosition) = sFields(iMeshDescriptorCol)
                    End If
                Next iTreeSubField
            End If
            sLine = srFile.ReadLine
        End While
        srFile.Close()

        swSave = New StreamWriter(sSaveFile)
        swSave.WriteLine("Tree" & Chr(9) & "MatchingTermId" & Chr(9) & "TermDescription")
        ' Positions start at 1, so slot 0 is never written out.
        For iSuperheadingPosition = 1 To iSuperheadingIndex
            swSave.WriteLine(sSuperheadings(iSuperheadingPosition) & Chr(9) & sMasIdForSuperheadings(iSuperheadingPosition) & Chr(9) & sDescriptorForSuperheadings(iSuperheadingPosition))
        Next iSuperheadingPosition
        swSave.Close()

    End Sub

End Module
