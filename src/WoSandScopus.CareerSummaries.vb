' Builds one summary row per author from tab-delimited results files, in which a record lists its
' authors as pipe-separated IDs, first names, full names and affiliation countries.
' i_CareersSummarise allocates a set of parallel arrays and processes either one file, every
' matching file in that file's folder, or a whole folder tree. Each of these paths ends in
' SummariseCareers, which fills the same arrays by reference. Record IDs go through a trie keyed
' on Int64 so that a record seen again in a later file is skipped. SaveAuthorCareers then writes
' the arrays out as a tab-separated table.
Option Strict Off
Option Explicit On

Imports System.IO
Imports VB = Microsoft.VisualBasic

Partial Module WoSandScopus
    ''' <summary>
    ''' Number of files processed so far by the folder-tree walk, shown in the window caption; it is
    ''' incremented before each file is read, so the caption shows files already finished.
    ''' </summary>
    Private g_CareersFileCounter As Integer
    ''' <summary>
    ''' Number of folders that held at least one matching file, incremented after that folder's
    ''' files are all read; shown beside the file counter in the caption.
    ''' </summary>
    Private g_CareersFolderCounter As Integer
    ''' <summary>
    ''' Returns the number of distinct author IDs written to sSaveFile, or 0 when iAuthorIDCol is
    ''' negative, because the function then exits before anything is read or saved.
    ''' </summary>
    Public Function i_CareersSummarise(ByRef sInputScopusFile As String, ByVal bFirstAuthorsOnly As Boolean, _
            ByVal bRepeatForAllFiles As Boolean, ByVal iScopusIDCol As Integer, ByVal iAuthorIDCol As Integer, _
            ByVal iAuthorFirstNameCol As Integer, ByVal iAuthorFullNameCol As Integer, ByVal iAuthorAffiliationCountryCol As Integer, _
            ByVal iDateCol As Integer, ByVal iQueryCol As Integer, ByRef sSaveFile As String, ByRef frmSearch As Search, _
            ByVal bFolderAndSubfolders As Boolean) As Integer
        Dim iScopusIdMax As Integer
        Dim iScopusIDCount As Integer
        Dim iAuthorsMax As Integer
        Dim iAuthorIDCount As Integer
        ' Author IDs in insertion order; every other author array is indexed by the same trie
        ' position, so one index selects one author across all of them.
        Dim iAuthorID() As Long
        ' Branch pointers that go with iAuthorID and are passed together to
        ' Trie.i_GetTriePositionForInt64; they must always be resized together with iAuthorID.
        Dim iAuthorIDLessPtr() As Integer
        Dim iAuthorIDMorePtr() As Integer
        Dim iAuthorIDPaperCount() As Integer
        ' Sum over papers of 1 divided by the number of distinct author IDs on each paper; for
        ' example, a solo paper plus a three-author paper gives 1.333.
        Dim fAuthorIDPaperFractionalCount() As Double
        Dim sAuthorFirstNameFirst() As String
        Dim sAuthorFirstNameLast() As String
        Dim sAuthorFirstNameOther() As String
        Dim sAuthorFullName() As String
        Dim sAuthorFirstCountry() As String
        Dim sAuthorLastCountry() As String
        Dim sAuthorOtherCountry() As String
        ' For each author this holds the earliest year, the latest year and the largest distinct
        ' year below the latest; the last of these is written as PenultimateYear.
        Dim iAuthorFirstYear() As Integer
        Dim iAuthorLastYear() As Integer
        Dim iAuthorOtherYear() As Integer
        ' Smallest and largest number of distinct author IDs on any of the author's papers,
        ' counting the author.
        Dim iAuthorFewestCoauthors() As Integer
        Dim iAuthorMostCoauthors() As Integer
        ' Record IDs already processed in this run, kept in their own trie so that duplicates
        ' across files and folders are ignored.
        Dim iScopusID() As Long
        Dim iScopusIDLessPtr() As Integer
        Dim iScopusIDMorePtr() As Integer
        ' A negative author ID column means there is nothing to key on; the Integer result stays
        ' at its default of 0.
        If iAuthorIDCol < 0 Then Exit Function

        ' The starting capacity is large so that doubling in SummariseCareers is rarely needed;
        ' the arrays are 0-based, so each one has iAuthorsMax + 1 slots.
        iAuthorsMax = 10000000
        ReDim iAuthorID(iAuthorsMax)
        ReDim iAuthorIDLessPtr(iAuthorsMax)
        ReDim iAuthorIDMorePtr(iAuthorsMax)
        ReDim iAuthorIDPaperCount(iAuthorsMax)
        ReDim fAuthorIDPaperFractionalCount(iAuthorsMax)
        ReDim sAuthorFirstNameFirst(iAuthorsMax)
        ReDim sAuthorFirstNameLast(iAuthorsMax)
        ReDim sAuthorFirstNameOther(iAuthorsMax)
        ReDim sAuthorFullName(iAuthorsMax)
        ReDim sAuthorFirstCountry(iAuthorsMax)
        ReDim sAuthorLastCountry(iAuthorsMax)
        ReDim sAuthorOtherCountry(iAuthorsMax)
        ReDim iAuthorFirstYear(iAuthorsMax)
        ReDim iAuthorLastYear(iAuthorsMax)
        ReDim iAuthorOtherYear(iAuthorsMax)
        ReDim iAuthorFewestCoauthors(iAuthorsMax)
        ReDim iAuthorMostCoauthors(iAuthorsMax)

        ' The record-ID trie starts ten times larger than the author arrays, and it grows by
        ' doubling in SummariseCareers when full.
        iScopusIdMax = 100000000
        ReDim iScopusID(iScopusIdMax)
        ReDim iScopusIDLessPtr(iScopusIdMax)
        ReDim iScopusIDMorePtr(iScopusIdMax)
        Dim sInputScopusFolder As String = modSiteNameExtractionAndSiteADMs.s_FolderOfFile(sInputScopusFile)
        ' This list drives only the all-files branch below, and its pattern requires an underscore
        ' before ScopusResults.txt.
        Dim sScopusResultsFiles As String() = Directory.GetFiles(sInputScopusFolder, "*_ScopusResults.txt")
        ' In folder-tree mode the input path is handed over as the folder to search, and the
        ' recursion uses the looser pattern *ScopusResults.txt.
        If bFolderAndSubfolders Then
            SummariseCareersFolderAndSubfolders(sInputScopusFile, iScopusIDCol, iAuthorIDCol, iAuthorFirstNameCol, _
                                iAuthorFullNameCol, iAuthorAffiliationCountryCol, iDateCol, iQueryCol, bFirstAuthorsOnly, _
                                iAuthorID, iAuthorIDLessPtr, iAuthorIDMorePtr, iAuthorIDCount, iAuthorsMax, iAuthorIDPaperCount, _
                                fAuthorIDPaperFractionalCount, sAuthorFirstNameFirst, sAuthorFirstNameLast, sAuthorFirstNameOther, _
                                sAuthorFullName, sAuthorFirstCountry, sAuthorLastCountry, sAuthorOtherCountry, iAuthorFirstYear, _
                                iAuthorLastYear, iAuthorOtherYear, iAuthorFewestCoauthors, iAuthorMostCoauthors, iScopusID, _
                                iScopusIDLessPtr, iScopusIDMorePtr, iScopusIDCount, iScopusIdMax, frmSearch)
        ElseIf bRepeatForAllFiles Then
            ' Each file's name is put in the caption and DoEvents lets the form repaint before the
            ' file is read; all files add into the same arrays.
            For iFile As Integer = 0 To UBound(sScopusResultsFiles)
                frmSearch.Text = sScopusResultsFiles(iFile)
                Application.DoEvents()
                SummariseCareers(sScopusResultsFiles(iFile), iScopusIDCol, iAuthorIDCol, iAuthorFirstNameCol, _
                                 iAuthorFullNameCol, iAuthorAffiliationCountryCol, iDateCol, iQueryCol, bFirstAuthorsOnly, _
                                 iAuthorID, iAuthorIDLessPtr, iAuthorIDMorePtr, iAuthorIDCount, iAuthorsMax, iAuthorIDPaperCount, _
                                 fAuthorIDPaperFractionalCount, sAuthorFirstNameFirst, sAuthorFirstNameLast, sAuthorFirstNameOther, _
                                 sAuthorFullName, sAuthorFirstCountry, sAuthorLastCountry, sAuthorOtherCountry, iAuthorFirstYear, _
                                 iAuthorLastYear, iAuthorOtherYear, iAuthorFewestCoauthors, iAuthorMostCoauthors, iScopusID, _
                                 iScopusIDLessPtr, iScopusIDMorePtr, iScopusIDCount, iScopusIdMax, frmSearch)
            Next iFile
        Else
            ' Single-file mode reads only the named file.
            frmSearch.Text = sInputScopusFile
            Application.DoEvents()
            SummariseCareers(sInputScopusFile, iScopusIDCol, iAuthorIDCol, iAuthorFirstNameCol, _
                             iAuthorFullNameCol, iAuthorAffiliationCountryCol, iDateCol, iQueryCol, bFirstAuthorsOnly, _
                             iAuthorID, iAuthorIDLessPtr, iAuthorIDMorePtr, iAuthorIDCount, iAuthorsMax, iAuthorIDPaperCount, _
                             fAuthorIDPaperFractionalCount, sAuthorFirstNameFirst, sAuthorFirstNameLast, sAuthorFirstNameOther, _
                             sAuthorFullName, sAuthorFirstCountry, sAuthorLastCountry, sAuthorOtherCountry, iAuthorFirstYear, _
                             iAuthorLastYear, iAuthorOtherYear, iAuthorFewestCoauthors, iAuthorMostCoauthors, iScopusID, _
                             iScopusIDLessPtr, iScopusIDMorePtr, iScopusIDCount, iScopusIdMax, frmSearch)
        End If
        ' Saving happens once, after every selected file has been merged, so the output holds
        ' cumulative totals rather than per-file ones.
        SaveAuthorCareers(iAuthorID, iAuthorIDCount, iAuthorIDPaperCount, fAuthorIDPaperFractionalCount, sAuthorFirstNameFirst, _
                          sAuthorFirstNameLast, sAuthorFirstNameOther, sAuthorFullName, sAuthorFirstCountry, sAuthorLastCountry, _
                          sAuthorOtherCountry, iAuthorFirstYear, iAuthorLastYear, iAuthorOtherYear, iAuthorFewestCoauthors, _
                          iAuthorMostCoauthors, sSaveFile)
        i_CareersSummarise = iAuthorIDCount
    End Function
    ''' <summary>
    ''' Walks a folder tree depth first: it reads this folder's matching files first, then recurses
    ''' into each subfolder, and passes the shared arrays, counts and capacities down by reference
    ''' so that every level adds into the same tables.
    ''' </summary>
    Private Sub SummariseCareersFolderAndSubfolders(ByRef sScopusFolder As String, ByVal iScopusIDCol As Integer, _
            ByVal iAuthorIDCol As Integer, ByVal iAuthorFirstNameCol As Integer, ByVal iAuthorFullNameCol As Integer, _
            ByVal iAuthorAffiliationCountryCol As Integer, ByVal iDateCol As Integer, ByVal iQueryCol As Integer, _
            ByVal bFirstAuthorsOnly As Boolean, ByRef iAuthorID() As Long, ByRef iAuthorIDLessPtr() As Integer, _
            ByRef iAuthorIDMorePtr() As Integer, ByRef iAuthorIDCount As Integer, ByRef iAuthorsMax As Integer, _
            ByRef iAuthorIDPaperCount() As Integer, ByRef fAuthorIDPaperFractionalCount() As Double, _
            ByRef sAuthorFirstNameFirst() As String, ByRef sAuthorFirstNameLast() As String, ByRef sAuthorFirstNameOther() As String, _
            ByRef sAuthorFullName() As String, ByRef sAuthorFirstCountry() As String, ByRef sAuthorLastCountry() As String, _
            ByRef sAuthorOtherCountry() As String, ByRef iAuthorFirstYear() As Integer, ByRef iAuthorLastYear() As Integer, _
            ByRef iAuthorOtherYear() As Integer, ByRef iAuthorFewestCoauthors() As Integer, ByRef iAuthorMostCoauthors() As Integer, _
            ByRef iScopusID() As Long, ByRef iScopusIDLessPtr() As Integer, ByRef iScopusIDMorePtr() As Integer, _
            ByRef iScopusIDCount As Integer, ByRef iScopusIdMax As Integer, ByRef frmSearch As Search)
        ' The pattern here has no underscore, so any file whose name ends in ScopusResults.txt is
        ' read.
        Dim sScopusResultsFiles As String() = Directory.GetFiles(sScopusFolder, "*ScopusResults.txt")
        Dim iFile As Integer
        ' A folder with no matching files is still searched for subfolders but does not add to the
        ' folder counter.
        If UBound(sScopusResultsFiles) >= 0 Then

            For iFile = 0 To UBound(sScopusResultsFiles)
                ' The caption shows the running counts from before this file is read, followed by
                ' the file's name without its path.
                frmSearch.Text = g_CareersFolderCounter & " folders, " & g_CareersFileCounter & " files, " & iAuthorIDCount & " authors: " & _
                                    modBasicFileOperations.s_FileNameOfFile(sScopusResultsFiles(iFile))
                g_CareersFileCounter = g_CareersFileCounter + 1
                Application.DoEvents()
                SummariseCareers(sScopusResultsFiles(iFile), iScopusIDCol, iAuthorIDCol, iAuthorFirstNameCol, _
                                 iAuthorFullNameCol, iAuthorAffiliationCountryCol, iDateCol, iQueryCol, bFirstAuthorsOnly, _
                                 iAuthorID, iAuthorIDLessPtr, iAuthorIDMorePtr, iAuthorIDCount, iAuthorsMax, iAuthorIDPaperCount, _
                                 fAuthorIDPaperFractionalCount, sAuthorFirstNameFirst, sAuthorFirstNameLast, sAuthorFirstNameOther, _
                                 sAuthorFullName, sAuthorFirstCountry, sAuthorLastCountry, sAuthorOtherCountry, iAuthorFirstYear, _
                                 iAuthorLastYear, iAuthorOtherYear, iAuthorFewestCoauthors, iAuthorMostCoauthors, iScopusID, _
                                 iScopusIDLessPtr, iScopusIDMorePtr, iScopusIDCount, iScopusIdMax, frmSearch)
            Next iFile
            g_CareersFolderCounter = g_CareersFolderCounter + 1
        End If
        ' Recursion continues into every subdirectory whether or not this folder had matching
        ' files.
        Dim sScopusSubFolders() As String = Directory.GetDirectories(sScopusFolder, "*.*")
        If UBound(sScopusSubFolders) >= 0 Then
            For iFile = 0 To UBound(sScopusSubFolders)
                SummariseCareersFolderAndSubfolders(sScopusSubFolders(iFile), iScopusIDCol, iAuthorIDCol, _
                         iAuthorFirstNameCol, iAuthorFullNameCol, iAuthorAffiliationCountryCol, iDateCol, iQueryCol, _
                         bFirstAuthorsOnly, iAuthorID, iAuthorIDLessPtr, iAuthorIDMorePtr, iAuthorIDCount, iAuthorsMax, _
                         iAuthorIDPaperCount, fAuthorIDPaperFractionalCount, sAuthorFirstNameFirst, sAuthorFirstNameLast, _
                         sAuthorFirstNameOther, sAuthorFullName, sAuthorFirstCountry, sAuthorLastCountry, sAuthorOtherCountry, _
                         iAuthorFirstYear, iAuthorLastYear, iAuthorOtherYear, iAuthorFewestCoauthors, iAuthorMostCoauthors, _
                         iScopusID, iScopusIDLessPtr, iScopusIDMorePtr, iScopusIDCount, iScopusIdMax, frmSearch)
            Next iFile
        End If
    End Sub
    ''' <summary>
    ''' Reads one tab-delimited file, skipping its first line, and merges every usable record into
    ''' the shared author arrays. A record is skipped if it has too few fields, if its first-name,
    ''' author-ID or country field is empty, if its country, ID and first-name lists differ in
    ''' length, if its record ID is not positive, or if its record ID was already seen. For each
    ''' distinct author ID on a kept record, it updates the paper count, fractional credit, name and
    ''' country history, year range and coauthor range.
    ''' </summary>
    Private Sub SummariseCareers(ByRef sInputScopusFile As String, ByVal iScopusIDCol As Integer, _
            ByVal iAuthorIDCol As Integer, ByVal iAuthorFirstNameCol As Integer, ByVal iAuthorFullNameCol As Integer, _
            ByVal iAuthorAffiliationCountryCol As Integer, ByVal iDateCol As Integer, ByVal iQueryCol As Integer, _
            ByVal bFirstAuthorsOnly As Boolean, ByRef iAuthorID() As Long, ByRef iAuthorIDLessPtr() As Integer, _
            ByRef iAuthorIDMorePtr() As Integer, ByRef iAuthorIDCount As Integer, ByRef iAuthorsMax As Integer, _
            ByRef iAuthorIDPaperCount() As Integer, ByRef fAuthorIDPaperFractionalCount() As Double, _
            ByRef sAuthorFirstNameFirst() As String, ByRef sAuthorFirstNameLast() As String, ByRef sAuthorFirstNameOther() As String, _
            ByRef sAuthorFullName() As String, ByRef sAuthorFirstCountry() As String, ByRef sAuthorLastCountry() As String, _
            ByRef sAuthorOtherCountry() As String, ByRef iAuthorFirstYear() As Integer, ByRef iAuthorLastYear() As Integer, _
            ByRef iAuthorOtherYear() As Integer, ByRef iAuthorFewestCoauthors() As Integer, ByRef iAuthorMostCoauthors() As Integer, _
            ByRef iScopusID() As Long, ByRef iScopusIDLessPtr() As Integer, ByRef iScopusIDMorePtr() As Integer, _
            ByRef iScopusIDCount As Integer, ByRef iScopusIdMax As Integer, ByRef frmSearch As Search)
        Dim iScopusIDPtr As Integer
        Dim sFields() As String
        Dim sAuthorCountries() As String
        Dim sAuthorIDs() As String
        Dim sAuthorFirstNames() As String
        Dim sAuthorFullNames() As String
        Dim iAuthor As Integer
        Dim iScopusIDOfRecord As Long
        Dim iYearSearched As Integer
        Dim iAuthorPtr As Integer
        ' These buffers start with 1001 slots (indexes 0 to 1000) and grow when a record lists
        ' more author IDs.
        Dim iArrayOfAuthorIDs(1000) As Long
        Dim iDate As Integer
        ' Despite its name, this ends up holding the number of distinct author IDs on the current
        ' record, because it starts at 1 for author 0 and adds one for each later author ID that
        ' is not a repeat.
        Dim iFirstNonduplicateAuthor As Integer
        ' Flags whether an author ID already appeared earlier in the same record's list, so each
        ' author is credited once per record.
        Dim bAuthorIdIsDuplicate(1000) As Boolean
        Dim iAuthor2 As Integer
        Dim iLastNonduplicateAuthor As Integer
        ' The Using block closes the reader even if a conversion further down throws.
        Using s_data As StreamReader = New StreamReader(sInputScopusFile)

        Dim sLine As String = s_data.ReadLine()
        ' The first line is read and discarded as a header; an empty file leaves sLine as Nothing,
        ' and the loop is skipped.
        If sLine IsNot Nothing Then sLine = s_data.ReadLine()
        While sLine IsNot Nothing
            'Read data from file to array variables.
            'Then work out what positions in the arrays all the data ought to be.
            sFields = sLine.Split(CType(vbTab, Char))
            ' The length check only uses iQueryCol, so the other column indices are assumed to be
            ' no larger than it.
            If UBound(sFields) >= iQueryCol Then
                If sFields(iAuthorFirstNameCol) <> "" Then
                    If sFields(iAuthorIDCol) <> "" Then
                        ' Records without affiliation countries are dropped entirely, even though
                        ' the author IDs are present.
                        If sFields(iAuthorAffiliationCountryCol) <> "" Then
                            ' The lists are aligned by position, so the author at index i has the
                            ' ID, first name and country at index i in each list.
                            sAuthorCountries = sFields(iAuthorAffiliationCountryCol).Split(CType("|", Char))
                            sAuthorIDs = sFields(iAuthorIDCol).Split(CType("|", Char))
                            sAuthorFirstNames = sFields(iAuthorFirstNameCol).Split(CType("|", Char))
                            sAuthorFullNames = sFields(iAuthorFullNameCol).Split(CType("|", Char))
                            ' Full names are not part of this length check, which is why the full
                            ' name is read further down only when its index exists.
                            If UBound(sAuthorCountries) = UBound(sAuthorIDs) AndAlso _
                                    UBound(sAuthorCountries) = UBound(sAuthorFirstNames) Then
                                Try
                                    ' Drops the first 10 characters and lets Val read the leading
                                    ' digits; a field shorter than 10 characters throws and
                                    ' becomes 0, and a non-numeric remainder also gives 0, and
                                    ' either way the record is skipped.
                                    iScopusIDOfRecord = CLng(Val(sFields(iScopusIDCol).Substring(10)))
                                Catch ex As Exception
                                    iScopusIDOfRecord = 0
                                End Try
                                If iScopusIDOfRecord > 0 Then
                                    ' Doubles the record-ID trie arrays when it is full; Preserve
                                    ' keeps the IDs already stored and their branch pointers.
                                    If iScopusIDCount = iScopusIdMax Then
                                        iScopusIdMax = 2 * iScopusIdMax
                                        ReDim Preserve iScopusID(iScopusIdMax)
                                        ReDim Preserve iScopusIDLessPtr(iScopusIdMax)
                                        ReDim Preserve iScopusIDMorePtr(iScopusIdMax)
                                    End If
                                    ' The trie returns the slot for this ID; the test below treats
                                    ' a slot equal to iScopusIDCount as an ID that has just been
                                    ' added.
                                    iScopusIDPtr = Trie.i_GetTriePositionForInt64(iScopusIDOfRecord, iScopusID, iScopusIDLessPtr, iScopusIDMorePtr, iScopusIDCount, 0)
                                    Try
                                        iYearSearched = CInt(Val(sFields(iQueryCol).Substring(9, 4)))
                                    Catch ex As Exception
                                        iYearSearched = 0
                                    End Try
                                    ' Only a record ID seen for the first time is counted, so the
                                    ' same record in several files or folders credits its authors
                                    ' once.
                                    If iScopusIDPtr = iScopusIDCount Then ' Scopus ID not duplicated.

                                        ' All authors on the record share this one year, taken
                                        ' from the record's date field.
                                        iDate = i_YearofScopusDate(sFields(iDateCol))

                                        ' Grows the author arrays before any of this record's IDs
                                        ' are inserted. For example, with iAuthorsMax 10000000,
                                        ' count 9999995 and six IDs (UBound 5), the test 9999995
                                        ' >= 9999995 doubles every array to 20000000.
                                        If iAuthorIDCount >= (iAuthorsMax - UBound(sAuthorIDs)) Then 'Make sure arrays large enough
                                            iAuthorsMax = 2 * iAuthorsMax
                                            ReDim Preserve iAuthorID(iAuthorsMax)
                                            ReDim Preserve iAuthorIDLessPtr(iAuthorsMax)
                                            ReDim Preserve iAuthorIDMorePtr(iAuthorsMax)
                                            ReDim Preserve iAuthorIDPaperCount(iAuthorsMax)
                                            ReDim Preserve fAuthorIDPaperFractionalCount(iAuthorsMax)
                                            ReDim Preserve sAuthorFirstNameFirst(iAuthorsMax)
                                            ReDim Preserve sAuthorFirstNameLast(iAuthorsMax)
                                            ReDim Preserve sAuthorFirstNameOther(iAuthorsMax)
                                            ReDim Preserve sAuthorFullName(iAuthorsMax)
                                            ReDim Preserve sAuthorFirstCountry(iAuthorsMax)
                                            ReDim Preserve sAuthorLastCountry(iAuthorsMax)
                                            ReDim Preserve sAuthorOtherCountry(iAuthorsMax)
                                            ReDim Preserve iAuthorFewestCoauthors(iAuthorsMax)
                                            ReDim Preserve iAuthorMostCoauthors(iAuthorsMax)
                                            ReDim Preserve iAuthorFirstYear(iAuthorsMax)
                                            ReDim Preserve iAuthorLastYear(iAuthorsMax)
                                            ReDim Preserve iAuthorOtherYear(iAuthorsMax)
                                        End If

                                        ' The scratch buffers are resized without Preserve because
                                        ' they are fully rewritten for each record.
                                        If UBound(sAuthorIDs) > UBound(iArrayOfAuthorIDs) Then
                                            ReDim iArrayOfAuthorIDs(UBound(sAuthorIDs))
                                            ReDim bAuthorIdIsDuplicate(UBound(sAuthorIDs))
                                        End If
                                        ' Val turns a non-numeric author ID into 0, so all such
                                        ' entries share the single author ID 0.
                                        For iAuthor = 0 To UBound(sAuthorIDs)
                                            iArrayOfAuthorIDs(iAuthor) = CLng(Val(sAuthorIDs(iAuthor)))
                                        Next iAuthor

                                        ' Author 0 is always counted as distinct. For IDs 5|7|5|9,
                                        ' index 2 is flagged as a repeat, and this counter ends at
                                        ' 3.
                                        iFirstNonduplicateAuthor = 1
                                        'Establish duplicate author IDs, not just authors from this country
                                        bAuthorIdIsDuplicate(0) = False 'i.e. First one not a duplicate
                                        ' Each ID is compared with every earlier ID on the same
                                        ' record, so the work is quadratic in the length of the
                                        ' author list.
                                        For iAuthor = 1 To UBound(sAuthorIDs)
                                            bAuthorIdIsDuplicate(iAuthor) = False
                                            For iAuthor2 = 0 To iAuthor - 1
                                                If iArrayOfAuthorIDs(iAuthor) = iArrayOfAuthorIDs(iAuthor2) Then
                                                    bAuthorIdIsDuplicate(iAuthor) = True
                                                    Exit For
                                                End If
                                            Next iAuthor2
                                            If bAuthorIdIsDuplicate(iAuthor) = False Then iFirstNonduplicateAuthor = iFirstNonduplicateAuthor + 1
                                        Next iAuthor

                                        ' In first-author mode only index 0 is credited, but its
                                        ' fractional credit is still divided by the full distinct
                                        ' count found above.
                                        If bFirstAuthorsOnly Then
                                            iLastNonduplicateAuthor = 0
                                        Else
                                            iLastNonduplicateAuthor = UBound(sAuthorIDs)
                                        End If

                                        For iAuthor = 0 To iLastNonduplicateAuthor
                                            ' AuthorID
                                            If bAuthorIdIsDuplicate(iAuthor) = False Then

                                                'This Author has not previously appeared in this Scopus record.

                                                iAuthorPtr = Trie.i_GetTriePositionForInt64(iArrayOfAuthorIDs(iAuthor), iAuthorID, iAuthorIDLessPtr, iAuthorIDMorePtr, iAuthorIDCount, 0)

                                                ' The paper count is updated first because the
                                                ' branches below use it to tell a first paper (1), a
                                                ' second paper (2) and any later paper apart.
                                                iAuthorIDPaperCount(iAuthorPtr) += 1
                                                ' Each distinct author gets an equal share; with IDs
                                                ' 5|7|5|9, authors 5, 7 and 9 each gain 1/3.
                                                fAuthorIDPaperFractionalCount(iAuthorPtr) += (1 / iFirstNonduplicateAuthor)

                                                ' The first paper's first name and full name are
                                                ' kept permanently; the full name is set only here,
                                                ' and only when the full-name list reaches this
                                                ' index.
                                                If iAuthorIDPaperCount(iAuthorPtr) = 1 Then
                                                    sAuthorFirstNameFirst(iAuthorPtr) = sAuthorFirstNames(iAuthor)
                                                    If iAuthor <= UBound(sAuthorFullNames) Then sAuthorFullName(iAuthorPtr) = sAuthorFullNames(iAuthor)
                                                ElseIf iAuthorIDPaperCount(iAuthorPtr) = 2 Then
                                                    sAuthorFirstNameLast(iAuthorPtr) = sAuthorFirstNames(iAuthor)
                                                Else
                                                    ' From the third paper on, a change of name moves
                                                    ' the previous last name into the Others list before
                                                    ' replacing it. For example, names A, B, C give
                                                    ' First A, Last B, then Others "|B" and Last C; a
                                                    ' fourth paper named A only sets Last to A, because
                                                    ' it matches First.
                                                    If sAuthorFirstNameLast(iAuthorPtr) <> sAuthorFirstNames(iAuthor) Then
                                                        ' The previous last name is appended only if it
                                                        ' differs from First, the new name differs from
                                                        ' First, and the Others list does not already
                                                        ' contain it as a substring.
                                                        If sAuthorFirstNameFirst(iAuthorPtr) <> sAuthorFirstNameLast(iAuthorPtr) _
                                                                    AndAlso sAuthorFirstNameFirst(iAuthorPtr) <> sAuthorFirstNames(iAuthor) _
                                                                    AndAlso (sAuthorFirstNameOther(iAuthorPtr) = "" OrElse sAuthorFirstNameOther(iAuthorPtr).IndexOf(sAuthorFirstNameLast(iAuthorPtr)) < 0) Then
                                                            ' Each entry is added with a leading pipe;
                                                            ' SaveAuthorCareers trims pipes from the ends of the
                                                            ' name list when writing it.
                                                            sAuthorFirstNameOther(iAuthorPtr) &= "|" & sAuthorFirstNameLast(iAuthorPtr)
                                                        End If
                                                        sAuthorFirstNameLast(iAuthorPtr) = sAuthorFirstNames(iAuthor)
                                                    End If
                                                End If
                                                ' Countries follow the same first/last/others rules
                                                ' as first names; the Others country list is written
                                                ' without trimming, so its leading pipe stays in the
                                                ' output.
                                                If iAuthorIDPaperCount(iAuthorPtr) = 1 Then
                                                    sAuthorFirstCountry(iAuthorPtr) = sAuthorCountries(iAuthor)
                                                ElseIf iAuthorIDPaperCount(iAuthorPtr) = 2 Then
                                                    sAuthorLastCountry(iAuthorPtr) = sAuthorCountries(iAuthor)
                                                Else
                                                    If sAuthorLastCountry(iAuthorPtr) <> sAuthorCountries(iAuthor) Then
                                                        If sAuthorFirstCountry(iAuthorPtr) <> sAuthorLastCountry(iAuthorPtr) _
                                                                    AndAlso sAuthorFirstCountry(iAuthorPtr) <> sAuthorCountries(iAuthor) _
                                                                    AndAlso (sAuthorOtherCountry(iAuthorPtr) = "" OrElse sAuthorOtherCountry(iAuthorPtr).IndexOf(sAuthorLastCountry(iAuthorPtr)) < 0) Then
                                                            sAuthorOtherCountry(iAuthorPtr) &= "|" & sAuthorLastCountry(iAuthorPtr)
                                                        End If
                                                        sAuthorLastCountry(iAuthorPtr) = sAuthorCountries(iAuthor)
                                                    End If
                                                End If

                                                ' The first paper sets both ends of the year range
                                                ' to its year; the penultimate year stays at the
                                                ' array default of 0 until another distinct year is
                                                ' seen.
                                                If iAuthorIDPaperCount(iAuthorPtr) = 1 Then
                                                    iAuthorFirstYear(iAuthorPtr) = iDate
                                                    iAuthorLastYear(iAuthorPtr) = iDate
                                                Else
                                                    ' A year equal to the current first or last year
                                                    ' changes nothing. For years 2010, 2015, 2012 in
                                                    ' that order: after 2015, First is 2010, Last 2015
                                                    ' and Other 2010; then 2012 lies between Other and
                                                    ' Last, so Other becomes 2012.
                                                    If iAuthorFirstYear(iAuthorPtr) <> iDate AndAlso iAuthorLastYear(iAuthorPtr) <> iDate Then
                                                        ' When the range extends earlier, the old first year
                                                        ' moves into Other only if it exceeds Other and lies
                                                        ' below Last.
                                                        If iDate < iAuthorFirstYear(iAuthorPtr) Then
                                                            If iAuthorFirstYear(iAuthorPtr) > iAuthorOtherYear(iAuthorPtr) _
                                                                    AndAlso iAuthorFirstYear(iAuthorPtr) < iAuthorLastYear(iAuthorPtr) Then iAuthorOtherYear(iAuthorPtr) = iAuthorFirstYear(iAuthorPtr)
                                                            iAuthorFirstYear(iAuthorPtr) = iDate
                                                        End If
                                                        ' When the range extends later, the old last year
                                                        ' becomes Other if it is larger, because it is now
                                                        ' the year just below the new last year.
                                                        If iDate > iAuthorLastYear(iAuthorPtr) Then
                                                            If iAuthorLastYear(iAuthorPtr) > iAuthorOtherYear(iAuthorPtr) Then iAuthorOtherYear(iAuthorPtr) = iAuthorLastYear(iAuthorPtr)
                                                            iAuthorLastYear(iAuthorPtr) = iDate
                                                        End If
                                                        ' A year falling strictly between Other and Last
                                                        ' becomes the new penultimate year.
                                                        If iDate > iAuthorOtherYear(iAuthorPtr) AndAlso iDate < iAuthorLastYear(iAuthorPtr) _
                                                                Then iAuthorOtherYear(iAuthorPtr) = iDate
                                                    End If
                                                End If

                                                ' The coauthor range uses the distinct author count
                                                ' of each record, which includes the author.
                                                If iAuthorIDPaperCount(iAuthorPtr) = 1 Then
                                                    iAuthorFewestCoauthors(iAuthorPtr) = iFirstNonduplicateAuthor
                                                    iAuthorMostCoauthors(iAuthorPtr) = iFirstNonduplicateAuthor
                                                Else
                                                    If iFirstNonduplicateAuthor < iAuthorFewestCoauthors(iAuthorPtr) Then _
                                                                iAuthorFewestCoauthors(iAuthorPtr) = iFirstNonduplicateAuthor
                                                    If iFirstNonduplicateAuthor > iAuthorMostCoauthors(iAuthorPtr) Then _
                                                                iAuthorMostCoauthors(iAuthorPtr) = iFirstNonduplicateAuthor
                                                End If
                                            End If
                                        Next iAuthor
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' The next line is read at the end of the loop so that every rejected record still
            ' moves the reader forward.
            sLine = s_data.ReadLine()
        End While
        End Using
    End Sub
    ''' <summary>
    ''' Writes a header and then one tab-separated row per author; it must run after all reading,
    ''' because it uses iAuthorIDCount as the last filled slot.
    ''' </summary>
    Private Sub SaveAuthorCareers(ByRef iAuthorID() As Long, ByRef iAuthorIDCount As Integer, _
            ByRef iAuthorIDPaperCount() As Integer, ByRef fAuthorIDPaperFractionalCount() As Double, _
            ByRef sAuthorFirstNameFirst() As String, ByRef sAuthorFirstNameLast() As String, _
            ByRef sAuthorFirstNameOther() As String, ByRef sAuthorFullName() As String, _
            ByRef sAuthorFirstCountry() As String, ByRef sAuthorLastCountry() As String, _
            ByRef sAuthorOtherCountry() As String, ByRef iAuthorFirstYear() As Integer, _
            ByRef iAuthorLastYear() As Integer, ByRef iAuthorOtherYear() As Integer, _
            ByRef iAuthorFewestCoauthors() As Integer, ByRef iAuthorMostCoauthors() As Integer, _
            ByRef sSaveFile As String)
        Dim iAuthor As Integer
        ' The StreamWriter creates or overwrites sSaveFile.
        Dim s_data As StreamWriter = New StreamWriter(sSaveFile)
        ' These 15 header names must stay in the same order as the values in the row written
        ' below.
        s_data.WriteLine("AuthorID" & vbTab & "Papers" & vbTab & "FractionalCount" & vbTab & "FirstNameFirst" & vbTab _
            & "FirstNameLast" & vbTab & "FirstNameOthers" & vbTab & "FullName" & vbTab & "FirstCountry" & vbTab _
            & "LastCountry" & vbTab & "OtherCountries" & vbTab & "FirstYear" & vbTab & "LastYear" & vbTab _
            & "PenultimateYear" & vbTab & "FewestCoauthors" & vbTab & "MostCoauthors")
        ' Rows run from index 1 up to the count, so array slot 0 is never written.
        For iAuthor = 1 To iAuthorIDCount
            ' The two Others fields are set to empty strings here, since an author with no entry
            ' still holds Nothing and the name list has Trim called on it.
            If sAuthorFirstNameOther(iAuthor) Is Nothing Then sAuthorFirstNameOther(iAuthor) = ""
            If sAuthorOtherCountry(iAuthor) Is Nothing Then sAuthorOtherCountry(iAuthor) = ""
            ' The fractional count is written with three decimals, so 1/3 + 1/2 is written as
            ' 0.833; other fields left as Nothing are written as empty by the & operator.
            s_data.WriteLine(iAuthorID(iAuthor) & vbTab & iAuthorIDPaperCount(iAuthor) & vbTab _
                    & Format(fAuthorIDPaperFractionalCount(iAuthor), "0.000") & vbTab & sAuthorFirstNameFirst(iAuthor) _
                    & vbTab & sAuthorFirstNameLast(iAuthor) & vbTab & sAuthorFirstNameOther(iAuthor).Trim(CType("|", _
                            Char)) & vbTab & sAuthorFullName(iAuthor) & vbTab & sAuthorFirstCountry(iAuthor) & vbTab & _
                      sAuthorLastCountry(iAuthor) & vbTab & sAuthorOtherCountry(iAuthor) & vbTab & iAuthorFirstYear(iAuthor) _
                        & vbTab & iAuthorLastYear(iAuthor) & vbTab & iAuthorOtherYear(iAuthor) & vbTab & iAuthorFewestCoauthors(iAuthor) _
                        & vbTab & iAuthorMostCoauthors(iAuthor))

        Next iAuthor
        s_data.Close()
    End Sub

    ''' <summary>
    ''' Collects, for each author ID in one file, the affiliation names seen for it, using the same
    ''' trie layout as the career arrays plus a parallel string array; its column positions come
    ''' from the module-level igScopusApi column indices, not from parameters.
    ''' </summary>
    Private Sub CareersListAffiliationsInFile(ByRef sScopusFile As String, ByRef iAuthorID() As Long, _
            ByRef iAuthorIDLessPtr() As Integer, ByRef iAuthorIDMorePtr() As Integer, _
            ByRef iAuthorIDCount As Integer, ByRef iAuthorsMax As Integer, _
            ByRef sAuthorAffiliations() As String)
        Dim sFields() As String
        Dim iAuthorPtr As Integer
        Dim iAuthorIDOfRecord As Long
        Dim sAuthorIDs() As String
        Dim sAffiliations() As String
        Dim iAuthor As Integer
        ' The first line is read and discarded as a header, in the same way as in
        ' SummariseCareers.
        Dim s_data As StreamReader = New StreamReader(sScopusFile)

        Dim sLine As String = s_data.ReadLine()
        If sLine IsNot Nothing Then sLine = s_data.ReadLine()
        While sLine IsNot Nothing
            'Read data from file to array variables.
            'Then work out what positions in the arrays all the data ought to be.
            sFields = sLine.Split(CType(vbTab, Char))
            ' Rows are kept only if they reach the affiliation-names column and have a value in
            ' it.
            If UBound(sFields) >= igScopusApiAffiliationNamesCol _
                  AndAlso sFields(igScopusApiAffiliationNamesCol) <> "" Then
                If sFields(igScopusApiAuthorIdsCol) <> "" Then
                    sAuthorIDs = sFields(igScopusApiAuthorIdsCol).Split(CType("|", Char))
                    sAffiliations = sFields(igScopusApiAffiliationNamesCol).Split(CType("|", Char))
                    ' IDs and affiliations are paired by position, so rows whose lists differ in
                    ' length are skipped whole.
                    If UBound(sAuthorIDs) = UBound(sAffiliations) Then
                        ' Grows the arrays when the current count plus every ID in this row would
                        ' reach the capacity, before any insertion; the affiliation array is
                        ' resized along with the trie arrays.
                        If iAuthorIDCount + UBound(sAuthorIDs) + 1 >= iAuthorsMax Then
                            iAuthorsMax = 2 * iAuthorsMax
                            ReDim Preserve iAuthorID(iAuthorsMax)
                            ReDim Preserve iAuthorIDLessPtr(iAuthorsMax)
                            ReDim Preserve iAuthorIDMorePtr(iAuthorsMax)
                            ReDim Preserve sAuthorAffiliations(iAuthorsMax)
                        End If
                        For iAuthor = 0 To UBound(sAuthorIDs)
                            ' Empty IDs and affiliations given as empty or "NA" are skipped, one
                            ' author at a time, leaving the rest of the row in use.
                            If sAuthorIDs(iAuthor) <> "" AndAlso _
                                        sAffiliations(iAuthor) <> "" AndAlso sAffiliations(iAuthor) <> "NA" Then

                                ' Val gives 0 for an ID with no leading digits, and that ID is
                                ' then stored under key 0.
                                iAuthorIDOfRecord = CLng(Val(sAuthorIDs(iAuthor)))
                                ' Inserts the ID if it is new, or finds its existing slot, so one
                                ' author's affiliations from many rows gather in one place.
                                iAuthorPtr = Trie.i_GetTriePositionForInt64(iAuthorIDOfRecord, iAuthorID, iAuthorIDLessPtr, iAuthorIDMorePtr, iAuthorIDCount, 0)
                                ' The affiliation and a pipe separator are passed to
                                ' AddRecordToListIfNotIn together with the author's slot in
                                ' sAuthorAffiliations, which is passed by reference.
                                AddRecordToListIfNotIn(sAuthorAffiliations(iAuthorPtr), sAffiliations(iAuthor), "|")
                            End If
                        Next iAuthor
                    End If
                End If
            End If
            sLine = s_data.ReadLine()
        End While
        s_data.Close()
    End Sub
    ''' <summary>
    ''' Returns the total of the values returned by the per-file routine for each file processed;
    ''' bFirstAuthorsOnly and the column indices are passed through to it unchanged.
    ''' </summary>
    Public Function i_ListAuthorsAndFractionalContributionsByAuthorIdFolder(ByRef sInputScopusFile As String, _
        ByVal bFirstAuthorsOnly As Boolean, ByVal bRepeatForAllFiles As Boolean, ByVal iScopusIDCol As Integer, _
        ByVal iAuthorIDCol As Integer, ByVal iAuthorFirstNameCol As Integer, ByVal iAuthorLastNameCol As Integer, _
        ByVal iAuthorAffiliationNameCol As Integer, ByVal iAuthorAffiliationCountryCol As Integer, ByVal iScoreCol As Integer, _
        ByVal iAdditionalAuthorsCol As Integer, ByVal iQueryCol As Integer, ByRef frmSearch As Search) As Integer
        If bRepeatForAllFiles Then
            ' In all-files mode the folder of the given file is searched with the module-level
            ' file pattern, and the given file is processed only if it matches that pattern.
            Dim sInputScopusFiles As String() = Directory.GetFiles(modSiteNameExtractionAndSiteADMs.s_FolderOfFile(sInputScopusFile), sgScopusApiFilenamePattern)
            Dim iFile As Integer
            For iFile = 0 To UBound(sInputScopusFiles)
                ' The return value starts at the Integer default of 0, and each file's result is
                ' added to it.
                i_ListAuthorsAndFractionalContributionsByAuthorIdFolder = i_ListAuthorsAndFractionalContributionsByAuthorIdFolder + _
                    i_ListAuthorsAndFractionalContributionsByAuthorIdFile(sInputScopusFiles(iFile), bFirstAuthorsOnly, iScopusIDCol, _
                             iAuthorIDCol, iAuthorFirstNameCol, iAuthorLastNameCol, iAuthorAffiliationNameCol, iAuthorAffiliationCountryCol, _
                             iScoreCol, iAdditionalAuthorsCol, iQueryCol)
                ' Called after each file to refresh the form, using the loop position within the
                ' file list.
                modBasicFileOperations.LookBusyDoingArray(iFile, sInputScopusFiles, frmSearch)
            Next iFile
        Else
            ' In single-file mode only the given file is processed, and its result is returned as
            ' is.
            i_ListAuthorsAndFractionalContributionsByAuthorIdFolder = i_ListAuthorsAndFractionalContributionsByAuthorIdFolder + _
                i_ListAuthorsAndFractionalContributionsByAuthorIdFile(sInputScopusFile, bFirstAuthorsOnly, iScopusIDCol, _
                             iAuthorIDCol, iAuthorFirstNameCol, iAuthorLastNameCol, iAuthorAffiliationNameCol, iAuthorAffiliationCountryCol, _
                             iScoreCol, iAdditionalAuthorsCol, iQueryCol)
        End If
    End Function
End Module
