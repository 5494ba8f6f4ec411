' Builds per-author career data from tab-separated Scopus result files. Authors are first filtered
' from an author table into ID-keyed arrays, and an NLCS table is loaded into publication-ID-keyed
' arrays. Year folders are then scanned so that each publication of a selected author adds to that
' author's yearly count, NLCS sum and log coauthor count, and these totals are written as one
' trajectory row per author. A second path walks a folder tree recursively, builds a bar-separated
' list of fields (or affiliations) per author, and saves the lists and, for fields, each author's
' three most frequent values. Lookups use i_GetTriePositionForInt64 over parallel ID, less-pointer
' and more-pointer arrays. These arrays are passed ByRef, so growth by doubling reaches the
' caller.
Imports System.IO

Partial Module WoSandScopus
    ''' <summary>
    ''' Counts publications in the trajectory scan whose ID got no positive slot in the NLCS arrays;
    ''' it is only incremented in CareersMatchPublicationsToAuthors and is shown in the status bar.
    ''' </summary>
    Private g_UnmatchedPubCounter As Integer

    ''' <summary>
    ''' Fills fNlcs from a tab-separated file with one header line, taking the publication ID from
    ''' column 0 and the value from column 2; column 1 is never read. Each ID gets its slot from the
    ''' lookup called with 0, and that slot is used directly as the array index. iScopusIdMax must
    ''' start above zero, because the doubling growth below leaves a zero size at zero.
    ''' </summary>
    Private Sub ScopusApiLoadsNlcs(ByRef sNlcsFile As String, ByRef iScopusID() As Long, ByRef iScopusIDLessPtr() As Integer, ByRef iScopusIDMorePtr() As Integer, ByRef iScopusIDCount As Integer, _
                                   ByRef fNlcs() As Double, ByRef iScopusIdMax As Integer)

        'declarations
        Dim srInFile As StreamReader
        Dim sLine As String
        Dim sVariable() As String
        Dim iCitedRefSearchedID As Long
        Dim fNlcsValue As Double
        Dim iArray As Integer

        ' The header line is read and discarded first; a file with no lines skips the loop
        ' entirely.
        srInFile = New StreamReader(sNlcsFile)

        'read line of headers
        sLine = srInFile.ReadLine()
        'read first line of data
        If sLine IsNot Nothing Then sLine = srInFile.ReadLine()

        While sLine IsNot Nothing

            'parse line
            sVariable = sLine.Split(vbTab) 'split line into individual variables

            ' UBound of 2 or more means at least three tab-separated fields, so shorter lines are
            ' ignored rather than read past their end.
            If UBound(sVariable) >= 2 Then
                'possibly expand arrays
                If iScopusIDCount = iScopusIdMax Then
                    ' Growth happens before the lookup so a newly added ID always has room; for
                    ' example, count 1000 with max 1000 becomes max 2000.
                    iScopusIdMax = iScopusIdMax * 2
                    ' All four parallel arrays keep the same upper bound, which the lookup relies
                    ' on when it adds a slot.
                    ReDim Preserve iScopusID(iScopusIdMax), iScopusIDLessPtr(iScopusIdMax), iScopusIDMorePtr(iScopusIdMax), fNlcs(iScopusIdMax)
                End If

                'assign variables and get array position
                iCitedRefSearchedID = Val(sVariable(0))
                ' Val parses the leading numeric part of the text, so "0.85" gives 0.85 and a
                ' non-numeric field gives 0 instead of raising an error.
                fNlcsValue = Val(sVariable(2))

                ' With the last argument 0 the returned position is written to unconditionally, so
                ' this call is the one that adds IDs to the table.
                iArray = i_GetTriePositionForInt64(iCitedRefSearchedID, iScopusID, iScopusIDLessPtr, iScopusIDMorePtr, iScopusIDCount, 0)
                fNlcs(iArray) = fNlcsValue
            End If

            sLine = srInFile.ReadLine

        End While

        srInFile.Close()

    End Sub

    ''' <summary>
    ''' Runs the trajectory build: it resolves one results folder per year, sizes three
    ''' author-by-folder totals arrays, passes every "*ScopusResults.txt" file in each folder to the
    ''' matcher with that folder's index as the year column, and then writes the totals. The folder
    ''' index is later read back as year minus first year, so the output columns line up only when
    ''' every year in the range has exactly one folder. A first or last year of -1 selects the
    ''' built-in default bound.
    ''' </summary>
    Private Sub CareersCalculateAndSaveTrajectories(ByRef sScopusApiFolder As String, _
                                                      ByVal iFirstYear As Integer, ByVal iLastYear As Integer, _
                                                      ByRef iAuthorID() As Long, ByRef iAuthorIDLessPtr() As Integer, ByRef iAuthorIDMorePtr() As Integer, ByRef iAuthorIDCount As Integer, _
                                                      ByRef sAuthorFirstName() As String, ByRef sAuthorFullName() As String, _
                                                      ByRef iScopusID() As Long, ByRef iScopusIDLessPtr() As Integer, ByRef iScopusIDMorePtr() As Integer, ByRef iScopusIDCount As Integer, _
                                                      ByRef fNlcs() As Double, _
                                                      ByRef sSaveFile As String, ByRef frmSearch As Search)

        'declarations
        Dim iSubfolder As Integer
        Dim iFile As Integer
        Dim sScopusSubfolder() As String
        Dim sFile() As String
        Dim iAuthorYearPubCount(,) As Integer
        Dim fAuthoryearNlcsSum(,) As Double
        Dim fLnCoauthorSum(,) As Double

        'date range not supplied
        If iFirstYear = -1 Then iFirstYear = 1996
        If iLastYear = -1 Then iLastYear = 2019

        'get subfolder names
        Call ScopusApiSubSubFoldersList(sScopusApiFolder, iFirstYear, iLastYear, sScopusSubfolder)

        'dimension arrays
        ReDim iAuthorYearPubCount(iAuthorIDCount, UBound(sScopusSubfolder))
        ReDim fAuthoryearNlcsSum(iAuthorIDCount, UBound(sScopusSubfolder))
        ReDim fLnCoauthorSum(iAuthorIDCount, UBound(sScopusSubfolder))

        'cycle through all files
        For iSubfolder = 0 To UBound(sScopusSubfolder)
            ' Only file names ending in ScopusResults.txt inside the chosen subfolder are read;
            ' other files there are ignored.
            sFile = Directory.GetFiles(sScopusSubfolder(iSubfolder), "*ScopusResults.txt")
            For iFile = 0 To UBound(sFile)
                'update user on progress of search
                frmSearch.Text = sFile(iFile)
                Application.DoEvents()

                'process file
                Call CareersMatchPublicationsToAuthors(sFile(iFile), iSubfolder, iAuthorID, iAuthorIDLessPtr, iAuthorIDMorePtr, iAuthorIDCount, iScopusID, iScopusIDLessPtr, iScopusIDMorePtr, iScopusIDCount,
                                                       fNlcs, iAuthorYearPubCount, fAuthoryearNlcsSum, fLnCoauthorSum, frmSearch)
            Next iFile
        Next iSubfolder

        ' Writing happens once after all folders are read, so nothing is saved if any file fails
        ' part way.
        Call CareersSaveTrajectories(iFirstYear, iLastYear, iAuthorID, iAuthorIDCount, iAuthorYearPubCount, fAuthoryearNlcsSum, fLnCoauthorSum, sAuthorFirstName, sAuthorFullName, sSaveFile)

    End Sub

    ''' <summary>
    ''' Writes one header row and then one row per author slot 1 to iAuthorIDCount. Each row has
    ''' three blocks of year columns: the geometric mean of unique authors per paper, the mean NLCS,
    ''' and the publication count. Years with no counted publication show -999 in the first two
    ''' blocks and 0 in the third.
    ''' </summary>
    Private Sub CareersSaveTrajectories(ByVal iFirstYear As Integer, ByVal iLastYear As Integer, ByRef iAuthorID() As Long, ByRef iAuthorIDCount As Integer, _
                                        ByRef iAuthorYearPubCount(,) As Integer, ByRef fAuthoryearNlcsSum(,) As Double, ByRef fLnCoauthorSum(,) As Double, _
                                        ByRef sAuthorFirstName() As String, ByRef sAuthorFullName() As String, _
                                        ByRef sSaveFile As String)

        'declarations
        Dim swOutFile As StreamWriter
        Dim iAuthor As Integer
        Dim iYear As Integer

        'create file and print headers
        swOutFile = New StreamWriter(sSaveFile)
        ' The header blocks come out in the same order as the data blocks below, for example
        ' 2000AuthsGeomean, then 2000MNLCS, then 2000Pubs.
        swOutFile.Write("AuthorId" & vbTab & "FirstName" & vbTab & "FullName")
        For iYear = iFirstYear To iLastYear
            swOutFile.Write(vbTab & iYear & "AuthsGeomean")
        Next iYear
        For iYear = iFirstYear To iLastYear
            swOutFile.Write(vbTab & iYear & "MNLCS")
        Next iYear
        For iYear = iFirstYear To iLastYear
            swOutFile.Write(vbTab & iYear & "Pubs")
        Next iYear
        swOutFile.WriteLine()

        'print trajectories
        For iAuthor = 1 To iAuthorIDCount
            swOutFile.Write(iAuthorID(iAuthor) & vbTab & sAuthorFirstName(iAuthor) & vbTab & sAuthorFullName(iAuthor))
            'geomean of authorcount
            For iYear = iFirstYear To iLastYear
                ' The count check guards the division; an author with no matched papers that year
                ' gets the -999 marker instead of a divide by zero.
                If iAuthorYearPubCount(iAuthor, iYear - iFirstYear) > 0 Then
                    ' The geometric mean is exp of the mean log. For example, papers with 2 and 8
                    ' authors give (ln 2 + ln 8) / 2 = ln 4, which prints as 4.000.
                    swOutFile.Write(vbTab & Format(Math.Exp(fLnCoauthorSum(iAuthor, iYear - iFirstYear) / iAuthorYearPubCount(iAuthor, iYear - iFirstYear)), "0.000"))
                Else
                    swOutFile.Write(vbTab & "-999")
                End If
            Next iYear
            'mnlcs
            For iYear = iFirstYear To iLastYear
                If iAuthorYearPubCount(iAuthor, iYear - iFirstYear) > 0 Then
                    ' Mean NLCS is the summed NLCS divided by the count of matched papers; for
                    ' example, 1.2 + 0.6 over 2 papers gives 0.900.
                    swOutFile.Write(vbTab & Format(fAuthoryearNlcsSum(iAuthor, iYear - iFirstYear) / iAuthorYearPubCount(iAuthor, iYear - iFirstYear), "0.000"))
                Else
                    swOutFile.Write(vbTab & "-999")
                End If
            Next iYear
            For iYear = iFirstYear To iLastYear
                ' Counts are written raw, so a zero here is the same condition that produced -999
                ' in the two earlier blocks.
                swOutFile.Write(vbTab & iAuthorYearPubCount(iAuthor, iYear - iFirstYear))
            Next iYear
            swOutFile.WriteLine()
        Next iAuthor
        swOutFile.Close()

    End Sub

    ''' <summary>
    ''' Scans one results file and credits each publication to every selected author listed on it,
    ''' adding into the year column iYearArrayPos. Author IDs come from column 16 as a bar-separated
    ''' list with duplicates removed. The publication's NLCS is found from column 0 through
    ''' i_ScopusID and the NLCS lookup. A publication counts only when it has at least one selected
    ''' author and an NLCS slot; otherwise it adds nothing.
    ''' </summary>
    Private Sub CareersMatchPublicationsToAuthors(ByRef sScopusFile As String, ByVal iYearArrayPos As Integer, _
                                                  ByRef iAuthorID() As Long, ByRef iAuthorIDLessPtr() As Integer, ByRef iAuthorIDMorePtr() As Integer, ByRef iAuthorIDCount As Integer, _
                                                  ByRef iScopusID() As Long, ByRef iScopusIDLessPtr() As Integer, ByRef iScopusIDMorePtr() As Integer, ByRef iScopusIDCount As Integer, _
                                                  ByRef fNlcs() As Double, ByRef iAuthorYearPubCount(,) As Integer, ByRef fAuthoryearNlcsSum(,) As Double, ByRef fLnCoauthorSum(,) As Double, _
                                                  ByRef frmSearch As Search)

        'declarations
        Const iAuthorIdsCol As Integer = 16
        Const iHeaderRowCount As Integer = 0
        Dim srInFile As StreamReader
        Dim sLine As String
        Dim sVariable() As String
        ' Kept across lines of this file and grown in place by the extractor, so the buffer is
        ' reused for every publication; slot 0 is unused.
        Dim iUniqueAuthor(1000) As Long
        Dim iUniqueAuthorCount As Integer
        Dim iScopusUniqueAuthorCount As Integer
        Dim iScopusUniqueAuthorRef As Integer
        Dim iAuthorArrayPos As Integer
        Dim bGoodPub As Boolean = False
        Dim iScopusArrayPos As Integer
        Dim fScopusNlcs As Double

        srInFile = New StreamReader(sScopusFile) 'open article table for reading

        ' The first line is a header and is never parsed.
        sLine = srInFile.ReadLine()  'skip first row
        If sLine IsNot Nothing Then sLine = srInFile.ReadLine()  'read first row

        While sLine IsNot Nothing

            'parse line
            sVariable = sLine.Split(vbTab) 'split line into individual variables

            'only retains publication if has that number of variables
            If UBound(sVariable) >= iAuthorIdsCol Then

                'extract unique author ids
                Call ScopusExtractUniqueAuthorIdsFromList(sVariable(iAuthorIdsCol), iUniqueAuthor, iScopusUniqueAuthorCount)
                ' Reset per publication so the NLCS lookup and the unmatched count happen at most
                ' once for each line.
                bGoodPub = False

                ' Uses the unique list, so an author repeated in the field is credited once per
                ' paper.
                For iScopusUniqueAuthorRef = 1 To iScopusUniqueAuthorCount

                    'Identifies ref for author
                    iAuthorArrayPos = i_GetTriePositionForInt64(iUniqueAuthor(iScopusUniqueAuthorRef), iAuthorID, iAuthorIDLessPtr, iAuthorIDMorePtr, iAuthorIDCount, -1)

                    If iAuthorArrayPos > 0 Then 'this is a desired author

                        'Idenfity nlcs only for author pubs where there is a selected author
                        If bGoodPub = False Then
                            bGoodPub = True
                            iScopusArrayPos = i_GetTriePositionForInt64(i_ScopusID(sVariable(0)), iScopusID, iScopusIDLessPtr, iScopusIDMorePtr, iScopusIDCount, -1)
                            ' The cached fScopusNlcs and iScopusArrayPos are then reused for every
                            ' later selected author on the same paper.
                            If iScopusArrayPos > 0 Then
                                fScopusNlcs = fNlcs(iScopusArrayPos)
                            Else
                                ' g_UnmatchedPubCounter is module-level and is not reset here, so the status bar
                                ' total runs on across files and calls.
                                g_UnmatchedPubCounter = g_UnmatchedPubCounter + 1
                                ' Updates the status text once per unmatched publication, however
                                ' many selected authors that paper has.
                                frmSearch.sbrStatusBar.Text = g_UnmatchedPubCounter & " pubs not matched"
                                Application.DoEvents()
                            End If
                        End If

                        'identify matching publications and load
                        If iScopusArrayPos > 0 Then 'if there is an nlcs value
                            iAuthorYearPubCount(iAuthorArrayPos, iYearArrayPos) += 1
                            fAuthoryearNlcsSum(iAuthorArrayPos, iYearArrayPos) += fScopusNlcs
                            ' Adds the log of the unique author count; for example, 3 distinct
                            ' authors add ln 3 ≈ 1.099, which the save step turns back into a
                            ' geometric mean.
                            fLnCoauthorSum(iAuthorArrayPos, iYearArrayPos) += Math.Log(iScopusUniqueAuthorCount)
                        End If
                    End If
                Next iScopusUniqueAuthorRef '\

            End If 'if variables sufficient

            sLine = srInFile.ReadLine 'advance reader

        End While '\

        srInFile.Close()

    End Sub

    ''' <summary>
    ''' The list is 1-based, starting at slot 1, and it is grown in place when it fills.
    ''' </summary>
    Private Sub ScopusExtractUniqueAuthorIdsFromList(ByRef sBarSeparatedAuthorIds As String, _
                                                     ByRef iUniqueAuthorIdList() As Long, ByRef iUniqueAuthorIdCount As Integer)
        'DESCRIPTION: This extracts unique author ids from a bar separated list.
        'REQUIRES: sBarSeparatedAuthorIds. The bar separated list of author ids.
        'MODIFIES: iUniqueAuthorIdList, iUniqueAuthorIdCount. The unique author ids and their number.
        'EFFECTS:  none.
        'RETURNS:  none.

        'declarations
        Dim sVariable() As String
        Dim iAuthorId As Long
        Dim iAuthorCount As Integer
        Dim iUniqueAuthorIndex As Integer
        Dim bAuthorDuplicated As Boolean = False

        ' Splits on the bar character, so an input such as "12|7|12" yields three parts before
        ' duplicate removal.
        sVariable = sBarSeparatedAuthorIds.Split("|")
        If UBound(sVariable) < 0 Then
            iUniqueAuthorIdCount = 0
            Exit Sub
        End If

        ' The first part is stored without a duplicate check, because the list is empty at that
        ' point.
        iUniqueAuthorIdList(1) = Val(sVariable(0))
        iUniqueAuthorIdCount = 1
        For iAuthorCount = 1 To UBound(sVariable)
            'get author id
            iAuthorId = Val(sVariable(iAuthorCount))

            'check for duplicates 
            bAuthorDuplicated = False
            ' A linear scan of the IDs kept so far, making the cost grow with the square of the
            ' author count; this is fine for typical author lists.
            For iUniqueAuthorIndex = 1 To iUniqueAuthorIdCount
                If iAuthorId = iUniqueAuthorIdList(iUniqueAuthorIndex) Then
                    bAuthorDuplicated = True
                    Exit For
                End If
            Next iUniqueAuthorIndex

            'if no duplication then register
            If bAuthorDuplicated = False Then
                iUniqueAuthorIdCount = iUniqueAuthorIdCount + 1
                ' Growth doubles from the needed count; for example, reaching 1001 in a list with
                ' upper bound 1000 redims it to 2002, keeping the earlier entries.
                If iUniqueAuthorIdCount > UBound(iUniqueAuthorIdList) Then
                    ReDim Preserve iUniqueAuthorIdList(iUniqueAuthorIdCount * 2)
                End If
                iUniqueAuthorIdList(iUniqueAuthorIdCount) = iAuthorId
            End If

        Next iAuthorCount


    End Sub

    ''' <summary>
    ''' Maps each year folder found for the range to one results folder beneath it, taking the first
    ''' entry that Directory.GetDirectories returns for the "*." pattern. The output keeps the order
    ''' of the year list and has the same length. Each year folder must contain at least one
    ''' matching subfolder, because element 0 is read without a check.
    ''' </summary>
    Private Sub ScopusApiSubSubFoldersList(ByRef sScopusApiFolder As String, ByVal iFirstYear As Integer, ByVal iLastYear As Integer, ByRef sScopusFolders() As String)

        'declarations
        Dim sScopusApiSecondLevelFolders() As String
        Dim sScopusSubfolders() As String
        Dim iSecondLevel As Integer
        Dim iSubFolder As Integer

        'get second level folders
        Call ScopusApiSubFoldersList(sScopusApiFolder, iFirstYear, iLastYear, sScopusApiSecondLevelFolders)

        'check that there are second level folders
        If UBound(sScopusApiSecondLevelFolders) < 0 Then
            sScopusFolders = Nothing
            Exit Sub
        End If

        ' The output is sized to the year list so that index i here corresponds to year folder i.
        ReDim sScopusFolders(UBound(sScopusApiSecondLevelFolders))

        'produces a list of subfolders
        For iSecondLevel = 0 To UBound(sScopusApiSecondLevelFolders)
            sScopusSubfolders = Directory.GetDirectories(sScopusApiSecondLevelFolders(iSecondLevel), "*.")
            sScopusFolders(iSecondLevel) = sScopusSubfolders(0)
        Next iSecondLevel

    End Sub

    ''' <summary>
    ''' Lists the year folders under sScopusApiFolder for each year in the range, in ascending year
    ''' order. Each year is resolved by s_ScopusApiFolderMatchingYear, and years that return an
    ''' empty name are dropped. The result is packed without gaps and is Nothing if the root has no
    ''' subfolders at all.
    ''' </summary>
    Private Sub ScopusApiSubFoldersList(ByRef sScopusApiFolder As String, ByVal iFirstYear As Integer, ByVal iLastYear As Integer, ByRef sScopusFolders() As String)

        'declarations
        Dim sScopusApiRoot() As String
        Dim bYearInRange() As Boolean
        Dim iYear As Integer
        Dim sYearFolderName() As String
        Dim iYearFolderName As Integer
        Dim iArrayPos As Integer
        Dim iSubfolder As Integer

        'identifies subfolders under the api folder
        sScopusApiRoot = Directory.GetDirectories(sScopusApiFolder, "*.*")
        If UBound(sScopusApiRoot) < 0 Then
            sScopusFolders = Nothing
            Exit Sub
        End If

        'date rane not supplied
        If iFirstYear = -1 Then iFirstYear = 1996
        If iLastYear = -1 Then iLastYear = 2019

        'dimension arrays
        ReDim bYearInRange(UBound(sScopusApiRoot))
        ' Sized for every year in the range; this is the most slots the packing below can fill.
        ReDim sYearFolderName(iLastYear - iFirstYear)

        ' iArrayPos starts at 0 and advances only after a non-empty name, so an empty result is
        ' overwritten by the next year. For example, 2000 to 2004 with 2002 missing leaves names
        ' in slots 0 to 3.
        For iYear = iFirstYear To iLastYear
            sYearFolderName(iArrayPos) = s_ScopusApiFolderMatchingYear(sScopusApiFolder, iYear)
            If sYearFolderName(iArrayPos) <> "" Then
                iArrayPos += 1
            End If
        Next iYear
        ' After the loop iArrayPos holds a count; subtracting one makes it the last used index, or
        ' -1 when no year matched.
        iArrayPos -= 1

        ' When every year matched, the full array is returned as it is; otherwise the filled
        ' prefix is copied. With no match, ReDim to -1 gives an empty array.
        If UBound(sYearFolderName) = iArrayPos Then
            sScopusFolders = sYearFolderName
        Else
            ReDim sScopusFolders(iArrayPos)
            For iSubfolder = 0 To iArrayPos
                sScopusFolders(iSubfolder) = sYearFolderName(iSubfolder)
            Next iSubfolder
        End If

    End Sub

    ''' <summary>
    ''' Filters a tab-separated author table, copying the header and each selected row to
    ''' sSaveSelectedFile, and stores each selected author's ID, first name and full name in the
    ''' author lookup arrays. A row is kept only if it passes every active check on country,
    ''' publication count, first and last year, and authors per paper. A value of -1 for a year, or
    ''' 0 for a count limit, switches that check off.
    ''' </summary>
    Private Sub CareersSelectAuthors(ByRef sAuthorFile As String, ByRef sCountry As String, ByVal bOnlyThisCountry As Boolean, _
                                     ByVal iFirstYear As Integer, ByVal iLastYearMin As Integer, ByVal bLastYearIsExact As Boolean, _
                                     ByVal iPublicationCountMin As Integer, ByVal iAuthorsPerPaperMax As Integer, _
                                     ByRef iAuthorID() As Long, ByRef iAuthorIDLessPtr() As Integer, ByRef iAuthorIDMorePtr() As Integer, ByRef iAuthorIDCount As Integer, _
                                     ByRef sAuthorFirstName() As String, ByRef sAuthorFullName() As String, ByRef iAuthorsMax As Integer, ByRef sSaveSelectedFile As String)

        'declarations
        Const iAuthorIdCol As Integer = 0
        Const iPubCountCol As Integer = 1
        Const iNameCodeCol As Integer = 2
        Const iFirstNameCol As Integer = 3
        Const iFirstNameVolatileCol As Integer = 4
        Const iFullNameCol As Integer = 6
        Const iScopusHiCountryCol As Integer = 7
        Const iWosHiCountryCol As Integer = 8
        Const iAvgAuthoCountryCol As Integer = 9
        Const iFirstYearCol As Integer = 10
        Const iLastYearCol As Integer = 11
        Const iAuthorsPerPaperCol As Integer = 14
        Dim sr As StreamReader
        Dim sw As StreamWriter
        Dim sLine As String
        Dim sVariable() As String
        Dim bSelected As Boolean
        Dim iArrayPos As Integer

        'open files
        sr = New StreamReader(sAuthorFile)
        sw = New StreamWriter(sSaveSelectedFile)

        'read and print first line
        sLine = sr.ReadLine()
        ' The header line is copied unchanged so the saved file keeps the input's column layout.
        If sLine IsNot Nothing Then
            sw.WriteLine(sLine)
            sLine = sr.ReadLine()  'read first row
        End If

        'process line by line
        While sLine IsNot Nothing

            'parse line
            sVariable = sLine.Split(vbTab) 'split line into individual variables

            'add if variables numbers and country is right
            If UBound(sVariable) >= iAuthorsPerPaperCol Then '15th variable present

                bSelected = True

                'check country if different
                If sVariable(iScopusHiCountryCol) <> sCountry OrElse (sVariable(iWosHiCountryCol) <> sCountry AndAlso sVariable(iWosHiCountryCol) <> "") Then
                    bSelected = False
                End If

                'check country if most frequent
                If bSelected And bOnlyThisCountry Then
                    If sVariable(iAvgAuthoCountryCol) <> "" Then
                        ' The average-country field must be exactly "|" followed by the country,
                        ' for example "|UK". An empty field leaves the author selected.
                        If sVariable(iAvgAuthoCountryCol) <> "|" & sCountry Then
                            bSelected = False
                        End If
                    End If
                End If

                'check pub count
                If bSelected = True AndAlso iPublicationCountMin > 0 Then
                    If Val(sVariable(iPubCountCol)) < iPublicationCountMin Then
                        bSelected = False
                    End If
                End If
                ' A negative limit is a maximum on its absolute value; for example, -5 rejects
                ' authors with more than 5 publications.
                If bSelected = True AndAlso iPublicationCountMin < 0 Then
                    If Val(sVariable(iPubCountCol)) > -iPublicationCountMin Then
                        bSelected = False
                    End If
                End If

                ' The first-year test is an exact match, not a lower bound.
                If bSelected = True AndAlso iFirstYear <> -1 Then
                    If Val(sVariable(iFirstYearCol)) <> iFirstYear Then
                        bSelected = False
                    End If
                End If
                ' Without bLastYearIsExact this is a minimum last year; with it, the next block
                ' also requires an exact match, so a last year of 2018 passes a minimum of 2015
                ' only when the flag is off.
                If bSelected = True AndAlso iLastYearMin <> -1 Then
                    If Val(sVariable(iLastYearCol)) < iLastYearMin Then
                        bSelected = False
                    End If
                End If
                If bSelected = True Then
                    If bLastYearIsExact = True Then
                        If iLastYearMin <> -1 Then
                            If Val(sVariable(iLastYearCol)) <> iLastYearMin Then
                                bSelected = False
                            End If
                        End If
                    End If
                End If

                'check max authors per paper
                If bSelected = True AndAlso iAuthorsPerPaperMax > 0 Then
                    If Val(sVariable(iAuthorsPerPaperCol)) > iAuthorsPerPaperMax Then
                        bSelected = False
                    End If
                End If

                'if bSelected then it has matched so gives it an array pos in author array and prints, as well as populating known author data
                If bSelected = True Then
                    'expand array size if necessary
                    If iAuthorIDCount = iAuthorsMax Then
                        iAuthorsMax = iAuthorsMax * 2
                        ReDim Preserve iAuthorID(iAuthorsMax), iAuthorIDLessPtr(iAuthorsMax), iAuthorIDMorePtr(iAuthorsMax), sAuthorFirstName(iAuthorsMax), sAuthorFullName(iAuthorsMax)
                    End If

                    'identify array position and print
                    iArrayPos = i_GetTriePositionForInt64(Val(sVariable(iAuthorIdCol)), iAuthorID, iAuthorIDLessPtr, iAuthorIDMorePtr, iAuthorIDCount, 0)
                    sw.WriteLine(sLine)

                    'load name data
                    'first name
                    If sVariable(iFirstNameCol).Length > sVariable(iFirstNameVolatileCol).Length Then
                        sAuthorFirstName(iArrayPos) = sVariable(iFirstNameCol)
                    Else
                        sAuthorFirstName(iArrayPos) = sVariable(iFirstNameVolatileCol)
                    End If
                    'full name
                    sAuthorFullName(iArrayPos) = sVariable(iFullNameCol)

                End If '\

            End If 'if sufficient rows

            'advance line
            sLine = sr.ReadLine()

        End While '\

        'close files
        sr.Close()
        sw.Close()

    End Sub

    ''' <summary>
    ''' Collects, for every author seen anywhere under the root folder, a bar-separated list of the
    ''' field codes of the files they appear in. The full lists are saved to sSaveFile, and each
    ''' author's top three fields with their shares go to a file named by s_FilenameNewEnding with
    ''' "_sum.txt". The arrays start with room for ten million authors and double when needed.
    ''' </summary>
    Public Sub CareersListFields(ByRef sInputRootScopusFolder As String, ByRef sSaveFile As String, ByRef frmSearch As Search)

        'declarations
        Dim iAuthorMax As Integer = 10000000
        Dim iAuthorId(iAuthorMax) As Long
        Dim iAuthorIdLessPtr(iAuthorMax) As Integer
        Dim iAuthorIdMorePtr(iAuthorMax) As Integer
        Dim iAuthorIdCount As Integer
        Dim sAuthorFields(iAuthorMax) As String
        Dim sScopusSubfolder() As String
        Dim iSubfolder As Integer
        Dim sFilenameMainCollection As String

        ' Only direct subfolders of the root are walked, each recursively; files placed directly
        ' in the root are not read.
        sScopusSubfolder = Directory.GetDirectories(sInputRootScopusFolder, "*.*")
        For iSubfolder = 0 To UBound(sScopusSubfolder)
            Call CareersListFieldsInFolderAndSubfolders(sScopusSubfolder(iSubfolder), iAuthorId, iAuthorIdLessPtr, iAuthorIdMorePtr, iAuthorIdCount, iAuthorMax, sAuthorFields, frmSearch)
            ' Called after each top-level subfolder is finished, with its index and the full
            ' subfolder list.
            Call LookBusyDoingArray(iSubfolder, sScopusSubfolder, frmSearch)
        Next iSubfolder

        sFilenameMainCollection = "Fields"
        Call CareersListAuthorPropertiesSave(iAuthorId, iAuthorIdCount, sAuthorFields, sFilenameMainCollection, sSaveFile)

        sFilenameMainCollection = "Fields"
        ' Both saves use the same author arrays, so the summary rows match the full-list rows slot
        ' for slot.
        Call CareersIdentifyMainPropertiesSave(iAuthorId, iAuthorIdCount, sAuthorFields, sFilenameMainCollection, s_FilenameNewEnding(sSaveFile, "_sum.txt"))

    End Sub

    ''' <summary>
    ''' Reads the matching result files in this folder first, then descends depth-first into each
    ''' subfolder. Every file adds to the same shared author arrays.
    ''' </summary>
    Private Sub CareersListFieldsInFolderAndSubfolders(ByRef sSubfolder As String, _
                                                       ByRef iAuthorID() As Long, ByRef iAuthorIDLessPtr() As Integer, ByRef iAuthorIDMorePtr() As Integer, ByRef iAuthorIDCount As Integer, _
                                                       ByRef iAuthorsMax As Integer, ByRef sAuthorFields() As String, ByRef frmSearch As Search)

        'declarations
        Dim sFiles() As String
        Dim iFiles As Integer
        Dim sSubfolders() As String
        Dim iSubfolder As Integer

        sFiles = Directory.GetFiles(sSubfolder, sgScopusApiFilenamePattern)
        For iFiles = 0 To UBound(sFiles)
            Call CareersListFieldsInFile(sFiles(iFiles), iAuthorID, iAuthorIDLessPtr, iAuthorIDMorePtr, iAuthorIDCount, iAuthorsMax, sAuthorFields)
        Next iFiles

        sSubfolders = Directory.GetDirectories(sSubfolder, "*.*")
        For iSubfolder = 0 To UBound(sSubfolders)
            Call CareersListFieldsInFolderAndSubfolders(sSubfolders(iSubfolder), iAuthorID, iAuthorIDLessPtr, iAuthorIDMorePtr, iAuthorIDCount, iAuthorsMax, sAuthorFields, frmSearch)
        Next

    End Sub

    ''' <summary>
    ''' Adds the file's field code, taken from its name by s_ScopusFileFieldCode, to every author ID
    ''' listed on each publication row. The first code for an author is stored bare, and later ones
    ''' are appended after a bar. An author on several papers of one file therefore gets the code
    ''' once per paper, which the summary step counts as a frequency.
    ''' </summary>
    Private Sub CareersListFieldsInFile(ByRef sScopusFile As String, ByRef iAuthorID() As Long, ByRef iAuthorIDLessPtr() As Integer, ByRef iAuthorIDMorePtr() As Integer, ByRef iAuthorIDCount As Integer, _
                                        ByRef iAuthorsMax As Integer, ByRef sAuthorFields() As String)

        'declarations
        Dim sScopusFieldName As String
        Dim sr As StreamReader
        Dim sLine As String
        Dim sVariable() As String
        Dim sAuthorIds() As String
        Dim iAuthor As Integer
        Dim iAuthorArrayPos As Integer

        sScopusFieldName = s_ScopusFileFieldCode(sScopusFile)

        sr = New StreamReader(sScopusFile)
        ' The header line is skipped; an empty file reads nothing.
        sLine = sr.ReadLine()
        If sLine IsNot Nothing Then sLine = sr.ReadLine()

        While sLine IsNot Nothing

            sVariable = sLine.Split(vbTab)

            ' Rows that are too short, or that have an empty author column, add nothing.
            If UBound(sVariable) >= igScopusApiAuthorIdsCol Then
                If sVariable(igScopusApiAuthorIdsCol) <> "" Then
                    sAuthorIds = sVariable(igScopusApiAuthorIdsCol).Split("|")

                    ' Checks for room for every ID on the row before any lookup. For example, with
                    ' max 10,000,000, count 9,999,998 and three IDs, 9,999,998 + 2 + 1 reaches the
                    ' max and doubles it.
                    If iAuthorIDCount + UBound(sAuthorIds) + 1 >= iAuthorsMax Then
                        iAuthorsMax = iAuthorsMax * 2
                        ReDim Preserve iAuthorID(iAuthorsMax), iAuthorIDLessPtr(iAuthorsMax), iAuthorIDMorePtr(iAuthorsMax), sAuthorFields(iAuthorsMax)
                    End If

                    For iAuthor = 0 To UBound(sAuthorIds)
                        ' Empty parts, such as those from a doubled or trailing bar, are skipped
                        ' so they never become an author.
                        If sAuthorIds(iAuthor) <> "" Then
                            'fetch array pos for authors
                            iAuthorArrayPos = i_GetTriePositionForInt64(Val(sAuthorIds(iAuthor)), iAuthorID, iAuthorIDLessPtr, iAuthorIDMorePtr, iAuthorIDCount, 0)

                            'save fields of authors
                            If sAuthorFields(iAuthorArrayPos) = "" Then
                                sAuthorFields(iAuthorArrayPos) = sScopusFieldName
                            Else
                                sAuthorFields(iAuthorArrayPos) &= "|" & sScopusFieldName
                            End If
                        End If
                    Next iAuthor
                End If
            End If

            sLine = sr.ReadLine()
        End While

        sr.Close()

    End Sub

    ''' <summary>
    ''' Collects a bar-separated affiliation list per author under the root folder, using the same
    ''' recursive walk and lookup arrays as the field listing, and saves only the full list.
    ''' </summary>
    Public Sub CareersListAffiliations(ByRef sInputRootScopusFolder As String, ByRef sSaveFile As String, ByRef frmSearch As Search)

        'declarations
        Dim iAuthorMax As Integer = 10000000
        Dim iAuthorId(iAuthorMax) As Long
        Dim iAuthorIdLessPtr(iAuthorMax) As Integer
        Dim iAuthorIdMorePtr(iAuthorMax) As Integer
        Dim iAuthorIdCount As Integer
        Dim sAuthorAffiliations(iAuthorMax) As String
        Dim sScopusSubfolder() As String
        Dim iSubfolder As Integer
        Dim sFilenameMainCollection As String

        sScopusSubfolder = Directory.GetDirectories(sInputRootScopusFolder, "*.*")
        For iSubfolder = 0 To UBound(sScopusSubfolder)
            Call CareersListAffiliationsInFolderAndSubfolders(sScopusSubfolder(iSubfolder), iAuthorId, iAuthorIdLessPtr, iAuthorIdMorePtr, iAuthorIdCount, iAuthorMax, sAuthorAffiliations, frmSearch)
            Call LookBusyDoingArray(iSubfolder, sScopusSubfolder, frmSearch)
        Next iSubfolder

        sFilenameMainCollection = "Affiliations"
        Call CareersListAuthorPropertiesSave(iAuthorId, iAuthorIdCount, sAuthorAffiliations, sFilenameMainCollection, sSaveFile)

    End Sub

    ''' <summary>
    ''' Writes a two-column table of author ID and the collected bar-separated property for slots 1
    ''' to iAuthorIDCount. An author with no property gets an empty second column.
    ''' </summary>
    Private Sub CareersListAuthorPropertiesSave(ByRef iAuthorID() As Long, ByRef iAuthorIDCount As Integer, ByRef sAuthorProperty() As String, ByRef sAuthorPropertyName As String, ByRef sSaveFile As String)

        'declarations
        Dim swOutFile As StreamWriter
        Dim iAuthor As Integer

        swOutFile = New StreamWriter(sSaveFile)
        swOutFile.WriteLine("AuthorId" & vbTab & sAuthorPropertyName)
        For iAuthor = 1 To iAuthorIDCount
            swOutFile.WriteLine(iAuthorID(iAuthor) & vbTab & sAuthorProperty(iAuthor))
        Next iAuthor
        swOutFile.Close()

    End Sub

    ''' <summary>
    ''' For each author, writes up to three of the most frequent values in the bar-separated
    ''' property, each with its share of all entries. For example, "A|B|A|A" has four entries and
    ''' gives A 0.750 and B 0.250. Unused ranks are written as an empty name with share 0.
    ''' </summary>
    Private Sub CareersIdentifyMainPropertiesSave(ByRef iAuthorID() As Long, ByRef iAuthorIDCount As Integer, ByRef sAuthorProperty() As String, ByRef sAuthorPropertyName As String, ByRef sSaveFile As String)

        'declarations
        Dim swOutFile As StreamWriter
        Dim iAuthor As Integer
        Dim sAuthorProperties() As String
        ' Index and count buffers are shared by all authors and regrown only when an author has
        ' more entries than they hold.
        Dim iArrayPos() As Integer = New Integer(1000) {}
        Dim iAuthorPropertyCount() As Integer = New Integer(1000) {}
        Dim iVariable As Integer
        Dim iVariables As Integer

        swOutFile = New StreamWriter(sSaveFile)
        swOutFile.WriteLine("AuthorId" & vbTab & sAuthorPropertyName & "1" & vbTab & "Proportion1" & vbTab & sAuthorPropertyName & "2" & vbTab & "Proportion2" & vbTab & sAuthorPropertyName & "3" & vbTab & "Proportion3")
        For iAuthor = 1 To iAuthorIDCount
            If sAuthorProperty(iAuthor) <> "" Then
                ' A single value without a bar is written directly with share 1, skipping the
                ' sort.
                If sAuthorProperty(iAuthor).IndexOf("|") < 0 Then
                    swOutFile.WriteLine(iAuthorID(iAuthor) & vbTab & sAuthorProperty(iAuthor) & vbTab & "1" & vbTab & "" & vbTab & "0" & vbTab & "" & vbTab & "0")
                Else
                    sAuthorProperties = sAuthorProperty(iAuthor).Split("|")
                    iVariables = UBound(sAuthorProperties) + 1
                    If UBound(sAuthorProperties) >= UBound(iArrayPos) Then
                        ' ReDim without Preserve is enough here, because the index array is
                        ' refilled and the counts are recomputed for each author.
                        ReDim iArrayPos(UBound(sAuthorProperties)), iAuthorPropertyCount(UBound(sAuthorProperties))
                    End If
                    For iVariable = 0 To UBound(sAuthorProperties)
                        iArrayPos(iVariable) = iVariable
                    Next iVariable
                    ' Sorts through the index array so that equal strings sit next to each other;
                    ' the counting step then reads them group by group.
                    Call QuickSortStringsViaIndex(sAuthorProperties, iArrayPos, 0, UBound(sAuthorProperties))
                    Call FrequencyOfStringsViaIndex(sAuthorProperties, iArrayPos, 0, UBound(sAuthorProperties), iAuthorPropertyCount)
                    ' After the descending sort by count, iArrayPos(0) refers to the most frequent
                    ' value, iArrayPos(1) to the next, and so on.
                    Call QuickSortIntegersDescendingViaIndex(iAuthorPropertyCount, iArrayPos, 0, UBound(sAuthorProperties))

                    ' The property contains a bar, so at least two entries exist and index 1 is
                    ' valid. A zero count at the second rank is treated as there being only one
                    ' distinct value.
                    If iAuthorPropertyCount(iArrayPos(1)) = 0 Then
                        swOutFile.WriteLine(iAuthorID(iAuthor) & vbTab & sAuthorProperties(iArrayPos(0)) & vbTab & Format(iAuthorPropertyCount(iArrayPos(0)) / iVariables, "0.000") & vbTab & "" & vbTab & "0" & vbTab & "" & vbTab & "0")
                    ElseIf UBound(sAuthorProperties) < 2 OrElse iAuthorPropertyCount(iArrayPos(2)) = 0 Then
                        swOutFile.WriteLine(iAuthorID(iAuthor) & vbTab & sAuthorProperties(iArrayPos(0)) & vbTab & Format(iAuthorPropertyCount(iArrayPos(0)) / iVariables, "0.000") & vbTab & sAuthorProperties(iArrayPos(1)) & vbTab & Format(iAuthorPropertyCount(iArrayPos(1)) / iVariables, "0.000") & vbTab & "" & vbTab & "0")
                    Else
                        swOutFile.WriteLine(iAuthorID(iAuthor) & vbTab & sAuthorProperties(iArrayPos(0)) & vbTab & Format(iAuthorPropertyCount(iArrayPos(0)) / iVariables, "0.000") & vbTab & sAuthorProperties(iArrayPos(1)) & vbTab & Format(iAuthorPropertyCount(iArrayPos(1)) / iVariables, "0.000") & vbTab & sAuthorProperties(iArrayPos(2)) & vbTab & Format(iAuthorPropertyCount(iArrayPos(2)) / iVariables, "0.000"))
                    End If
                End If
            Else
                ' Authors with an empty property still get a row, so row order matches the
                ' full-list file.
                swOutFile.WriteLine(iAuthorID(iAuthor) & vbTab & "" & vbTab & "0" & vbTab & "" & vbTab & "0" & vbTab & "" & vbTab & "0")
            End If
        Next iAuthor
        swOutFile.Close()

    End Sub

    ''' <summary>
    ''' Walks one folder tree for affiliations in the same order as the field walk: files in this
    ''' folder first, then each subfolder depth-first.
    ''' </summary>
    Private Sub CareersListAffiliationsInFolderAndSubfolders(ByRef sSubfolder As String, _
                                                             ByRef iAuthorID() As Long, ByRef iAuthorIDLessPtr() As Integer, ByRef iAuthorIDMorePtr() As Integer, ByRef iAuthorIDCount As Integer, _
                                                             ByRef iAuthorsMax As Integer, ByRef sAuthorAffiliations() As String, ByRef frmSearch As Search)

        'declarations
        Dim sFiles() As String
        Dim iFiles As Integer
        Dim sSubfolders() As String
        Dim iSubfolder As Integer

        ' Uses the same file-name pattern as the field walk, so both listings read the same set of
        ' files.
        sFiles = Directory.GetFiles(sSubfolder, sgScopusApiFilenamePattern)
        For iFiles = 0 To UBound(sFiles)
            Call CareersListAffiliationsInFile(sFiles(iFiles), iAuthorID, iAuthorIDLessPtr, iAuthorIDMorePtr, iAuthorIDCount, iAuthorsMax, sAuthorAffiliations)
        Next iFiles

        sSubfolders = Directory.GetDirectories(sSubfolder, "*.*")
        For iSubfolder = 0 To UBound(sSubfolders)
            Call CareersListAffiliationsInFolderAndSubfolders(sSubfolders(iSubfolder), iAuthorID, iAuthorIDLessPtr, iAuthorIDMorePtr, iAuthorIDCount, iAuthorsMax, sAuthorAffiliations, frmSearch)
        Next

    End Sub

End Module
