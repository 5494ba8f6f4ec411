' Reads tab-delimited text files line by line and writes summary or extended copies of them, plus
' a helper that counts and de-duplicates pipe-separated author lists. The two grouping routines
' work on runs of consecutive rows that share a key. Each keeps running totals in arrays, writes
' the group through a private writer when the key changes, clears the totals and writes the final
' group after the last line. The author-order routine reduces each file to one result line. The
' data availability routine appends three label columns, built by passing classifier codes through
' the three lookup functions at the end.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System
Imports System.IO

Partial Module WoSandScopus
    Public Function i_CountUniqueAuthorsAndRemoveDuplicates(ByRef sAuthorListToChange As String) As Integer
        'If the author list has duplicates, they will be removed and THE AUTHOR LIST WILL BE CHANGED.
        'The number of UNIQUE AUTHORS WILL BE RETURNED.
        '5.11.15
        Dim sAuthorTable() As String
        Dim iSortIndex() As Integer
        Dim iUniqueAuthorCount As Integer
        Dim pc As Integer
        Dim bDuplicates As Boolean

        ' Nothing or an empty string counts as no authors. A string with no pipe is a single
        ' author and is returned unchanged.
        If sAuthorListToChange Is Nothing OrElse sAuthorListToChange = "" Then
            i_CountUniqueAuthorsAndRemoveDuplicates = 0
        ElseIf sAuthorListToChange.IndexOf("|") < 0 Then
            i_CountUniqueAuthorsAndRemoveDuplicates = 1
        Else
            sAuthorTable = sAuthorListToChange.Split("|")
            ' Two different names return 2 with the list untouched. Two equal names fall through
            ' to the general path, which rewrites "A|A" as "A" and returns 1.
            If UBound(sAuthorTable) = 1 Then
                If sAuthorTable(0) <> sAuthorTable(1) Then
                    i_CountUniqueAuthorsAndRemoveDuplicates = 2
                    Exit Function
                ElseIf sAuthorListToChange = sAuthorTable(0) Then
                    i_CountUniqueAuthorsAndRemoveDuplicates = 1
                    Exit Function
                End If
            End If
            ' The index starts as 0..n so the sort can order the names through it. Adjacent
            ' entries in index order are then neighbours in sorted order, so duplicates sit next
            ' to each other.
            ReDim iSortIndex(UBound(sAuthorTable))
            For pc = 0 To UBound(sAuthorTable)
                iSortIndex(pc) = pc
            Next pc
            Call QuickSortStringsViaIndex(sAuthorTable, iSortIndex, 0, UBound(sAuthorTable))
            bDuplicates = False
            For pc = 1 To UBound(sAuthorTable)
                If sAuthorTable(iSortIndex(pc)) = sAuthorTable(iSortIndex(pc - 1)) Then bDuplicates = True
            Next pc
            ' Without duplicates the list keeps its original order. With duplicates it is rebuilt
            ' in sorted order. For example, "B|A|B" sorts to A, B, B and becomes "A|B" with a
            ' count of 2.
            If bDuplicates = False Then
                i_CountUniqueAuthorsAndRemoveDuplicates = UBound(sAuthorTable) + 1
            Else
                sAuthorListToChange = sAuthorTable(iSortIndex(0))
                iUniqueAuthorCount = 1
                For pc = 1 To UBound(sAuthorTable)
                    If sAuthorTable(iSortIndex(pc)) <> sAuthorTable(iSortIndex(pc - 1)) Then
                        sAuthorListToChange = sAuthorListToChange & "|" & sAuthorTable(iSortIndex(pc))
                        iUniqueAuthorCount = iUniqueAuthorCount + 1
                    End If
                Next pc
                i_CountUniqueAuthorsAndRemoveDuplicates = iUniqueAuthorCount
            End If
        End If
    End Function
    ''' <summary>
    ''' Column sums, counts and fractional sums are kept for each run of consecutive rows sharing
    ''' the type, subtype and year in columns 0 to 2. So the input must already be grouped on those
    ''' columns, or one key can produce several output rows.
    ''' </summary>
    Public Sub AverageColumnsByTypeAndYear(ByRef sInFile As String, ByRef sOutfile As String)
        Dim sr As StreamReader = New StreamReader(sInFile)
        Dim sw As StreamWriter = New StreamWriter(sOutfile)
        Dim sLine As String
        Dim sTable() As String
        Dim iCols As Integer
        Dim pc As Integer
        Dim ArticleRowsByTypeAndYear As Integer
        Dim sType As String
        Dim sSubType As String
        Dim sYear As String
        Dim fColSum(), fColFractionalSum() As Double
        Dim iColArticles() As Integer

        sLine = sr.ReadLine
        ' The header line is written twice, followed by two label columns, to head the three
        ' blocks of figures that the writer emits.
        sw.WriteLine(sLine & vbTab & sLine & vbTab & "Corresponding whole counts" & vbTab & "Corresponding fractional counts")
        sTable = sLine.Split(vbTab)
        iCols = UBound(sTable) + 1
        ' The arrays are sized iCols + 1 and are indexed by input column number. Slots 0 to 2
        ' belong to the key columns and stay at zero.
        ReDim fColSum(iCols), iColArticles(iCols), fColFractionalSum(iCols)
        sLine = sr.ReadLine
        Do Until sLine Is Nothing
            sTable = sLine.Split(vbTab)
            ' Because sType, sSubType and sYear start as Nothing, the first data row always starts
            ' a new group. The flush is skipped there because no rows have been counted yet.
            If sTable(0) <> sType OrElse sTable(1) <> sSubType OrElse sTable(2) <> sYear Then
                If ArticleRowsByTypeAndYear > 0 Then
                    Call WriteAverageColumnsByTypeAndYear(sType, sSubType, sYear, fColSum, iColArticles, fColFractionalSum, 3, iCols - 1, sw)
                    For pc = 0 To iCols
                        fColSum(pc) = 0
                        iColArticles(pc) = 0
                        iColArticles(pc) = 0
                        fColFractionalSum(pc) = 0
                    Next pc
                    ArticleRowsByTypeAndYear = 0
                End If
                sType = sTable(0)
                sSubType = sTable(1)
                sYear = sTable(2)
            End If
            ArticleRowsByTypeAndYear = ArticleRowsByTypeAndYear + 1
            For pc = 3 To UBound(sTable)
                ' Cells holding the spreadsheet error text "#VALUE!" are left out of the sum and
                ' the count. Any other text goes through Val, which reads a leading number and
                ' gives 0 for text that does not start with one.
                If sTable(pc) <> "#VALUE!" Then
                    fColSum(pc) += Val(sTable(pc))
                    iColArticles(pc) += 1
                    ' For each counted cell, the fractional sum grows by the row's column-3 value
                    ' rather than the cell's own value. For example, a row with 0.5 in column 3
                    ' adds 0.5 to every counted column's fractional sum.
                    fColFractionalSum(pc) += Val(sTable(3))
                End If
            Next pc
            sLine = sr.ReadLine
        Loop
        If ArticleRowsByTypeAndYear > 0 Then
            Call WriteAverageColumnsByTypeAndYear(sType, sSubType, sYear, fColSum, iColArticles, fColFractionalSum, 3, iCols - 1, sw)
        End If
        sr.Close()
        sw.Close()
    End Sub
    ''' <summary>
    ''' Writes one line: the three key fields, then the sums for columns 3 to iLastCol, then the
    ''' counts, then the fractional sums, both for columns 4 to iLastCol. Figures are written as
    ''' stored, not divided by the counts. iFirstCol is not read.
    ''' </summary>
    Private Sub WriteAverageColumnsByTypeAndYear(ByRef sType As String, ByRef sSubType As String, ByRef sYear As String, ByRef fSum() As Double, ByRef iArticles() As Integer, ByRef fFractionalArticles() As Double, ByVal iFirstCol As Integer, ByVal iLastCol As Integer, ByRef swOut As StreamWriter)
        Dim pc As Integer
        swOut.Write(sType & vbTab & sSubType & vbTab & sYear & vbTab & VB.Format(fSum(3), "0.000"))
        For pc = 4 To iLastCol
            swOut.Write(vbTab & VB.Format(fSum(pc), "0.000"))
        Next pc
        For pc = 4 To iLastCol
            swOut.Write(vbTab & CStr(iArticles(pc)))
        Next pc
        For pc = 4 To iLastCol
            swOut.Write(vbTab & VB.Format(fFractionalArticles(pc), "0.000"))
        Next pc
        swOut.WriteLine()
    End Sub

    ''' <summary>
    ''' The column positions are fixed. The first line is skipped as a header, and rows with fewer
    ''' than 24 fields are ignored. Rows of one cluster must be consecutive.
    ''' </summary>
    Public Sub ConsortiaSummariseJournalsAndYears(ByRef sClusterFile As String, ByRef sSaveFile As String)
        Dim sLine As String
        Dim sTable() As String
        Dim iClustCol As Integer = 2
        Dim iYearCol As Integer = 13
        Dim iJournalCol As Integer = 4
        Dim iAuthorNamesCol As Integer = 17
        Dim iArtCol As Integer = 1
        Dim iTitleCol As Integer = 5
        Dim iMaxArts As Integer = 1000
        ' Rows are stored from index 1 up, so a single cluster can hold at most 1000 rows. Index 0
        ' is unused.
        Dim sTitle(iMaxArts) As String
        Dim sAuthorNames(iMaxArts) As String
        Dim sJournal(iMaxArts) As String
        Dim iAuthor(iMaxArts) As Integer
        Dim iYear(iMaxArts) As Integer
        Dim iArt(iMaxArts) As Integer
        Dim iCurrentClust As Integer
        Dim iRows As Integer
        Dim sr As StreamReader
        Dim sw As StreamWriter


        sr = New StreamReader(sClusterFile)
        Try
        ' The writer is opened inside the Try, so the Finally still closes the reader if creating
        ' the output file fails. The Nothing test covers that case.
        sw = New StreamWriter(sSaveFile)
        sw.WriteLine("Cluster" & vbTab & "Articles" & vbTab & "FirstAuthors" & vbTab & "LastAuthors" & vbTab & "AvAuthors" & vbTab & "AuthorsMin" & vbTab & "AuthorsMax" & vbTab & "AvYear" & vbTab & "YearMin" & vbTab & "YearMax" & vbTab & "FirstTitle" & vbTab & "LastTitle" & vbTab & "Journal1" & vbTab & "Journal1%" & vbTab & "Journal2" & vbTab & "Journal2%" & vbTab & "Journal3" & vbTab & "Journal3%" & vbTab & "Journal4" & vbTab & "Journal4%" & vbTab & "Journal5" & vbTab & "Journal5%")
        sLine = sr.ReadLine
        If Not sLine Is Nothing Then
            sLine = sr.ReadLine
        End If
        Do Until sLine Is Nothing
            sTable = sLine.Split(vbTab)
            If UBound(sTable) >= 23 Then
                ' iCurrentClust starts at 0, so leading rows of cluster 0 join the first group
                ' without a flush. Val turns a non-numeric cluster field into 0.
                If iCurrentClust <> Val(sTable(iClustCol)) Then
                    If iRows > 0 Then
                        Call SaveClusterInfo(iCurrentClust, iArt, sJournal, sAuthorNames, sTitle, iYear, iRows, sw)
                        iRows = 0
                    End If
                    iCurrentClust = Val(sTable(iClustCol))
                End If
                iRows = iRows + 1
                iArt(iRows) = CInt(sTable(iArtCol))
                sJournal(iRows) = sTable(iJournalCol)
                sTitle(iRows) = sTable(iTitleCol)
                sAuthorNames(iRows) = sTable(iAuthorNamesCol)
                iYear(iRows) = i_YearofScopusDate(sTable(iYearCol))
                ' Any year below 1996 is recorded as 2018 before the year statistics are taken.
                If iYear(iRows) < 1996 Then iYear(iRows) = 2018
            End If
            sLine = sr.ReadLine
        Loop
        If iRows > 0 Then
            Call SaveClusterInfo(iCurrentClust, iArt, sJournal, sAuthorNames, sTitle, iYear, iRows, sw)
        End If
        Finally
            If sw IsNot Nothing Then sw.Close()
            sr.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The three sorts reuse one index array, rebuilt before each use. The author minimum and
    ''' maximum come from the first sort, and the journal ranking from the second. The year
    ''' extremes, the first and last author names and the first and last titles all come from the
    ''' final year sort. So FirstAuthors and FirstTitle belong to the row with the earliest year.
    ''' </summary>
    Private Sub SaveClusterInfo(ByVal iCluster As Integer, ByRef iAuthors() As Integer, ByRef sJournal() As String, ByRef sAuthorNames() As String, ByRef sTitle() As String, ByRef iYear() As Integer, ByVal iArticleCount As Integer, ByRef swOut As StreamWriter)
        Dim pc As Integer
        Dim iIndexNumber() As Integer
        Dim iMinAuth As Integer
        Dim iMaxAuth As Integer
        Dim fAvAuth As Double
        Dim sJournalNames() As String
        Dim iJournalCount() As Integer
        Dim iJournalTypes As Integer
        Dim sJournal5Plus() As String
        Dim fJournal5Plus() As Double
        Dim iMinYear As Integer
        Dim iMaxYear As Integer
        Dim fAvYear As Double

        If iArticleCount < 0 Then Exit Sub

        ReDim iIndexNumber(iArticleCount)
        For pc = 1 To iArticleCount
            iIndexNumber(pc) = pc
        Next pc
        Call QuickSortNumbersViaIndex(iAuthors, iIndexNumber, 1, iArticleCount)
        iMinAuth = iAuthors(iIndexNumber(1))
        iMaxAuth = iAuthors(iIndexNumber(iArticleCount))
        fAvAuth = f_SampleMean(iAuthors, 1, iArticleCount)
        For pc = 1 To iArticleCount
            iIndexNumber(pc) = pc
        Next pc
        Call QuickSortStringsViaIndex(sJournal, iIndexNumber, 1, iArticleCount)
        ' Journal names are tallied into distinct names and counts, and the counts are ranked in
        ' descending order through the index. Up to five journals are kept, each as a share of the
        ' cluster's articles. For example, 3 of 12 articles is written as 25.0%.
        Call FrequencyTableOfStringArray(sJournal, 1, iArticleCount, sJournalNames, iJournalCount, iJournalTypes)
        For pc = 1 To iJournalTypes
            iIndexNumber(pc) = pc
        Next pc
        Call QuickSortNumbersDescendingViaIndex(iJournalCount, iIndexNumber, 1, iJournalTypes)
        If iJournalTypes > 5 Then iJournalTypes = 5
        ' Slots beyond the number of distinct journals stay empty and zero. Every line therefore
        ' has all five journal pairs, padded with empty names and 0.0%.
        ReDim sJournal5Plus(5), fJournal5Plus(5)
        For pc = 1 To iJournalTypes
            sJournal5Plus(pc) = sJournalNames(iIndexNumber(pc))
            fJournal5Plus(pc) = CDbl(iJournalCount(iIndexNumber(pc))) / CDbl(iArticleCount)
        Next pc
        For pc = 1 To iArticleCount
            iIndexNumber(pc) = pc
        Next pc
        Call QuickSortNumbersViaIndex(iYear, iIndexNumber, 1, iArticleCount)
        iMinYear = iYear(iIndexNumber(1))
        iMaxYear = iYear(iIndexNumber(iArticleCount))
        fAvYear = f_SampleMean(iYear, 1, iArticleCount)

        swOut.Write(CStr(iCluster) & vbTab & CStr(iArticleCount) & vbTab & sAuthorNames(iIndexNumber(1)) & vbTab & sAuthorNames(iIndexNumber(iArticleCount)) & vbTab & VB.Format(fAvAuth, "0.00") & vbTab & CStr(iMinAuth) & vbTab & CStr(iMaxAuth) & vbTab & VB.Format(fAvYear, "0.00") & vbTab & CStr(iMinYear) & vbTab & CStr(iMaxYear) & vbTab & sTitle(iIndexNumber(1)) & vbTab & sTitle(iIndexNumber(iArticleCount)))
        For pc = 1 To 5
            swOut.Write(vbTab & sJournal5Plus(pc) & vbTab & VB.Format(fJournal5Plus(pc), "0.0%"))
        Next pc
        swOut.WriteLine()
    End Sub
    ''' <summary>
    ''' Writes one line per file with the number of papers counted and the minimum, maximum and mean
    ''' per-paper share of author pairs in ascending order.
    ''' </summary>
    Public Sub AlphabeticalOrderOfAuthorPairsByPaper(ByRef sFiles() As String, ByVal iAuthorColumn As Integer, ByRef sResultsFile As String, ByRef frmSearch As Search)
        Dim iFile As Integer
        Dim iPapers As Integer
        Dim fMinAlphabetical As Double
        Dim fMaxAlphabetical As Double
        Dim fMeanAlphabetical As Double
        Dim sw As StreamWriter

        sw = New StreamWriter(sResultsFile)
        sw.WriteLine("File" & vbTab & "Papers" & vbTab & "Min alphabetical" & vbTab & "Max alphabetical" & vbTab & "Mean alphabetical")
        For iFile = 0 To UBound(sFiles)
            Call AlphabeticalOrderOfAuthorPairsByPaperInFile(sFiles(iFile), iAuthorColumn, iPapers, fMinAlphabetical, fMaxAlphabetical, fMeanAlphabetical)
            sw.WriteLine(sFiles(iFile) & vbTab & CStr(iPapers) & vbTab & VB.Format(fMinAlphabetical, "0.000") & vbTab & VB.Format(fMaxAlphabetical, "0.000") & vbTab & VB.Format(fMeanAlphabetical, "0.000"))
        Next iFile
        sw.Close()
    End Sub
    Private Sub AlphabeticalOrderOfAuthorPairsByPaperInFile(ByRef sFile As String, ByVal iAuthorColumn As Integer, ByRef iPapers As Integer, ByRef fMinAlphabetical As Double, ByRef fMaxAlphabetical As Double, ByRef fMeanAlphabetical As Double)
        Dim sr As StreamReader
        Dim sLine As String
        Dim sTable() As String
        Dim sNames() As String
        Dim pc As Integer
        Dim iAlphabeticalPairs As Integer
        Dim iPairs As Integer
        Dim fPaperAlphabetical As Double
        Dim fSumAlphabetical As Double

        iPapers = 0
        ' Min starts at 1 and max at 0, so the first paper sets both. With no qualifying papers
        ' they stay at 1 and 0.
        fMinAlphabetical = 1
        fMaxAlphabetical = 0
        fMeanAlphabetical = 0
        sr = New StreamReader(sFile)
        sLine = sr.ReadLine
        If Not sLine Is Nothing Then
            sLine = sr.ReadLine
        End If
        Do Until sLine Is Nothing
            sTable = sLine.Split(vbTab)
            If UBound(sTable) >= iAuthorColumn Then
                sNames = sTable(iAuthorColumn).Split("|")
                iPairs = 0
                iAlphabeticalPairs = 0
                ' Each adjacent pair of different names counts as one pair, and it is alphabetical
                ' when the later name sorts higher under VB's default binary text comparison. For
                ' example, "Cole|Adams|Baker" gives 1 of 2 pairs, which is 0.5. Papers with fewer
                ' than two distinct neighbouring names are not counted.
                For pc = 1 To UBound(sNames)
                    If sNames(pc) <> sNames(pc - 1) Then
                        iPairs = iPairs + 1
                        If sNames(pc) > sNames(pc - 1) Then iAlphabeticalPairs = iAlphabeticalPairs + 1
                    End If
                Next pc
                If iPairs > 0 Then
                    iPapers = iPapers + 1
                    fPaperAlphabetical = CDbl(iAlphabeticalPairs) / CDbl(iPairs)
                    fSumAlphabetical += fPaperAlphabetical
                    If fPaperAlphabetical < fMinAlphabetical Then fMinAlphabetical = fPaperAlphabetical
                    If fPaperAlphabetical > fMaxAlphabetical Then fMaxAlphabetical = fPaperAlphabetical
                End If
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()
        ' With no counted papers this is 0/0 in Double arithmetic, which gives NaN rather than an
        ' error.
        fMeanAlphabetical = fSumAlphabetical / CDbl(iPapers)
    End Sub


    ''' <summary>
    ''' An input with no lines produces no output file. Otherwise the header gets three question
    ''' columns, and each row long enough to hold the statement column is copied with three label
    ''' columns added.
    ''' </summary>
    Public Sub DataAvailabilityStatementClassification(ByRef sInFile As String, ByVal iDataStatementCol As Integer, ByRef sSaveFile As String)
        Dim sLine As String
        Dim sTable() As String
        Dim sr As StreamReader = New StreamReader(sInFile)
        Dim sw As StreamWriter
        Dim iSharingType As Integer
        Dim iSharingSource As Integer
        Dim iSharingIssues As Integer

        '2.9.2018
        'DATA AVAILABILITY PLOS
        'Values for Q3: 1=Ethics, 2=Legal, 3=Privacy, 4=Still using

        sLine = sr.ReadLine
        If sLine Is Nothing Then
            sr.Close()
            Exit Sub
        End If
        sw = New StreamWriter(sSaveFile)
        sw.WriteLine(sLine & vbTab & "What is the scope of the data sharing statement?" & vbTab & "How is the data being shared?" & vbTab & "Why is the data shared in this way?")
        sLine = sr.ReadLine
        Do Until sLine Is Nothing
            sTable = sLine.Split(vbTab)
            ' Rows too short to contain the statement column are dropped from the output, not
            ' copied.
            If UBound(sTable) >= iDataStatementCol Then
                Call DataAvailabilityStatementClassify(sTable(iDataStatementCol), iSharingType, iSharingSource, iSharingIssues)
                sw.WriteLine(sLine & vbTab & s_DataAvailabilityType(iSharingType) & vbTab & s_DataAvailabilitySource(iSharingSource) & vbTab & s_DataAvailabilityIssues(iSharingIssues))
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()
        sw.Close()
    End Sub

    ''' <summary>
    ''' Codes outside the cases listed here give an empty label in all three lookup functions, so an
    ''' unexpected classifier code shows up as a blank cell.
    ''' </summary>
    Public Function s_DataAvailabilityType(ByRef iSharingType As Integer) As String
        Select Case iSharingType
            Case -1 : s_DataAvailabilityType = "None"
            Case 0 : s_DataAvailabilityType = "Unclear"
            Case 1 : s_DataAvailabilityType = "All"
            Case Else : s_DataAvailabilityType = ""
        End Select
    End Function
    ''' <summary>
    ''' The codes 0 to 8 map to short fixed labels that appear as written in the output columns.
    ''' </summary>
    Public Function s_DataAvailabilitySource(ByRef iSharingSource As Integer) As String
        Select Case iSharingSource
            Case 0 : s_DataAvailabilitySource = "Unspec"
            Case 1 : s_DataAvailabilitySource = "Author"
            Case 2 : s_DataAvailabilitySource = "Suppl"
            Case 3 : s_DataAvailabilitySource = "Paper"
            Case 4 : s_DataAvailabilitySource = "Reposit"
            Case 5 : s_DataAvailabilitySource = "Existing"
            Case 6 : s_DataAvailabilitySource = "OtherSou"
            Case 7 : s_DataAvailabilitySource = "URLorDoi"
            Case 8 : s_DataAvailabilitySource = "NotShare"
            Case Else : s_DataAvailabilitySource = ""
        End Select
    End Function
    ''' <summary>
    ''' Code 0 means no issue was given. Codes 1 to 4 follow the Q3 values noted in the
    ''' classification routine.
    ''' </summary>
    Public Function s_DataAvailabilityIssues(ByRef iSharingIssues As Integer) As String
        Select Case iSharingIssues
            Case 0 : s_DataAvailabilityIssues = "None"
            Case 1 : s_DataAvailabilityIssues = "Ethics"
            Case 2 : s_DataAvailabilityIssues = "Legal"
            Case 3 : s_DataAvailabilityIssues = "Privacy"
            Case 4 : s_DataAvailabilityIssues = "StillUsing"
            Case Else : s_DataAvailabilityIssues = ""
        End Select
    End Function

End Module
