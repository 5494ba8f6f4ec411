' Builds an in-memory index of journal issues and their papers from tab-separated archive files,
' then answers per-issue citation and Mendeley-score questions for single papers. The loaders read
' each data row, take a year from the date column and hand the fields to i_AddArticle. Issue keys
' are normalised journal/volume/issue/year strings located through Trie, and papers get sequential
' IDs in parallel lowercased arrays. Each issue keeps a comma-separated list of paper IDs, and
' per-column Mendeley score lists are read by the same positions. The loaders must run before any
' lookup, rank or stats call.
Partial Public Class JournalIssues

    ' store citation counts for journals by volume and issue
    Private igJournalVolIssYearMax As Integer = 100000
    ''' <summary>
    ''' Issue keys, indexed by issue ID. Together with the two pointer arrays below they form the
    ''' structure that Trie.i_GetTriePositionForString searches and extends, so all three must be
    ''' grown together.
    ''' </summary>
    Private sgJournalVolIssYear(igJournalVolIssYearMax) As String
    Private igJournalVolIssYearLessPtr(igJournalVolIssYearMax) As Integer
    Private igJournalVolIssYearMorePtr(igJournalVolIssYearMax) As Integer
    ''' <summary>
    ''' Number of issue keys in use. It is passed to Trie, which may raise it, and that change is
    ''' how i_GetIDofIssue detects a new entry.
    ''' </summary>
    Private igJournalVolIssYearCount As Integer
    ''' <summary>
    ''' Per-issue paper count. It is the divisor in f_IssueMeanCitations, and a value of 0 is the
    ''' empty-issue test in the lookup functions.
    ''' </summary>
    Private igJournalVolIssYearItems(igJournalVolIssYearMax) As Integer
    ''' <summary>
    ''' Per-issue citation total, the numerator of the issue mean.
    ''' </summary>
    Private igJournalVolIssYearCitations(igJournalVolIssYearMax) As Integer
    ''' <summary>
    ''' Per-issue citation values held as text and passed whole to Stats.f_SampleMedian.
    ''' </summary>
    Private sgJournalVolIssYearCitations(igJournalVolIssYearMax) As String
    ''' <summary>
    ''' Per-issue comma-separated paper IDs. Each entry is parsed with Val and used directly as an
    ''' index into the paper arrays, and the list order defines each paper's position within the
    ''' issue.
    ''' </summary>
    Private sgJournalVolIssYearPaperIDs(igJournalVolIssYearMax) As String

    ''' <summary>
    ''' Mendeley column names requested by the caller, set by the Mendeley loader. While this is
    ''' Nothing, both stats functions return an empty string.
    ''' </summary>
    Private sgMendeleyExtraColumnHeaders() As String
    ''' <summary>
    ''' Tab-split field positions of the requested Mendeley columns, one per header, in header
    ''' order.
    ''' </summary>
    Private igMendeleyExtraColumnIDs() As Integer
    ''' <summary>
    ''' Score text indexed by (header index, issue ID), read as a comma-separated list at the same
    ''' positions as the issue's paper IDs. The issue is the last dimension because ReDim Preserve
    ''' can only resize the last dimension of a multidimensional array.
    ''' </summary>
    Private sgMendeleyExtraInfo(,) As String

    Private igPaperMax As Integer = 100000
    ''' <summary>
    ''' Per-paper data indexed by paper ID. IDs start at 1 because the count is incremented before
    ''' storing, so slot 0 stays unused.
    ''' </summary>
    Private sgPaperTitleLC(igPaperMax) As String
    Private sgPaperAuthorsLC(igPaperMax) As String
    Private sgPaperFirstAuthorLC(igPaperMax) As String
    Private sgPaperScopusID(igPaperMax) As String
    Private igPaperCitations(igPaperMax) As Integer
    Private igPaperCount As Integer


    ' for adding citation data
    Private igArchiveScopusIdCol As Integer = 0
    ''' <summary>
    ''' Default tab-field positions in an archive row. The Mendeley loader shifts all of them by the
    ''' position of the ScopusId header and leaves the shifted values in place for later calls.
    ''' </summary>
    Private igArchiveIssueCol As Integer = 5
    Private igArchiveVolCol As Integer = 4
    Private igArchiveSourceCol As Integer = 2
    Private igArchiveDateCol As Integer = 10
    Private igArchiveCitedCol As Integer = 13
    Private igArchiveAuthorsCol As Integer = 14
    Private igArchiveTitleCol As Integer = 1

    ''' <summary>
    ''' Whether volume and issue take part in the issue key built by s_MakeJournalVolIssYearString.
    ''' </summary>
    Private bgIncludeVolume As Boolean = True
    Private bgIncludeIssue As Boolean = True

    ''' <summary>
    ''' Only the sign of each argument is used. A negative column number drops that part from issue
    ''' keys, so issues differing only there share one ID. The column numbers themselves are not
    ''' stored.
    ''' </summary>
    Public Sub New(ByVal iVolCol As Integer, ByVal iIssueCol As Integer)
        If iVolCol < 0 Then bgIncludeVolume = False
        If iIssueCol < 0 Then bgIncludeIssue = False
    End Sub

    ''' <summary>
    ''' Must run before a new issue ID is assigned. Every issue array has upper bound
    ''' igJournalVolIssYearMax, so once the count reaches it the next ID would be out of range.
    ''' </summary>
    Private Sub IncreaseIssueArraysIfNecessary()
        ' The Mendeley score table is allocated lazily, only once headers are stored with an upper
        ' bound above zero, and is sized to the current capacity.
        If sgMendeleyExtraInfo Is Nothing Then
            If sgMendeleyExtraColumnHeaders IsNot Nothing Then
                If UBound(sgMendeleyExtraColumnHeaders) > 0 Then
                    ReDim sgMendeleyExtraInfo(UBound(sgMendeleyExtraColumnHeaders), igJournalVolIssYearMax)
                End If
            End If
        End If
        ' Capacity doubles when full, for example from 100000 to 200000. Every parallel array is
        ' resized in the same step so their indices stay aligned.
        If igJournalVolIssYearCount = igJournalVolIssYearMax Then
            igJournalVolIssYearMax *= 2
            ReDim Preserve sgJournalVolIssYear(igJournalVolIssYearMax)
            ReDim Preserve igJournalVolIssYearLessPtr(igJournalVolIssYearMax)
            ReDim Preserve igJournalVolIssYearMorePtr(igJournalVolIssYearMax)
            ReDim Preserve igJournalVolIssYearItems(igJournalVolIssYearMax)
            ReDim Preserve igJournalVolIssYearCitations(igJournalVolIssYearMax)
            ReDim Preserve sgJournalVolIssYearCitations(igJournalVolIssYearMax)
            ReDim Preserve sgJournalVolIssYearPaperIDs(igJournalVolIssYearMax)
            ' Only the issue dimension grows; the header dimension keeps its size.
            If sgMendeleyExtraInfo IsNot Nothing Then
                ReDim Preserve sgMendeleyExtraInfo(UBound(sgMendeleyExtraColumnHeaders), igJournalVolIssYearMax)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same doubling rule as the issue arrays, applied to the five paper arrays.
    ''' </summary>
    Private Sub IncreasePaperArraysIfNecessary()
        If igPaperCount = igPaperMax Then
            igPaperMax *= 2
            ReDim Preserve sgPaperTitleLC(igPaperMax)
            ReDim Preserve sgPaperAuthorsLC(igPaperMax)
            ReDim Preserve sgPaperFirstAuthorLC(igPaperMax)
            ReDim Preserve igPaperCitations(igPaperMax)
            ReDim Preserve sgPaperScopusID(igPaperMax)
        End If
    End Sub

    ''' <summary>
    ''' Stores a new paper and returns its 1-based ID. Title and authors are lowercased and trimmed
    ''' so later matching can compare them directly. The first author is the text before the first
    ''' comma, so "Smith J., Lee K." gives "smith j."; with no comma, the whole list is used.
    ''' </summary>
    Private Function i_AddPaperToPaperArrays(ByRef sTitle As String, ByRef sAuthors As String, ByVal iCitations As Integer, ByRef sScopusID As String) As Integer
        IncreasePaperArraysIfNecessary()
        igPaperCount += 1
        sgPaperTitleLC(igPaperCount) = sTitle.ToLower.Trim
        sgPaperAuthorsLC(igPaperCount) = sAuthors.ToLower.Trim
        sgPaperScopusID(igPaperCount) = sScopusID
        Dim i As Integer = sgPaperAuthorsLC(igPaperCount).IndexOf(",")
        If i >= 0 Then
            sgPaperFirstAuthorLC(igPaperCount) = sgPaperAuthorsLC(igPaperCount).Substring(0, i)
        Else
            sgPaperFirstAuthorLC(igPaperCount) = sgPaperAuthorsLC(igPaperCount)
        End If
        igPaperCitations(igPaperCount) = iCitations
        Return igPaperCount
    End Function
    ''' <summary>
    ''' Loads every .txt file in the folder, treating each file's first line as a header. Rows are
    ''' skipped when empty, when they have fewer than igArchiveAuthorsCol + 1 fields, or when their
    ''' year has fewer than four characters.
    ''' </summary>
    Public Sub PopulateJournalVolumeIssueYearFromSavedDataNoMendeley(ByRef sSavedWholeIssuesFolder As String)

        Dim sSavedFiles() As String = System.IO.Directory.GetFiles(sSavedWholeIssuesFolder, "*.txt")
        Dim sFilename As String
        Dim srIssue As System.IO.StreamReader
        Dim sData As String
        Dim sAuthorsList() As String
        Dim sYear As String
        Dim iCommaLoc As Integer
        For Each sFilename In sSavedFiles
            srIssue = New System.IO.StreamReader(sFilename)
            sData = srIssue.ReadLine()
            ' Discards the header line. An empty file leaves sData as Nothing, so the loop does
            ' nothing.
            If sData IsNot Nothing Then sData = srIssue.ReadLine()
            Do Until sData Is Nothing
                If sData <> "" Then
                    Call IncreaseIssueArraysIfNecessary()
                    sAuthorsList = sData.Split(vbTab)
                    If UBound(sAuthorsList) >= igArchiveAuthorsCol Then
                        ' The year is the text before the first hyphen of the date field, so
                        ' "2014-06-30" gives "2014". With no hyphen, or a hyphen at position 0,
                        ' the whole field is kept.
                        iCommaLoc = sAuthorsList(igArchiveDateCol).IndexOf("-")
                        If iCommaLoc > 0 Then
                            sYear = sAuthorsList(igArchiveDateCol).Substring(0, iCommaLoc)
                        Else
                            sYear = sAuthorsList(igArchiveDateCol)
                        End If
                        If sYear.Length >= 4 Then
                            ' Val turns the cited field into a number, so a blank or non-numeric
                            ' value counts as 0 citations. The whole split row is passed along as
                            ' well.
                            i_AddArticle(sAuthorsList(igArchiveSourceCol), sAuthorsList(igArchiveVolCol), sAuthorsList(igArchiveIssueCol), sYear, sAuthorsList(igArchiveTitleCol), sAuthorsList(igArchiveAuthorsCol), Val(sAuthorsList(igArchiveCitedCol)), sAuthorsList(igArchiveScopusIdCol), sAuthorsList)
                        End If
                    End If
                End If
                sData = srIssue.ReadLine()
            Loop
            srIssue.Close()
            ' Lets the UI process pending messages between files during a long load.
            Application.DoEvents()
        Next
    End Sub
    ''' <summary>
    ''' Loads merged Mendeley files, finding columns from each file's header row instead of fixed
    ''' positions. The run stops at the first file that lacks ScopusId or a requested header, and
    ''' whatever was already loaded is kept.
    ''' </summary>
    Public Sub PopulateJournalVolumeIssueYearFromSavedDataMendeley(ByRef sSavedWholeIssuesFolder As String, ByRef sColumnHeadersToExtract() As String)
        If sColumnHeadersToExtract Is Nothing OrElse UBound(sColumnHeadersToExtract) < 0 Then
            MsgBox("Must extract at least one column from Mendeley (e.g., Readers)")
            Exit Sub
        End If
        ' Only files with this merged-output suffix are read, unlike the plain loader, which takes
        ' every .txt file.
        Dim sSavedFiles() As String = System.IO.Directory.GetFiles(sSavedWholeIssuesFolder, "*_pubsFound_nodup_colsXpercent_SRmerged.txt")
        Dim sFilename As String
        Dim srIssue As System.IO.StreamReader
        Dim sData As String
        Dim sAuthorsList() As String
        Dim sYear As String
        Dim iCommaLoc As Integer
        Dim i, k, l As Integer
        ' Field positions of the requested columns. This one array is shared by every file and
        ' becomes igMendeleyExtraColumnIDs.
        Dim iColToExtractFrom(UBound(sColumnHeadersToExtract)) As Integer
        Dim iScopusIDHit As Integer = -1
        Dim ioriginalScopusIdCol As Integer = 0
        ' Offsets of each archive column from the ScopusId column, computed from the current
        ' values. Because every column later shifts by the same amount, the layout relative to
        ' ScopusId is kept.
        Dim ioriginalIssueCol As Integer = igArchiveIssueCol - igArchiveScopusIdCol
        Dim ioriginalVolCol As Integer = igArchiveVolCol - igArchiveScopusIdCol
        Dim ioriginalSourceCol As Integer = igArchiveSourceCol - igArchiveScopusIdCol
        Dim ioriginalDateCol As Integer = igArchiveDateCol - igArchiveScopusIdCol
        Dim ioriginalCitedCol As Integer = igArchiveCitedCol - igArchiveScopusIdCol
        Dim ioriginalAuthorsCol As Integer = igArchiveAuthorsCol - igArchiveScopusIdCol
        Dim ioriginalTitleCol As Integer = igArchiveTitleCol - igArchiveScopusIdCol

        ' Storing the headers here is what lets IncreaseIssueArraysIfNecessary allocate the score
        ' table on its next call.
        sgMendeleyExtraColumnHeaders = sColumnHeadersToExtract
        For Each sFilename In sSavedFiles
            srIssue = New System.IO.StreamReader(sFilename)
            sData = srIssue.ReadLine()
            If sData IsNot Nothing Then
                sAuthorsList = sData.Split(vbTab)
                iScopusIDHit = -1
                For i = 0 To UBound(sAuthorsList)
                    ' Only the first ScopusId header counts. For example, ScopusId at position 3
                    ' moves title to 4, source to 5, volume to 7, issue to 8, date to 13, cited to
                    ' 16 and authors to 17.
                    If sAuthorsList(i) = "ScopusId" AndAlso iScopusIDHit < 0 Then
                        iScopusIDHit = i
                        igArchiveScopusIdCol = ioriginalScopusIdCol + iScopusIDHit
                        igArchiveIssueCol = ioriginalIssueCol + iScopusIDHit
                        igArchiveVolCol = ioriginalVolCol + iScopusIDHit
                        igArchiveSourceCol = ioriginalSourceCol + iScopusIDHit
                        igArchiveDateCol = ioriginalDateCol + iScopusIDHit
                        igArchiveCitedCol = ioriginalCitedCol + iScopusIDHit
                        igArchiveAuthorsCol = ioriginalAuthorsCol + iScopusIDHit
                        igArchiveTitleCol = ioriginalTitleCol + iScopusIDHit
                    End If
                    For l = 0 To UBound(sColumnHeadersToExtract)
                        ' Header names must match exactly. If a name appears twice, the later
                        ' position wins.
                        If sAuthorsList(i) = sColumnHeadersToExtract(l) Then iColToExtractFrom(l) = i
                    Next l
                Next i
                ' Without ScopusId no column position can be derived, so the whole run stops here.
                If iScopusIDHit = -1 Then
                    MsgBox("Can't find ScopusId header in" & vbNewLine & sFilename)
                    srIssue.Close()
                    Exit Sub
                End If
                For l = 0 To UBound(sColumnHeadersToExtract)
                    ' Position 0 also means "not found", so a requested column in the very first
                    ' field is rejected too.
                    If iColToExtractFrom(l) = 0 Then
                        MsgBox("Can't find header for " & sColumnHeadersToExtract(l) & " in" & vbNewLine & sFilename)
                        srIssue.Close()
                        Exit Sub
                    End If
                Next l
                igMendeleyExtraColumnIDs = iColToExtractFrom
                ' Moves past the header so the loop starts on data rows.
                sData = srIssue.ReadLine()
            End If
            Do Until sData Is Nothing
                If sData <> "" Then
                    Call IncreaseIssueArraysIfNecessary()
                    sAuthorsList = sData.Split(vbTab)
                    ' From here on, rows are handled exactly as in the plain loader, but with the
                    ' shifted column positions.
                    If UBound(sAuthorsList) >= igArchiveAuthorsCol Then
                        iCommaLoc = sAuthorsList(igArchiveDateCol).IndexOf("-")
                        If iCommaLoc > 0 Then
                            sYear = sAuthorsList(igArchiveDateCol).Substring(0, iCommaLoc)
                        Else
                            sYear = sAuthorsList(igArchiveDateCol)
                        End If
                        If sYear.Length >= 4 Then
                            i_AddArticle(sAuthorsList(igArchiveSourceCol), sAuthorsList(igArchiveVolCol), sAuthorsList(igArchiveIssueCol), sYear, sAuthorsList(igArchiveTitleCol), sAuthorsList(igArchiveAuthorsCol), Val(sAuthorsList(igArchiveCitedCol)), sAuthorsList(igArchiveScopusIdCol), sAuthorsList)
                        End If
                    End If
                End If
                sData = srIssue.ReadLine()
            Loop
            srIssue.Close()
            Application.DoEvents()
        Next
    End Sub
    ''' <summary>
    ''' Chooses the loader. If the folder holds any merged Mendeley file, only those files are read,
    ''' through the Mendeley path; otherwise all .txt files go through the plain loader.
    ''' </summary>
    Public Sub PopulateJournalVolumeIssueYearFromSavedData(ByRef sSavedWholeIssuesFolder As String, ByRef sMendeleyColumnHeadersToExtract() As String)
        Dim sSavedFiles() As String = System.IO.Directory.GetFiles(sSavedWholeIssuesFolder, "*_pubsFound_nodup_colsXpercent_SRmerged.txt")
        If UBound(sSavedFiles) >= 0 Then
            Call PopulateJournalVolumeIssueYearFromSavedDataMendeley(sSavedWholeIssuesFolder, sMendeleyColumnHeadersToExtract)
            Exit Sub
        End If
        Call PopulateJournalVolumeIssueYearFromSavedDataNoMendeley(sSavedWholeIssuesFolder)
    End Sub
    ''' <summary>
    ''' Parses one issue's score list for a Mendeley column into integers at the paper-ID positions.
    ''' Val turns blank or non-numeric entries into 0.
    ''' </summary>
    Private Sub MakeListOfPaperScores(ByVal iIssueID As Integer, ByVal iMendeleyCol As Integer, ByRef iPaperScores() As Integer)
        Dim sPaperScores() As String
        Dim i As Integer
        sPaperScores = sgMendeleyExtraInfo(iMendeleyCol, iIssueID).Split(",")
        If sPaperScores Is Nothing OrElse UBound(sPaperScores) < 0 Then
            iPaperScores = Nothing
            Exit Sub
        End If
        ReDim iPaperScores(UBound(sPaperScores))
        For i = 0 To UBound(sPaperScores)
            iPaperScores(i) = Val(sPaperScores(i))
        Next i
    End Sub
    ''' <summary>
    ''' Parses an issue's paper-ID list into integers for position lookup.
    ''' </summary>
    Private Sub MakeListOfPaperIDs(ByVal iIssueID As Integer, ByRef iPaperIDs() As Integer)
        Dim sPaperIDs() As String
        Dim i As Integer
        sPaperIDs = sgJournalVolIssYearPaperIDs(iIssueID).Split(",")
        If sPaperIDs Is Nothing OrElse UBound(sPaperIDs) < 0 Then
            iPaperIDs = Nothing
            Exit Sub
        End If
        ReDim iPaperIDs(UBound(sPaperIDs))
        For i = 0 To UBound(sPaperIDs)
            iPaperIDs(i) = Val(sPaperIDs(i))
        Next i
    End Sub

    ''' <summary>
    ''' Builds six header cells per requested column, each with a leading tab so the result can be
    ''' appended to an existing header row. For "Readers" the cells are Article_Readers,
    ''' NormalisedRank_Readers, CompareToMean_Readers, IssueMean_Readers, CompareToMedian_Readers
    ''' and IssueMedian_Readers.
    ''' </summary>
    Public Function s_MendeleyColumnStatsHeaders() As String
        If sgMendeleyExtraColumnHeaders Is Nothing Then
            Return ""
        End If
        Dim sHeaders As String = ""
        Dim i As Integer
        Dim sColHeader As String
        For i = 0 To UBound(sgMendeleyExtraColumnHeaders)
            sColHeader = "_" & sgMendeleyExtraColumnHeaders(i)
            sHeaders &= vbTab & "Article" & sColHeader & vbTab & "NormalisedRank" & sColHeader & vbTab & "CompareToMean" & sColHeader & vbTab & "IssueMean" & sColHeader & vbTab & "CompareToMedian" & sColHeader & vbTab & "IssueMedian" & sColHeader
        Next i
        Return sHeaders
    End Function
    ''' <summary>
    ''' Produces the data cells that match s_MendeleyColumnStatsHeaders for one paper in one issue.
    ''' The paper's position in the issue's ID list is used to index each column's score list, so
    ''' both lists must be in the same order.
    ''' </summary>
    Public Function s_MendeleyColumnStats(ByVal iPaperID As Integer, ByVal iIssueID As Integer) As String
        If sgMendeleyExtraColumnHeaders Is Nothing Then
            Return ""
        End If
        Dim sStats As String = ""
        Dim iPaperIDs() As Integer
        Dim iPaperScores() As Integer
        Dim j As Integer
        Dim i As Integer
        Dim iArticleMendeley As Integer
        Dim iArticleScoreComparedToMean As Integer
        Dim iArticleScoreComparedToMedian As Integer
        Dim iMendeleyMean As Double
        Dim iMendeleyMedian As Double
        Dim dNormalisedRank As Double
        Call MakeListOfPaperIDs(iIssueID, iPaperIDs)
        ' A result of -1 means the paper is not listed in this issue, or its ID is negative.
        i = i_FindPaperOrderinIssue(iPaperID, iPaperIDs)
        If i > -1 Then
            For j = 0 To UBound(sgMendeleyExtraColumnHeaders)
                Call MakeListOfPaperScores(iIssueID, j, iPaperScores)
                ' Sets iArticleMendeley to this paper's score as a side effect, and the
                ' comparisons below rely on it.
                dNormalisedRank = f_GetNormalisedMendeleyRankInIssue(iPaperScores, i, iArticleMendeley)
                iMendeleyMean = f_GetMendeleyMeanInIssue(iPaperScores)
                ' The mean flag is the sign of score minus mean. With scores 2, 5 and 11 the mean
                ' is 6, so a paper scoring 5 gets -1.
                If iArticleMendeley > iMendeleyMean Then
                    iArticleScoreComparedToMean = 1
                ElseIf iArticleMendeley < iMendeleyMean Then
                    iArticleScoreComparedToMean = -1
                Else
                    iArticleScoreComparedToMean = 0
                End If
                iMendeleyMedian = f_GetMendeleyMedianInIssue(iPaperScores)
                ' The same sign rule is applied against the median. With scores 2, 5 and 11 the
                ' median is 5, so the paper scoring 5 gets 0.
                If iArticleMendeley > iMendeleyMedian Then
                    iArticleScoreComparedToMedian = 1
                ElseIf iArticleMendeley < iMendeleyMedian Then
                    iArticleScoreComparedToMedian = -1
                Else
                    iArticleScoreComparedToMedian = 0
                End If
                ' Cells follow the header order: raw score, rank to two decimals, mean flag, mean
                ' to one decimal, median flag, median to one decimal.
                sStats &= vbTab & iArticleMendeley & vbTab & Format(dNormalisedRank, "0.00") & vbTab & iArticleScoreComparedToMean & vbTab & Format(iMendeleyMean, "0.0") & vbTab & iArticleScoreComparedToMedian & vbTab & Format(iMendeleyMedian, "0.0")
            Next j
        Else
            For j = 0 To UBound(sgMendeleyExtraColumnHeaders)
                For i = 0 To 3
                    sStats &= vbTab & "" & vbTab & "" & vbTab & "" & vbTab & "" & vbTab & "" & vbTab & ""
                Next i
            Next j
        End If
        Return sStats
    End Function

    ''' <summary>
    ''' Loader that takes column positions as arguments. Rows need at least iCitedCol + 1 fields,
    ''' and only dates with a hyphen and exactly four characters before it are loaded. The Scopus ID
    ''' still comes from igArchiveScopusIdCol.
    ''' </summary>
    Public Sub PopulateJournalVolumeIssueYearFromSavedData_old(ByRef sSavedWholeIssuesFolder As String, ByVal iSourceCol As Integer, ByVal iVolCol As Integer, ByVal iIssueCol As Integer, ByVal iDateCol As Integer, ByRef iCitedCol As Integer, ByRef iAuthorsCol As Integer, ByRef iTitleCol As Integer)
        Dim sSavedFiles() As String = System.IO.Directory.GetFiles(sSavedWholeIssuesFolder, "*.txt")
        Dim sFilename As String
        Dim srIssue As System.IO.StreamReader
        Dim sData As String
        Dim sAuthorsList() As String
        Dim sYear As String
        Dim iCommaLoc As Integer
        For Each sFilename In sSavedFiles
            srIssue = New System.IO.StreamReader(sFilename)
            sData = srIssue.ReadLine()
            If sData IsNot Nothing Then sData = srIssue.ReadLine()
            Do Until sData Is Nothing
                If sData <> "" Then
                    Call IncreaseIssueArraysIfNecessary()
                    sAuthorsList = sData.Split(vbTab)
                    If UBound(sAuthorsList) >= iCitedCol Then
                        iCommaLoc = sAuthorsList(iDateCol).IndexOf("-")
                        If iCommaLoc > 0 Then
                            sYear = sAuthorsList(iDateCol).Substring(0, iCommaLoc)
                        End If
                        ' The hyphen test comes first, so sYear is only read when it was set for
                        ' this row.
                        If iCommaLoc > 0 AndAlso sYear.Length = 4 Then
                            i_AddArticle(sAuthorsList(iSourceCol), sAuthorsList(iVolCol), sAuthorsList(iIssueCol), sYear, sAuthorsList(iTitleCol), sAuthorsList(iAuthorsCol), Val(sAuthorsList(iCitedCol)), sAuthorsList(igArchiveScopusIdCol), sAuthorsList)
                        End If
                    End If
                End If
                sData = srIssue.ReadLine()
            Loop
            srIssue.Close()
            Application.DoEvents()
        Next
    End Sub

    ''' <summary>
    ''' Returns the ID for an issue key, with bNewEntry telling whether the key was just created.
    ''' With variant checking, lookups passing True are tried in order: the name as given, then with
    ''' "The " prepended, then, if the name starts with "The " and is longer than six characters,
    ''' with that prefix removed. Only if all of these fail is the name as given passed with False.
    ''' Without variant checking, only that last call is made.
    ''' </summary>
    Public Function i_GetIDofIssue(ByRef sJournal As String, ByRef sVolume As String, ByRef sIssue As String, ByRef sYear As String, ByVal bCheckJournalNameVariants As Boolean, ByRef bNewEntry As Boolean) As Integer
        Dim iID As Integer
        Dim iLastCount As Integer = igJournalVolIssYearCount
        ' Grows the arrays before Trie can write a new slot.
        Call IncreaseIssueArraysIfNecessary()
        Dim sTripleYr As String
        Dim sJrnlBeginsThe As String
        If bCheckJournalNameVariants Then
            sTripleYr = s_MakeJournalVolIssYearString(sJournal, sVolume, sIssue, sYear)
            ' Each Trie call works on the shared key and pointer arrays and may raise
            ' igJournalVolIssYearCount.
            iID = Trie.i_GetTriePositionForString(sTripleYr, sgJournalVolIssYear, igJournalVolIssYearLessPtr, igJournalVolIssYearMorePtr, igJournalVolIssYearCount, True)
            If bCheckJournalNameVariants Then
                sJrnlBeginsThe = "The " & sJournal
                ' For example, for "Journal of Physics" this step tries the key built from "The
                ' Journal of Physics".
                If iID <= 0 Then
                    sTripleYr = s_MakeJournalVolIssYearString(sJrnlBeginsThe, sVolume, sIssue, sYear)
                    iID = Trie.i_GetTriePositionForString(sTripleYr, sgJournalVolIssYear, igJournalVolIssYearLessPtr, igJournalVolIssYearMorePtr, igJournalVolIssYearCount, True)
                End If
            End If
            If iID <= 0 Then
                ' The prefix test is case-sensitive and must be at the very start, so "the Lancet"
                ' is not stripped.
                If sJournal.IndexOf("The ") = 0 Then
                    If sJournal.Length > 6 Then
                        sJrnlBeginsThe = sJournal.Substring(4)
                        sTripleYr = s_MakeJournalVolIssYearString(sJrnlBeginsThe, sVolume, sIssue, sYear)
                        iID = Trie.i_GetTriePositionForString(sTripleYr, sgJournalVolIssYear, igJournalVolIssYearLessPtr, igJournalVolIssYearMorePtr, igJournalVolIssYearCount, True)
                    End If
                End If
            End If
            If iID <= 0 Then
                sTripleYr = s_MakeJournalVolIssYearString(sJournal, sVolume, sIssue, sYear)
                iID = Trie.i_GetTriePositionForString(sTripleYr, sgJournalVolIssYear, igJournalVolIssYearLessPtr, igJournalVolIssYearMorePtr, igJournalVolIssYearCount, False)
            End If
        Else
            sTripleYr = s_MakeJournalVolIssYearString(sJournal, sVolume, sIssue, sYear)
            iID = Trie.i_GetTriePositionForString(sTripleYr, sgJournalVolIssYear, igJournalVolIssYearLessPtr, igJournalVolIssYearMorePtr, igJournalVolIssYearCount, False)
        End If
        ' A new entry is detected only by the key count changing during this call.
        If iLastCount = igJournalVolIssYearCount Then
            bNewEntry = False
        Else
            bNewEntry = True
        End If
        Return iID
    End Function

    ''' <summary>
    ''' Builds the lowercase issue key. "&amp;" becomes a space, two passes collapse runs of up to
    ''' four spaces, and the parts are joined with "%". For example, "Science &amp; Society", volume
    ''' 12, issue 3, year 2010 gives "science society%12%3%2010"; with volume excluded it gives
    ''' "science society%3%2010".
    ''' </summary>
    Private Function s_MakeJournalVolIssYearString(ByRef sJournal As String, ByRef sVolume As String, ByRef sIssue As String, ByRef sYear As String) As String
        If bgIncludeIssue Then
            If bgIncludeVolume Then
                Return (sJournal.Replace("&", " ").Replace("  ", " ").Replace("  ", " ") & "%" & sVolume & "%" & sIssue & "%" & sYear).ToLower
            Else
                Return (sJournal.Replace("&", " ").Replace("  ", " ").Replace("  ", " ") & "%" & sIssue & "%" & sYear).ToLower
            End If
        Else
            If bgIncludeVolume Then
                Return (sJournal.Replace("&", " ").Replace("  ", " ").Replace("  ", " ") & "%" & sVolume & "%" & sYear).ToLower
            Else
                Return (sJournal.Replace("&", " ").Replace("  ", " ").Replace("  ", " ") & "%" & sYear).ToLower
            End If
        End If
    End Function

    Public Function i_AddArticlePlusMendeley___old(ByRef sJournal As String, ByRef sVolume As String, ByRef sIssue As String, ByRef sYearOrDate As String, ByRef sArticleTitle As String, ByRef sAuthor As String, ByVal iCitations As Integer, ByRef sScopusID As String, ByRef sData() As String) As Integer
    End Function


    ''' <summary>
    ''' "/" is floating-point division, so 7 citations over 2 items gives 3.5. An issue ID beyond
    ''' the arrays throws, and that is reported as -1.
    ''' </summary>
    Public Function f_IssueMeanCitations(ByVal iIssueID As Integer) As Double
        Try
            Return igJournalVolIssYearCitations(iIssueID) / igJournalVolIssYearItems(iIssueID)
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' The issue's whole citation text goes to Stats.f_SampleMedian.
    ''' </summary>
    Public Function f_IssueMedianCitations(ByVal iIssueID As Integer) As Double
        Return Stats.f_SampleMedian(sgJournalVolIssYearCitations(iIssueID))
    End Function

    Public Function i_JournalVolIssYearCitations(ByVal iIssueID As Integer) As Integer
        Return igJournalVolIssYearCitations(iIssueID)
    End Function
    Public Function i_JournalVolIssYearItems(ByVal iIssueID As Integer) As Integer
        Return igJournalVolIssYearItems(iIssueID)
    End Function

    ''' <summary>
    ''' First author is the lowercased text before the first comma. Two records match when their
    ''' first authors are equal and their titles are either identical and non-empty, or give the
    ''' same words after lowercasing, removing commas, periods and colons, and splitting on single
    ''' spaces. For example, "Cells: a review." and "cells a review" both give cells, a, review and
    ''' so match.
    ''' </summary>
    Private Function b_PublicationsMatch(ByRef sAuthors1 As String, ByRef sTitle1 As String, ByRef sAuthors2 As String, ByRef sTitle2 As String) As Boolean
        Dim sAuthor1 As String = ""
        Dim sAuthor2 As String = ""
        Dim i As Integer
        i = sAuthors1.IndexOf(",")
        If i > 0 Then
            sAuthor1 = sAuthors1.Substring(0, i).ToLower
        Else : sAuthor1 = sAuthors1.ToLower
        End If
        i = sAuthors2.IndexOf(",")
        If i > 0 Then
            sAuthor2 = sAuthors2.Substring(0, i).ToLower
        Else : sAuthor2 = sAuthors2.ToLower
        End If
        If sAuthor1 <> sAuthor2 Then Return False
        If sTitle1 = sTitle2 AndAlso sTitle2 <> "" Then Return True
        Dim sTitle1Array() As String = sTitle1.ToLower.Replace(",", "").Replace(".", "").Replace(":", "").Split(" ")
        Dim sTitle2Array() As String = sTitle2.ToLower.Replace(",", "").Replace(".", "").Replace(":", "").Split(" ")
        If UBound(sTitle1Array) <> UBound(sTitle2Array) Then Return False
        Dim iter As Integer
        For iter = 0 To Math.Min(UBound(sTitle1Array), UBound(sTitle2Array))
            If sTitle1Array(iter) <> sTitle2Array(iter) Then Return False
        Next iter
        Return True
    End Function
    ''' <summary>
    ''' Same test for values that are already lowercased, with first authors already extracted, as
    ''' stored by i_AddPaperToPaperArrays.
    ''' </summary>
    Private Function b_PublicationsMatchLC(ByRef sFirstAuthor1LC As String, ByRef sTitle1LC As String, ByRef sFirstAuthor2LC As String, ByRef sTitle2LC As String) As Boolean
        If sFirstAuthor1LC <> sFirstAuthor2LC Then Return False
        If sTitle1LC = sTitle2LC AndAlso sTitle2LC <> "" Then Return True
        Dim sTitle1Array() As String = sTitle1LC.Replace(",", "").Replace(".", "").Replace(":", "").Split(" ")
        Dim sTitle2Array() As String = sTitle2LC.Replace(",", "").Replace(".", "").Replace(":", "").Split(" ")
        If UBound(sTitle1Array) <> UBound(sTitle2Array) Then Return False
        Dim iter As Integer
        For iter = 0 To Math.Min(UBound(sTitle1Array), UBound(sTitle2Array))
            If sTitle1Array(iter) <> sTitle2Array(iter) Then Return False
        Next iter
        Return True
    End Function

    ''' <summary>
    ''' Returns the 0-based position of a paper ID in an issue's list. It returns -1 when the ID is
    ''' absent or the list is Nothing.
    ''' </summary>
    Private Function i_FindPaperOrderinIssue(ByVal iPaperID As Integer, ByRef sPaperIDs() As String) As Integer
        If sPaperIDs Is Nothing Then
            Return -1
        End If
        Dim iCount As Integer
        For iCount = 0 To UBound(sPaperIDs)
            If iPaperID = Val(sPaperIDs(iCount)) Then Return iCount
        Next iCount
        Return -1
    End Function
    ''' <summary>
    ''' Integer-list form of the search. Negative IDs, used elsewhere to mean "not found", are
    ''' rejected before searching.
    ''' </summary>
    Private Function i_FindPaperOrderinIssue(ByVal iPaperID As Integer, ByRef iPaperIDs() As Integer) As Integer
        If iPaperIDs Is Nothing OrElse iPaperID < 0 Then
            Return -1
        End If
        Dim iCount As Integer
        For iCount = 0 To UBound(iPaperIDs)
            If iPaperID = iPaperIDs(iCount) Then Return iCount
        Next iCount
        Return -1
    End Function

    ''' <summary>
    ''' Returns the paper's fractional citation rank within the issue, or -1 for a negative ID, an
    ''' empty issue or a paper not listed. Citations go into a 1-based array with slot 0 unused,
    ''' passed with the count and the paper's 1-based position. For example, IDs "4,9,12" fill slots
    ''' 1 to 3 with the citations of papers 4, 9 and 12, and paper 9 is passed as position 2 of 3.
    ''' </summary>
    Public Function f_GetNormalisedCitationRankInIssue(ByVal iIssueID As Integer, ByVal iPaperID As Integer) As Double
        If iPaperID < 0 OrElse iIssueID < 0 OrElse igJournalVolIssYearItems(iIssueID) = 0 Then Return -1
        Dim iCount1, iCount2 As Integer
        Dim iThisPaperOrdering As Integer = -1
        Dim sPaperIDs() As String = sgJournalVolIssYearPaperIDs(iIssueID).Split(",")
        If sPaperIDs Is Nothing OrElse UBound(sPaperIDs) < 0 Then Return -1
        Dim iCitationData(UBound(sPaperIDs) + 1) As Integer
        For iCount1 = 0 To UBound(sPaperIDs)
            iCitationData(iCount1 + 1) = igPaperCitations(Val(sPaperIDs(iCount1)))
        Next iCount1
        iCount2 = i_FindPaperOrderinIssue(iPaperID, sPaperIDs)
        If iCount2 > -1 Then
            Return Stats.f_FractionalRank(iCitationData, UBound(sPaperIDs) + 1, iCount2 + 1)
        Else
            Return -1
        End If
    End Function
    ''' <summary>
    ''' Builds the score list itself from the issue and column, then ranks it the same way as
    ''' f_GetNormalisedMendeleyRankInIssue.
    ''' </summary>
    Public Function f_GetNormalisedMendeleyRankInIssue_old(ByVal iIssueID As Integer, ByVal iPaperOrderInIssue As Integer, ByVal iMendeleyCol As Integer, ByRef iArticleScore As Integer) As Double
        If iIssueID < 0 OrElse iPaperOrderInIssue < 0 Then Return -1
        Dim iCount As Integer
        iArticleScore = 0
        Dim iPaperScores() As Integer
        Call MakeListOfPaperScores(iIssueID, iMendeleyCol, iPaperScores)
        Dim iScores(UBound(iPaperScores) + 1) As Integer
        For iCount = 0 To UBound(iPaperScores)
            iScores(iCount + 1) = iPaperScores(iCount)
        Next iCount
        iArticleScore = iPaperScores(iPaperOrderInIssue)
        Return Stats.f_FractionalRank(iScores, UBound(iScores), iPaperOrderInIssue + 1)
    End Function

    ''' <summary>
    ''' Ranks a paper's score among its issue's scores and returns the score through iArticleScore,
    ''' which is 0 whenever -1 is returned. Scores are copied into a 1-based array whose UBound
    ''' equals the paper count. For example, scores 3, 8, 1 with position 1 fill slots 1 to 3, pass
    ''' count 3 and position 2, and set the article score to 8.
    ''' </summary>
    Public Function f_GetNormalisedMendeleyRankInIssue(ByRef iPaperScores() As Integer, ByVal iPaperOrderInIssue As Integer, ByRef iArticleScore As Integer) As Double
        iArticleScore = 0
        If iPaperScores Is Nothing OrElse UBound(iPaperScores) < 0 OrElse iPaperOrderInIssue < 0 Then Return -1
        Dim iCount As Integer
        Dim iScores(UBound(iPaperScores) + 1) As Integer
        For iCount = 0 To UBound(iPaperScores)
            iScores(iCount + 1) = iPaperScores(iCount)
        Next iCount
        iArticleScore = iPaperScores(iPaperOrderInIssue)
        Return Stats.f_FractionalRank(iScores, UBound(iScores), iPaperOrderInIssue + 1)
    End Function
    ''' <summary>
    ''' Arithmetic mean of the scores, or -1 for a missing or empty list. The total is a Double, so
    ''' large sums do not overflow Integer.
    ''' </summary>
    Public Function f_GetMendeleyMeanInIssue(ByRef iPaperScores() As Integer) As Double
        Dim iCount As Integer
        Dim dTotal As Double
        If iPaperScores Is Nothing OrElse UBound(iPaperScores) < 0 Then Return -1
        For iCount = 0 To UBound(iPaperScores)
            dTotal += iPaperScores(iCount)
        Next iCount
        Return dTotal / (UBound(iPaperScores) + 1)
    End Function
    ''' <summary>
    ''' Median of the scores, or -1 for a missing or empty list.
    ''' </summary>
    Public Function f_GetMendeleyMedianInIssue(ByRef iPaperScores() As Integer) As Double
        If iPaperScores Is Nothing OrElse UBound(iPaperScores) < 0 Then Return -1
        Return Stats.f_SampleMedian(iPaperScores)
    End Function

    ''' <summary>
    ''' Finds a paper in the issue by author and title, returns its fractional citation rank and
    ''' sets its Scopus ID. Matching has three stages: full author-and-title match, then first
    ''' author only, then first author plus first title word. Each stage accepts several hits only
    ''' if they agree on citation count, and then uses the last hit.
    ''' </summary>
    Public Function f_GetNormalisedRankInIssue_old(ByVal iIssueID As Integer, ByVal sTitle As String, ByVal sAuthors As String, ByRef sScopusIDofPaper As String) As Double
        sScopusIDofPaper = ""
        If igJournalVolIssYearItems(iIssueID) = 0 Then Return -1
        Dim iCount1, iCount2 As Integer
        Dim iCount As Integer
        Dim iThisPaperOrdering As Integer = -1
        Dim sPaperIDs() As String = sgJournalVolIssYearPaperIDs(iIssueID).Split(",")
        If sPaperIDs Is Nothing OrElse UBound(sPaperIDs) < 0 Then Return -1
        Dim iCitationData(UBound(sPaperIDs) + 1) As Integer
        Dim iTempArrayID As Integer
        For iCount1 = 0 To UBound(sPaperIDs)
            iCitationData(iCount1 + 1) = igPaperCitations(Val(sPaperIDs(iCount1)))
        Next iCount1

        ' The query's first author is the lowercased text before its first comma, so it can be
        ' compared with the stored first authors.
        Dim i As Integer = sAuthors.IndexOf(",")
        Dim sAuthor As String
        If i > 0 Then
            sAuthor = sAuthors.Substring(0, i).ToLower
        Else
            sAuthor = sAuthors.ToLower
        End If
        sTitle = sTitle.ToLower

        Dim iCitationsThisPaper As Integer = -1
        Dim iPaperIDinArray As Integer
        Dim iOrderInIssue As Integer
        For iCount = 0 To UBound(sPaperIDs)
            iTempArrayID = Val(sPaperIDs(iCount))
            If b_PublicationsMatchLC(sAuthor, sTitle, sgPaperFirstAuthorLC(iTempArrayID), sgPaperTitleLC(iTempArrayID)) Then
                ' Stage 1 tolerates several full matches only when their citation counts agree.
                ' Any disagreement makes the paper ambiguous and returns -1.
                If iCitationsThisPaper >= 0 Then
                    If iCitationsThisPaper <> igPaperCitations(iTempArrayID) Then
                        Return -1
                    End If
                End If
                iCitationsThisPaper = igPaperCitations(iTempArrayID)
                iPaperIDinArray = iTempArrayID
                iOrderInIssue = iCount + 1
            End If
        Next iCount
        ' Any full match ends the search here. The later stages run only when none was found, so
        ' iCitationsThisPaper is still -1 when stage 2 starts.
        If iCitationsThisPaper > -1 Then
            sScopusIDofPaper = sgPaperScopusID(iPaperIDinArray)
            Return Stats.f_FractionalRank(iCitationData, UBound(sPaperIDs) + 1, iOrderInIssue)
        End If

        Dim bUseThisPaper(UBound(sPaperIDs)) As Boolean
        Dim iNumHits As Integer
        Dim bFlag As Boolean = False
        ' Stage 2 marks every paper by the same first author in bUseThisPaper and sets bFlag when
        ' their citation counts differ.
        For iCount = 0 To UBound(sPaperIDs)
            iTempArrayID = Val(sPaperIDs(iCount))
            If sAuthor = sgPaperFirstAuthorLC(iTempArrayID) Then
                bUseThisPaper(iCount) = True
                iNumHits += 1
                If iNumHits > 1 Then
                    If iCitationsThisPaper >= 0 Then
                        If iCitationsThisPaper <> igPaperCitations(iTempArrayID) Then
                            bFlag = True
                        End If
                    End If
                End If
                iCitationsThisPaper = igPaperCitations(iTempArrayID)
                iPaperIDinArray = iTempArrayID
                iOrderInIssue = iCount + 1
            Else
                bUseThisPaper(iCount) = False
            End If
        Next iCount
        If iNumHits <= 0 Then Return -1
        ' A single author hit, or several with equal citations, is accepted as is; otherwise the
        ' first title word breaks the tie.
        If Not bFlag Then
            sScopusIDofPaper = sgPaperScopusID(iPaperIDinArray)
            Return Stats.f_FractionalRank(iCitationData, UBound(sPaperIDs) + 1, iOrderInIssue)
        Else
            ' First word of the query title, or the whole title when it has no space. For example,
            ' two papers by "smith j." with 5 and 9 citations titled "genes in mice" and "proteins
            ' of yeast", with query title "genes of rats", leave only the first paper.
            i = sTitle.IndexOf(" ")
            Dim sTitleFirstWord As String
            If i > 0 Then
                sTitleFirstWord = sTitle.Substring(0, i)
            Else
                sTitleFirstWord = sTitle
            End If

            iNumHits = 0
            bFlag = False
            Dim sgPaperFirstWord As String
            For iCount = 0 To UBound(bUseThisPaper)
                If bUseThisPaper(iCount) Then
                    iTempArrayID = Val(sPaperIDs(iCount))
                    i = sgPaperTitleLC(iTempArrayID).IndexOf(" ")
                    If i > 0 Then
                        sgPaperFirstWord = sgPaperTitleLC(iTempArrayID).Substring(0, i)
                    Else
                        sgPaperFirstWord = sgPaperTitleLC(iTempArrayID)
                    End If
                    If sTitleFirstWord = sgPaperFirstWord Then
                        iNumHits += 1
                        ' Comparisons start at the second hit and check against the previous hit,
                        ' so the value left over from stage 2 is never compared with the first
                        ' hit.
                        If iNumHits > 1 Then
                            If iCitationsThisPaper >= 0 Then
                                If iCitationsThisPaper <> igPaperCitations(iTempArrayID) Then
                                    bFlag = True
                                End If
                            End If
                        End If
                        iCitationsThisPaper = igPaperCitations(iTempArrayID)
                        iPaperIDinArray = iTempArrayID
                        iOrderInIssue = iCount + 1
                    Else
                        bUseThisPaper(iCount) = False
                    End If
                End If
            Next iCount
            If iNumHits > 0 AndAlso Not bFlag Then
                sScopusIDofPaper = sgPaperScopusID(iPaperIDinArray)
                Return Stats.f_FractionalRank(iCitationData, UBound(sPaperIDs) + 1, iOrderInIssue)
            End If
            ' Reached when no title-word hit was found or the hits had conflicting citation
            ' counts.
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Same three-stage match as f_GetNormalisedRankInIssue_old, but returns the matched paper ID.
    ''' That ID can be used with i_GetCitationsForPaper, f_GetNormalisedCitationRankInIssue and
    ''' s_MendeleyColumnStats. The result is -1 when no paper matches or the match is ambiguous.
    ''' </summary>
    Public Function i_GetIDOfPaperInIssue(ByVal iIssueID As Integer, ByVal sTitle As String, ByVal sAuthors As String, ByRef sScopusIDofPaper As String) As Integer
        sScopusIDofPaper = ""
        If igJournalVolIssYearItems(iIssueID) = 0 Then Return -1
        Dim iCount1, iCount2 As Integer
        Dim iCount As Integer
        Dim iThisPaperOrdering As Integer = -1
        Dim sPaperIDs() As String = sgJournalVolIssYearPaperIDs(iIssueID).Split(",")
        Dim iTempArrayID As Integer
        Dim i As Integer = sAuthors.IndexOf(",")
        Dim sAuthor As String
        If i > 0 Then
            sAuthor = sAuthors.Substring(0, i).ToLower
        Else
            sAuthor = sAuthors.ToLower
        End If
        ' sTitle is passed ByVal, so lowercasing it here does not change the caller's value.
        sTitle = sTitle.ToLower
        Dim iCitationsThisPaper As Integer = -1
        Dim iPaperIDinArray As Integer
        Dim iOrderInIssue As Integer
        For iCount = 0 To UBound(sPaperIDs)
            iTempArrayID = Val(sPaperIDs(iCount))
            ' Stage 1 checks full matches; conflicting citation counts return -1.
            If b_PublicationsMatchLC(sAuthor, sTitle, sgPaperFirstAuthorLC(iTempArrayID), sgPaperTitleLC(iTempArrayID)) Then
                If iCitationsThisPaper >= 0 Then
                    If iCitationsThisPaper <> igPaperCitations(iTempArrayID) Then
                        Return -1
                    End If
                End If
                iCitationsThisPaper = igPaperCitations(iTempArrayID)
                iPaperIDinArray = iTempArrayID
                iOrderInIssue = iCount + 1
            End If
        Next iCount
        ' A full match skips the weaker stages.
        If iCitationsThisPaper > -1 Then
            sScopusIDofPaper = sgPaperScopusID(iPaperIDinArray)
            Return iPaperIDinArray
        End If

        Dim bUseThisPaper(UBound(sPaperIDs)) As Boolean
        Dim iNumHits As Integer
        Dim bFlag As Boolean = False
        ' Stage 2 matches on first author only and flags conflicting citation counts.
        For iCount = 0 To UBound(sPaperIDs)
            iTempArrayID = Val(sPaperIDs(iCount))
            If sAuthor = sgPaperFirstAuthorLC(iTempArrayID) Then
                bUseThisPaper(iCount) = True
                iNumHits += 1
                If iNumHits > 1 Then
                    If iCitationsThisPaper >= 0 Then
                        If iCitationsThisPaper <> igPaperCitations(iTempArrayID) Then
                            bFlag = True
                        End If
                    End If
                End If
                iCitationsThisPaper = igPaperCitations(iTempArrayID)
                iPaperIDinArray = iTempArrayID
                iOrderInIssue = iCount + 1
            Else
                bUseThisPaper(iCount) = False
            End If
        Next iCount
        If iNumHits <= 0 Then Return -1
        ' Unflagged author hits resolve to the last one found.
        If Not bFlag Then
            sScopusIDofPaper = sgPaperScopusID(iPaperIDinArray)
            Return iPaperIDinArray
        Else
            Dim j As Integer
            ' Stage 3 narrows the flagged author hits by the query's first title word.
            i = sTitle.IndexOf(" ")
            Dim sTitleFirstWord As String
            If i > 0 Then
                sTitleFirstWord = sTitle.Substring(0, i)
            Else
                sTitleFirstWord = sTitle
            End If

            iNumHits = 0
            bFlag = False
            Dim sgPaperFirstWord As String
            For iCount = 0 To UBound(bUseThisPaper)
                If bUseThisPaper(iCount) Then
                    iTempArrayID = Val(sPaperIDs(iCount))
                    j = sgPaperTitleLC(iTempArrayID).IndexOf(" ")
                    If j > 0 Then
                        sgPaperFirstWord = sgPaperTitleLC(iTempArrayID).Substring(0, j)
                    Else
                        sgPaperFirstWord = sgPaperTitleLC(iTempArrayID)
                    End If
                    If sTitleFirstWord = sgPaperFirstWord Then
                        iNumHits += 1
                        If iNumHits > 1 Then
                            If iCitationsThisPaper >= 0 Then
                                If iCitationsThisPaper <> igPaperCitations(iTempArrayID) Then
                                    bFlag = True
                                End If
                            End If
                        End If
                        iCitationsThisPaper = igPaperCitations(iTempArrayID)
                        iPaperIDinArray = iTempArrayID
                        iOrderInIssue = iCount + 1
                    Else
                        bUseThisPaper(iCount) = False
                    End If
                End If
            Next iCount
            ' At least one title-word hit, all with equal citations, resolves to the last such
            ' paper.
            If iNumHits > 0 AndAlso Not bFlag Then
                sScopusIDofPaper = sgPaperScopusID(iPaperIDinArray)
                Return iPaperIDinArray
            End If
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Citation count for a paper ID from i_GetIDOfPaperInIssue; a -1 ID is passed straight through
    ''' as -1.
    ''' </summary>
    Public Function i_GetCitationsForPaper(ByVal iPaperID As Integer) As Integer
        If iPaperID < 0 Then Return -1
        Return igPaperCitations(iPaperID)
    End Function

    ''' <summary>
    ''' Same three-stage match again, returning the matched paper's citation count. It returns -1
    ''' when nothing matches or the match is ambiguous, so a returned 0 is a real count.
    ''' </summary>
    Public Function i_GetCitationsForPublicationInIssue(ByVal iIssueID As Integer, ByVal sTitle As String, ByVal sAuthors As String, ByRef sScopusIDofPaper As String) As Integer
        sScopusIDofPaper = ""
        If igJournalVolIssYearItems(iIssueID) = 0 Then Return -1
        Dim iCount1, iCount2 As Integer
        Dim iCount As Integer
        Dim iThisPaperOrdering As Integer = -1
        Dim sPaperIDs() As String = sgJournalVolIssYearPaperIDs(iIssueID).Split(",")
        Dim iTempArrayID As Integer
        ' First author of the query, lowercased, for comparison with the stored first authors.
        Dim i As Integer = sAuthors.IndexOf(",")
        Dim sAuthor As String
        If i > 0 Then
            sAuthor = sAuthors.Substring(0, i).ToLower
        Else
            sAuthor = sAuthors.ToLower
        End If
        sTitle = sTitle.ToLower
        Dim iCitationsThisPaper As Integer = -1
        Dim iPaperIDinArray As Integer
        Dim iOrderInIssue As Integer
        For iCount = 0 To UBound(sPaperIDs)
            iTempArrayID = Val(sPaperIDs(iCount))
            ' Stage 1 checks full matches; disagreeing citation counts mean -1.
            If b_PublicationsMatchLC(sAuthor, sTitle, sgPaperFirstAuthorLC(iTempArrayID), sgPaperTitleLC(iTempArrayID)) Then
                If iCitationsThisPaper >= 0 Then
                    If iCitationsThisPaper <> igPaperCitations(iTempArrayID) Then
                        Return -1
                    End If
                End If
                iCitationsThisPaper = igPaperCitations(iTempArrayID)
                iPaperIDinArray = iTempArrayID
                iOrderInIssue = iCount + 1
            End If
        Next iCount
        ' An agreed full match answers directly.
        If iCitationsThisPaper > -1 Then
            sScopusIDofPaper = sgPaperScopusID(iPaperIDinArray)
            Return iCitationsThisPaper
        End If

        Dim bUseThisPaper(UBound(sPaperIDs)) As Boolean
        Dim iNumHits As Integer
        Dim bFlag As Boolean = False
        ' Stage 2 collects papers with the same first author and sets bFlag on conflicting counts.
        For iCount = 0 To UBound(sPaperIDs)
            iTempArrayID = Val(sPaperIDs(iCount))
            If sAuthor = sgPaperFirstAuthorLC(iTempArrayID) Then
                bUseThisPaper(iCount) = True
                iNumHits += 1
                If iNumHits > 1 Then
                    If iCitationsThisPaper >= 0 Then
                        If iCitationsThisPaper <> igPaperCitations(iTempArrayID) Then
                            bFlag = True
                        End If
                    End If
                End If
                iCitationsThisPaper = igPaperCitations(iTempArrayID)
                iPaperIDinArray = iTempArrayID
                iOrderInIssue = iCount + 1
            Else
                bUseThisPaper(iCount) = False
            End If
        Next iCount
        If iNumHits <= 0 Then Return -1
        ' Agreed author hits return their shared count.
        If Not bFlag Then
            sScopusIDofPaper = sgPaperScopusID(iPaperIDinArray)
            Return iCitationsThisPaper
        Else
            Dim j As Integer
            ' Stage 3 uses the first title word as a tie-breaker among the author hits.
            i = sTitle.IndexOf(" ")
            Dim sTitleFirstWord As String
            If i > 0 Then
                sTitleFirstWord = sTitle.Substring(0, i)
            Else
                sTitleFirstWord = sTitle
            End If

            iNumHits = 0
            bFlag = False
            Dim sgPaperFirstWord As String
            For iCount = 0 To UBound(bUseThisPaper)
                If bUseThisPaper(iCount) Then
                    iTempArrayID = Val(sPaperIDs(iCount))
                    j = sgPaperTitleLC(iTempArrayID).IndexOf(" ")
                    If j > 0 Then
                        sgPaperFirstWord = sgPaperTitleLC(iTempArrayID).Substring(0, j)
                    Else
                        sgPaperFirstWord = sgPaperTitleLC(iTempArrayID)
                    End If
                    If sTitleFirstWord = sgPaperFirstWord Then
                        iNumHits += 1
                        If iNumHits > 1 Then
                            If iCitationsThisPaper >= 0 Then
                                If iCitationsThisPaper <> igPaperCitations(iTempArrayID) Then
                                    bFlag = True
                                End If
                            End If
                        End If
                        iCitationsThisPaper = igPaperCitations(iTempArrayID)
                        iPaperIDinArray = iTempArrayID
                        iOrderInIssue = iCount + 1
                    Else
                        bUseThisPaper(iCount) = False
                    End If
                End If
            Next iCount
            ' Only agreed title-word hits are accepted; anything else returns -1.
            If iNumHits > 0 AndAlso Not bFlag Then
                sScopusIDofPaper = sgPaperScopusID(iPaperIDinArray)
                Return iCitationsThisPaper
            End If
            Return -1
        End If
    End Function

End Class
