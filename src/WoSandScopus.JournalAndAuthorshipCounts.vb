' Tallies and tabulates Scopus API result files, which are tab-separated text with one header
' line. The files sit in a root folder of year folders, each expected to hold one subfolder of
' files named like *ScopusResults.txt. Journal names are gathered into a trie held in caller-owned
' arrays: sJournal plus the less and more pointer arrays, a count and a capacity.
' i_GetTriePositionForString inserts into the trie and returns each journal's index, and the
' arrays are doubled whenever the count reaches the capacity. The outputs cover articles and
' distinct journals per field and year, journal frequencies by year, and author counts per journal
' with geometric means. Two routines compare early and late co-author levels from field-by-year
' tables.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.IO

Partial Module WoSandScopus

    ''' <summary>
    ''' Adds each qualifying journal in one file to the caller's trie. The arrays, count and
    ''' capacity are all ByRef, so growth and new entries carry back to the caller and across
    ''' repeated calls for several files.
    ''' </summary>
    Public Sub ScopusApiFileListJournals(ByRef sScopusFile As String, ByVal iMinCharsAbstract As Integer, _
                                         ByRef sJournal() As String, _
                                         ByRef iJournalLessPtr() As Integer, ByRef iJournalMorePtr() As Integer, _
                                         ByRef iJournalCount As Integer, ByRef iJournalMax As Integer)

        ' this is similar to FileListJournals, but for Scopus API files rather than for WoS
        ' the Scopus API file has a column header line then tab separated lines with fields
        ' so the journal field is not column 1, and we don't need to worry about internal carriage returns
        ' nor do we need to join any fields together to make up a complete record

        Dim sr As StreamReader
        Dim sLine As String
        Dim sField() As String
        Dim iFieldCol As Integer
        Dim iAbstractCol As Integer

        ' Column indexes are zero-based after splitting on tabs, so a row needs at least 12 fields
        ' (UBound 11) before the abstract can be read.
        iFieldCol = 2
        iAbstractCol = 11

        sr = New StreamReader(sScopusFile)
        ' The first ReadLine consumes the header, and only the second line onward is treated as
        ' data.
        sLine = sr.ReadLine()
        If sLine IsNot Nothing Then
            sLine = sr.ReadLine()
        End If

        While sLine IsNot Nothing

            sField = sLine.Split(vbTab)
            If UBound(sField) >= iAbstractCol Then
                ' A minimum below 1 turns the abstract filter off. With a minimum of 50, a row
                ' with a 49-character abstract is skipped and a row with a 50-character abstract
                ' is kept.
                If iMinCharsAbstract < 1 OrElse Not sField(iAbstractCol).Length < iMinCharsAbstract Then
                    ' The arrays run from 0 to iJournalMax, so when the count equals the capacity
                    ' there is no free slot for a new entry. All three arrays are doubled together
                    ' so that their indexes stay paired.
                    If iJournalCount = iJournalMax Then
                        iJournalMax *= 2
                        ReDim Preserve sJournal(iJournalMax)
                        ReDim Preserve iJournalLessPtr(iJournalMax)
                        ReDim Preserve iJournalMorePtr(iJournalMax)
                    End If
                    ' Lowercasing and trimming make "Nature " and "nature" share one trie entry.
                    sField(iFieldCol) = sField(iFieldCol).ToLower.Trim
                    ' The lookup is skipped when the name equals the entry at the current count
                    ' index. Elsewhere this module treats that index as the newest entry, so a run
                    ' of rows from the same journal costs one lookup.
                    If sField(iFieldCol) <> sJournal(iJournalCount) Then
                        i_GetTriePositionForString(sField(iFieldCol), _
                                                   sJournal, iJournalLessPtr, _
                                                   iJournalMorePtr, iJournalCount, False)
                    End If
                End If
            End If

            sLine = sr.ReadLine()
        End While

        sr.Close()

    End Sub

    ''' <summary>
    ''' Walks every year folder under the root and appends one summary row per results file to the
    ''' field summary file. It then reshapes that summary into two tables, one for article counts
    ''' and one for journal counts.
    ''' </summary>
    Public Sub ScopusApiCountFieldJournalArticlesByYear(ByRef sRootApiFolder As String, ByVal iMinCharsAbstract As Integer, ByRef sFieldSummaryFile As String, ByRef sJournalSummaryFile As String, ByRef frmSearch As Search)

        Dim sYearFolder() As String
        Dim i As Integer
        Dim swFields As StreamWriter

        sYearFolder = Directory.GetDirectories(sRootApiFolder, "*.*")

        swFields = New StreamWriter(sFieldSummaryFile)
        ' The header order matches the row order written by ScopusApiFileCountArticlesAndJournals:
        ' field name, year, articles, journals.
        swFields.WriteLine("Field" & vbTab & "Year" & vbTab & "Articles" & vbTab & "Journals")

        For i = 0 To UBound(sYearFolder)
            ScopusApiFolderCountFieldJournalArticles(sYearFolder(i), iMinCharsAbstract, swFields, frmSearch)

            LookBusyDoingArray(i, sYearFolder, frmSearch)
        Next i

        ' The writer must be closed before SaveListOfIntegersAsTable reads the same file back.
        swFields.Close()

        ' Columns 0 and 1 (Field, Year) are passed with column 2 (Articles) for the _fields table,
        ' and with column 3 (Journals) for the _journals table.
        SaveListOfIntegersAsTable(sFieldSummaryFile, 0, 1, 2, s_ChopFileNameExtension(sFieldSummaryFile) & "_fields.txt")
        SaveListOfIntegersAsTable(sFieldSummaryFile, 0, 1, 3, s_ChopFileNameExtension(sFieldSummaryFile) & "_journals.txt")
    End Sub

    ''' <summary>
    ''' Counts every *ScopusResults.txt file in the single subfolder of one year folder, writing one
    ''' summary row per file through the shared writer.
    ''' </summary>
    Public Sub ScopusApiFolderCountFieldJournalArticles(ByRef sYearRootFolder As String, ByVal iMinCharsAbstract As Integer, ByRef swFields As StreamWriter, ByRef frmSearch As Search)

        ' should only be one field folder inside year root folder

        Dim sFieldFolder() As String
        Dim sScopusFile() As String
        Dim iDotPoint As Integer
        Dim i As Integer

        iDotPoint = 14


        sFieldFolder = Directory.GetDirectories(sYearRootFolder, "*.*")
        ' UBound is -1 when there is no subfolder and above 0 when there are several. In either
        ' case the year is skipped silently and adds no rows.
        If UBound(sFieldFolder) <> 0 Then
            Exit Sub
        End If
        sScopusFile = Directory.GetFiles(sFieldFolder(0), "*ScopusResults.txt")
        For i = 0 To UBound(sScopusFile)
            ScopusApiFileCountArticlesAndJournals(sScopusFile(i), iMinCharsAbstract, swFields)

            LookBusyDoingArray(i, sScopusFile, frmSearch)
        Next i


    End Sub

    ''' <summary>
    ''' Reads one results file, tallies rows by publication year, and counts the articles and
    ''' distinct journals that pass the abstract filter. It then writes a row of field name,
    ''' majority year, article count and journal count.
    ''' </summary>
    Private Sub ScopusApiFileCountArticlesAndJournals(ByRef sScopusFile As String, ByVal iMinCharsAbstract As Integer, _
                                                      ByRef swFields As StreamWriter)

        Dim sField() As String
        Dim iFieldCol As Integer
        Dim iYearCol As Integer
        Dim iAbstractCol As Integer
        Dim iJournalMax As Integer
        ' The trie is local, so the journal count is per file and starts empty on every call.
        Dim sJournal(10000) As String
        Dim iJournalLessPtr(10000) As Integer
        Dim iJournalMorePtr(10000) As Integer
        Dim iJournalCount As Integer
        ' The year tally uses slots 1 to 20, with slot 0 unused; iArticleYear(i) holds a year and
        ' iArticles(i) holds its row count.
        Dim iArticles(20) As Integer
        Dim iArticleYear(20) As Integer
        Dim iArticleYearCount As Integer

        Dim iYear As Integer
        Dim sr As StreamReader
        Dim sLine As String
        Dim i As Integer
        Dim sField_NoInternalTab As String
        Dim iArticleCount As Integer
        Dim iMostYearArticles As Integer

        iFieldCol = 2
        iYearCol = 10
        iAbstractCol = 11
        iJournalMax = 10000

        sr = New StreamReader(sScopusFile)
        sLine = sr.ReadLine()
        If sLine IsNot Nothing Then
            sLine = sr.ReadLine()
        End If

        While sLine IsNot Nothing

            sField = sLine.Split(vbTab)
            If UBound(sField) >= iAbstractCol Then
                ' The year comes from column 10, and a result of 0 or less leaves the row out of
                ' the year tally.
                iYear = i_YearofScopusDate(sField(iYearCol))
                If iYear > 0 Then
                    If iArticleYearCount = 0 Then
                        iArticleYearCount += 1
                        iArticleYear(iArticleYearCount) = iYear
                        iArticles(iArticleYearCount) = 1
                    Else
                        ' The search is linear over the years seen so far. Setting iYear to 0 on a
                        ' match marks the row as counted, so the add-new branch below is skipped.
                        For i = 1 To iArticleYearCount
                            If iArticleYear(i) = iYear Then
                                iArticles(i) += 1
                                iYear = 0
                                Exit For
                            End If
                        Next i
                        ' Once 20 distinct years are held, rows from any further new year are not
                        ' tallied.
                        If iYear > 0 AndAlso iArticleYearCount < 20 Then
                            iArticleYearCount += 1
                            iArticleYear(iArticleYearCount) = iYear
                            iArticles(iArticleYearCount) = 1
                        End If
                    End If
                End If
                ' The year tally above counts every row with enough columns, but this filter
                ' governs only the journal and article counts. A minimum of 0 or less keeps every
                ' row.
                If iMinCharsAbstract <= 0 OrElse Not sField(iAbstractCol).Length < iMinCharsAbstract Then
                    If iJournalCount = iJournalMax Then
                        iJournalMax *= 2
                        ReDim Preserve sJournal(iJournalMax)
                        ReDim Preserve iJournalLessPtr(iJournalMax)
                        ReDim Preserve iJournalMorePtr(iJournalMax)
                    End If
                    ' The journal name is used exactly as it appears in the file, so names
                    ' differing only in case or spacing become separate entries here, unlike in
                    ' ScopusApiFileListJournals.
                    i_GetTriePositionForString(sField(iFieldCol), _
                                               sJournal, iJournalLessPtr, _
                                               iJournalMorePtr, iJournalCount, False)


                    ' The article count covers only rows that passed the abstract filter; if none
                    ' did, the method returns below without writing a row.
                    iArticleCount += 1

                End If
            End If

            sLine = sr.ReadLine()
        End While

        sr.Close()

        ' anything in abstracts?
        If iArticleCount = 0 Then Exit Sub

        ' convert filename to field
        sField_NoInternalTab = s_FileNameOfFile(sScopusFile). _
                               Replace("_ScopusResults.txt", "")

        ' first, delete any year string at the end of the filename, if longer than the year range
        ' e.g. _2015, -double, _2014-15, -double
        Try
            ' Only a space-separated year at the end is stripped. For "Ecology 2015" (12
            ' characters), the last five characters " 2015" give Val 2015, which is above 1899,
            ' leaving "Ecology".
            If sField_NoInternalTab.Length > 6 Then
                ' Mid is 1-based, so starting at Length - 4 takes the last five characters. Val
                ' skips spaces but stops at other non-digits.
                If Val(Mid(sField_NoInternalTab, sField_NoInternalTab.Length - 4)) > 1899 Then
                    sField_NoInternalTab = sField_NoInternalTab.Substring(0, _
                                            sField_NoInternalTab.Length - 5).Trim
                End If
            End If
        Catch
        End Try
        ' and delete the year range
        If sField_NoInternalTab.IndexOf(" 1900-1995") > 0 Then
            ' IndexOf > 0 removes the " 1900-1995" range only when something precedes it in the
            ' name.
            sField_NoInternalTab = sField_NoInternalTab.Replace(" 1900-1995", "")
        End If

        ' use the most common year inside folder for the year of publication
        If iArticleYearCount = 1 Then
            iYear = iArticleYear(iArticleYearCount)
        Else
            ' The strict > keeps the earliest-recorded year on a tie: with 2015 seen first at 30
            ' rows and 2016 at 30, the year is 2015. If no valid year was seen, slot 1 still holds
            ' 0 and the year written is 0.
            iYear = iArticleYear(1)
            iMostYearArticles = iArticles(1)
            For i = 2 To iArticleYearCount
                If iArticles(i) > iMostYearArticles Then
                    iYear = iArticleYear(i)
                    iMostYearArticles = iArticles(i)
                End If
            Next i
        End If

        ' we have a few odd resutls where the folder year is not the same as the actual year
        ' I assume these downloaded omitted or incorrect or retracted results later, so that
        ' much later downloads had unified dates
        ' e.g. folder 1906 has 1923 results
        '   the assessment of which year is correct is somewhat arbitrary hear; if more results are for another year, use this instead
        ' should have correct year for folder number beyond 1905, so keep folder year if more results
        If iYear <> i_ScopusApiFolderYear(sScopusFile) AndAlso i_ScopusApiFolderYear(sScopusFile) >= 1900 Then
            ' MsgBox is modal, so a batch run pauses on each mismatch until the user dismisses it.
            ' Folder years below 1900 are not compared.
            MsgBox("Warning, possible year mismatch " & iYear & " inside file and " _
                   & i_ScopusApiFolderYear(sScopusFile) & " from folder in " & sScopusFile)
        End If

        ' The year written is the majority year found inside the file, not the year of the folder
        ' name.
        swFields.WriteLine(sField_NoInternalTab & vbTab & CStr(iYear) & vbTab & CStr(iArticleCount) _
                           & vbTab & CStr(iJournalCount))


    End Sub

    ''' <summary>
    ''' Runs the per-folder calculation on each immediate subfolder of the root, updating the
    ''' progress display after each one.
    ''' </summary>
    Public Sub ScopusApiFilesInfoldersCalculateMNLCS(ByRef sRootFolder As String, ByVal bOverwriteMNLCS As Boolean, ByRef frmSearch As Search)

        Dim sFolder() As String
        Dim i As Integer

        sFolder = Directory.GetDirectories(sRootFolder, "*.*")
        For i = 0 To UBound(sFolder)
            ScopusApiFilesInSubSubfolderCalculateMNLCS(sFolder(i), bOverwriteMNLCS, frmSearch)
            LookBusyDoingArray(i, sFolder, frmSearch)
        Next i

    End Sub
    ''' <summary>
    ''' Produces AllData.txt and Report.txt in one year folder by passing the single subfolder's
    ''' *_ScopusResults.txt files to CalculategMNCSForColumnInDataFilesInFolderFilesSeparately, with
    ''' 14 given as iDotPoint.
    ''' </summary>
    Public Sub ScopusApiFilesInSubSubfolderCalculateMNLCS(ByRef sRootFolder As String, ByVal bOverwriteMNLCS As Boolean, ByRef frmSearch As Search)

        Dim sFolder() As String
        Dim iDotPoint As Integer

        iDotPoint = 14

        ' Unless overwriting is requested, a folder that already has both outputs is skipped, so
        ' an interrupted batch can be rerun without redoing finished years.
        If (Not bOverwriteMNLCS) AndAlso File.Exists(sRootFolder & "\report.txt") _
                AndAlso File.Exists(sRootFolder & "\AllData.txt") Then Exit Sub

        sFolder = Directory.GetDirectories(sRootFolder, "*.*")

        ' should only be one year subfolder
        If UBound(sFolder) <> 0 Then Exit Sub


        ' The outputs are written into the year folder itself, one level above the results files.
        CalculategMNCSForColumnInDataFilesInFolderFilesSeparately(sFolder(0), "*_ScopusResults.txt", iDotPoint, _
                                                     sRootFolder & "\AllData.txt", _
                                                     sRootFolder & "\Report.txt", frmSearch)

    End Sub

    ''' <summary>
    ''' Writes one row per year folder with the data file used, the year parsed from the folder
    ''' name, and the number of data rows.
    ''' </summary>
    Public Sub ScopusApiCountUniqueArticlesPerYear(ByRef sScopusApiRootFolder As String, ByRef sResultsFile As String, ByRef frmSearch As Search)

        ' assume AllData.txt exists, so simply count unique records for each year
        ' if AllData.txt does not exist, use the first of the files AllData*.txt, if there are several
        Dim sw As StreamWriter
        Dim sYearFolder() As String
        Dim sDataFile As String
        Dim i As Integer
        Dim sAllDataPartsFile() As String

        sw = New StreamWriter(sResultsFile)
        sw.WriteLine("File" & vbTab & "Year" & vbTab & "Articles")
        sYearFolder = Directory.GetDirectories(sScopusApiRootFolder, "*.*")
        For i = 0 To UBound(sYearFolder)

            sDataFile = sYearFolder(i) & "\AllData.txt"
            ' Setting the form caption and calling DoEvents keeps the window responsive and shows
            ' which folder is in progress.
            frmSearch.Text = sYearFolder(i)
            Application.DoEvents()

            If Not File.Exists(sDataFile) Then
                ' are there any AllData*.txt files?
                sAllDataPartsFile = Directory.GetFiles(sYearFolder(i), "AllData*.txt")
                If UBound(sAllDataPartsFile) > 0 Then
                    sDataFile = sAllDataPartsFile(0)
                Else
                    sDataFile = ""
                End If
            End If

            If sDataFile <> "" Then
                ' The row count is the file's line count minus 1 for its header line.
                sw.WriteLine(sDataFile & vbTab & CStr(i_ScopusApiFolderYear(sYearFolder(i))) _
                             & vbTab & CStr(i_CountLinesInFile(sDataFile, False) - 1))
            End If
        Next i

        sw.Close()

    End Sub

    ''' <summary>
    ''' Returns the first results file for a field number in a year, or an empty string when the
    ''' year folder, its subfolder or a matching file cannot be found.
    ''' </summary>
    Public Function s_ScopusFilenameForYearAndField(ByRef sScopusApiRootFolder As String, _
                                                    ByVal iYear As Integer, ByVal iField As Integer) As String

        ' find folder matching year number
        ' find subfolder
        ' find results file starting with number - not 1998
        Dim sYearFolder As String
        Dim sSubFolder() As String
        Dim sResultsFile() As String
        Dim i As Integer

        sYearFolder = s_ScopusApiFolderMatchingYear(sScopusApiRootFolder, iYear)
        If sYearFolder = "" Then Return ""

        sSubFolder = Directory.GetDirectories(sYearFolder, "*.*")
        ' Only the first subfolder listed is searched.
        If UBound(sSubFolder) < 0 Then Return ""

        ' The pattern requires the file name to start with the field number and a space; field 12
        ' gives "12 *.txt".
        sResultsFile = Directory.GetFiles(sSubFolder(0), CStr(iField) & " *.txt")
        For i = 0 To UBound(sResultsFile)
            ' Directory.GetFiles returns full paths. The first listed path containing the number
            ' is returned, and the order of that listing is not guaranteed.
            If sResultsFile(i).IndexOf(CStr(iField)) >= 0 Then
                Return sResultsFile(i)
            End If
        Next i

        Return ""

    End Function
    ''' <summary>
    ''' Builds a journal-by-year frequency table for one field. Each year from iFirstYear to
    ''' iLastYear uses at most one results file, and every journal gets one shared row index across
    ''' all years.
    ''' </summary>
    Public Sub ScopusApiListJournalsByYear(ByRef sScopusApiRootFolder As String, ByVal iField As Integer, _
                                            ByVal iFirstYear As Integer, ByVal iLastYear As Integer, _
                                            ByRef sSaveFile As String, ByRef frmSearch As Search)

        ' construct a dataset for each year field file
        ' (could be more than one field file per year)
        ' then list journals alphabetically, then loop through each year
        Dim iJournalCountMax As Integer
        Dim sJournal(50000) As String
        Dim iJournalLessPtr(50000) As Integer
        Dim iJournalMorePtr(50000) As Integer
        Dim iJournalCount As Integer
        Dim iJournalYearFreq(,) As Integer
        Dim i As Integer
        Dim sYearFile As String
        Dim sw As StreamWriter
        Dim j As Integer

        iJournalCountMax = 50000

        ' The first dimension is the year offset (year minus iFirstYear) and the second is the
        ' journal index. ReDim Preserve can resize only the last dimension, which is why journals
        ' sit second and can grow.
        ReDim iJournalYearFreq(iLastYear - iFirstYear, iJournalCountMax)


        For i = iFirstYear To iLastYear
            sYearFile = s_ScopusFilenameForYearAndField(sScopusApiRootFolder, i, iField)

            If sYearFile <> "" Then
                ' The trie arrays, count and capacity pass ByRef, so a journal seen in one year
                ' keeps the same index in later years. The capacity must track the arrays because
                ' the callee may double them.
                ScopusApiListJournalsInYear(sYearFile, sJournal, iJournalLessPtr, iJournalMorePtr, iJournalCount, iJournalCountMax, i - iFirstYear, iJournalYearFreq, iLastYear - iFirstYear)

                frmSearch.Text = CStr(iField) & ": " & CStr(i)
                Application.DoEvents()

            End If
        Next i


        sw = New StreamWriter(sSaveFile)

        ' The header's first cell joins the field number between the words with no tab; field 12
        ' gives "Journal12Year", followed by one tab-separated column per year.
        sw.Write("Journal" & CStr(iField) & "Year")
        For i = iFirstYear To iLastYear
            sw.Write(vbTab & CStr(i))
        Next i
        sw.WriteLine()

        ' Journal indexes start at 1. A journal absent from a year's file shows 0 for that year,
        ' and so does every journal for a year with no file.
        For j = 1 To iJournalCount
            sw.Write(sJournal(j))
            For i = iFirstYear To iLastYear
                sw.Write(vbTab & CStr(iJournalYearFreq(i - iFirstYear, j)))
            Next i
            sw.WriteLine()
        Next j


        sw.Close()

    End Sub
    ''' <summary>
    ''' Adds one to the frequency cell for the given year offset and each row's journal, inserting
    ''' journals not seen before into the shared trie.
    ''' </summary>
    Private Sub ScopusApiListJournalsInYear(ByRef sFieldYearFile As String, _
                                           ByRef sJournal() As String, _
                                           ByRef iJournalLessPtr() As Integer, _
                                           ByRef iJournalMorePtr() As Integer, _
                                           ByRef iJournalCount As Integer, _
                                           ByRef iJournalCountMax As Integer, _
                                           ByVal iYearNumber As Integer, _
                                           ByRef iJournalYearFreq(,) As Integer, _
                                           ByVal iYearTotal As Integer)

        Dim iJournalCol As Integer
        Dim sr As StreamReader
        Dim sLine As String
        Dim sField() As String


        iJournalCol = 2

        sr = New StreamReader(sFieldYearFile)
        sLine = sr.ReadLine()
        If sLine IsNot Nothing Then
            sLine = sr.ReadLine()
        End If

        While sLine IsNot Nothing

            sField = sLine.Split(vbTab)
            If UBound(sField) >= iJournalCol Then
                ' All four arrays grow together so that a new journal index is valid in the
                ' frequency matrix as well as in the trie.
                If iJournalCount = iJournalCountMax Then
                    iJournalCountMax *= 2
                    ReDim Preserve sJournal(iJournalCountMax)
                    ReDim Preserve iJournalLessPtr(iJournalCountMax)
                    ReDim Preserve iJournalMorePtr(iJournalCountMax)
                    ReDim Preserve iJournalYearFreq(iYearTotal, iJournalCountMax)
                End If

                ' The index returned by the trie is used directly as the matrix column. Names are
                ' trimmed but not lowercased, so case variants are counted in separate rows.
                iJournalYearFreq(iYearNumber, i_GetTriePositionForString( _
                                 sField(iJournalCol).Trim, _
                                 sJournal, iJournalLessPtr, _
                                 iJournalMorePtr, iJournalCount, False)) += 1

            End If

            sLine = sr.ReadLine()
        End While

        sr.Close()

    End Sub

    ''' <summary>
    ''' Copies a results file with an Authors column appended, then writes a per-journal table of
    ''' article counts and geometric mean author counts with 95% interval bar widths.
    ''' </summary>
    Public Sub ScopusApiCountAuthorsByJournalForFile(ByRef sScopusApiFile As String, _
                                                     ByRef sSaveFile As String)

        ' with file like AllData.txt, print average number of authors 
        ' journal by journal, plus numbers of articles per journal so that
        ' it is possible to produce average of journal averages, if required
        ' (for list of Hi members)

        Dim iLines As Integer
        Dim sr As StreamReader
        Dim sw As StreamWriter
        Dim sLine As String
        Dim sField() As String
        Dim sJournalName() As String
        Dim sJournal() As String
        Dim iJournalMax As Integer
        Dim iJournalLessPtr() As Integer
        Dim iJournalMorePtr() As Integer
        Dim iJournalCount As Integer
        Dim sField_NoInternalTab As String
        Dim j As Integer
        Dim iLineCount() As Integer
        Dim iLineJournal() As Integer
        Dim fAuthorsGeometricMean As Double
        Dim fAuthorsGeometricMeanL95 As Double
        Dim fAuthorsGeometricMeanU95 As Double
        Dim iAuthorsGeometricMeanN As Integer

        iLines = i_CountLinesInFile(sScopusApiFile, False)

        ' A file with only a header, or none at all, produces no output. Using the input path as
        ' the save path is refused, since opening the writer would truncate the file being read.
        If iLines < 2 OrElse sScopusApiFile = sSaveFile Then Exit Sub

        sw = New StreamWriter(sSaveFile)
        sr = New StreamReader(sScopusApiFile)
        sLine = sr.ReadLine()

        If sLine Is Nothing Then
            sr.Close()
            sw.Close()
            Exit Sub
        End If

        iJournalMax = 10000
        ReDim sJournalName(iJournalMax)
        ReDim sJournal(iJournalMax)
        ReDim iJournalLessPtr(iJournalMax)
        ReDim iJournalMorePtr(iJournalMax)
        ' Both per-row arrays are sized from the total line count, so the data rows, numbered from
        ' 1 and fewer than the lines, always fit.
        ReDim iLineCount(iLines)
        ReDim iLineJournal(iLines)


        ' From here iLines counts the data rows kept, and it serves as the index into iLineJournal
        ' and iLineCount.
        iLines = 0

        sw.WriteLine(sLine & vbTab & "Authors")

        sLine = sr.ReadLine()
        While sLine IsNot Nothing

            sField = sLine.Split(vbTab)
            ' Rows too short to reach the author ID column are left out of both the copy and the
            ' table.
            If UBound(sField) >= igScopusApiAuthorIdsCol Then
                ' convert filename to field
                If iJournalCount = iJournalMax Then
                    iJournalMax *= 2
                    ReDim Preserve sJournalName(iJournalMax)
                    ReDim Preserve sJournal(iJournalMax)
                    ReDim Preserve iJournalLessPtr(iJournalMax)
                    ReDim Preserve iJournalMorePtr(iJournalMax)
                End If
                ' The lowercased, trimmed name is the trie key, so spelling variants that differ
                ' only in case or spacing share one journal.
                sField_NoInternalTab = sField(igScopusApiPublicationCol).Trim().ToLower()
                j = i_GetTriePositionForString(sField_NoInternalTab, _
                                               sJournal, iJournalLessPtr, _
                                               iJournalMorePtr, iJournalCount, False)
                ' A returned index equal to the new count marks a journal not seen before. Its
                ' original spelling from that first row becomes the display name.
                If j = iJournalCount Then sJournalName(j) = sField(igScopusApiPublicationCol)

                iLines += 1
                iLineJournal(iLines) = j

                ' The author count is stored with the row's journal index, so the per-journal
                ' statistics can select rows by journal.
                iLineCount(iLines) = i_ScopusAuthorCount(sField(igScopusApiAuthorIdsCol))
                sw.WriteLine(sLine & vbTab & CStr(iLineCount(iLines)))

            End If

            sLine = sr.ReadLine()
        End While

        sw.Close()
        Application.DoEvents()
        sr.Close()
        Application.DoEvents()
        ' The table goes beside the save file, named from it with the extension chopped and
        ' "Table.txt" appended.
        sw = New StreamWriter(s_ChopFileNameExtension(sSaveFile) & "Table.txt")

        ' The first header cell joins the total data-row count onto the label with no tab between
        ' them.
        sw.WriteLine("JournalTotalArticles" & CStr(iLines) & vbTab & "ArticlesWithAuthors" _
                    & vbTab & "AuthorsGeomean" & vbTab & "AuthorsGeomeanL95Bar" & vbTab _
                    & "AuthorsGeomeanU95Bar")

        For j = 1 To iJournalCount
            ' From 0, so that iLineJournal(i) pairs with iLineCount(i); the empty line 0 is below the minimum of 1
            GeometricMeanCISelectedOffset0(iLineCount, iLineJournal, j, 0, _
                                           iLines, 0.05, 1, fAuthorsGeometricMean, _
                                           fAuthorsGeometricMeanL95, _
                                           fAuthorsGeometricMeanU95, iAuthorsGeometricMeanN)



            ' The last two columns are distances from the mean to the lower and upper bounds, not
            ' the bounds themselves, which suits error bars directly.
            sw.WriteLine(sJournalName(j) & vbTab & CStr(iAuthorsGeometricMeanN) & vbTab _
                             & Format(fAuthorsGeometricMean, "0.000000") & vbTab _
                             & Format(fAuthorsGeometricMean - fAuthorsGeometricMeanL95, "0.000000") & vbTab _
                             & Format(fAuthorsGeometricMeanU95 - fAuthorsGeometricMean, "0.000000"))
        Next j

        sw.Close()

    End Sub
    ''' <summary>
    ''' Loads a field-by-year table of co-author values: a header row of field names, then one row
    ''' per year with the year in column 0.
    ''' </summary>
    Private Sub ReadYearIndexedFieldFileAuthors(ByRef sTabSepFileFieldColumnRowYear As String, ByRef fCoauthors(,) As Double, ByRef iYearCount As Integer, ByRef sFieldName() As String, ByRef iYear() As Integer)


        ' fields are in columns
        ' year dates are in rows
        Dim sr As StreamReader
        Dim sLine As String
        Dim sAttrib() As String
        Dim i As Integer

        ' The line count, header included, is an upper bound on the year rows and is used only to
        ' size the arrays.
        iYearCount = i_CountLinesInFile(sTabSepFileFieldColumnRowYear, False)

        ' The arrays allow field columns 1 to 500.
        ReDim fCoauthors(iYearCount, 500)
        ReDim iYear(iYearCount)

        iYearCount = 0

        sr = New StreamReader(sTabSepFileFieldColumnRowYear)
        sLine = sr.ReadLine()
        ' sFieldName(0) is the label of the year column, and the fields occupy indexes 1 to
        ' UBound.
        sFieldName = sLine.Split(vbTab)
        sLine = sr.ReadLine()
        While sLine IsNot Nothing
            sAttrib = sLine.Split(vbTab)
            ' A row with fewer cells than the header is skipped, so iYearCount ends as the number
            ' of complete rows.
            If UBound(sAttrib) >= UBound(sFieldName) Then
                iYearCount += 1
                ' Val reads the leading number, so "1995" and "1995 " both give 1995.
                iYear(iYearCount) = CInt(Val(sAttrib(0)))
                For i = 1 To UBound(sFieldName)
                    fCoauthors(iYearCount, i) = Val(sAttrib(i))
                Next i
            End If
            sLine = sr.ReadLine()
        End While

        sr.Close()

    End Sub
    ''' <summary>
    ''' Loads an article-count table with the same layout as the co-author table, holding whole
    ''' numbers.
    ''' </summary>
    Private Sub ReadYearIndexedFieldFileArticles(ByRef sTabSepFileFieldColumnRowYear As String, ByRef iArticles(,) As Integer, ByRef iYearCount As Integer, ByRef sFieldName() As String, ByRef iYear() As Integer)

        ' fields are in columns
        ' year dates are in rows
        Dim sr As StreamReader
        Dim sLine As String
        Dim sAttrib() As String
        Dim i As Integer

        iYearCount = i_CountLinesInFile(sTabSepFileFieldColumnRowYear, False)

        ReDim iArticles(iYearCount, 500)
        ReDim iYear(iYearCount)

        iYearCount = 0

        sr = New StreamReader(sTabSepFileFieldColumnRowYear)
        sLine = sr.ReadLine()
        sFieldName = sLine.Split(vbTab)
        sLine = sr.ReadLine()
        While sLine IsNot Nothing
            sAttrib = sLine.Split(vbTab)
            If UBound(sAttrib) >= UBound(sFieldName) Then
                iYearCount += 1
                iYear(iYearCount) = CInt(Val(sAttrib(0)))
                For i = 1 To UBound(sFieldName)
                    ' CInt rounds any fractional count to the nearest integer.
                    iArticles(iYearCount, i) = CInt(Val(sAttrib(i)))
                Next i
            End If
            sLine = sr.ReadLine()
        End While

        sr.Close()

    End Sub
    ''' <summary>
    ''' For each field, finds the first nonzero and final positive co-author values across the
    ''' years, in file row order, and writes them with their years and difference.
    ''' </summary>
    Public Sub AuthorshipIncreaseCalculations(ByRef sTabSepFileFieldColumnRowYear As String, ByRef sResults As String)

        ' read TSF
        ' first nonzero is first one
        ' second nonzero is final nonzero one
        Dim fCoauthors(,) As Double
        Dim iYearCount As Integer
        Dim iYear() As Integer
        Dim i As Integer
        Dim j As Integer
        Dim sFieldName() As String
        Dim sw As StreamWriter
        Dim fFirst() As Double
        Dim fFinal() As Double
        Dim iFirstYear() As Integer
        Dim iFinalYear() As Integer

        ReadYearIndexedFieldFileAuthors(sTabSepFileFieldColumnRowYear, fCoauthors, _
                                          iYearCount, sFieldName, iYear)

        ReDim fFirst(UBound(sFieldName))
        ReDim fFinal(UBound(sFieldName))
        ReDim iFirstYear(UBound(sFieldName))
        ReDim iFinalYear(UBound(sFieldName))

        For i = 1 To UBound(sFieldName)
            For j = 1 To iYearCount
                ' While the stored value is still 0, each row overwrites both value and year, so
                ' the year settles on the first nonzero row. If a field is all zero, the year ends
                ' as the last row's year.
                If fFirst(i) = 0 Then
                    fFirst(i) = fCoauthors(j, i)
                    iFirstYear(i) = iYear(j)
                End If
                ' Any later positive value replaces the final value, leaving the last positive one
                ' in row order.
                If fCoauthors(j, i) > 0 Then
                    fFinal(i) = fCoauthors(j, i)
                    iFinalYear(i) = iYear(j)
                End If
            Next j
        Next i
        For i = 1 To UBound(sFieldName)
            For j = 1 To iYearCount
                If fFirst(i) = 0 Then
                    fFirst(i) = fCoauthors(j, i)
                End If
                If fCoauthors(j, i) > 0 Then
                    fFinal(i) = fCoauthors(j, i)
                End If
            Next j
        Next i

        sw = New StreamWriter(sResults)
        sw.WriteLine("Field" & vbTab & "First nonzero year" & vbTab & "Final nonzero year" _
                     & vbTab & "First nonzero" & vbTab & "Final nonzero" _
                     & vbTab & "Difference")
        For i = 1 To UBound(sFieldName)
            ' With values 0, 0, 2.1, 2.5 and 0 for 1990 to 1994, the row shows 1992, 1993,
            ' 2.100000, 2.500000 and 0.400000.
            sw.WriteLine(sFieldName(i) & vbTab & CStr(iFirstYear(i)) & vbTab _
                         & CStr(iFinalYear(i)) & vbTab _
                         & Format(fFirst(i), "0.000000") & vbTab _
                         & Format(fFinal(i), "0.000000") & vbTab _
                         & Format(fFinal(i) - fFirst(i), "0.000000"))
        Next i

        sw.Close()

    End Sub
    ''' <summary>
    ''' Adds to the first-and-final comparison an article-weighted mean of co-author values over the
    ''' earliest and latest years that together reach 100 articles.
    ''' </summary>
    Public Sub AuthorshipIncreaseCalculationsWithAuthors(ByRef sTabSepAuthorFileFieldColumnRowYear As String, ByRef sTabSepArticlesFileFieldColumnRowYear As String, ByRef sResults As String)


        ' read TSF
        ' first nonzero is first one
        ' second nonzero is final nonzero one
        Dim fCoauthors(,) As Double
        Dim iArticles(,) As Integer
        Dim iYearCount As Integer
        Dim iYear() As Integer
        Dim i As Integer
        Dim j As Integer
        Dim sFieldName() As String
        Dim sw As StreamWriter
        Dim fFirst() As Double
        Dim fFinal() As Double
        Dim iFirstYear() As Integer
        Dim iFinalYear() As Integer
        Dim fFirst100() As Double
        Dim fFinal100() As Double
        Dim iFirst100() As Integer
        Dim iFinal100() As Integer

        ReadYearIndexedFieldFileAuthors(sTabSepAuthorFileFieldColumnRowYear, fCoauthors, _
                                          iYearCount, sFieldName, iYear)
        ' This second read overwrites the year count, field names and years from the first read.
        ' Both files must therefore have the same columns and the same year rows in the same
        ' order, or the rows will pair wrongly.
        ReadYearIndexedFieldFileArticles(sTabSepArticlesFileFieldColumnRowYear, iArticles, _
                                         iYearCount, sFieldName, iYear)

        ReDim fFirst(UBound(sFieldName))
        ReDim fFinal(UBound(sFieldName))
        ReDim fFirst100(UBound(sFieldName))
        ReDim fFinal100(UBound(sFieldName))
        ReDim iFirstYear(UBound(sFieldName))
        ReDim iFinalYear(UBound(sFieldName))
        ReDim iFirst100(UBound(sFieldName))
        ReDim iFinal100(UBound(sFieldName))

        For i = 1 To UBound(sFieldName)
            For j = 1 To iYearCount
                If fFirst(i) = 0 Then
                    fFirst(i) = fCoauthors(j, i)
                    iFirstYear(i) = iYear(j)
                End If
                If fCoauthors(j, i) > 0 Then
                    fFinal(i) = fCoauthors(j, i)
                    iFinalYear(i) = iYear(j)
                End If
            Next j
        Next i
        For i = 1 To UBound(sFieldName)
            For j = 1 To iYearCount
                If fFirst(i) = 0 Then
                    fFirst(i) = fCoauthors(j, i)
                End If
                If fCoauthors(j, i) > 0 Then
                    fFinal(i) = fCoauthors(j, i)
                End If
            Next j
        Next i
        For i = 1 To UBound(sFieldName)
            For j = 1 To iYearCount
                ' The total is checked before each year is added, so the last year included may
                ' take it past 100. With 60 articles at 2.0 and then 70 at 3.0, the window holds
                ' 130 articles and a weighted sum of 330.
                If iFirst100(i) < 100 AndAlso iArticles(j, i) > 0 Then
                    iFirst100(i) += iArticles(j, i)
                    fFirst100(i) += iArticles(j, i) * fCoauthors(j, i)
                End If
            Next j

        Next i
        For i = 1 To UBound(sFieldName)
            For j = iYearCount To 1 Step -1
                ' The final window works the same way, walking back from the last row.
                If iFinal100(i) < 100 AndAlso iArticles(j, i) > 0 Then
                    iFinal100(i) += iArticles(j, i)
                    fFinal100(i) += iArticles(j, i) * fCoauthors(j, i)
                End If
            Next j
        Next i
        For i = 1 To UBound(sFieldName)
            ' Any year with a positive article count adds to both totals, so both are positive
            ' together. The weighted sum 330 over 130 articles gives about 2.538. When a field has
            ' under 100 articles in all, both windows cover every year and the difference is 0.
            If iFinal100(i) > 0 Then
                fFirst100(i) = fFirst100(i) / iFirst100(i)
                fFinal100(i) = fFinal100(i) / iFinal100(i)
            End If
        Next i

        sw = New StreamWriter(sResults)
        sw.WriteLine("Field" & vbTab & "First nonzero year" & vbTab & "Final nonzero year" _
                     & vbTab & "First nonzero" & vbTab & "Final nonzero" _
                     & vbTab & "Difference" _
                     & vbTab & "First 100 nonzero" & vbTab & "Final 100 nonzero" _
                     & vbTab & "Difference")
        For i = 1 To UBound(sFieldName)
            ' Each row adds to the plain first and final values the two 100-article weighted means
            ' and their difference.
            sw.WriteLine(sFieldName(i) & vbTab & CStr(iFirstYear(i)) & vbTab _
                         & CStr(iFinalYear(i)) & vbTab _
                         & Format(fFirst(i), "0.000000") & vbTab _
                         & Format(fFinal(i), "0.000000") & vbTab _
                         & Format(fFinal(i) - fFirst(i), "0.000000") & vbTab _
                         & Format(fFirst100(i), "0.000000") & vbTab _
                         & Format(fFinal100(i), "0.000000") & vbTab _
                         & Format(fFinal100(i) - fFirst100(i), "0.000000"))
        Next i

        sw.Close()

    End Sub
End Module
