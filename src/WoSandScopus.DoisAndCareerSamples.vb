' Turns tab-separated bibliographic exports, DOI lists and author career tables into tallies and
' author lists, using the Trie helpers to map each query string, DOI prefix, DOI or author ID to a
' 1-based slot in parallel arrays. The counting routines read their input once and then write one
' output row per slot, from 1 up to the trie count. DOI listing walks a folder tree recursively
' and shares one trie across every file, so each cleaned DOI is written only the first time it is
' met. The author sample routine must read the careers file first, because that read builds the
' author ID trie. The field and affiliation reads then only look IDs up in that trie, so all their
' arrays line up by slot before the filtered results and an About file are saved.
Partial Module WoSandScopus

    ''' <summary>
    ''' Cross-tabulates rows of a Scopus export by the text in the query column and the year from
    ''' the date column, and writes a grid of queries against years from 2010. A row is used only if
    ''' it reaches the query column. A row whose year is missing or outside 2010 to 2030 still adds
    ''' its query to the trie, so that query appears in the output with zero counts.
    ''' </summary>
    Public Sub CountScopusArticlesByQueryAndYear(ByRef sScopusFile As String, ByVal iDateCol As Int32, ByVal iQueryCol As Int32, ByRef sSaveFile As String)

        Dim i, ii, iLine, iQuery As Int32
        ' Rows for new queries are added 200 at a time whenever the trie reaches the current
        ' capacity.
        Dim iBlock As Int32 = 200
        Dim iMax As Int32 = iBlock
        Dim sQuery(iMax) As String
        Dim iLesser(iMax), iMore(iMax) As Int32
        Dim iQueryCountsTree As Int32
        Dim iYear As Int32
        Dim iYearStart As Int32 = 2010

        ' Year columns are offsets from iYearStart, so iYearMax 20 gives 21 columns, 2010 to 2030;
        ' a 2015 date lands in column 5.
        Dim iYearMax As Int32 = 20
        Dim iQueryCount(iMax, iYearMax) As Int32
        Dim iYearMaxTree As Int32
        ' Highest year offset actually counted; output columns stop here, so empty trailing years
        ' are not written.
        Dim iYearMaxHere As Int32

        Dim srScopus As New System.IO.StreamReader(sScopusFile)
        Dim sLine As String
        Dim sField() As String

        sLine = srScopus.ReadLine
        ' The first line is a header and is discarded.
        If Not sLine Is Nothing Then sLine = srScopus.ReadLine

        Do While Not sLine Is Nothing
            ' Rows too short to reach the query column are ignored entirely.
            sField = sLine.Split(vbTab)
            If UBound(sField) >= iQueryCol Then
                ' Growth happens before the insert, while the count still equals the last index,
                ' so a new query's slot at iQueryCountsTree + 1 stays in bounds.
                If iQueryCountsTree = iMax Then
                    iMax = iMax + iBlock
                    ReDim Preserve sQuery(iMax), iLesser(iMax), iMore(iMax)
                    ' ReDim Preserve can only resize the last dimension of a two-dimensional
                    ' array, so the count grid is copied row by row into a larger one instead.
                    Dim iNewQueryCount(iMax, iYearMax) As Int32
                    For i = 0 To iQueryCountsTree
                        For ii = 0 To iYearMax
                            iNewQueryCount(i, ii) = iQueryCount(i, ii)
                        Next
                    Next
                    iQueryCount = iNewQueryCount
                End If
                ' Insert mode returns the existing slot for a known query, or a new slot with
                ' iQueryCountsTree raised by one.
                iQuery = Trie.i_GetTriePositionForString(sField(iQueryCol), sQuery, iLesser, iMore, iQueryCountsTree, False)
                iYear = -1
                ' The year is shifted by 2010; a missing date column leaves -1, which the range
                ' check below rejects.
                If UBound(sField) >= iDateCol Then iYear = i_YearofScopusDate(sField(iDateCol)) - iYearStart
                If iYear >= 0 AndAlso iYear <= iYearMax Then
                    iQueryCount(iQuery, iYear) += 1
                    If iYear > iYearMaxHere Then iYearMaxHere = iYear
                End If
            End If
            sLine = srScopus.ReadLine
        Loop
        srScopus.Close()

        Dim swSave As New System.IO.StreamWriter(sSaveFile)
        swSave.Write("Query\Year")
        For iYear = 0 To iYearMaxHere
            swSave.Write(vbTab & CStr(iYearStart + iYear))
        Next
        swSave.WriteLine()
        ' Slots start at 1, so slot 0 is never written.
        For iQuery = 1 To iQueryCountsTree
            swSave.Write(sQuery(iQuery))
            For iYear = 0 To iYearMaxHere
                swSave.Write(vbTab & CStr(iQueryCount(iQuery, iYear)))
            Next
            swSave.WriteLine()
        Next

        swSave.Close()

    End Sub

    ''' <summary>
    ''' Counts lines of a DOI list by the part that s_TextAtStart returns for "/", then writes each
    ''' distinct prefix with its total. There is no header line here: the first line is counted like
    ''' the rest. Lines of four characters or fewer are skipped.
    ''' </summary>
    Public Sub DoiTallyArticlesByPublisher(ByRef sDoiFile As String, ByRef sPublisherSaveFile As String)

        Dim i, iLine As Int32
        Dim iBlock As Int32 = 100000
        Dim iMax As Int32 = iBlock
        Dim sPublisher(iMax) As String
        Dim iLesser(iMax), iMore(iMax) As Int32
        Dim iPublisherCountsTree As Int32
        Dim iCount(iMax) As Int32

        Dim srDoi As New System.IO.StreamReader(sDoiFile)
        Dim sLine As String
        sLine = srDoi.ReadLine
        Do While Not sLine Is Nothing
            If sLine.Length > 4 Then
                sLine = s_TextAtStart(sLine, "/")
                If sLine.Length > 0 Then
                    i = Trie.i_GetTriePositionForString(sLine, sPublisher, iLesser, iMore, iPublisherCountsTree, False)
                    iCount(i) += 1 'count articles with this publisher prefix
                End If
            End If
            sLine = srDoi.ReadLine
        Loop
        srDoi.Close()

        Dim swSave As New System.IO.StreamWriter(sPublisherSaveFile)
        swSave.WriteLine("Publisher" & vbTab & "Articles")
        ' Slots 1 to iPublisherCountsTree hold each distinct prefix exactly once, with its count
        ' at the same index.
        For i = 1 To iPublisherCountsTree
            swSave.WriteLine(sPublisher(i) & vbTab & CStr(iCount(i)))
        Next

        swSave.Close()

    End Sub

    ''' <summary>
    ''' Writes every distinct DOI found in matching files under sFolder and all its subfolders to
    ''' sSaveFile, one per line in order of first sight, and returns how many were found. The trie
    ''' arrays are created here once and passed ByRef through the recursion, so duplicates are
    ''' recognised across files and folders, not only within one file.
    ''' </summary>
    Public Function i_DoiListUniqueDoisInFolderAndSubfolders(ByRef sFolder As String, ByRef sFilenamePattern As String, ByVal iDoiCol As Int32, ByRef sSaveFile As String, ByRef frmSearch As Search) As Int32
        ' Starting capacity; DoiListUniqueDoisInFile doubles it when full, and the ByRef maximum
        ' keeps every level of the recursion on the grown arrays.
        Dim iMax As Int32 = 3000000 'initialize arrays with this size
        Dim sDoi(iMax) As String
        Dim iDoiLessPtr(iMax), iDoiMorePtr(iMax) As Int32
        Dim iDoiCount As Int32 'count of used elements in array
        Dim swOut As New System.IO.StreamWriter(sSaveFile)

        DoiListUniqueDoisInFolderAndSubfolders(sFolder, sFilenamePattern, iDoiCol, sDoi, iDoiLessPtr, iDoiMorePtr, iDoiCount, iMax, swOut, frmSearch)

        swOut.Close()
        Return iDoiCount

    End Function

    ''' <summary>
    ''' Processes the matching files in this folder first, then recurses into each subfolder, depth
    ''' first.
    ''' </summary>
    Private Sub DoiListUniqueDoisInFolderAndSubfolders(ByRef sFolder As String, ByRef sFilenamePattern As String, ByVal iDoiCol As Int32, ByRef sDoi() As String, ByRef iDoiLessPtr() As Int32, ByRef iDoiMorePtr() As Int32, ByRef iDoiCount As Int32, ByRef iDoiMax As Int32, ByRef swOut As System.IO.StreamWriter, ByRef frmSearch As Search)

        Dim sStatus As String
        Dim i As Int32

        Dim sFile() As String = System.IO.Directory.GetFiles(sFolder, sFilenamePattern)
        For i = 0 To UBound(sFile)
            DoiListUniqueDoisInFile(sFile(i), iDoiCol, sDoi, iDoiLessPtr, iDoiMorePtr, iDoiCount, iDoiMax, swOut)
            ' Status shows the running distinct DOI total followed by the file just finished.
            sStatus = CStr(iDoiCount) & " " & sFile(i)
            LookBusyAgain(sStatus, frmSearch, 0, 0)
        Next

        Dim sSubfolders() As String = System.IO.Directory.GetDirectories(sFolder)
        For i = 0 To UBound(sSubfolders)
            DoiListUniqueDoisInFolderAndSubfolders(sSubfolders(i), sFilenamePattern, iDoiCol, sDoi, iDoiLessPtr, iDoiMorePtr, iDoiCount, iDoiMax, swOut, frmSearch)
        Next

    End Sub

    ''' <summary>
    ''' Skips the header line, takes the DOI column of each row whose value is longer than five
    ''' characters, cleans it with s_CleanDoi and inserts it into the shared trie. A DOI is new
    ''' exactly when the insert raised iDoiCount, so the comparison with iOldDoiCount decides
    ''' whether to write it; e.g., a count of 10 before and 11 after means a first sighting.
    ''' </summary>
    Private Sub DoiListUniqueDoisInFile(ByRef sFile As String, ByVal iDoiCol As Int32, ByRef sDoi() As String, ByRef iDoiLessPtr() As Int32, ByRef iDoiMorePtr() As Int32, ByRef iDoiCount As Int32, ByRef iDoiMax As Int32, ByRef swOut As System.IO.StreamWriter)
        'Add any unique DOIs in file to list, save new DOIs

        Dim sLine As String
        Dim sField() As String
        Dim i, iOldDoiCount As Int32

        Dim sr As New System.IO.StreamReader(sFile)

        iOldDoiCount = iDoiCount

        sLine = sr.ReadLine
        If Not sLine Is Nothing Then sLine = sr.ReadLine

        Do While Not sLine Is Nothing
            sField = sLine.Split(vbTab)
            If UBound(sField) >= iDoiCol Then
                If sField(iDoiCol).Length > 5 Then
                    sField(iDoiCol) = s_CleanDoi(sField(iDoiCol))
                    ' Doubling before the insert leaves room for slot iDoiCount + 1; e.g., 3000000
                    ' becomes 6000000.
                    If iDoiCount = iDoiMax Then
                        iDoiMax = iDoiMax * 2
                        ReDim Preserve sDoi(iDoiMax), iDoiLessPtr(iDoiMax), iDoiMorePtr(iDoiMax)
                    End If
                    i = Trie.i_GetTriePositionForString(sField(iDoiCol), sDoi, iDoiLessPtr, iDoiMorePtr, iDoiCount, False)
                    If iOldDoiCount < iDoiCount Then
                        swOut.WriteLine(sField(iDoiCol))
                        ' Resync so the next row is compared against the updated count.
                        iOldDoiCount = iDoiCount
                    End If
                End If
            End If
            sLine = sr.ReadLine
        Loop

        sr.Close()

    End Sub

    Public Sub CareersCreateAuthorSamplesFromCareersFiles(ByRef sCareersFile As String, ByRef sAuthorFieldsFile As String, ByRef sAuthorAffiliationsFile As String, ByVal iAffiliationsMax As Int32, ByVal iCountriesMax As Int32, ByVal iPublicationsMin As Int32, ByVal iPublicationsMax As Int32, ByVal iPublicationYearEarliestStart As Int32, ByVal iPublicationYearEarliestEnd As Int32, ByVal bNameAndAffiliationCombinationUnique As Boolean, ByVal bSingleMainField As Boolean, ByVal bSingleName As Boolean, ByRef sCountryList As String, ByRef sResultsFile As String, ByRef frmSearch As Search)
        'create random sample of authors from given set of authors, with given max of 1 or 3 affiliations per author
        'results file contains list of authors in random order for proportional stratified sampling by main field
        'select one person from top of each main field in results list, and repeat until wanted sample size reached
        '(not possible to do that in code, because results file for proportional stratified sampling must have an author name in each main field)
        '20150316 amended to exclude all authors with no main field

        'read careers file into arrays
        Dim iAuthorMax As Int32 = 40000000 'initialize arrays with this size
        Dim iAuthorId(iAuthorMax) As Int64 ' to allow for up to 2099999900 (i.e., ID range for USA MAG data
        Dim iAuthorIdLessPtr(iAuthorMax), iAuthorIdMorePtr(iAuthorMax) As Int32
        Dim iAuthorIdCount As Int32 'count of elements in array
        Dim sAuthorName(iAuthorMax) As String
        Dim iAuthorPapers(iAuthorMax) As Int32
        Dim iAuthorFirstYear(iAuthorMax) As Int32
        Dim iAuthorLastYear(iAuthorMax) As Int32
        Dim sAuthorLastCountry(iAuthorMax) As String
        ' Only authors passing every careers filter enter the trie; the fields and affiliations
        ' reads below ignore any ID not found here.
        ReadCareersFileWithRestrictions(sCareersFile, iPublicationsMin, iPublicationsMax, iPublicationYearEarliestStart, iPublicationYearEarliestEnd, iCountriesMax, sCountryList, bSingleName, iAuthorId, iAuthorIdLessPtr, iAuthorIdMorePtr, iAuthorIdCount, iAuthorMax, sAuthorName, iAuthorPapers, iAuthorFirstYear, iAuthorLastYear, sAuthorLastCountry, frmSearch)

        'read author fields file into arrays
        Dim iFields(2, iAuthorIdCount) As Int32
        ' Three field slots per author, indexed by the same trie slot; sized only now so that
        ' iAuthorIdCount is final.
        Dim frProportions(2, iAuthorIdCount) As Double
        ReadAuthorFieldsFileWithRestrictions(sAuthorFieldsFile, bSingleMainField, iAuthorId, iAuthorIdLessPtr, iAuthorIdMorePtr, iAuthorIdCount, iFields, frProportions, frmSearch)

        'read author affiliations file into array
        Dim sAffiliations(iAuthorIdCount) As String
        ReadAuthorAffiliationsFileWithRestrictions(sAuthorAffiliationsFile, iAffiliationsMax, iAuthorId, iAuthorIdLessPtr, iAuthorIdMorePtr, iAuthorIdCount, sAffiliations, frmSearch)

        ' create array - true if this is the second or additional occurrence of same name and affiliation
        Dim bDuplicateNameAffil(iAuthorIdCount) As Boolean
        ' Every author whose name and affiliation string equals another author's is flagged,
        ' including the first of each group.
        Call MarkDuplicateAuthorAffiliationCombinations(sAuthorName, sAffiliations, iAuthorIdCount, bDuplicateNameAffil)
        'save results file
        Dim iSaved As Int32
        ' Nothing tells i_SaveCareersResultsFile not to filter duplicates, so the first results
        ' file keeps them.
        Dim bNone() As Boolean = Nothing
        iSaved = i_SaveCareersResultsFile(iAuthorId, iAuthorIdCount, sAuthorName, iAuthorPapers, iAuthorFirstYear, iAuthorLastYear, sAuthorLastCountry, iFields, frProportions, sAffiliations, bNone, sResultsFile, frmSearch)
        Dim iSavedNoDup As Int32
        ' iSavedNoDup stays 0 when no second file is written, and the About file records that 0.
        If bNameAndAffiliationCombinationUnique Then
            Dim sResultsNodupFile As String = s_FilenameNewEnding(sResultsFile, "Nodup.txt")
            iSavedNoDup = i_SaveCareersResultsFile(iAuthorId, iAuthorIdCount, sAuthorName, iAuthorPapers, iAuthorFirstYear, iAuthorLastYear, sAuthorLastCountry, iFields, frProportions, sAffiliations, bDuplicateNameAffil, sResultsNodupFile, frmSearch)
        End If
        Dim sAbout As String = "CareersFile" & vbTab & sCareersFile _
            & vbCrLf & "AuthorFieldsFile" & vbTab & sAuthorFieldsFile _
            & vbCrLf & "AuthorAffiliationsFile" & vbTab & sAuthorAffiliationsFile _
            & vbCrLf & "AffiliationsMax" & vbTab & CStr(iAffiliationsMax) _
            & vbCrLf & "CountriesMax" & vbTab & CStr(iCountriesMax) _
            & vbCrLf & "PublicationsMin" & vbTab & CStr(iPublicationsMin) _
            & vbCrLf & "PublicationsMax" & vbTab & CStr(iPublicationsMax) _
            & vbCrLf & "PublicationYearEarliestStart" & vbTab & CStr(iPublicationYearEarliestStart) _
            & vbCrLf & "PublicationYearEarliestEnd" & vbTab & CStr(iPublicationYearEarliestEnd) _
            & vbCrLf & "NameAndAffiliationCombinationUnique (i.e., save second copy without duplicates)" & vbTab & CStr(bNameAndAffiliationCombinationUnique) _
            & vbCrLf & "SingleMainField" & vbTab & CStr(bSingleMainField) _
            & vbCrLf & "SingleName" & vbTab & CStr(bSingleName) _
            & vbCrLf & "CountryList" & vbTab & sCountryList _
            & vbCrLf & "ResultsFile" & vbTab & sResultsFile _
            & vbCrLf & "SavedWithDuplicates" & vbTab & CStr(iSaved) _
            & vbCrLf & "SavedWithoutDuplicates [i.e., excluding authors that have the same name and affiliation as any others in the other list)" & vbTab & CStr(iSavedNoDup)
        ' Written beside the results file with its ending replaced, recording every parameter and
        ' both saved counts.
        SaveTextToFile(sAbout, s_FilenameNewEnding(sResultsFile, "About.txt"), True)

    End Sub

    ''' <summary>
    ''' Builds a name and affiliation string for slots 1 to iAuthorIdCount, sorts an index over
    ''' those strings and compares neighbours in sorted order, so equal strings sit next to each
    ''' other. Both members of each equal neighbouring pair are set True, so every copy in a group
    ''' is flagged; e.g., three authors sharing one string all become True, while a unique string
    ''' stays False.
    ''' </summary>
    Private Sub MarkDuplicateAuthorAffiliationCombinations(ByRef sAuthorName() As String, ByRef sAffiliations() As String, ByRef iAuthorIdCount As Int32, ByRef bDuplicateNameAffil() As Boolean)
        'create array - true if this is the second or additional occurrence of same name and affiliation

        If iAuthorIdCount = 0 Then Exit Sub

        ' A single author has no neighbour to compare with.
        If iAuthorIdCount = 1 Then
            bDuplicateNameAffil(1) = False
        Else
            'create string array with name then affiliation
            Dim sNameAffil(iAuthorIdCount) As String
            Dim iIndex(iAuthorIdCount) As Int32
            Dim i As Int32
            For i = 1 To iAuthorIdCount
                iIndex(i) = i
                ' A space joins the parts, so name "Ann Lee" with affiliation "X" gives "Ann Lee
                ' X".
                sNameAffil(i) = sAuthorName(i) & " " & sAffiliations(i)
            Next

            'sort name,affiliation in both arrays
            Dim jj As Int32 = 1
            ' The comparisons below read sNameAffil through iIndex, relying on the sort to leave
            ' iIndex in string order.
            Sort.QuickSortStringsViaIndex(sNameAffil, iIndex, jj, iAuthorIdCount)
            'compare sorted arrays to find duplicates
            If sNameAffil(iIndex(2)) = sNameAffil(iIndex(1)) Then
                bDuplicateNameAffil(iIndex(1)) = True
            Else
                bDuplicateNameAffil(iIndex(1)) = False
            End If
            For i = 2 To iAuthorIdCount
                If sNameAffil(iIndex(i)) = sNameAffil(iIndex(i - 1)) Then
                    bDuplicateNameAffil(iIndex(i)) = True
                    bDuplicateNameAffil(iIndex(i - 1)) = True
                Else
                    bDuplicateNameAffil(iIndex(i)) = False
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Writes one tab-separated row for each author slot that has an affiliation, a first field and
    ''' a last country and, when bDuplicateNameAffil is given, is not flagged. Returns the number of
    ''' rows written. Each row ends with three field and proportion pairs, left blank where the
    ''' field number is 0.
    ''' </summary>
    Private Function i_SaveCareersResultsFile(ByRef iAuthorId() As Int64, ByRef iAuthorIdCount As Int32, ByRef sAuthorName() As String, ByRef iAuthorPapers() As Int32, ByRef iAuthorFirstYear() As Int32, ByRef iAuthorLastYear() As Int32, ByRef sAuthorLastCountry() As String, ByRef iFields(,) As Int32, ByRef fFieldProportions(,) As Double, ByRef sAffiliations() As String, ByRef bDuplicateNameAffil() As Boolean, ByRef sResultsFile As String, ByRef frmSearch As Search) As Int32

        Dim iAuthorSaved As Int32
        Dim swOut As New System.IO.StreamWriter(sResultsFile)
        Dim j As Int32
        Dim a As Int32

        swOut.Write("AuthorId" & vbTab & "Name" & vbTab & "Papers" & vbTab & "FirstYear" & vbTab & "LastYear" & vbTab & "LastCountry" & vbTab & "Affiliations")
        For j = 1 To 3
            swOut.Write(vbTab & "Field " & CStr(j) & vbTab & "Proportion " & CStr(j))
        Next
        swOut.WriteLine()

        Dim sField, sProportion As String
        For a = 1 To iAuthorIdCount
            If sAffiliations(a) = "" Then Continue For 'exclude authors with no affiliation, which would leave that author without country as well
            If iFields(0, a) = 0 Then Continue For 'exclude all authors with no main field
            If sAuthorLastCountry(a) = "" Then Continue For 'exclude all with no Country because they are not proper addresses
            ' Passing Nothing for the flags turns the duplicate filter off.
            If Not bDuplicateNameAffil Is Nothing Then
                If bDuplicateNameAffil(a) = True Then Continue For
            End If
            swOut.Write(CStr(iAuthorId(a)) & vbTab & sAuthorName(a) & vbTab & CStr(iAuthorPapers(a)) & vbTab & CStr(iAuthorFirstYear(a)) & vbTab & CStr(iAuthorLastYear(a)) & vbTab & sAuthorLastCountry(a) & vbTab & sAffiliations(a))
            For j = 0 To 2
                If iFields(j, a) = 0 Then
                    sField = ""
                    sProportion = ""
                Else
                    sField = CStr(iFields(j, a))
                    ' Proportions are written with three decimals, e.g., 0.4567 as 0.457.
                    sProportion = Format(fFieldProportions(j, a), "0.000")
                End If
                swOut.Write(vbTab & sField & vbTab & sProportion)
            Next
            swOut.WriteLine()
            iAuthorSaved += 1
        Next

        swOut.Close()
        Return iAuthorSaved

    End Function

    ''' <summary>
    ''' Stores the affiliation string from column 1 against the slot for the ID in column 0. The ID
    ''' is looked up without inserting, so unknown IDs are dropped. With iAffiliationsMax non-zero,
    ''' a line is used only when its count of "|" separators is below the limit: 1 allows one
    ''' affiliation and 3 allows up to three. Zero means no limit. A later line for the same ID
    ''' overwrites an earlier one.
    ''' </summary>
    Private Sub ReadAuthorAffiliationsFileWithRestrictions(ByRef sAuthorAffiliationsFile As String, ByVal iAffiliationsMax As Int32, ByRef iAuthorId() As Int64, ByRef iAuthorIdLessPtr() As Int32, ByRef iAuthorIdMorePtr() As Int32, ByRef iAuthorIdCount As Int32, ByRef sAffiliations() As String, ByRef frmSearch As Search)
        Dim swIn As New System.IO.StreamReader(sAuthorAffiliationsFile)
        Dim sLine As String
        Dim sField() As String
        Dim i, iPtr As Int32
        Dim iId As Int64
        sLine = swIn.ReadLine
        If Not sLine Is Nothing Then sLine = swIn.ReadLine
        Do While Not sLine Is Nothing
            sField = sLine.Split(vbTab)
            If UBound(sField) >= 1 Then
                Dim bAffiliations As Boolean = False
                If sField(1) <> "" Then
                    If iAffiliationsMax <> 0 Then
                        If i_CountMatchingCharsInString(sField(1), "|") < iAffiliationsMax Then
                            bAffiliations = True
                        End If 'if too many affiliations skip entire line
                    Else
                        bAffiliations = True
                    End If
                End If
                If bAffiliations = True Then
                    ' Val reads only the leading number, so a non-numeric ID becomes 0.
                    iId = CLng(Val(sField(0)))
                    ' Lookup mode; a result of 0 is treated as no such author.
                    iPtr = Trie.i_GetTriePositionForLong(iId, iAuthorId, iAuthorIdLessPtr, iAuthorIdMorePtr, iAuthorIdCount, True)
                    If iPtr > 0 Then sAffiliations(iPtr) = sField(1)
                End If
            End If
            sLine = swIn.ReadLine
            ' Progress is shown when the last slot found ends in 1 within a thousand; e.g., slot
            ' 2001 reports 2000 of the total.
            If iPtr Mod 1000 = 1 Then LookBusyAgain("Reading affiliations", frmSearch, iPtr - 1, iAuthorIdCount)
        Loop
        swIn.Close()

    End Sub

    ''' <summary>
    ''' Reads up to three field and proportion pairs, from columns 1 and 2, 3 and 4, and 5 and 6,
    ''' into the slot for the ID in column 0. IDs not already in the trie are ignored, as are rows
    ''' with fewer than seven columns. A field number of 0 or less leaves its slot at 0, and
    ''' i_SaveCareersResultsFile later drops any author whose first field is 0.
    ''' </summary>
    Private Sub ReadAuthorFieldsFileWithRestrictions(ByRef sAuthorFieldsFile As String, ByVal bSingleMainField As Boolean, ByRef iAuthorId() As Int64, ByRef iAuthorIdLessPtr() As Int32, ByRef iAuthorIdMorePtr() As Int32, ByRef iAuthorIdCount As Int32, ByRef iFields(,) As Int32, ByRef fFieldProportions(,) As Double, ByRef frmSearch As Search)
        Dim swIn As New System.IO.StreamReader(sAuthorFieldsFile)
        Dim sLine As String
        Dim sField() As String
        Dim i As Int32
        Dim bUse As Boolean
        Dim iFieldNumber As Int32
        Dim iField As Int32
        sLine = swIn.ReadLine
        If Not sLine Is Nothing Then sLine = swIn.ReadLine
        Do While Not sLine Is Nothing
            sField = sLine.Split(vbTab)
            If UBound(sField) >= 6 Then
                bUse = True
                If bSingleMainField Then
                    ' Single main field mode drops an author whose first and second proportions
                    ' are equal; e.g., 0.5 and 0.5 is skipped, while 0.6 and 0.4 is kept.
                    If Val(sField(2)) = Val(sField(4)) Then bUse = False
                End If
                If bUse Then
                    i = Trie.i_GetTriePositionForLong(CLng(Val(sField(0))), iAuthorId, iAuthorIdLessPtr, iAuthorIdMorePtr, iAuthorIdCount, True)
                    If i > 0 Then
                        For iFieldNumber = 0 To 2
                            ' Pair k uses columns 1 + 2k and 2 + 2k, so k = 1 reads columns 3 and
                            ' 4.
                            iField = CInt(Val(sField(1 + iFieldNumber * 2)))
                            If iField > 0 Then
                                iFields(iFieldNumber, i) = iField
                                fFieldProportions(iFieldNumber, i) = Val(sField(2 + iFieldNumber * 2))
                            End If
                        Next
                    End If
                End If
            End If
            sLine = swIn.ReadLine
            If i Mod 1000 = 1 Then LookBusyAgain("Reading author fields", frmSearch, i - 1, iAuthorIdCount)
        Loop
        swIn.Close()

    End Sub

    ''' <summary>
    ''' Tests each row that has at least 15 columns against the filters in turn, and inserts passing
    ''' authors into the ID trie. At the returned slot it fills the name, paper count, first year,
    ''' last year and last country. A limit of 0 turns its filter off. Column 1 holds papers, column
    ''' 10 the first year, column 11 the last year, columns 3 to 6 the name parts and columns 7 to 9
    ''' the countries.
    ''' </summary>
    Private Sub ReadCareersFileWithRestrictions(ByRef sCareersFile As String, ByVal iPublicationsMin As Int32, ByVal iPublicationsMax As Int32, ByVal iPublicationYearEarliestMin As Int32, ByVal iPublicationYearEarliestEnd As Int32, ByVal iCountriesMax As Int32, ByRef sCountryList As String, ByVal bSingleName As Boolean, ByRef iAuthorId() As Int64, ByRef iAuthorIdLessPtr() As Int32, ByRef iAuthorIdMorePtr() As Int32, ByRef iAuthorIdCount As Int32, ByRef iAuthorMax As Int32, ByRef sAuthorName() As String, ByRef iAuthorPapers() As Int32, ByRef iAuthorFirstYear() As Int32, ByRef iAuthorLastYear() As Int32, ByRef sAuthorLastCountry() As String, ByRef frmSearch As Search)
        Dim iPtr, iPublications, iPublicationYearEarliestStart, iPublicationYearLast As Int32
        Dim sName As String
        Dim swIn As New System.IO.StreamReader(sCareersFile)
        Dim sLine As String
        Dim sField() As String
        sLine = swIn.ReadLine
        If Not sLine Is Nothing Then sLine = swIn.ReadLine
        Do While Not sLine Is Nothing
            sField = sLine.Split(vbTab)
            If UBound(sField) >= 14 Then
                iPublications = CInt(Val(sField(1)))
                If iPublicationsMin = 0 OrElse iPublications >= iPublicationsMin Then
                    If iPublicationsMax = 0 OrElse iPublications <= iPublicationsMax Then
                        iPublicationYearEarliestStart = CInt(Val(sField(10)))
                        If iPublicationYearEarliestMin = 0 OrElse iPublicationYearEarliestStart >= iPublicationYearEarliestMin Then
                            iPublicationYearLast = CInt(Val(sField(11)))
                            ' A missing last year falls back to the first year for the end-year
                            ' test only; the stored last year remains the raw column 11 value.
                            If iPublicationYearLast = 0 Then iPublicationYearLast = iPublicationYearEarliestStart
                            ' iPublicationYearEarliestEnd is compared with the last publication
                            ' year, so an author passes only if still publishing in or after that
                            ' year.
                            If iPublicationYearEarliestEnd = 0 OrElse iPublicationYearLast >= iPublicationYearEarliestEnd Then
                                Dim bUse As Boolean
                                ' With iCountriesMax non-zero, an author is kept if columns 7 and
                                ' 8 match and column 9 is empty, or if only column 7 is filled and
                                ' it is not "NA". E.g., 7 "UK" with 8 and 9 empty passes, while 7
                                ' "UK" with 8 "US" fails.
                                If iCountriesMax <> 0 Then
                                    If (sField(7) <> sField(8) OrElse sField(9) <> "" OrElse sField(7) = "NA") Then
                                        'do not use: if more than one country, or if first author and last author not from same country, or country unknown
                                        bUse = sField(8) = "" AndAlso sField(9) = "" AndAlso sField(7) <> "NA"
                                    Else
                                        bUse = True
                                    End If
                                Else
                                    bUse = True
                                End If
                                If bUse = True Then
                                    ' IndexOf is a substring test, so a country matches anywhere
                                    ' inside sCountryList, e.g., "UK" inside "UK,US".
                                    If sCountryList = "" OrElse sCountryList.IndexOf(sField(7)) >= 0 Then
                                        sName = s_MakeAuthorFullName(sField(3), sField(4), sField(5), sField(6), bSingleName)
                                        ' In VB, Nothing compares equal to "", so a Nothing name
                                        ' from s_MakeAuthorFullName is also skipped.
                                        If sName <> "" Then
                                            ' Doubling before the insert keeps slot iAuthorIdCount
                                            ' + 1 in range for all eight parallel arrays.
                                            If iAuthorMax = iAuthorIdCount Then 'increase size of arrays
                                                iAuthorMax = iAuthorMax * 2
                                                ReDim Preserve iAuthorId(iAuthorMax), iAuthorIdLessPtr(iAuthorMax), iAuthorIdMorePtr(iAuthorMax), sAuthorName(iAuthorMax), iAuthorPapers(iAuthorMax), iAuthorFirstYear(iAuthorMax), iAuthorLastYear(iAuthorMax), sAuthorLastCountry(iAuthorMax)
                                            End If
                                            ' Insert mode; a repeated ID returns its existing
                                            ' slot, and this row's values overwrite the earlier
                                            ' ones.
                                            iPtr = Trie.i_GetTriePositionForLong(CLng(Val(sField(0))), iAuthorId, iAuthorIdLessPtr, iAuthorIdMorePtr, iAuthorIdCount, False)
                                            sAuthorName(iPtr) = sName
                                            iAuthorPapers(iPtr) = iPublications
                                            iAuthorFirstYear(iPtr) = iPublicationYearEarliestStart
                                            iAuthorLastYear(iPtr) = CInt(Val(sField(11)))
                                            ' Column 8 is the last country when filled; otherwise
                                            ' column 7 is used.
                                            If sField(8) <> "" Then
                                                sAuthorLastCountry(iPtr) = sField(8)
                                            Else
                                                sAuthorLastCountry(iPtr) = sField(7)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            sLine = swIn.ReadLine
            If iPtr Mod 1000 = 1 Then LookBusyAgain("Reading author careers", frmSearch, iPtr - 1, iAuthorMax)

        Loop
        swIn.Close()

    End Sub

    ''' <summary>
    ''' Builds "given surname" from parsed name parts, or returns "" to reject the author. The
    ''' surname is everything before the last space of sLastNameAndInitial, e.g., "van Dyk J" gives
    ''' "van Dyk", and a value with no space is rejected. Given names that are only initials are
    ''' blanked first; since the parameters are ByRef, this also blanks the caller's strings.
    ''' </summary>
    Public Function s_MakeAuthorFullName(ByRef sFirstNameFirst As String, ByRef sFirstNameLast As String, ByRef sFirstNameOthers As String, ByRef sLastNameAndInitial As String, ByVal bSingleName As Boolean) As String

        If sFirstNameFirst = "" Then Return ""

        Dim i As Int32 = sLastNameAndInitial.LastIndexOf(" ")
        If i < 0 Then Return ""

        Dim s As String = sLastNameAndInitial.Substring(0, i)

        If b_InitialsOnly(sFirstNameFirst) Then sFirstNameFirst = ""
        If b_InitialsOnly(sFirstNameLast) Then sFirstNameLast = ""
        If b_InitialsOnly(sFirstNameOthers) Then sFirstNameOthers = ""

        If sFirstNameFirst = "" AndAlso sFirstNameLast = "" AndAlso sFirstNameOthers = "" Then Return ""

        ' Single name mode demands one consistent given name: the first and last given names must
        ' match when both are present, and every non-initial entry in the "|" separated others
        ' must equal it. E.g., "Anna", "Anna", "A|Anna" gives "Anna Smith", but others of
        ' "Anna|Beth" gives "".
        If bSingleName Then
            If sFirstNameFirst <> "" Then
                If sFirstNameLast <> "" AndAlso sFirstNameLast <> sFirstNameFirst Then
                    Return "" 'both given but not match
                ElseIf sFirstNameOthers <> "" Then 'both given and match, or only first given and no last given; check other names given
                    Dim sOthers() As String = sFirstNameOthers.Split("|")
                    Dim iUbound As Int32 = UBound(sOthers)
                    For i = 0 To iUbound
                        If Not b_InitialsOnly(sOthers(i)) AndAlso sOthers(i) <> sFirstNameFirst Then Return "" 'name unmatched
                    Next
                End If
                Return sFirstNameFirst & " " & s
            Else 'no first given, last given
                If sFirstNameLast <> "" Then
                    If sFirstNameOthers <> "" Then
                        Dim sOthers() As String = sFirstNameOthers.Split("|")
                        Dim iUbound As Int32 = UBound(sOthers)
                        For i = 0 To iUbound
                            If Not b_InitialsOnly(sOthers(i)) AndAlso sOthers(i) <> sFirstNameLast Then Return "" 'name unmatched
                        Next
                    End If
                    Return sFirstNameLast & " " & s
                Else
                    'no first given, no last given
                    Return Nothing
                End If
            End If
        Else
            ' Otherwise the last given name is preferred, then the last non-initial entry among
            ' the others, then the first given name.
            If sFirstNameLast <> "" Then Return sFirstNameLast & " " & s
            Dim sOthers() As String = sFirstNameOthers.Split("|")
            For i = UBound(sOthers) To 0 Step -1
                If Not b_InitialsOnly(sOthers(i)) Then Return sOthers(i) & " " & s
            Next
            If sFirstNameFirst <> "" Then Return sFirstNameFirst & " " & s
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Treats a name as initials when no two alphabetic characters are adjacent, as judged by
    ''' ResultsFilesProcessing.b_CharAlphabetic; names shorter than two characters also count. E.g.,
    ''' "J.K." and "J K" are initials, while "Jo" is not.
    ''' </summary>
    Public Function b_InitialsOnly(ByRef sName As String) As Boolean
        If sName.Length < 2 Then Return True
        Dim bAlpha As Boolean = False
        Dim s As String = sName.Substring(0, 1)
        Dim i As Int32
        If ResultsFilesProcessing.b_CharAlphabetic(s) Then bAlpha = True
        For i = 1 To sName.Length - 1
            ' bAlpha records whether the previous character was alphabetic.
            If bAlpha Then
                s = sName.Substring(i, 1)
                If ResultsFilesProcessing.b_CharAlphabetic(s) Then Return False 'two letters in a row, so cannot be initials
                bAlpha = False
            Else
                s = sName.Substring(i, 1)
                If ResultsFilesProcessing.b_CharAlphabetic(s) Then bAlpha = True
            End If
        Next
        Return True 'meets criteria as initial

    End Function

End Module
