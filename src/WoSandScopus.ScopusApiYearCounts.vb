' Splits merged Scopus exports into per-year folders, then walks a root folder of year subfolders
' to build tab-separated yearly summaries. The summaries cover unique IDs with citation counts and
' abstract sizes, mean and geometric-mean citations, first-author country counts, and a per-year
' distinct-key count. Each year folder is expected to hold one search subfolder of
' "*ScopusResults.txt" files, and a year folder with zero or several subfolders is skipped by the
' per-folder routines. Duplicate records are dropped with insertion trees made of key,
' less-pointer and more-pointer arrays plus a count, all passed ByRef. These are shared across
' every file of one folder and doubled in place when the count reaches capacity. A rise in the
' count after a lookup is taken as the sign that the key was new.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO
Imports stdole
Imports System
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Web
Imports System.Math

Partial Module WoSandScopus

    ''' <summary>
    ''' Reads the merged file once and copies each data line into "&lt;year&gt; in &lt;current
    ''' year&gt;\Scopus\&lt;merged file name&gt;" under the root. Lines whose year falls outside
    ''' 1900–2030 are appended to Other.text instead, and lines with fewer than 11 tab fields are
    ''' dropped.
    ''' </summary>
    Public Sub ExtractMultiyearScopusFileIntoSeparateYears(ByRef sRootFolder As String, ByRef sScopusMergedFile As String, ByRef frmsearch As Search)

        Dim lYear As Integer
        Dim lMaxYear As Integer = Now.Year
        ' Index of the tab column handed to i_YearofScopusDate to get each record's year.
        Dim lDocumentTypeIndex As Integer = 10
        Dim lCumulativeYear As Integer
        Dim s_1RecordInYearFolder As String
        Dim s_2YearFolder As String
        Dim sFileInSearchFoldersReflectingCumulativeYear As String

        Dim srIn As StreamReader = New StreamReader(sScopusMergedFile)
        Dim sRecord() As String
        Dim swOutCumulative As StreamWriter
        ' Opened in append mode, so repeated runs keep adding to the same Other.text.
        Dim swOtherYears As StreamWriter = New StreamWriter(sRootFolder + "\Other.text", True)

        Dim sLine As String = srIn.ReadLine
        Dim sHeading As String
        ' The first line is kept as the heading for any newly created year file; an empty input
        ' leaves the loop unentered.
        If Not sLine Is Nothing Then
            sHeading = sLine
            sLine = srIn.ReadLine
        End If

        While Not sLine Is Nothing
            sRecord = sLine.Split(vbTab)
            If UBound(sRecord) >= lDocumentTypeIndex Then
                lYear = i_YearofScopusDate(sRecord(lDocumentTypeIndex))
                If lYear >= 1900 AndAlso lYear <= 2030 Then
                    ' lCumulativeYear starts at 0, so the first in-range record always opens a
                    ' writer. Later writers are only swapped when the year changes, which keeps
                    ' one file open while input is sorted by year.
                    If lYear <> lCumulativeYear Then
                        If Not swOutCumulative Is Nothing Then
                            swOutCumulative.Close()
                            Application.DoEvents()
                        End If
                        s_1RecordInYearFolder = sRootFolder + "\" + lYear.ToString + " in " + lMaxYear.ToString
                        If Not Directory.Exists(s_1RecordInYearFolder) Then Directory.CreateDirectory(s_1RecordInYearFolder)
                        s_2YearFolder = s_1RecordInYearFolder + "\Scopus"
                        If Not Directory.Exists(s_2YearFolder) Then Directory.CreateDirectory(s_2YearFolder)
                        sFileInSearchFoldersReflectingCumulativeYear = s_2YearFolder + "\" + s_FileNameOfFile(sScopusMergedFile)
                        ' If records of one year are not contiguous, the year's file is reopened
                        ' for append without a second heading, so each year file carries the
                        ' heading once.
                        If File.Exists(sFileInSearchFoldersReflectingCumulativeYear) Then
                            swOutCumulative = New StreamWriter(sFileInSearchFoldersReflectingCumulativeYear, True)
                        Else
                            swOutCumulative = New StreamWriter(sFileInSearchFoldersReflectingCumulativeYear)
                            swOutCumulative.WriteLine(sHeading)
                        End If
                        lCumulativeYear = lYear
                        LookBusyAgain(lYear.ToString + " in " + s_FileNameOfFile(sScopusMergedFile), frmsearch, 0, 0)
                    End If
                    swOutCumulative.WriteLine(sLine)
                Else
                    swOtherYears.WriteLine(sLine)
                End If

            End If
            sLine = srIn.ReadLine
        End While

        srIn.Close()
        If Not swOutCumulative Is Nothing Then
            swOutCumulative.Close()
            Application.DoEvents()
        End If
        swOtherYears.Close()

    End Sub

    ''' <summary>
    ''' Builds the unique-ID list for every subfolder of the root in turn, showing each finished
    ''' folder in the form's title.
    ''' </summary>
    Public Sub ScopusApiListUniqueIdsAndCitationCountsByYear(ByRef sRootApiFolder As String, ByVal bOverwriteFileIfExists As Boolean, ByRef frmSearch As Search)

        Dim i As Integer
        Dim sYearRootApiFolders() As String = Directory.GetDirectories(sRootApiFolder, "*.*")
        For i = 0 To UBound(sYearRootApiFolders)
            ScopusApiListUniqueIdsAndCitationCounts(sYearRootApiFolders(i), bOverwriteFileIfExists)
            frmSearch.Text = sYearRootApiFolders(i) + " done"
            Application.DoEvents()
        Next i

    End Sub

    ''' <summary>
    ''' Works only when the year folder has exactly one search subfolder. It then feeds all its
    ''' "*ScopusResults.txt" files through one shared tree, so an ID repeated in a later file is
    ''' also left out.
    ''' </summary>
    Private Sub ScopusApiListUniqueIdsAndCitationCounts(ByRef sYearRootApiFolder As String, ByVal bOverwriteFileIfExists As Boolean)

        Dim iMaxIDs As Integer = 5000000
        Dim sIDsAndCitationsFile As String
        Dim sDirs() As String = Directory.GetDirectories(sYearRootApiFolder, "*.*")
        Dim sFiles() As String
        Dim f As Integer
        Dim iScopusID() As Long
        Dim iScopusIDLessPtr() As Integer
        Dim iScopusIDMorePtr() As Integer
        Dim iScopusIDCount As Integer
        Dim swWriter As StreamWriter

        If UBound(sDirs) = 0 Then
            ' There is 1 subfolder with search results
            sIDsAndCitationsFile = sYearRootApiFolder + "\AllUniqueScopusIdsAndCitations.txt"
            ' An existing list is reused unless overwriting was asked for.
            If Not bOverwriteFileIfExists AndAlso File.Exists(sIDsAndCitationsFile) Then
                ' Skip re-listing
            Else
                sFiles = Directory.GetFiles(sDirs(0), "*ScopusResults.txt")
                ' The tree arrays start with 5,000,001 slots and an empty count; iMaxIDs goes
                ' ByRef to the per-file routine so that a doubling there carries over to the next
                ' file.
                ReDim iScopusID(iMaxIDs)
                ReDim iScopusIDLessPtr(iMaxIDs)
                ReDim iScopusIDMorePtr(iMaxIDs)
                swWriter = New StreamWriter(sIDsAndCitationsFile)
                swWriter.WriteLine("ID" + vbTab + "Citations" + vbTab + "AbstractChars" + vbTab + "AbstractWords")
                For f = 0 To UBound(sFiles)
                    ScopusApiListUniqueIdsAndCitationCountsInFile(sFiles(f), iScopusID, iScopusIDLessPtr, iScopusIDMorePtr, iScopusIDCount, iMaxIDs, swWriter)
                Next f
                swWriter.Close()

            End If

        End If

    End Sub

    ''' <summary>
    ''' Writes one line per newly seen Scopus ID: the numeric ID, the raw citation field, the
    ''' abstract's character count and its word count from i_WordsInText. Header lines are skipped,
    ''' and repeats of an ID already in the shared tree add nothing.
    ''' </summary>
    Private Sub ScopusApiListUniqueIdsAndCitationCountsInFile(ByRef sScopusFile As String, ByRef iScopusID() As Long, ByRef iScopusIDLessPtr() As Integer, ByRef iScopusIDMorePtr() As Integer, ByRef iScopusIDCount As Integer, ByRef iScopusIDCountMax As Integer, ByRef swOut As StreamWriter)

        Dim i_ScopusIDField As Integer = igScopusApiIdCol
        Dim i_CitationCountField As Integer = igScopusApiCitedByCol
        Dim i_AbstractField As Integer = igScopusApiAbstractCol
        ' Holds the tree count before each lookup, so a larger count afterwards marks the ID as
        ' new.
        Dim iScopusIDPreviousFileLine As Integer = iScopusIDCount
        Dim iScopusIDLine As Long
        Dim iScopusIDLinePosn As Integer
        Dim iCitations As Integer

        ' Static, so once the user answers No the format warning stays off for every later file in
        ' the run.
        Static bWarningAboutWoSID As Boolean = True

        Dim srIn As New StreamReader(sScopusFile)
        Dim sBuff As String = srIn.ReadLine()
        Dim sRecord() As String

        If Not sBuff Is Nothing Then
            sBuff = srIn.ReadLine()
        End If

        While Not sBuff Is Nothing
            sRecord = sBuff.Split(vbTab)
            ' Lines too short to reach the citation column are ignored.
            If UBound(sRecord) >= i_CitationCountField Then
                Try
                    ' The first 10 characters of the ID field are dropped and Val reads the
                    ' leading digits of the rest. A field shorter than 10 characters makes
                    ' Substring throw, and the line gets -1 and is skipped.
                    iScopusIDLine = CType(Val(sRecord(i_ScopusIDField).Substring(10)), Long)
                Catch ex As Exception
                    iScopusIDLine = -1
                    If bWarningAboutWoSID Then
                        If MsgBox("Incorrectly formatted Scopus ID field in " + sScopusFile + " at " + sRecord(i_ScopusIDField) + vbCrLf + vbCrLf + "Show this message again?", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                            bWarningAboutWoSID = False
                        End If
                    End If
                End Try

                If iScopusIDLine >= 0 Then
                    ' Capacity is checked before the lookup so an insertion always has a free
                    ' slot; at 5,000,000 entries all three arrays grow to 10,000,000.
                    If iScopusIDCount = iScopusIDCountMax Then
                        iScopusIDCountMax *= 2
                        ReDim Preserve iScopusID(iScopusIDCountMax), iScopusIDLessPtr(iScopusIDCountMax), iScopusIDMorePtr(iScopusIDCountMax)
                    End If

                    iScopusIDLinePosn = i_GetTriePositionForInt64(iScopusIDLine, iScopusID, iScopusIDLessPtr, iScopusIDMorePtr, iScopusIDCount, 0)
                    If iScopusIDCount > iScopusIDPreviousFileLine Then
                        Try
                            ' Val takes the leading number of the field. A value above
                            ' igWoSCitationCountMax, or one that fails conversion, only shows the
                            ' value in an InputBox whose reply is ignored. The line is still
                            ' written with the raw field either way.
                            iCitations = CType(Val(sRecord(i_CitationCountField)), Integer)
                            If iCitations > igWoSCitationCountMax Then
                                InputBox("Implausibly large citation count in" + vbCrLf + sScopusFile + vbCrLf + "Citation count below.", , iCitations)
                            End If
                        Catch exCountTotalCitations As Exception
                            InputBox("Invalid citation count in" + vbCrLf + sScopusFile + vbCrLf + "Value below.", , sRecord(i_CitationCountField))
                        End Try
                        ' Output ID, citation, abstract # chars, abstract # words (as proxy for anonymity factor)
                        swOut.WriteLine(iScopusIDLine.ToString + vbTab + sRecord(i_CitationCountField) + vbTab + sRecord(i_AbstractField).Length.ToString + vbTab + i_WordsInText(sRecord(i_AbstractField)).ToString)
                        ' Moves the baseline up so the next line's lookup is compared against the
                        ' count that includes this ID.
                        iScopusIDPreviousFileLine = iScopusIDCount
                    End If
                End If
            End If

            sBuff = srIn.ReadLine()
        End While

        srIn.Close()

    End Sub
    ''' <summary>
    ''' Counts words as spaces plus one after trimming the ends and shrinking runs of spaces, so
    ''' only the space character separates words. Each Replace pass turns a run of n spaces into
    ''' ceil(n/2). Both branches allow up to two passes, which collapse runs of up to four spaces to
    ''' one. Example: " a  b " trims to "a  b", collapses to "a b", giving 1 space + 1 = 2 words.
    ''' </summary>
    Public Function i_WordsInText(ByRef sText As String) As Integer

        ' !!!  To avoid overheads in functions that don't need them,
        ' use i_WordsInTextLarge version if word parsing with apostrophes and hyphens ("un-american" as 1 word, "isn't" as 1 word) is required

        Dim i As Integer
        Dim sBuff As String

        If sText Is Nothing OrElse sText = "" Then
            Return 0
        End If

        ' Non-empty text with no space counts as one word, whatever it contains.
        If sText.IndexOf(" ") < 0 Then
            Return 1
        ElseIf sText.IndexOf("  ") >= 0 OrElse sText.Substring(0, 1) = " " OrElse sText.Substring(sText.Length - 1, 1) = " " Then
            ' Leading or trailing spaces are trimmed first, then one collapse pass is made if a
            ' double space remains.
            If sText.Substring(0, 1) = " " OrElse sText.Substring(sText.Length - 1, 1) = " " Then
                sBuff = sText.Trim()
                If sBuff.IndexOf("  ") >= 0 Then
                    sBuff = sBuff.Replace("  ", " ")
                End If
            Else
                sBuff = sText.Replace("  ", " ")
            End If
            ' Second collapse pass, shared by both branches.
            If sBuff.IndexOf("  ") >= 0 Then
                sBuff = sBuff.Replace("  ", " ")
            End If
            ' The number of spaces is the length lost by removing them; "the cat sat" is 11 − 9 =
            ' 2 spaces, so 3 words.
            i = sBuff.Length - sBuff.Replace(" ", "").Length + 1
        Else
            ' Text with single inner spaces only needs the space count plus one.
            i = sText.Length - sText.Replace(" ", "").Length + 1
        End If

        If i > 0 Then
            Return i
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Counts runs of characters from "a" to "z", treating apostrophes and hyphens as neither
    ''' letters nor breaks. Any other character, including capitals and digits, ends a word. "isn't
    ''' it" counts 2, because the apostrophe does not split "isn" from "t". A lone "-" between
    ''' spaces adds no word.
    ''' </summary>
    Public Function i_WordsInTextLarge(ByRef sPlainTextLc As String) As Integer

        ' This version designed to handle apostrophes and hyphens within words!

        Dim l_WordCount As Integer
        Dim i As Integer
        Dim s As String
        Dim b_PreviousCharWasLetter As Boolean

        If sPlainTextLc Is Nothing OrElse sPlainTextLc = "" Then
            Return 0
        Else
            For i = 0 To sPlainTextLc.Length - 1
                s = sPlainTextLc.Substring(i, 1)
                If s >= "a" AndAlso s <= "z" Then
                    b_PreviousCharWasLetter = True
                ElseIf s = "'" OrElse s = "-" Then
                    ' Ignore apostrophes and hyphens
                Else    ' Not a letter, not an apostrophe or hyphen, e.g. a number or space
                    If b_PreviousCharWasLetter Then
                        l_WordCount += 1
                        b_PreviousCharWasLetter = False
                    End If
                End If

            Next i
            ' A word running to the end of the text has no following break, so it is counted here.
            If b_PreviousCharWasLetter Then
                l_WordCount += 1
            End If

            Return l_WordCount
        End If

    End Function
    ''' <summary>
    ''' Writes one summary row per year folder holding the chosen data file. In unique mode that is
    ''' AllUniqueScopusIdsAndCitations.txt, with citations in column 1 and the abstract length in
    ''' column 2 used for filtering. Otherwise it is Alldata.txt, falling back to any
    ''' "Alldata*.txt", with citations in column 2 and no abstract filter.
    ''' </summary>
    Public Sub ScopusApiGeomeanCitationsPerYear(ByRef sRootApiFolder As String, ByVal bUniqueCitations As Boolean, ByVal iMinAbstractLength As Integer, ByRef sGeomeanCitationsPerYearSummaryFile As String, ByRef frmSearch As Search)

        Dim i As Integer
        Dim sYearRootApiFolders() As String = Directory.GetDirectories(sRootApiFolder, "*.*")
        Dim swGeomeanCitationsPerYearSummary As New StreamWriter(sGeomeanCitationsPerYearSummaryFile)
        Dim sDataFiles() As String

        swGeomeanCitationsPerYearSummary.WriteLine("Year" + vbTab + "Articles" + vbTab + "Mean citations" + vbTab + "Geomean citations" + vbTab + "L95bar" + vbTab + "U95bar")

        If bUniqueCitations Then
            For i = 0 To UBound(sYearRootApiFolders)
                sDataFiles = Directory.GetFiles(sYearRootApiFolders(i), "AllUniqueScopusIdsAndCitations.txt")
                ' Year folders lacking the file produce no row.
                If UBound(sDataFiles) >= 0 Then
                    ScopusApiGeomeanCitationsPerYearFile(sDataFiles(0), 1, 2, iMinAbstractLength, swGeomeanCitationsPerYearSummary)
                    frmSearch.Text = sDataFiles(0)
                    Application.DoEvents()
                End If
            Next i
        Else
            For i = 0 To UBound(sYearRootApiFolders)
                sDataFiles = Directory.GetFiles(sYearRootApiFolders(i), "Alldata.txt")
                If UBound(sDataFiles) < 0 Then
                    sDataFiles = Directory.GetFiles(sYearRootApiFolders(i), "Alldata*.txt")
                End If
                If UBound(sDataFiles) >= 0 Then
                    ScopusApiGeomeanCitationsPerYearFile(sDataFiles(0), 2, -1, iMinAbstractLength, swGeomeanCitationsPerYearSummary)
                    frmSearch.Text = sDataFiles(0)
                    Application.DoEvents()
                End If
                ' When more than one AllData match exists, only the first is used, after a warning
                ' naming the first two.
                If UBound(sDataFiles) > 0 Then
                    MsgBox("Warning, more than one AllData file, first used" + vbCrLf + sDataFiles(0) + vbCrLf + sDataFiles(1))
                End If
            Next i
        End If

        swGeomeanCitationsPerYearSummary.Close()

    End Sub

    ''' <summary>
    ''' Loads the citation counts of one data file into slots 1..n, then writes the folder's year
    ''' and n with four statistics. The third column is f_SampleMean over the slots, and the fourth
    ''' is the mean from GeometricMeanCI. The last two are the differences fMean − fGeomean and
    ''' fL95SD − fMean, given to the header's L95bar and U95bar columns.
    ''' </summary>
    Private Sub ScopusApiGeomeanCitationsPerYearFile(ByRef sAllDataFile As String, ByVal iCitationCol As Integer, ByVal iAbstractLengthCol As Integer, ByVal iMinAbstractLength As Integer, ByRef swCitations As StreamWriter)

        Dim iLinesInFile As Integer = i_CountLinesInFile(sAllDataFile, False)
        ' A file with no data line beyond the header writes no row.
        If iLinesInFile < 2 Then
            Exit Sub
        End If

        ' Sized by the line count, which is at least the number of records, and slot 0 is left
        ' unused.
        Dim iCitationCount(iLinesInFile) As Integer
        Dim iCitationRecord As Integer
        Dim iAbstractLength As Integer
        Dim OS As Integer
        Dim sIDsAndCitations() As String
        Dim srIn As New StreamReader(sAllDataFile)
        Dim sLine As String = srIn.ReadLine
        Dim fMeanF64 As Double
        Dim fGeomeanF64 As Double
        Dim fL95SDF64 As Double
        Dim fGeomeanF64bar As Double

        If Not sLine Is Nothing Then
            sLine = srIn.ReadLine
        End If

        While Not sLine Is Nothing
            sIDsAndCitations = sLine.Split(vbTab)
            If UBound(sIDsAndCitations) >= iCitationCol Then
                iCitationRecord += 1
                Try
                    iCitationCount(iCitationRecord) = CType(Val(sIDsAndCitations(iCitationCol)), Integer)
                    If iCitationCount(iCitationRecord) > igWoSCitationCountMax Then
                        InputBox("Implausibly large citation count in" + vbCrLf + sAllDataFile + vbCrLf + "Citation count below.", , iCitationCount(iCitationRecord))
                    End If
                Catch exCitationfield As Exception
                    InputBox("Error in file" + vbCrLf + sAllDataFile + vbCrLf + "Reading citation count below.", , sIDsAndCitations(iCitationCol))
                End Try
                ' With the filter on, a record whose abstract length is at most the minimum is
                ' withdrawn by stepping the counter back, so the next record overwrites its slot.
                ' With a minimum of 100, a 100-character abstract is excluded.
                If iAbstractLengthCol >= 0 AndAlso iMinAbstractLength > 0 AndAlso UBound(sIDsAndCitations) >= iAbstractLengthCol Then
                    Try
                        iAbstractLength = CType(Val(sIDsAndCitations(iAbstractLengthCol)), Integer)
                        If iAbstractLength <= iMinAbstractLength Then
                            iCitationRecord -= 1
                        End If
                    Catch exAbstractLength As Exception
                    End Try

                End If
            End If
            sLine = srIn.ReadLine
        End While
        srIn.Close()

        ' Only the filled range 1..iCitationRecord goes to the statistics, so withdrawn slots past
        ' it are not counted.
        GeometricMeanCI(iCitationCount, 1, iCitationRecord, 0.05, 0, fMeanF64, fGeomeanF64, fL95SDF64, OS)

        fGeomeanF64bar = f_SampleMean(iCitationCount, 1, iCitationRecord)

        ' The year comes from the folder holding the data file, via i_ScopusApiFolderYear.
        swCitations.WriteLine(i_ScopusApiFolderYear(s_FolderOfFile(sAllDataFile)).ToString + vbTab + iCitationRecord.ToString + vbTab + Format(fGeomeanF64bar, "0.000") + vbTab + Format(fMeanF64, "0.000") + vbTab + Format(fMeanF64 - fGeomeanF64, "0.000") + vbTab + Format(fL95SDF64 - fMeanF64, "0.000"))

    End Sub

    ''' <summary>
    ''' Gathers first-author country counts from every year folder into shared tables, then writes
    ''' them as one row per year from 1900 to 2030. Rows are indexed by year − 1900, with 131 rows
    ''' for indexes 0–130. Columns are tree positions; position 0 collects records with a blank
    ''' country field.
    ''' </summary>
    Public Sub ScopusApiCountArticlesByFirstAuthorCountryByYear(ByRef sRootApiFolder As String, ByVal bExcludeDuplicates As Boolean, ByVal iMinCharsAbstract As Integer, ByRef sCountrySummaryFile As String, ByRef frmSearch As Search)

        Dim i As Integer

        Dim sYearRootApiFolders() As String = Directory.GetDirectories(sRootApiFolder, "*.*")

        ' Country tree capacity starts at 500 and is doubled inside the per-file routine, which
        ' also widens both frequency tables.
        Dim iCountryMax As Integer = 500
        Dim sCountry(iCountryMax) As String
        Dim iCountryLessPtr(iCountryMax) As Integer
        Dim iCountryMorePtr(iCountryMax) As Integer
        Dim iCountryCount As Integer

        Dim iYearMax As Integer = 130
        Dim iYearCountryFreq(iYearMax, iCountryMax) As Integer
        Dim fYearCountryFractionalFreq(iYearMax, iCountryMax) As Double

        Dim swArticlesByCountry As StreamWriter
        Dim iRow As Integer
        Dim iCol As Integer

        For i = 0 To UBound(sYearRootApiFolders)
            CountArticlesByFirstAuthorCountry(sYearRootApiFolders(i), bExcludeDuplicates, iMinCharsAbstract, sCountry, iCountryLessPtr, iCountryMorePtr, iCountryCount, iCountryMax, iYearCountryFreq, fYearCountryFractionalFreq, frmSearch:=frmSearch)
            frmSearch.Text = iCountryCount.ToString + " countries up to " + sYearRootApiFolders(i)
            Application.DoEvents()
        Next i

        swArticlesByCountry = New StreamWriter(sCountrySummaryFile)
        ' Header lists the countries twice: first the whole-record counts, led by "None" for
        ' position 0, then the fractional counts, which have no "None" column.
        swArticlesByCountry.Write("Year" + vbTab + "None")
        For iCol = 1 To iCountryCount
            swArticlesByCountry.Write(vbTab + sCountry(iCol))
        Next iCol
        For iCol = 1 To iCountryCount
            swArticlesByCountry.Write(vbTab + sCountry(iCol))
        Next iCol
        swArticlesByCountry.WriteLine()

        ' Every year row is written, including years with no records, whose cells are all zero.
        For iRow = 0 To iYearMax
            swArticlesByCountry.Write((1900 + iRow))
            For iCol = 0 To iCountryCount
                swArticlesByCountry.Write(vbTab + iYearCountryFreq(iRow, iCol).ToString)
            Next iCol

            For iCol = 1 To iCountryCount
                swArticlesByCountry.Write(vbTab + Format(fYearCountryFractionalFreq(iRow, iCol), "0.0"))
            Next iCol
            swArticlesByCountry.WriteLine()
        Next iRow

        swArticlesByCountry.Close()

    End Sub

    ''' <summary>
    ''' Writes one "Year, Journals" row per year folder that has exactly one search subfolder, using
    ''' CountUniqueJournals.
    ''' </summary>
    Public Sub ScopusApiCountUniqueJournalsByYear(ByRef sRootApiFolder As String, ByVal iMinCharsAbstract As Integer, ByRef sJournalSummaryFile As String, ByRef frmSearch As Search)

        Dim i As Integer
        Dim sYearRootApiFolders() As String = Directory.GetDirectories(sRootApiFolder, "*.*")
        Dim swUniqueJournalsByYear As New StreamWriter(sJournalSummaryFile)

        swUniqueJournalsByYear.WriteLine("Year" + vbTab + "Journals")
        For i = 0 To UBound(sYearRootApiFolders)
            CountUniqueJournals(sYearRootApiFolders(i), iMinCharsAbstract, swUniqueJournalsByYear, frmSearch)
            frmSearch.Text = sYearRootApiFolders(i)
            Application.DoEvents()
        Next i
        swUniqueJournalsByYear.Close()

    End Sub

    ''' <summary>
    ''' Gives each year folder a fresh ID tree of 1,500,001 slots, so duplicates are removed within
    ''' a year but not across years. The country tree and frequency tables persist across calls.
    ''' </summary>
    Public Sub CountArticlesByFirstAuthorCountry(ByRef sYearRootFolder As String, ByVal bExcludeDuplicates As Boolean, ByVal iMinCharsAbstract As Integer, ByRef sCountry() As String, ByRef iCountryLessPtr() As Integer, ByRef iCountryMorePtr() As Integer, ByRef iCountryCount As Integer, ByRef iCountryMax As Integer, ByRef iYearCountryFreq(,) As Integer, ByRef fYearCountryFractionalFreq(,) As Double, ByRef frmSearch As Search)

        Dim IDmax As Integer = 1500000
        Dim sScopusIdRev(IDmax) As String
        Dim iScopusIdRevLessPtr(IDmax) As Integer
        Dim iScopusIdRevMorePtr(IDmax) As Integer
        Dim iScopusIdRevCount As Integer

        Dim sScopusFiles() As String
        Dim sSubDirs() As String = Directory.GetDirectories(sYearRootFolder, "*.*")
        Dim k As Integer
        Dim sCurrentFile As String
        Dim s_1Year As String

        If UBound(sSubDirs) = 0 Then
            ' we have 1 search
            s_1Year = (i_ScopusApiFolderYear(sSubDirs(0)) - 1900).ToString
            sScopusFiles = Directory.GetFiles(sSubDirs(0), "*ScopusResults.txt")
            For k = 0 To UBound(sScopusFiles)
                sCurrentFile = sScopusFiles(k)
                ' s_1Year is a String passed to an Integer parameter, which Option Strict Off
                ' allows by converting it.
                CountArticlesByFirstAuthorCountryInFile(sCurrentFile, sScopusIdRev, iScopusIdRevLessPtr, iScopusIdRevMorePtr, iScopusIdRevCount, IDmax, s_1Year, iMinCharsAbstract, sCountry, iCountryLessPtr, iCountryMorePtr, iCountryCount, iCountryMax, iYearCountryFreq, fYearCountryFractionalFreq)
            Next k

        End If
    End Sub

    ''' <summary>
    ''' Counts each new record, by reversed Scopus ID, whose abstract meets the minimum length. Its
    ''' first listed country gets one whole count, and every listed country gets an equal fractional
    ''' share. For "A|B|C", A gets +1 in the count table and A, B and C each get +1/3 in the
    ''' fractional table.
    ''' </summary>
    Public Sub CountArticlesByFirstAuthorCountryInFile(ByRef sScopusFile As String, ByRef sScopusIdRev() As String, ByRef iScopusIdRevLessPtr() As Integer, ByRef iScopusIdRevMorePtr() As Integer, ByRef iScopusIdRevCount As Integer, ByRef iScopusIdRevMax As Integer, ByVal iYear As Integer, ByVal iMinCharsAbstract As Integer, ByRef sCountry() As String, ByRef iCountryLessPtr() As Integer, ByRef iCountryMorePtr() As Integer, ByRef iCountryCount As Integer, ByRef iCountryMax As Integer, ByRef iYearCountryFreq(,) As Integer, ByRef fYearCountryFractionalFreq(,) As Double)

        Dim i_CountriesPosn As Integer = igScopusApiCountryCol
        Dim i_AbstractPosn As Integer = igScopusApiAbstractCol

        Dim sRecords() As String
        Dim sScopusId As String
        Dim iPreviousScopusIdRevCount As Integer
        Dim sLine As String
        Dim iCountriesInLine As Integer
        Dim sCountriesInCurrentLine() As String
        Dim i_CountryPosn As Integer
        Dim iCountryPosn As Integer
        Dim iCurrentCountryPosn As Integer

        ' Read file
        Dim srScopus As New StreamReader(sScopusFile)
        sLine = srScopus.ReadLine
        If Not sLine Is Nothing Then sLine = srScopus.ReadLine

        While Not sLine Is Nothing

            sRecords = sLine.Split(vbTab)
            If UBound(sRecords) >= i_CountriesPosn Then

                ' ID capacity is doubled before the lookup so a new ID always has a slot.
                If iScopusIdRevCount = iScopusIdRevMax Then
                    iScopusIdRevMax *= 2
                    ReDim Preserve sScopusIdRev(iScopusIdRevMax), iScopusIdRevLessPtr(iScopusIdRevMax), iScopusIdRevMorePtr(iScopusIdRevMax)
                End If

                iPreviousScopusIdRevCount = iScopusIdRevCount
                sScopusId = s_ScopusIdReverse(sRecords(0))

                ' The position returned is not needed; only the count change shows whether the ID
                ' is new.
                i_GetTriePositionForString(sScopusId, sScopusIdRev, iScopusIdRevLessPtr, iScopusIdRevMorePtr, iScopusIdRevCount, False)
                ' A minimum below 1 turns the abstract filter off; otherwise abstracts shorter
                ' than the minimum are not counted.
                If iScopusIdRevCount > iPreviousScopusIdRevCount AndAlso (iMinCharsAbstract < 1 OrElse sRecords(i_AbstractPosn).Length >= iMinCharsAbstract) Then

                    ' Split C7 field into countries
                    iCountriesInLine = 0

                    If sRecords(i_CountriesPosn) <> "" Then
                        sCountriesInCurrentLine = sRecords(i_CountriesPosn).Split("|")
                        iCountriesInLine = sCountriesInCurrentLine.Length

                        ' Doubling widens only the country dimension; ReDim Preserve keeps the 131
                        ' year rows and their counts.
                        If iCountryCount = iCountryMax Then
                            ' #LARGE
                            iCountryMax *= 2
                            ReDim Preserve sCountry(iCountryMax), iCountryLessPtr(iCountryMax), iCountryMorePtr(iCountryMax), iYearCountryFreq(130, iCountryMax), fYearCountryFractionalFreq(130, iCountryMax)
                        End If

                        ' iCurrentCountryPosn caches the last country looked up in this file, so a
                        ' country repeated on consecutive entries skips the tree search.
                        If sCountry(iCurrentCountryPosn) = sCountriesInCurrentLine(0) Then
                            iCountryPosn = iCurrentCountryPosn
                        Else
                            iCountryPosn = i_GetTriePositionForString(sCountriesInCurrentLine(0), sCountry, iCountryLessPtr, iCountryMorePtr, iCountryCount, False)
                            iCurrentCountryPosn = iCountryPosn
                        End If
                    Else
                        ' Blank C7 field
                        iCountryPosn = 0
                    End If

                    ' For a blank field iCountriesInLine is 0, so the Double division adds
                    ' infinity to column 0 of the fractional table, which the summary never
                    ' writes.
                    iYearCountryFreq(iYear, iCountryPosn) += 1
                    fYearCountryFractionalFreq(iYear, iCountryPosn) += 1 / iCountriesInLine

                    ' Arbitrary assignment to first country if multiple countries
                    If iCountriesInLine > 1 Then
                        ' Countries after the first add only their fractional share, leaving the
                        ' whole-record count with the first country.
                        For i_CountryPosn = 1 To UBound(sCountriesInCurrentLine)

                            If iCountryCount = iCountryMax Then
                                ' #LARGE
                                iCountryMax *= 2
                                ReDim Preserve sCountry(iCountryMax), iCountryLessPtr(iCountryMax), iCountryMorePtr(iCountryMax), iYearCountryFreq(130, iCountryMax), fYearCountryFractionalFreq(130, iCountryMax)
                            End If

                            If sCountry(iCurrentCountryPosn) = sCountriesInCurrentLine(i_CountryPosn) Then
                                iCountryPosn = iCurrentCountryPosn
                            Else
                                iCountryPosn = i_GetTriePositionForString(sCountriesInCurrentLine(i_CountryPosn), sCountry, iCountryLessPtr, iCountryMorePtr, iCountryCount, False)
                                iCurrentCountryPosn = iCountryPosn
                            End If

                            fYearCountryFractionalFreq(iYear, iCountryPosn) += 1 / iCountriesInLine
                        Next i_CountryPosn

                    End If

                End If

            End If


            sLine = srScopus.ReadLine
        End While

        srScopus.Close()

    End Sub

    ''' <summary>
    ''' Fills a fresh tree of 10,001 starting slots from all result files of the year's single
    ''' search subfolder via ScopusApiFileListJournals. It then writes the folder's year with the
    ''' tree's final count.
    ''' </summary>
    Public Sub CountUniqueJournals(ByRef sYearRootFolder As String, ByVal iMinCharsAbstract As Integer, ByRef swJournals As StreamWriter, ByRef frmSearch As Search)

        Dim IDmax As Integer = 10000
        Dim sScopusIdRev(IDmax) As String
        Dim iScopusIdRevLessPtr(IDmax) As Integer
        Dim iScopusIdRevMorePtr(IDmax) As Integer
        Dim iScopusIdRevCount As Integer

        Dim sScopusFiles() As String
        Dim sSubDirs() As String = Directory.GetDirectories(sYearRootFolder, "*.*")
        Dim k As Integer
        Dim sCurrentFile As String

        ' Should be just 0 subdirs or 1 subdir
        If UBound(sSubDirs) = 0 Then
            sScopusFiles = Directory.GetFiles(sSubDirs(0), "*ScopusResults.txt")
            For k = 0 To UBound(sScopusFiles)
                sCurrentFile = sScopusFiles(k)
                ScopusApiFileListJournals(sCurrentFile, iMinCharsAbstract, sScopusIdRev, iScopusIdRevLessPtr, iScopusIdRevMorePtr, iScopusIdRevCount, IDmax)
            Next k

            ' The count written is the number of distinct keys left in the tree after all files in
            ' the folder.
            swJournals.WriteLine(i_ScopusApiFolderYear(sSubDirs(0)).ToString + vbTab + iScopusIdRevCount.ToString)

        End If

    End Sub

End Module
