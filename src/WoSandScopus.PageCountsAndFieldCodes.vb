' Builds, saves and reloads lookups keyed by reversed Scopus ids from folders of tab-separated
' Scopus API downloads, and reads article files into parallel arrays. Each lookup is an id array
' with Less and More pointer arrays, plus a value array (a page count, or a "|"-separated year
' list) that shares the same index. The builders walk folders and fill one shared set of arrays
' file by file, then save it as a two-column file with a header. The Load routines rebuild the
' arrays from such a file, and RutraAndScopusScoresReadWithMultipleScopusIds expands each article
' into one row per listed value. Every reader except the line copier drops the first line as a
' header, and counts are raised before writing, so stored entries start at index 1.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.IO

Partial Module WoSandScopus

    ''' <summary>
    ''' Reads a tab-separated article file, matches each line's reversed Scopus id against the
    ''' loaded lookup, and writes one row into the parallel arrays for every value listed for that
    ''' id. An article with two listed values therefore yields two rows that differ only in
    ''' iQueryField. iArticlesCount restarts at zero. iArticlesMax is the current upper bound, and
    ''' all seventeen output arrays are doubled together when the count reaches it.
    ''' </summary>
    Private Sub RutraAndScopusScoresReadWithMultipleScopusIds(ByRef sRutraFile As String, ByRef bBroadFields As Boolean, _
                              ByRef sScopusRevId() As String, ByRef sScopusRevIdFields() As String, _
                              ByRef iScopusRevIdLessPtr() As Integer, ByRef iScopusRevIdMorePtr() As Integer, ByRef iScopusRevIdCount As Integer, _
                              ByRef iScore() As Integer, ByRef iQueryField() As Integer, ByRef iUoA() As Integer, ByRef iRutraYear() As Integer, _
                              ByRef iDateScopusYear() As Integer, ByRef fJif() As Double, ByRef fAuthors() As Double, _
                              ByRef fCountries() As Double, ByRef fInstitutions() As Double, ByRef fNlcs() As Double, _
                             ByRef fAbstractRead() As Double, ByRef fMaxAuthorPapers() As Double, ByRef fMaxAuthorFracPapers() As Double, ByRef fMaxAuthorMnlcs() As Double, _
                              ByRef fFirstAuthorPapers() As Double, ByRef fFirstAuthorFracPapers() As Double, ByRef fFirstAuthorMnlcs() As Double, _
                              ByRef iArticlesCount As Integer, ByRef iArticlesMax As Integer)
        ' ReadFromRutraData

        ' Read from a Rutra file
        ' each line is one article

        Const iScoreCol As Integer = 76
        ' These constants and iScoreCol above are zero-based positions in the tab-split line.
        Const iUoACol As Integer = 30
        Const iRutraYearCol As Integer = 50
        Const iScopusDateCol As Integer = 10
        Const iJifCol As Integer = 6
        Const iAuthorsCol As Integer = 7
        Const iCountriesCol As Integer = 8
        Const iInstitutionsCol As Integer = 17
        Const iNlcsCol As Integer = 18
        Const iOpCol As Integer = 21
        Const iAbstractReadCol As Integer = 22
        Const iMaxAuthorPapersCol As Integer = 23
        Const iMaxAuthorFracPapersCol As Integer = 24
        Const iMaxAuthorMnlcsCol As Integer = 25
        Const iFirstAuthorPapersCol As Integer = 26
        Const iFirstAuthorFracPapersCol As Integer = 27
        Const iFirstAuthorMnlcsCol As Integer = 28

        Dim oStreamReader As StreamReader
        Dim sLine As String
        Dim sFields() As String
        Dim sOpFields() As String
        Dim iTriePosition As Integer
        Dim iScopusRevIdList As Integer
        Dim iScopusRevIdListPtr As Integer
        Dim iFieldCount As Integer = 0


        iArticlesCount = 0
        oStreamReader = New StreamReader(sRutraFile)
        sLine = oStreamReader.ReadLine
        ' With bBroadFields the count passed to s_UniqueFieldsInList becomes 2 instead of 0.
        If bBroadFields Then iFieldCount = 2
        ' The first line read is the header and this second read drops it; an empty file leaves
        ' sLine as Nothing, so the loop never runs.
        If Not sLine Is Nothing Then
            sLine = oStreamReader.ReadLine
        End If

        Do While Not sLine Is Nothing
            sFields = sLine.Split(vbTab)

            ' Column 76 is the highest index read, so this one check ensures that every other
            ' column used below exists; shorter lines are ignored without a message.
            If UBound(sFields) >= iScoreCol Then
                ' The column 0 id is reversed first because the lookup holds reversed ids.
                iTriePosition = i_GetTriePositionForString(s_ScopusIdReverse(sFields(0)), sScopusRevId, iScopusRevIdLessPtr, iScopusRevIdMorePtr, iScopusRevIdCount, True)
                ' A position of zero or less counts as an unmatched id and goes to the prompt
                ' below.
                If iTriePosition > 0 Then

                    ' The stored value for this id is a "|"-separated list, and each element
                    ' returned becomes its own output row.
                    sOpFields = s_UniqueFieldsInList(sScopusRevIdFields(iTriePosition), "|", iFieldCount)
                    For iScopusRevIdList = 0 To UBound(sOpFields)


                        ' Growth happens before the increment so that index iArticlesCount + 1
                        ' always fits. For example, with iArticlesMax 1000 and 1000 rows stored,
                        ' every array is resized to upper bound 2000 with its values kept, and row
                        ' 1001 is written next.
                        If iArticlesCount = iArticlesMax Then
                            iArticlesMax = iArticlesMax * 2
                            ReDim Preserve iScore(iArticlesMax)
                            ReDim Preserve iQueryField(iArticlesMax)
                            ReDim Preserve iUoA(iArticlesMax)
                            ReDim Preserve iRutraYear(iArticlesMax)
                            ReDim Preserve iDateScopusYear(iArticlesMax)
                            ReDim Preserve fJif(iArticlesMax)
                            ReDim Preserve fAuthors(iArticlesMax)
                            ReDim Preserve fCountries(iArticlesMax)
                            ReDim Preserve fInstitutions(iArticlesMax)
                            ReDim Preserve fNlcs(iArticlesMax)
                            ReDim Preserve fAbstractRead(iArticlesMax)
                            ReDim Preserve fMaxAuthorPapers(iArticlesMax)
                            ReDim Preserve fMaxAuthorFracPapers(iArticlesMax)
                            ReDim Preserve fMaxAuthorMnlcs(iArticlesMax)
                            ReDim Preserve fFirstAuthorPapers(iArticlesMax)
                            ReDim Preserve fFirstAuthorFracPapers(iArticlesMax)
                            ReDim Preserve fFirstAuthorMnlcs(iArticlesMax)
                        End If
                        iArticlesCount = iArticlesCount + 1
                        ' Every column is parsed with Val, so an empty or non-numeric cell becomes
                        ' 0 instead of raising an error.
                        iScore(iArticlesCount) = Val(sFields(iScoreCol))
                        ' The list element becomes a number, so "2014" gives 2014 and a
                        ' non-numeric element gives 0.
                        iQueryField(iArticlesCount) = Val(sOpFields(iScopusRevIdList))  '  UoA ' 
                        iUoA(iArticlesCount) = Val(sFields(iUoACol))  '  UoA ' 
                        iRutraYear(iArticlesCount) = Val(sFields(iRutraYearCol))    ' Rutra's Year of publishing
                        ' Only the first four characters of the date are read as the year;
                        ' Substring throws if the cell is shorter than four characters, and
                        ' nothing here catches it.
                        iDateScopusYear(iArticlesCount) = Val(sFields(iScopusDateCol).Substring(0, 4))    ' Year from Scopus date
                        fJif(iArticlesCount) = Val(sFields(iJifCol))    ' JIF
                        fAuthors(iArticlesCount) = Val(sFields(iAuthorsCol))   ' Aaverages
                        fCountries(iArticlesCount) = Val(sFields(iCountriesCol))   ' From Rutra Countries field
                        fInstitutions(iArticlesCount) = Val(sFields(iInstitutionsCol))
                        fNlcs(iArticlesCount) = Val(sFields(iNlcsCol))
                        fAbstractRead(iArticlesCount) = Val(sFields(iAbstractReadCol))
                        fMaxAuthorPapers(iArticlesCount) = Val(sFields(iMaxAuthorPapersCol))
                        fMaxAuthorFracPapers(iArticlesCount) = Val(sFields(iMaxAuthorFracPapersCol))
                        fMaxAuthorMnlcs(iArticlesCount) = Val(sFields(iMaxAuthorMnlcsCol))
                        fFirstAuthorPapers(iArticlesCount) = Val(sFields(iFirstAuthorPapersCol))
                        fFirstAuthorFracPapers(iArticlesCount) = Val(sFields(iFirstAuthorFracPapersCol))
                        fFirstAuthorMnlcs(iArticlesCount) = Val(sFields(iFirstAuthorMnlcsCol))
                    Next

                Else
                    ' Answering Yes closes the reader and End stops the whole application at once;
                    ' answering No skips this line and goes on with the next.
                    If MsgBox(s_ScopusIdReverse(sFields(0)) & " scopus Id from " & sFields(0) & "not matched. Was from line" & vbCrLf & sLine & vbCrLf & "Give up?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        oStreamReader.Close()
                        End

                    End If
                End If
            End If

            sLine = oStreamReader.ReadLine
        Loop
        oStreamReader.Close()

    End Sub
    ''' <summary>
    ''' Reads the same article layout but writes exactly one row per line, taking the query value
    ''' from column 21 instead of from a lookup. iArticlesCount is not reset, so rows are appended
    ''' after any already stored. The arrays are never resized here, so the caller must size them
    ''' for every line that passes the length check.
    ''' </summary>
    Private Sub RutraAndScopusScoresRead(ByRef sRutraFile As String, ByRef iScore() As Integer, ByRef iQueryField() As Integer, ByRef iUoA() As Integer, ByRef iRutraYear() As Integer, _
                              ByRef iDateScopusYear() As Integer, ByRef fJif() As Double, ByRef fAuthors() As Double, _
                              ByRef fCountries() As Double, ByRef fInstitutions() As Double, ByRef fNlcs() As Double, _
                              ByRef fAbstractRead() As Double, ByRef fMaxAuthorPapers() As Double, ByRef fMaxAuthorFracPapers() As Double, ByRef fMaxAuthorMnlcs() As Double, _
                              ByRef fFirstAuthorPapers() As Double, ByRef fFirstAuthorFracPapers() As Double, ByRef fFirstAuthorMnlcs() As Double, _
                              ByRef iArticlesCount As Integer)
        ' ReadFromRutraData

        ' Read from a Rutra file
        ' each line is one article

        Const iScoreCol As Integer = 76
        Const iUoACol As Integer = 30
        Const iRutraYearCol As Integer = 50
        Const iScopusDateCol As Integer = 10
        Const iJifCol As Integer = 6
        Const iAuthorsCol As Integer = 7
        Const iCountriesCol As Integer = 8
        Const iInstitutionsCol As Integer = 17
        Const iNlcsCol As Integer = 18
        Const iOpCol As Integer = 21
        Const iAbstractReadCol As Integer = 22
        Const iMaxAuthorPapersCol As Integer = 23
        Const iMaxAuthorFracPapersCol As Integer = 24
        Const iMaxAuthorMnlcsCol As Integer = 25
        Const iFirstAuthorPapersCol As Integer = 26
        Const iFirstAuthorFracPapersCol As Integer = 27
        Const iFirstAuthorMnlcsCol As Integer = 28

        Dim oStreamReader As StreamReader
        Dim sLine As String
        Dim sFields() As String
        Dim sOpFields() As String

        oStreamReader = New StreamReader(sRutraFile)
        sLine = oStreamReader.ReadLine
        If Not sLine Is Nothing Then
            sLine = oStreamReader.ReadLine
        End If

        Do While Not sLine Is Nothing
            sFields = sLine.Split(vbTab)

            If UBound(sFields) >= iScoreCol Then

                ' The count is raised first, so the first line stored goes to one past the count
                ' passed in.
                iArticlesCount = iArticlesCount + 1
                iScore(iArticlesCount) = Val(sFields(iScoreCol))
                ' Removing the "SUBJMAIN(" prefix puts the code at the start of the cell; for
                ' example, "SUBJMAIN(1105)" becomes "1105)".
                If sFields(iOpCol).IndexOf("SUBJMAIN(") >= 0 Then sFields(iOpCol) = sFields(iOpCol).Replace("SUBJMAIN(", "")
                ' Continuing the example, the first four characters "1105" give 1105; a cell with
                ' fewer than four characters left makes Substring throw.
                iQueryField(iArticlesCount) = Val(sFields(iOpCol).Substring(0, 4))  '  UoA '
                iUoA(iArticlesCount) = Val(sFields(iUoACol))  '  UoA '
                iRutraYear(iArticlesCount) = Val(sFields(iRutraYearCol))    ' Rutra's Year of publishing
                iDateScopusYear(iArticlesCount) = Val(sFields(iScopusDateCol).Substring(0, 4))    ' Year from Scopus date
                fJif(iArticlesCount) = Val(sFields(iJifCol))    ' JIF
                fAuthors(iArticlesCount) = Val(sFields(iAuthorsCol))   ' Aaverages
                fCountries(iArticlesCount) = Val(sFields(iCountriesCol))   ' From Rutra Countries field
                fInstitutions(iArticlesCount) = Val(sFields(iInstitutionsCol))
                fNlcs(iArticlesCount) = Val(sFields(iNlcsCol))
                fAbstractRead(iArticlesCount) = Val(sFields(iAbstractReadCol))
                fMaxAuthorPapers(iArticlesCount) = Val(sFields(iMaxAuthorPapersCol))
                fMaxAuthorFracPapers(iArticlesCount) = Val(sFields(iMaxAuthorFracPapersCol))
                fMaxAuthorMnlcs(iArticlesCount) = Val(sFields(iMaxAuthorMnlcsCol))
                fFirstAuthorPapers(iArticlesCount) = Val(sFields(iFirstAuthorPapersCol))
                fFirstAuthorFracPapers(iArticlesCount) = Val(sFields(iFirstAuthorFracPapersCol))
                fFirstAuthorMnlcs(iArticlesCount) = Val(sFields(iFirstAuthorMnlcsCol))

            End If

            sLine = oStreamReader.ReadLine
        Loop
        oStreamReader.Close()

    End Sub

    ''' <summary>
    ''' Builds the page-count lookup for the years iFirstYear to iLastYear and saves it as a tab
    ''' file headed "ScopusIdRev" and "Pages", in the layout LoadPageCountForEachScopusId reads
    ''' back. The arrays start at upper bound 10,000,000, and that bound is passed down as the
    ''' maximum, so the file reader can double them if more ids arrive.
    ''' </summary>
    Public Sub ScopusApiPageCountsListForEachScopusId(ByRef sScopusApiFolder As String, ByVal iFirstYear As Integer, ByVal iLastYear As Integer, ByRef sScopusIdPageCountSaveFile As String, ByRef frmSearch As Search)

        ' ScopusApiPageCountsListForEachScopusId
        ' ======================
        ' Makes a saved file of the scopus id and page count for each record
        ' from a tree of Scopus API downloads

        Const iScopusIdHashLength As Integer = 10000000
        Dim sScopusRevId(iScopusIdHashLength) As String
        Dim iScopusRevIdPageCount(iScopusIdHashLength) As Integer
        Dim iScopusRevIdLessPtr(iScopusIdHashLength) As Integer
        Dim iScopusRevIdMorePtr(iScopusIdHashLength) As Integer
        Dim iScopusRevIdCount As Integer

        Dim oStreamWriter As StreamWriter
        Dim iScopusRevIdList As Integer


        Call PageCountsForEachScopusIdFromRootFolder(sScopusApiFolder, iFirstYear, iLastYear, sScopusRevId, iScopusRevIdPageCount, iScopusRevIdLessPtr, iScopusRevIdMorePtr, iScopusRevIdCount, iScopusIdHashLength, frmSearch)
        ' StreamWriter replaces any existing file at this path.
        oStreamWriter = New StreamWriter(sScopusIdPageCountSaveFile)
        oStreamWriter.WriteLine("ScopusIdRev" & vbTab & "Pages")
        ' Entries are written by index from 1 to the count the builders left, with ids still in
        ' reversed form.
        For iScopusRevIdList = 1 To iScopusRevIdCount
            oStreamWriter.WriteLine(sScopusRevId(iScopusRevIdList) & vbTab & CStr(iScopusRevIdPageCount(iScopusRevIdList)))
        Next
        oStreamWriter.Close()

    End Sub

    ''' <summary>
    ''' For each year, takes the first subfolder of sScopusApiFolder whose name matches the year
    ''' followed by " in", then the first subfolder inside that one, and processes only that leaf
    ''' folder. Years with no match at either level are skipped without notice, and further matches
    ''' are ignored. The same arrays and count pass through every year, so an id seen in an earlier
    ''' year keeps the page count recorded then.
    ''' </summary>
    Public Sub PageCountsForEachScopusIdFromRootFolder(ByRef sScopusApiFolder As String, ByVal iFirstYear As Integer, ByVal iLastYear As Integer, _
                        ByRef sScopusRevId() As String, ByRef iScopusRevIdPageCounts() As Integer, _
                          ByRef iScopusRevIdLessPtr() As Integer, ByRef iScopusRevIdMorePtr() As Integer, _
                           ByRef iScopusRevIdCount As Integer, ByRef iScopusRevIdMax As Integer, ByRef frmSearch As Search)
        ' PageCountsForEachScopusIdFromRootFolder
        ' ==============================
        ' Searches the year folders of Scopus API downloads in the given folder and calls PageCountsForEachScopusIdFromLeafFolder

        Dim sScopusApiInYearFolders() As String
        Dim sScopusApiYearFolders() As String
        Dim iYear As Integer

        For iYear = iFirstYear To iLastYear
            ' For iYear 2015 the search pattern is "2015 in*".
            sScopusApiInYearFolders = Directory.GetDirectories(sScopusApiFolder, iYear & " in*")
            If UBound(sScopusApiInYearFolders) >= 0 Then

                ' "*.*" accepts any subfolder name, so the first folder returned is used whatever
                ' it is called.
                sScopusApiYearFolders = Directory.GetDirectories(sScopusApiInYearFolders(0), "*.*")
                If UBound(sScopusApiYearFolders) >= 0 Then

                    Call PageCountsForEachScopusIdFromLeafFolder(sScopusApiYearFolders(0), sScopusRevId, iScopusRevIdPageCounts, iScopusRevIdLessPtr, iScopusRevIdMorePtr, iScopusRevIdCount, iScopusRevIdMax, frmSearch)
                    Call LookBusyAgain(sScopusApiYearFolders(0), frmSearch, 0, 0)

                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Processes each file directly in this folder that matches sgScopusApiFilenamePattern, without
    ''' descending into subfolders. After each file it reports progress as the 1-based file number
    ''' out of the total.
    ''' </summary>
    Public Sub PageCountsForEachScopusIdFromLeafFolder(ByRef sScopusApiFolder As String, _
                        ByRef sScopusRevId() As String, ByRef iScopusRevIdPageCounts() As Integer, _
                          ByRef iScopusRevIdLessPtr() As Integer, ByRef iScopusRevIdMorePtr() As Integer, _
                           ByRef iScopusRevIdCount As Integer, ByRef iScopusRevIdMax As Integer, ByRef frmSearch As Search)
        ' PageCountsForEachScopusIdFromLeafFolder
        ' ==============================
        ' Searches for Scopus API downloads in the given folder and calls PageCountsForEachScopusIdFromFile

        Dim sScopusApiFiles() As String
        Dim iFileCount As Integer

        ' For each file of Scopus API downloads, call PageCountsForEachScopusIdFromFile

        sScopusApiFiles = Directory.GetFiles(sScopusApiFolder, sgScopusApiFilenamePattern)
        For iFileCount = 0 To UBound(sScopusApiFiles)
            Call PageCountsForEachScopusIdFromFile(sScopusApiFiles(iFileCount), sScopusRevId, _
                     iScopusRevIdPageCounts, iScopusRevIdLessPtr, iScopusRevIdMorePtr, iScopusRevIdCount, iScopusRevIdMax)

            Call LookBusyAgain(sScopusApiFiles(iFileCount), frmSearch, iFileCount + 1, UBound(sScopusApiFiles) + 1)
        Next
    End Sub


    ''' <summary>
    ''' Adds each unseen reversed id in one download file to the shared lookup and records its page
    ''' count from the pages column, read as a "first-last" range. Only the line that creates an
    ''' id's entry sets its count; later lines for that id, in this or a later file, leave it as it
    ''' is. Ids whose pages can't be parsed keep the array default of 0.
    ''' </summary>
    Public Sub PageCountsForEachScopusIdFromFile(ByRef sScopusApiFile As String, _
                        ByRef sScopusRevId() As String, ByRef iScopusRevIdPageCounts() As Integer, _
                          ByRef iScopusRevIdLessPtr() As Integer, ByRef iScopusRevIdMorePtr() As Integer, _
                           ByRef iScopusRevIdCount As Integer, ByRef iScopusRevIdMax As Integer)
        ' PageCountsForEachScopusIdFromFile
        ' ===========================
        ' Reads a Scopus API download file, gets the page ranges in one year file,
        ' and puts the page count for each Scopus id in a hash table

        Dim oStreamReader As StreamReader
        Dim sLine As String
        Dim sFields() As String
        Dim iScopusRevIdList As Integer
        Dim iTriePosition As Integer
        Dim iScopusLessPtr As Integer
        Dim iScopusMorePtr As Integer
        Dim iPageCount As Integer

        ' Notice year in file name

        Dim iYear As Integer

        iYear = Val(s_FileNameOfFile(sScopusApiFile).Substring(0, 4))   ' ???May need refining

        ' Read file 

        oStreamReader = New StreamReader(sScopusApiFile)
        sLine = oStreamReader.ReadLine
        If Not sLine Is Nothing Then
            sLine = oStreamReader.ReadLine
        End If


        Do While Not sLine Is Nothing
            sFields = sLine.Split(vbTab)

            ' Lines too short to hold the pages column don't add their id at all.
            If UBound(sFields) >= igScopusApiPagesCol Then


                ' increase all arays if needs be
                If iScopusRevIdCount = iScopusRevIdMax Then
                    iScopusRevIdMax = iScopusRevIdMax * 2
                    ReDim Preserve sScopusRevId(iScopusRevIdMax)
                    ReDim Preserve iScopusRevIdPageCounts(iScopusRevIdMax)
                    ReDim Preserve iScopusRevIdLessPtr(iScopusRevIdMax)
                    ReDim Preserve iScopusRevIdMorePtr(iScopusRevIdMax)
                End If

                ' Note Scopus id if it has not been seen before
                iTriePosition = i_GetTriePositionForString(s_ScopusIdReverse(sFields(0)), sScopusRevId, iScopusRevIdLessPtr, iScopusRevIdMorePtr, iScopusRevIdCount, False)

                ' Note page count for this paper, if it is the first time we have seen it
                If iTriePosition = iScopusRevIdCount Then
                    ' The dash must come after at least one character, so values such as "15" or
                    ' "-3" leave the count at 0.
                    If sFields(igScopusApiPagesCol).IndexOf("-") > 0 Then
                        ' Thousands separators are removed, so "1,001-1,012" becomes "1001-1012".
                        If sFields(igScopusApiPagesCol).IndexOf(",") >= 0 Then sFields(igScopusApiPagesCol) = sFields(igScopusApiPagesCol).Replace(",", "")
                        ' Text from the first dot onward is cut, so "12-15.2" becomes "12-15"; a
                        ' dot before the dash, as in "12.1-15", leaves only "12" and the count
                        ' stays 0.
                        If sFields(igScopusApiPagesCol).IndexOf(".") > 0 Then sFields(igScopusApiPagesCol) = sFields(igScopusApiPagesCol).Substring(0, sFields(igScopusApiPagesCol).IndexOf("."))
                        Dim sDashSeparatedPages() As String = sFields(igScopusApiPagesCol).Split(CChar("-"))
                        ' Exactly two parts are required, so "3-5-7" leaves the count at 0.
                        If UBound(sDashSeparatedPages) = 1 Then
                            Try
                                ' Val returns a Double that is narrowed to Integer here. "123-130"
                                ' gives 130 - 123 + 1 = 8, and a result too large for Integer
                                ' throws and is caught as 0.
                                iScopusRevIdPageCounts(iTriePosition) = Val(sDashSeparatedPages(1)) - Val(sDashSeparatedPages(0)) + 1
                            Catch ex As Exception
                                iScopusRevIdPageCounts(iTriePosition) = 0

                            End Try
                            ' A reversed range such as "130-123" gives -6 and becomes 0; spans
                            ' over 1000 pages are also set to 0.
                            If iScopusRevIdPageCounts(iTriePosition) < 0 Then iScopusRevIdPageCounts(iTriePosition) = 0
                            If iScopusRevIdPageCounts(iTriePosition) > 1000 Then iScopusRevIdPageCounts(iTriePosition) = 0  ' Shouldn't be full report of a conference?
                        End If
                    End If
                End If
            End If
            sLine = oStreamReader.ReadLine
        Loop

        oStreamReader.Close()

    End Sub


    ''' <summary>
    ''' Builds the per-id year list from a whole folder tree and saves it as a tab file headed
    ''' "ScopusIdRev" and "Fields", in the layout LoadFieldCodesForEachScopusId reads back. The
    ''' arrays start at upper bound 10,000,000 and can be doubled by the file reader.
    ''' </summary>
    Public Sub ListFieldCodesForEachScopusId(ByRef sScopusApiFolder As String, ByRef sScopusIdFieldIndexSaveFile As String, ByRef frmSearch As Search)

        ' ListFieldCodesForEachScopusId
        ' ======================
        ' Makes a saved file of the scopus id and field codes for each record
        ' from a tree of Scopus API downloads

        Const iScopusIdHashLength As Integer = 10000000
        Dim sScopusRevId(iScopusIdHashLength) As String
        Dim sScopusRevIdFieldIndex(iScopusIdHashLength) As String
        Dim iScopusRevIdLessPtr(iScopusIdHashLength) As Integer
        Dim iScopusRevIdMorePtr(iScopusIdHashLength) As Integer
        Dim iScopusRevIdCount As Integer

        Dim oStreamWriter As StreamWriter
        Dim iScopusRevIdList As Integer


        Call FieldCodesForEachScopusIdFromFolder(sScopusApiFolder, _
                sScopusRevId, sScopusRevIdFieldIndex, _
                 iScopusRevIdLessPtr, iScopusRevIdMorePtr, _
                  iScopusRevIdCount, iScopusIdHashLength, frmSearch)

        oStreamWriter = New StreamWriter(sScopusIdFieldIndexSaveFile)
        oStreamWriter.WriteLine("ScopusIdRev" & vbTab & "Fields")
        For iScopusRevIdList = 1 To iScopusRevIdCount
            oStreamWriter.WriteLine(sScopusRevId(iScopusRevIdList) & vbTab & sScopusRevIdFieldIndex(iScopusRevIdList))
        Next
        oStreamWriter.Close()

    End Sub
    ''' <summary>
    ''' Rebuilds the page-count lookup from a saved file, clearing any earlier contents, since ReDim
    ''' without Preserve discards them. The arrays are sized once from i_CountLinesInFile and never
    ''' grown here, so that count must cover every data line. Ids are inserted as stored, without
    ''' being reversed again, because the saved file already holds reversed ids.
    ''' </summary>
    Public Sub LoadPageCountForEachScopusId(ByRef sScopusIdLookupFile As String, ByRef sScopusRevId() As String, _
                ByRef iScopusRevIdPageCount() As Integer, _
                 ByRef iScopusRevIdLessPtr() As Integer, ByRef iScopusRevIdMorePtr() As Integer, _
                  ByRef iScopusRevIdCount As Integer)
        ' LoadPageCountForEachScopusId
        ' =============================
        ' Loads two arrays and ScopusId Trie
        Dim iScopusIdHashLength As Integer = i_CountLinesInFile(sScopusIdLookupFile, False)
        Dim oStreamReader As StreamReader
        Dim sLine As String
        Dim sFields() As String
        Dim iTriePosition As Integer

        iScopusRevIdCount = 0
        ReDim sScopusRevId(iScopusIdHashLength)
        ReDim iScopusRevIdPageCount(iScopusIdHashLength)
        ReDim iScopusRevIdLessPtr(iScopusIdHashLength)
        ReDim iScopusRevIdMorePtr(iScopusIdHashLength)
        oStreamReader = New StreamReader(sScopusIdLookupFile)
        sLine = oStreamReader.ReadLine
        If Not sLine Is Nothing Then
            sLine = oStreamReader.ReadLine
        End If

        Do While Not sLine Is Nothing
            sFields = sLine.Split(vbTab)
            ' Lines without a second column are skipped, and a non-numeric count is stored as 0 by
            ' Val.
            If UBound(sFields) >= 1 Then
                iTriePosition = i_GetTriePositionForString(sFields(0), _
                         sScopusRevId, _
                        iScopusRevIdLessPtr, iScopusRevIdMorePtr, iScopusRevIdCount, False)

                iScopusRevIdPageCount(iTriePosition) = Val(sFields(1))
            End If
            sLine = oStreamReader.ReadLine
        Loop

        oStreamReader.Close()

    End Sub

    ''' <summary>
    ''' Rebuilds the year-list lookup the same way, keeping the second column as unchanged text, in
    ''' the "|"-separated form that RutraAndScopusScoresReadWithMultipleScopusIds splits.
    ''' </summary>
    Public Sub LoadFieldCodesForEachScopusId(ByRef sScopusIdLookupFile As String, ByRef sScopusRevId() As String, _
                ByRef sScopusRevIdFields() As String, _
                 ByRef iScopusRevIdLessPtr() As Integer, ByRef iScopusRevIdMorePtr() As Integer, _
                  ByRef iScopusRevIdCount As Integer)
        ' LoadFieldCodesForEachScopusId
        ' =============================
        ' Loads two arrays and ScopusId Trie
        Dim iScopusIdHashLength As Integer = i_CountLinesInFile(sScopusIdLookupFile, False)
        Dim oStreamReader As StreamReader
        Dim sLine As String
        Dim sFields() As String
        Dim iTriePosition As Integer

        iScopusRevIdCount = 0
        ReDim sScopusRevId(iScopusIdHashLength)
        ReDim sScopusRevIdFields(iScopusIdHashLength)
        ReDim iScopusRevIdLessPtr(iScopusIdHashLength)
        ReDim iScopusRevIdMorePtr(iScopusIdHashLength)
        oStreamReader = New StreamReader(sScopusIdLookupFile)
        sLine = oStreamReader.ReadLine
        If Not sLine Is Nothing Then
            sLine = oStreamReader.ReadLine
        End If

        Do While Not sLine Is Nothing
            sFields = sLine.Split(vbTab)
            If UBound(sFields) >= 1 Then
                iTriePosition = i_GetTriePositionForString(sFields(0), _
                         sScopusRevId, _
                        iScopusRevIdLessPtr, iScopusRevIdMorePtr, iScopusRevIdCount, False)

                sScopusRevIdFields(iTriePosition) = sFields(1)
            End If
            sLine = oStreamReader.ReadLine
        Loop

        oStreamReader.Close()

    End Sub

    ''' <summary>
    ''' Processes the matching files in this folder first, then recurses into every subfolder at any
    ''' depth, all into the same arrays, so an id found in several files collects each file's year.
    ''' Progress is reported after each file and after each subfolder.
    ''' </summary>
    Public Sub FieldCodesForEachScopusIdFromFolder(ByRef sScopusApiFolder As String, _
                             ByRef sScopusRevId() As String, ByRef sScopusRevIdFields() As String, _
                              ByRef iScopusRevIdLessPtr() As Integer, ByRef iScopusRevIdMorePtr() As Integer, _
                               ByRef iScopusRevIdCount As Integer, ByRef iScopusRevIdMax As Integer, ByRef frmSearch As Search)
        ' FieldCodesForEachScopusIdFromFolder
        ' ==============================
        ' Searches for Scopus API downloads in the given folder and calls FieldCodesForEachScopusIdFromFile

        Dim sScopusapiFiles() As String
        Dim sScopusApiFolders() As String
        Dim iFolderCount As Integer
        Dim iFileCount As Integer

        ' For each file of Scopus API downloads, call FieldCodesForEachScopusIdFromFile

        sScopusapiFiles = Directory.GetFiles(sScopusApiFolder, sgScopusApiFilenamePattern)
        For iFileCount = 0 To UBound(sScopusapiFiles)
            Call FieldCodesForEachScopusIdFromFile(sScopusapiFiles(iFileCount), _
                    sScopusRevId, sScopusRevIdFields, _
                    iScopusRevIdLessPtr, iScopusRevIdMorePtr, _
                     iScopusRevIdCount, iScopusRevIdMax)
            Call LookBusyDoingArray(iFileCount, sScopusapiFiles, frmSearch)
        Next

        ' Do this again for any subdirectories

        sScopusApiFolders = Directory.GetDirectories(sScopusApiFolder)
        For iFolderCount = 0 To UBound(sScopusApiFolders)
            Call FieldCodesForEachScopusIdFromFolder(sScopusApiFolders(iFolderCount), sScopusRevId, sScopusRevIdFields, iScopusRevIdLessPtr, iScopusRevIdMorePtr, iScopusRevIdCount, iScopusRevIdMax, frmSearch)
            Call LookBusyDoingArray(iFolderCount, sScopusApiFolders, frmSearch)
        Next
    End Sub


    ''' <summary>
    ''' For each line with at least two columns, adds the reversed column 0 id to the lookup if it
    ''' is unseen and adds this file's year to that id's "|"-separated list. The year is Val of the
    ''' first four characters of the file name. A name that does not start with digits gives year 0,
    ''' and a name shorter than four characters makes Substring throw.
    ''' </summary>
    Public Sub FieldCodesForEachScopusIdFromFile(ByRef sScopusApiFile As String, _
                            ByRef sScopusRevId() As String, ByRef sScopusRevIdFields() As String, _
                             ByRef iScopusRevIdLessPtr() As Integer, ByRef iScopusRevIdMorePtr() As Integer, _
                              ByRef iScopusRevIdCount As Integer, ByRef iScopusRevIdMax As Integer)
        ' FieldCodesForEachScopusIdFromFile
        ' ===========================
        ' Searches for Scopus API download file, gets the field codes in one year file,
        ' and puts the field code for each Scopus id in a hash table

        Dim oStreamReader As StreamReader
        Dim sLine As String
        Dim sFields() As String
        Dim iScopusRevIdList As Integer
        Dim iTriePosition As Integer
        Dim iScopusLessPtr As Integer
        Dim iScopusMorePtr As Integer

        ' Notice year in file name

        Dim iYear As Integer

        iYear = Val(s_FileNameOfFile(sScopusApiFile).Substring(0, 4))   ' ???May need refining

        ' Read file 

        oStreamReader = New StreamReader(sScopusApiFile)
        sLine = oStreamReader.ReadLine
        If Not sLine Is Nothing Then
            sLine = oStreamReader.ReadLine
        End If


        Do While Not sLine Is Nothing
            sFields = sLine.Split(vbTab)

            If UBound(sFields) >= 1 Then


                ' increase all arays if needs be
                If iScopusRevIdCount = iScopusRevIdMax Then
                    iScopusRevIdMax = iScopusRevIdMax * 2
                    ReDim Preserve sScopusRevId(iScopusRevIdMax)
                    ReDim Preserve sScopusRevIdFields(iScopusRevIdMax)
                    ReDim Preserve iScopusRevIdLessPtr(iScopusRevIdMax)
                    ReDim Preserve iScopusRevIdMorePtr(iScopusRevIdMax)
                End If

                ' Note Scopus id if it has not been seen before
                iTriePosition = i_GetTriePositionForString(s_ScopusIdReverse(sFields(0)), _
                                 sScopusRevId, _
                               iScopusRevIdLessPtr, iScopusRevIdMorePtr, iScopusRevIdCount, False)

                ' Note year if it is a new Scopus id, or another year if seen before
                If sScopusRevIdFields(iTriePosition) = "" Then
                    sScopusRevIdFields(iTriePosition) = CStr(iYear)
                Else
                    ' A year is appended only if it is not already a substring of the list. For
                    ' example, "2014" with a 2016 file becomes "2014|2016", and a second 2014 file
                    ' leaves it unchanged.
                    If sScopusRevIdFields(iTriePosition).IndexOf(iYear.ToString) < 0 Then
                        sScopusRevIdFields(iTriePosition) &= ("|" & CStr(iYear))
                    End If

                End If
            End If
            sLine = oStreamReader.ReadLine
        Loop

        oStreamReader.Close()

    End Sub


    ''' <summary>
    ''' Writes a year-filtered copy of each matching file directly in sFolder. The copy's path is
    ''' the original with each occurrence of the pattern minus its first character replaced by
    ''' "first-last" plus that same text, so years 2010 and 2015 insert "2010-2015" just before it.
    ''' String.Replace acts on the whole path, so the copy lands beside the original unless that
    ''' text also appears in a folder name.
    ''' </summary>
    Public Sub CopyLinesOfFilesInFolderByScopusYears(ByRef sFolder As String, ByVal iFirstYear As Integer, ByVal iLastYear As Integer, ByRef frmSearch As Search)
        ' Copies a file, only copying lines where the date is within the allowed range

        Dim sFiles() As String = Directory.GetFiles(sFolder, sgScopusApiFilenamePattern)
        Dim sSaveFile As String
        Dim sFilenamePattern As String = sgScopusApiFilenamePattern.Substring(1, sgScopusApiFilenamePattern.Length - 1)
        Dim sFilenamePrefix As String = iFirstYear & "-" & iLastYear & sFilenamePattern
        Dim iFileCount As Integer


        For iFileCount = 0 To UBound(sFiles)
            sSaveFile = sFiles(iFileCount).Replace(sFilenamePattern, sFilenamePrefix)
            Call CopyLinesOfFileByScopusYears(sFiles(iFileCount), iFirstYear, iLastYear, sSaveFile)

            Call LookBusyAgain(sSaveFile, frmSearch, iFileCount + 1, UBound(sFiles) + 1)

        Next

    End Sub
    ''' <summary>
    ''' Copies the header line unconditionally, then only the lines whose date column gives a year
    ''' in range. Lines too short to hold the date column are dropped, and an existing sSaveFile is
    ''' overwritten.
    ''' </summary>
    Public Sub CopyLinesOfFileByScopusYears(ByRef sFile As String, ByVal iFirstYear As Integer, ByVal iLastYear As Integer, ByRef sSaveFile As String)
        ' Copies a file, only copying lines where the date is within the allowed range

        Dim oStreamReader As StreamReader
        Dim oStreamWriter As StreamWriter
        Dim sLine As String
        Dim sFields() As String
        Dim iDateScopusYear As Integer


        oStreamReader = New StreamReader(sFile)
        oStreamWriter = New StreamWriter(sSaveFile)


        ' Copy the column header line

        sLine = oStreamReader.ReadLine
        If Not sLine Is Nothing Then
            oStreamWriter.WriteLine(sLine)
            sLine = oStreamReader.ReadLine
        End If

        ' Copy the lines in range

        Do While Not sLine Is Nothing
            sFields = sLine.Split(vbTab)

            If UBound(sFields) >= igScopusApiDateCol Then
                iDateScopusYear = i_YearofScopusDate(sFields(igScopusApiDateCol))
                ' Both bounds are inclusive: with 2010 to 2015, lines from 2010 and 2015 are kept
                ' and a line from 2009 is dropped.
                If iDateScopusYear >= iFirstYear Then
                    If iDateScopusYear <= iLastYear Then
                        oStreamWriter.WriteLine(sLine)
                    End If
                End If
            End If
            sLine = oStreamReader.ReadLine
        Loop

        oStreamReader.Close()
        ' The writer is closed last, which flushes any buffered lines to sSaveFile.
        oStreamWriter.Close()


    End Sub

 
End Module
