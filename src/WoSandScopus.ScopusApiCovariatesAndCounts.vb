' Works over a Scopus API archive of tab-separated text files, one set per year folder, in three
' ways: it appends article-level regression covariates to lists of Scopus IDs, lists titles shared
' by several Scopus IDs, and writes per-year, per-field article counts and averages. The covariate
' path loads every ID into a trie, sorts an index over it for binary search, fetches each
' article's archive record, and computes covariates into arrays indexed by trie position. It then
' rereads the ID files and appends the matching values. The other two paths stream each year's
' files once, keeping one trie entry per distinct title or article and doubling their arrays
' before an insert could run past the end.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports Microsoft.VisualBasic.FileIO
Imports System.IO

Partial Module WoSandScopus
    ''' <summary>
    ''' Runs the first-name query search, which writes the matching Scopus IDs to sSaveFile, then
    ''' tallies that file's column 0 into a file named after it, e.g. out.txt gives out_freq.txt.
    ''' </summary>
    Public Sub FindArticlesWithinScopusAPIFilesFirstNames(ByRef sCountry As String, ByRef sGender As String, ByRef sGenderFileF As String, ByRef sGenderFileM As String, iFieldCode As Integer, ByRef sQuery As String, ByRef sScopusArchiveRootFolder As String, iFirstYear As Integer, iLastYear As Integer, ByRef sSaveFile As String, ByRef frmSearch As Search)
        'Find the ScopusIDs of articles which match the query in Scopus API archive and save them.
        FindScopusIDsOfArticlesMatchingQueryFirstNames(sCountry, sGender, sGenderFileF, sGenderFileM, iFieldCode, sQuery, sScopusArchiveRootFolder, iFirstYear, iLastYear, sSaveFile, frmSearch)
        ' Must follow the search, because it reads the file that the search has just saved.
        CountFrequencyOfTextsInColumnNAndSave(sSaveFile, 0, True, "", s_ChopFileNameExtension(sSaveFile) & "_freq.txt")
    End Sub

    ''' <summary>
    ''' Three stages share arrays by reference: read IDs into a trie with a sorted index, compute
    ''' covariates per ID, then rewrite each input file with them. Every covariate array is indexed
    ''' by an ID's insertion position in the trie, not its sorted rank.
    ''' </summary>
    Public Sub MatchArticlesWithScopusAPIFilesAddRegressionCovariates(ByRef sScopusIDFiles() As String, iScopusIdCol As Integer, ByRef sScopusArchiveRootFolder As String, iFirstYear As Integer, iLastYear As Integer, ByRef sGenderFileF As String, ByRef sGenderFileM As String, ByRef frmSearch As Search)
        'Take a file containing scopus IDs and copy it into a new file adding regression covariates. Put covariates into a _cov to aid the analysis then put both covariates and Scopus record into new
        'file - done this way beacuse files are very large ie > 2gb when combined.
        'The covariates in _cov file are In UniqueAuthors, UniqueInstitutions, UniqueCountries, FirstAuthorFemale, LastAuthorFemale, FemaleProportionOfKnown, GenderKnownProportion then 
        'the records. This to aid final Regression As 'analysis of covariance' (ANCOVA) the covariates which are specifically not of interest can be used first as covariates before the covariate of interest
        'The covariates in the final file _covRec all the other string fields from the record are appended after a tab.

        Dim sScopusId() As String
        ' iScopusIdLessPtr and iScopusIdMorePtr are the trie links for sScopusId,
        ' iScopusIdSortIndex maps sorted rank to insertion position, iScopusIdMax is the allocated
        ' capacity and iScopusIdCount the number of IDs held.
        Dim iScopusIdLessPtr(), iScopusIdMorePtr(), iScopusIdSortIndex(), iScopusIdCount, iUniqueAuthors(), iUniqueInstitutions(), iUniqueCountries(), iScopusIdMax, iFirstAuthorGender(), iLastAuthorGender() As Integer
        Dim fFemaleProportionOfKnown(), fGenderKnownProportion() As Double
        Dim sScopusRecord() As String

        frmSearch.Text = "Reading Scopus IDs from files..."
        ' DoEvents lets the form repaint its caption before the long read blocks the UI thread.
        Application.DoEvents()
        ReadScopusIDsInFiles(sScopusIDFiles, iScopusIdCol, sScopusId, iScopusIdLessPtr, iScopusIdMorePtr, iScopusIdCount, iScopusIdSortIndex, iScopusIdMax)
        ' Sized by the ID count rather than the capacity, since only positions 1 to iScopusIdCount
        ' are used. Fresh arrays start at zero, so an ID whose record is never found keeps zero
        ' covariates.
        ReDim iUniqueAuthors(iScopusIdCount) 'First index is zero!
        ReDim iUniqueInstitutions(iScopusIdCount)
        ReDim iUniqueCountries(iScopusIdCount)
        ReDim iFirstAuthorGender(iScopusIdCount)
        ReDim iLastAuthorGender(iScopusIdCount)
        ReDim fFemaleProportionOfKnown(iScopusIdCount)
        ReDim fGenderKnownProportion(iScopusIdCount)
        ReDim sScopusRecord(iScopusIdCount)
        RegressionCovariatesForScopusArticlesByScopusId(sScopusId, iScopusIdLessPtr, iScopusIdMorePtr, iScopusIdCount, iScopusIdSortIndex, sGenderFileF, sGenderFileM, sScopusArchiveRootFolder, iFirstYear, iLastYear, iUniqueAuthors, iUniqueInstitutions, iUniqueCountries, iFirstAuthorGender, iLastAuthorGender, fFemaleProportionOfKnown, fGenderKnownProportion, sScopusRecord, frmSearch)
        frmSearch.Text = "Saving results..."
        Application.DoEvents()
        SaveScopusApiFilesAndMatchingCovariates(sScopusIDFiles, iScopusIdCol, sScopusId, iScopusIdSortIndex, iScopusIdCount, iUniqueAuthors, iUniqueInstitutions, iUniqueCountries, iFirstAuthorGender, iLastAuthorGender, fFemaleProportionOfKnown, fGenderKnownProportion, sScopusRecord)
    End Sub

    ''' <summary>
    ''' Handles each ID file separately with its own pair of outputs, e.g. ids.txt gives ids_cov.txt
    ''' and ids_covRec.txt, while all files share one set of lookup arrays.
    ''' </summary>
    Private Sub SaveScopusApiFilesAndMatchingCovariates(ByRef sScopusIDFiles() As String, iScopusIdCol As Integer, ByRef sScopusId() As String, ByRef iScopusIdSortIndex() As Integer, ByRef iScopusIdCount As Integer,
            ByRef iUniqueAuthors() As Integer, ByRef iUniqueInstitutions() As Integer, ByRef iUniqueCountries() As Integer, ByRef iFirstAuthorGender() As Integer, ByRef iLastAuthorGender() As Integer,
            ByRef fFemaleProportionOfKnown() As Double, ByRef fGenderKnownProportion() As Double, ByRef sScopusRecord() As String)
        Dim iFile As Integer

        For iFile = 0 To UBound(sScopusIDFiles)
            SaveScopusApiFileAndMatchingCovariates(sScopusIDFiles(iFile), iScopusIdCol, sScopusId, iScopusIdSortIndex, iScopusIdCount, iUniqueAuthors, iUniqueInstitutions, iUniqueCountries, iFirstAuthorGender, iLastAuthorGender,
                fFemaleProportionOfKnown, fGenderKnownProportion, sScopusRecord, s_ChopFileNameExtension(sScopusIDFiles(iFile)) & "_cov.txt", s_ChopFileNameExtension(sScopusIDFiles(iFile)) & "_covRec.txt")
        Next
    End Sub

    ''' <summary>
    ''' Copies one ID file line by line, looking up each line's ID by binary search on the sorted
    ''' index and appending that article's covariates.
    ''' </summary>
    Private Sub SaveScopusApiFileAndMatchingCovariates(ByRef sScopusIDFile As String, iScopusIdCol As Integer, ByRef sScopusId() As String, ByRef iScopusIdSortIndex() As Integer, ByRef iScopusIdCount As Integer,
            ByRef iUniqueAuthors() As Integer, ByRef iUniqueInstitutions() As Integer, ByRef iUniqueCountries() As Integer, ByRef iFirstAuthorGender() As Integer, ByRef iLastAuthorGender() As Integer,
            ByRef fFemaleProportionOfKnown() As Double, ByRef fGenderKnownProportion() As Double, ByRef sScopusRecord() As String, ByRef sScopusIDFileAndCovariates As String, ByRef sScopusIDFileAndCovariatesAndRecord As String)
        Dim srIn As StreamReader
        Dim swOut As StreamWriter
        Dim swOutRec As StreamWriter
        Dim sRecord As String
        Dim sRecordFields() As String
        Dim iScopusIdPtr As Integer

        'Open the files
        srIn = New StreamReader(sScopusIDFile)
        swOut = New StreamWriter(sScopusIDFileAndCovariates)
        swOutRec = New StreamWriter(sScopusIDFileAndCovariatesAndRecord)

        sRecord = srIn.ReadLine()
        ' The first line is taken as the header. It gets the seven covariate names in the same
        ' order as the values appended below, and the _covRec header also gets element 0 of
        ' sScopusRecord, a slot outside the article positions 1 to iScopusIdCount.
        If sRecord IsNot Nothing Then
            swOut.WriteLine(sRecord & Chr(9) & "UniqueAuthors" & Chr(9) & "UniqueInstitutions" & Chr(9) & "UniqueCountries" & Chr(9) & "FirstAuthorFemale" & Chr(9) & "LastAuthorFemale" & Chr(9) & "FemaleProportionOfKnown" & Chr(9) & "GenderKnownProportion")
            swOutRec.WriteLine(sRecord & Chr(9) & "UniqueAuthors" & Chr(9) & "UniqueInstitutions" & Chr(9) & "UniqueCountries" & Chr(9) & "FirstAuthorFemale" & Chr(9) & "LastAuthorFemale" & Chr(9) & "FemaleProportionOfKnown" & Chr(9) &
                "GenderKnownProportion" & Chr(9) & sScopusRecord(0))
            sRecord = srIn.ReadLine()
        End If
        While sRecord IsNot Nothing
            sRecordFields = sRecord.Split(Chr(9))
            ' Lines too short to reach the ID column are left out of both outputs.
            If UBound(sRecordFields) >= iScopusIdCol Then
                ' The search covers sorted ranks 1 to iScopusIdCount and returns a rank, with a
                ' positive value meaning the ID was found.
                iScopusIdPtr = Sort.i_FastFindStringInIndexSortedList(sRecordFields(iScopusIdCol), sScopusId, iScopusIdSortIndex, 1, iScopusIdCount)
                If iScopusIdPtr > 0 Then
                    ' Turns the sorted rank into the insertion position that indexes the covariate
                    ' arrays. For example, if IDs were stored as 300, 100, 200, the sorted index
                    ' is 2, 3, 1, so rank 3 ("300") maps to position 1.
                    iScopusIdPtr = iScopusIdSortIndex(iScopusIdPtr)
                    ' Proportions are written with three decimals, e.g. 0.6667 becomes 0.667.
                    swOut.WriteLine(sRecord & Chr(9) & iUniqueAuthors(iScopusIdPtr) & Chr(9) & iUniqueInstitutions(iScopusIdPtr) & Chr(9) & iUniqueCountries(iScopusIdPtr) & Chr(9) & iFirstAuthorGender(iScopusIdPtr) &
                        Chr(9) & iLastAuthorGender(iScopusIdPtr) & Chr(9) & Format(fFemaleProportionOfKnown(iScopusIdPtr), "0.000") & Chr(9) & Format(fGenderKnownProportion(iScopusIdPtr), "0.000"))
                End If
                swOutRec.WriteLine(sRecord & Chr(9) & iUniqueAuthors(iScopusIdPtr) & Chr(9) & iUniqueInstitutions(iScopusIdPtr) & Chr(9) & iUniqueCountries(iScopusIdPtr) & Chr(9) & iFirstAuthorGender(iScopusIdPtr) &
                    Chr(9) & iLastAuthorGender(iScopusIdPtr) & Chr(9) & Format(fFemaleProportionOfKnown(iScopusIdPtr), "0.000") & Chr(9) & Format(fGenderKnownProportion(iScopusIdPtr), "0.000") & Chr(9) & sScopusRecord(iScopusIdPtr))
            End If
            sRecord = srIn.ReadLine()
        End While
        ' Closing flushes the buffered writers; without it the tail of each output could be lost.
        srIn.Close()
        swOut.Close()
        swOutRec.Close()
    End Sub

    ''' <summary>
    ''' Fills the caller's covariate arrays in place: it loads the two first-name lists, fetches
    ''' each ID's archive record into sScopusRecord, then computes covariates for each record found.
    ''' </summary>
    Private Sub RegressionCovariatesForScopusArticlesByScopusId(ByRef sScopusId() As String, ByRef iScopusIdLessPtr() As Integer, ByRef iScopusIdMorePtr() As Integer, ByRef iScopusIdCount As Integer, ByRef iScopusIdSortIndex() As Integer,
            ByRef sGenderFileF As String, ByRef sGenderFileM As String, ByRef sScopusArchiveRootFolder As String, iFirstYear As Integer, iLastYear As Integer,
            ByRef iUniqueAuthors() As Integer, ByRef iUniqueInstitutions() As Integer, ByRef iUniqueCountries() As Integer, ByRef iFirstAuthorGender() As Integer, ByRef iLastAuthorGender() As Integer, 
            ByRef fFemaleProportionOfKnown() As Double, ByRef fGenderKnownProportion() As Double, ByRef sScopusRecord() As String, ByRef frmSearch As Search)
        Dim sFemaleFirstNames(), sMaleFirstNames() As String
        Dim iFemaleFirstNameUpperPtr, iMaleFirstNameUpperPtr As Integer
        Dim sArticleRecordFields() As String
        Dim iArticlePtr As Integer

        'Read the gender file
        ReadAndSortTextFileLcTrim(sGenderFileF, sFemaleFirstNames, iFemaleFirstNameUpperPtr)
        ReadAndSortTextFileLcTrim(sGenderFileM, sMaleFirstNames, iMaleFirstNameUpperPtr)
        'Read scopus data for each Scopus record
        FindRecordsOfFilesByScopusID(sScopusArchiveRootFolder, sScopusId, iScopusIdSortIndex, iScopusIdCount, iFirstYear, iLastYear, sScopusRecord, frmSearch)
        'Get the covariates
        frmSearch.Text = "Calculating covariates..."
        Application.DoEvents()
        For iArticlePtr = 1 To iScopusIdCount 'This process takes only 20 min for 75k articles in single threaded processing 0 is blank.
            ' An ID with no record found stays unset, which compares equal to "", so it is skipped
            ' and keeps zero covariates.
            If sScopusRecord(iArticlePtr) <> "" Then
                sArticleRecordFields = sScopusRecord(iArticlePtr).Split(Chr(9))
                ' Passing array elements ByRef lets the callee write straight into this article's
                ' slot of each covariate array.
                RegressionCovariatesForScopusArticles(sArticleRecordFields, sMaleFirstNames, iMaleFirstNameUpperPtr, sFemaleFirstNames, iFemaleFirstNameUpperPtr, iUniqueAuthors(iArticlePtr), iUniqueInstitutions(iArticlePtr), iUniqueCountries(iArticlePtr),
                    iFirstAuthorGender(iArticlePtr), iLastAuthorGender(iArticlePtr), fFemaleProportionOfKnown(iArticlePtr), fGenderKnownProportion(iArticlePtr))
            End If
        Next iArticlePtr
    End Sub

    Private Sub ReadScopusIDsInFiles(ByRef sScopusIDFiles() As String, iScopusIdCol As Integer, ByRef sScopusId() As String, ByRef iScopusIdLessPtr() As Integer, ByRef iScopusIdMorePtr() As Integer, ByRef iScopusIdCount As Integer, ByRef iScopusIdSortIndex() As Integer, ByRef iScopusIdMax As Integer)
        Dim iFile, iIdPtr As Integer

        ' Capacity is one plus the line count of every file, header lines included, so each line
        ' could add an ID without the trie running out of room.
        iScopusIdMax = 1
        For iFile = 0 To UBound(sScopusIDFiles)
            iScopusIdMax += i_CountLinesInFile(sScopusIDFiles(iFile), False)
        Next
        ReDim sScopusId(iScopusIdMax), iScopusIdLessPtr(iScopusIdMax), iScopusIdMorePtr(iScopusIdMax)
        ' The count starts at zero so the trie fills from position 1 across all files in turn.
        iScopusIdCount = 0
        For iFile = 0 To UBound(sScopusIDFiles)
            ReadColumnOfFileIntoTrie(sScopusIDFiles(iFile), iScopusIdCol, sScopusId, iScopusIdLessPtr, iScopusIdMorePtr, iScopusIdCount, iScopusIdMax)
        Next
        'Sort in index
        ReDim iScopusIdSortIndex(iScopusIdMax)
        ' Starts from the identity index 1 to count. The sort then reorders only the index,
        ' leaving sScopusId and its trie links in insertion order, which the trie pointers depend
        ' on.
        For iIdPtr = 1 To iScopusIdCount
            iScopusIdSortIndex(iIdPtr) = iIdPtr
        Next
        QuickSortStringsViaIndex(sScopusId, iScopusIdSortIndex, 1, iScopusIdCount)
    End Sub


    ''' <summary>
    ''' Builds a title trie over the chosen years, with column 0 as the ID and column 1 as the
    ''' title. It then writes one line per title met with two or more distinct IDs, e.g. 2, 123|456
    ''' and the title.
    ''' </summary>
    Public Sub ScopusApiListDuplicateTitles(ByRef sScopusArchiveRootFolder As String, iFirstYear As Integer, iLastYear As Integer, iMinWords As Integer, ByRef sSaveFile As String, ByRef frmSearch As Search)
        'List the unique titles in Scopus API Complete files. iMinWords is an advisory, titles less than 1 word less than that wil be compared.
        Dim iMaxTitles As Integer = 3000000
        Dim sTitle(iMaxTitles), sScopusIDList(iMaxTitles) As String
        Dim iTitleLessPtr(iMaxTitles), iTitleMorePtr(iMaxTitles), iTitleIdCount(iMaxTitles), iTitleCount As Integer
        Dim iOutPtr As Integer
        Dim swOut As StreamWriter

        ListDuplicateTitles(sScopusArchiveRootFolder, iFirstYear, iLastYear, iMinWords, 0, 1, sScopusIDList, sTitle, _
            iTitleLessPtr, iTitleMorePtr, iTitleIdCount, iTitleCount, iMaxTitles, frmSearch)

        swOut = New StreamWriter(sSaveFile)
        swOut.WriteLine("Freq" & Chr(9) & "ScopusIDList" & Chr(9) & "Title")
        ' Titles come out in first-seen order, not sorted.
        For iOutPtr = 1 To iTitleCount 'Write out all those articles with more than one Scopus ID.
            If iTitleIdCount(iOutPtr) > 1 Then swOut.WriteLine(iTitleIdCount(iOutPtr) & Chr(9) & sScopusIDList(iOutPtr) & Chr(9) & sTitle(iOutPtr))
        Next
        swOut.Close()
    End Sub

    ''' <summary>
    ''' Streams each year's files and merges records by lowercased, trimmed title, keeping a
    ''' pipe-separated list of the distinct normalised IDs per title and their count.
    ''' </summary>
    Private Sub ListDuplicateTitles(ByRef sScopusArchiveRootFolder As String, iFirstYear As Integer, iLastYear As Integer, iMinWords As Integer, iIDCol As Integer, iTitleCol As Integer, ByRef sScopusIDList() As String, ByRef sTitle() As String,
            ByRef iTitleLessPtr() As Integer, ByRef iTitleMorePtr() As Integer, ByRef iTitleIdCount() As Integer, ByRef iTitleCount As Integer, ByRef iTitleMax As Integer, ByRef frmSearch As Search)
        'Read Scopus title and scopusID.
        Dim iYear, iFilePtr As Integer
        Dim sDirectories() As String
        Dim sFiles() As String
        Dim sRecord As String
        Dim srIn As StreamReader
        Dim sRecordFields() As String
        Dim iTitlePtr As Integer
        Dim iArtCntForOutput As Integer

        For iYear = iFirstYear To iLastYear
            ' Only the first subfolder returned for the year folder is searched; a year folder
            ' with no subfolders makes sDirectories(0) throw.
            sDirectories = Directory.GetDirectories(s_ScopusApiFolderMatchingYear(sScopusArchiveRootFolder, iYear), "*.*")
            sFiles = Directory.GetFiles(sDirectories(0), "*.txt")
            frmSearch.Text = "Matching files with ScopusAPI complete data from: " & iYear
            Application.DoEvents()
            For iFilePtr = 0 To UBound(sFiles) 'Open textbase file and read each record
                ' Val reads the leading four characters of the file name, which feed only the
                ' progress caption; a name without leading digits gives 0.
                iArtCntForOutput = CInt(VB.Val(s_FileNameOfFile(sFiles(iFilePtr)).Substring(0, 4)))
                srIn = New StreamReader(sFiles(iFilePtr))
                frmSearch.Text = iArtCntForOutput & "/3616: " & iYear & " found unique Scopus titles: " & iTitleCount
                Application.DoEvents()
                ' The header is skipped; an empty file leaves sRecord as Nothing and the loop
                ' never runs.
                sRecord = srIn.ReadLine 'Read the header
                If sRecord IsNot Nothing Then sRecord = srIn.ReadLine 'Read the first record
                While sRecord IsNot Nothing
                    sRecordFields = sRecord.Split(Chr(9))
                    ' Lines with too few fields are skipped, such as fragments left when an
                    ' abstract breaks across lines.
                    If UBound(sRecordFields) >= Max(iIDCol, iTitleCol) Then 'there can be a return in the Abstract for Scopus API files
                    sRecordFields(iTitleCol) = sRecordFields(iTitleCol).ToLower.Trim
                    sRecordFields(iIDCol) = s_ScopusIDAsNumberNoTrailingZeros(sRecordFields(iIDCol))
                    ' Needs at least iMinWords - 1 spaces in the trimmed title: with iMinWords 3,
                    ' "gene flow model" passes and "gene flow" does not. Doubled spaces count
                    ' twice.
                    If i_CountMatchingCharsInString(sRecordFields(iTitleCol), " ") >= iMinWords - 1 Then
                        ' Grows before inserting: with the count equal to the capacity, a new
                        ' title would need position capacity + 1, beyond the arrays.
                        If iTitleMax = iTitleCount Then
                            iTitleMax = iTitleMax * 2
                            ReDim Preserve sTitle(iTitleMax), iTitleLessPtr(iTitleMax), iTitleMorePtr(iTitleMax), sScopusIDList(iTitleMax), iTitleIdCount(iTitleMax)
                        End If
                        ' Returns the title's trie position, adding the title when it is unseen.
                        iTitlePtr = Trie.i_GetTriePositionForString(sRecordFields(iTitleCol), sTitle, iTitleLessPtr, iTitleMorePtr, iTitleCount, False)
                        ' A title met for the first time has no IDs counted yet (the last title
                        ' added also sits at the count's position, so the position can't tell).
                        If iTitleIdCount(iTitlePtr) = 0 Then 'New one
                            sScopusIDList(iTitlePtr) = sRecordFields(iIDCol)
                            iTitleIdCount(iTitlePtr) = 1
                        Else
                            ' Pipes around both sides match whole IDs only. With the list 12|345
                            ' and ID 34, "|12|345|" does not contain "|34|", so 34 is added and
                            ' the count goes to 3.
                            If ("|" & sScopusIDList(iTitlePtr) & "|").IndexOf("|" & sRecordFields(iIDCol) & "|") < 0 Then
                                sScopusIDList(iTitlePtr) &= "|" & sRecordFields(iIDCol)
                                iTitleIdCount(iTitlePtr) += 1
                            End If
                        End If
                    End If
                    End If
                    sRecord = srIn.ReadLine()
                End While
                srIn.Close()
            Next iFilePtr
        Next iYear
    End Sub

    ''' <summary>
    ''' Writes a Narrow and a Broad file, e.g. res.txt gives resNarrow.txt and resBroad.txt, each
    ''' with one header row and then one row per year.
    ''' </summary>
    Public Sub ScopusApiCountAuthorsCountriesInstitutionsCitationsPerYearByField(iMinCharsInAbstract As Integer, ByRef sCountry As String, ByVal bAllAuthorsSameNationality As Boolean, bFirstAuthorMustMatchCountry As Boolean, ByRef sGender As String, ByRef sGenderFileF As String, ByRef sGenderFileM As String, ByRef sListOfJournals As String, ByRef sQuery As String, ByRef sTitleAbstractKeywordsIndicators As String, ByRef sScopusArchiveRootFolder As String,
            iFirstYear As Integer, iLastYear As Integer, ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim swOutNarrow As StreamWriter, swOutBroad As StreamWriter
        Dim iYear As Integer

        swOutNarrow = New StreamWriter(s_ChopFileNameExtension(sSaveFile) & "Narrow.txt")
        swOutBroad = New StreamWriter(s_ChopFileNameExtension(sSaveFile) & "Broad.txt")
        swOutNarrow.Write("Year")
        swOutBroad.Write("Year")
        ' Six heading blocks in the order the per-year routine writes its values: article counts,
        ' geomeans of authors, countries, institutions and citations, then MNLCS. Changing one
        ' order without the other misaligns the columns. Narrow headings use code -2 over 1000 to
        ' 3616, broad ones -1 over 10 to 36.
        WriteFieldHeadings(-2, 1000, 3616, "_articles", swOutNarrow) 'Then write the category names
        WriteFieldHeadings(-1, 10, 36, "_articles", swOutBroad) 'Then write the category names
        WriteFieldHeadings(-2, 1000, 3616, "_GeomeanAuthors", swOutNarrow) 'Then write the category names
        WriteFieldHeadings(-1, 10, 36, "_GeomeanAuthors", swOutBroad) 'Then write the category names
        WriteFieldHeadings(-2, 1000, 3616, "_GeomeanCountries", swOutNarrow) 'Then write the category names
        WriteFieldHeadings(-1, 10, 36, "_GeomeanCountries", swOutBroad) 'Then write the category names
        WriteFieldHeadings(-2, 1000, 3616, "_GeomeanInstitutions", swOutNarrow) 'Then write the category names
        WriteFieldHeadings(-1, 10, 36, "_GeomeanInstitutions", swOutBroad) 'Then write the category names
        WriteFieldHeadings(-2, 1000, 3616, "_GeomeanCitations", swOutNarrow) 'Then write the category names
        WriteFieldHeadings(-1, 10, 36, "_GeomeanCitations", swOutBroad) 'Then write the category names
        WriteFieldHeadings(-2, 1000, 3616, "_MNLCS", swOutNarrow) 'Then write the category names
        WriteFieldHeadings(-1, 10, 36, "_MNLCS", swOutBroad) 'Then write the category names
        swOutNarrow.WriteLine()
        swOutBroad.WriteLine()
        ' Finally closes and flushes both files even if a year fails, keeping the rows already
        ' written.
        Try
            For iYear = iFirstYear To iLastYear
                ScopusApiCountAuthorsCountriesInstitutionsCitationsByField(iMinCharsInAbstract, sCountry, bAllAuthorsSameNationality, bFirstAuthorMustMatchCountry,
                        sGender, sGenderFileF, sGenderFileM, sListOfJournals, sQuery, sTitleAbstractKeywordsIndicators, sScopusArchiveRootFolder, iYear, swOutNarrow, swOutBroad, frmSearch)
            Next
        Finally
            swOutNarrow.Close()
            swOutBroad.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Appends one tab-led heading per category. Code -2 lists the narrow categories that
    ''' b_FieldCodeValid accepts, -1 lists every broad category in range, and any other code writes
    ''' nothing.
    ''' </summary>
    Public Sub WriteFieldHeadings(iFieldCode As Integer, iStartFieldCode As Integer, iEndFieldCode As Integer, ByRef sAppendText As String, ByRef swOut As StreamWriter)
        'ScienceCitationIndexCode=-2,SocialScienceCitationIndexCode=-3.ArtsAndHumanitiesCitationIndexCode=-4.BothAHCIandSSCIcode = -5 'For numbers that cross AHCI and SSCI categories.
        Dim iCat As Integer

        Select Case iFieldCode
            Case -2 'Science
                For iCat = iStartFieldCode To iEndFieldCode
                    If b_FieldCodeValid(iCat) Then swOut.Write(Chr(9) & s_ScopusCategoryName(iCat) & sAppendText)
                Next
            Case -1 'BroadScience
                ' Narrow-style codes are reduced to broad ones. With Option Strict Off the
                ' quotient is rounded to an Integer, e.g. 1000 gives 10 and 3616 gives 36.16,
                ' stored as 36.
                If iStartFieldCode > 99 Then iStartFieldCode = iStartFieldCode / 100
                If iEndFieldCode > 99 Then iEndFieldCode = iEndFieldCode / 100
                For iCat = iStartFieldCode To iEndFieldCode
                    swOut.Write(Chr(9) & s_ScopusBroadCategoryName(iCat) & sAppendText)
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Reads one year's files, collecting each distinct matching article once in a reversed-ID
    ''' trie, with flags for every narrow and broad field it appears in. It then adds NLCS values
    ''' and writes one row to each writer.
    ''' </summary>
    Public Sub ScopusApiCountAuthorsCountriesInstitutionsCitationsByField(iMinCharsInAbstract As Integer, ByRef sCountry As String, ByVal bAllAuthorsSameNationality As Boolean, bFirstAuthorMustMatchCountry As Boolean, ByRef sGender As String, ByRef sGenderFileF As String, ByRef sGenderFileM As String, ByRef sListOfJournals As String, ByRef sQuery As String, ByRef sTitleAbstractKeywordsIndicators As String, ByRef sScopusArchiveRootFolder As String, iYear As Integer,
            ByRef swOutNarrow As StreamWriter, ByRef swOutBroad As StreamWriter, ByRef frmSearch As Search)
        'Search in the chosen archive year for articles by country and field and year
        'First find all the Scopus ID that partially match (could be dups),then all the actual matches: the NLCS from that subset of Scopus IDs (subset because we will need articles days after as well, so we need 
        'to merge sorts on ID as NLCSs cannot come from other loads because there is no overlap of days as we load dateload files per year). Then geomean reference values by field and sum them and geomean them
        'to get indicator.
        'Sets of arrays are the indicators.
        Dim iMaxArticles As Integer = 5000000 'Need to do this because there can be lots of of articles.
        ' Per-article values, all indexed by the article's trie position.
        Dim iArticleAuthorsForOutputByArticle(), iArticleInstitutionsForOutputByArticle(), iArticleCountriesForOutputByArticle(), iArticleCitationsForOutputByArticle(), iArticleIdLessPtr(), iArticleIdMorePtr() As Integer
        Dim iArticlePtr As Integer
        Dim fArticleNlcsForOutputByArticle() As Single
        Dim sArticleId() As String
        ' bCountFields flags broad fields 0 to 26 and bFieldPresent flags narrow field orders for
        ' each article. The article index is the last dimension because ReDim Preserve can resize
        ' only the last one.
        Dim bCountFields(,), bFieldPresent(,) As Boolean
        ' Institutions come from the fixed column 18; the other columns come from shared
        ' constants.
        Dim ArticleIdCol As Integer = igScopusApiIdCol, AbstractCol As Integer = igScopusApiAbstractCol, ArticleCitationsCol As Integer = igScopusApiCitedByCol, ArticleAuthorsCol As Integer = igScopusApiAuthorIdsCol, ArticleInstitutionsCol As Integer = 18, ArticleCountriesCol As Integer = igScopusApiCountryCol
        Dim srIn As StreamReader
        Dim sRecord As String
        Dim sRecordFields() As String
        Dim iMatchingArticlesCount As Integer
        Dim sYearFolder As String
        Dim sNlcsFile As String
        Dim sDirectories() As String
        Dim sFiles() As String
        Dim iFilePtr, iArt, iDateCode As Integer
        Dim iMaxFieldCode As Integer = i_NarrowFieldCodeOrder(-1) 'This is l_FieldCodeInScope.Length - 1 for narrow fiellds

        ReDim iArticleAuthorsForOutputByArticle(iMaxArticles), iArticleCountriesForOutputByArticle(iMaxArticles), iArticleInstitutionsForOutputByArticle(iMaxArticles), iArticleCitationsForOutputByArticle(iMaxArticles),
            fArticleNlcsForOutputByArticle(iMaxArticles), sArticleId(iMaxArticles), bCountFields(26, iMaxArticles), bFieldPresent(iMaxFieldCode, iMaxArticles), iArticleIdLessPtr(iMaxArticles), iArticleIdMorePtr(iMaxArticles)
        sYearFolder = s_ScopusApiFolderMatchingYear(sScopusArchiveRootFolder, iYear)
        sDirectories = Directory.GetDirectories(sYearFolder, "*.*")
        ' As in ListDuplicateTitles, only the first subfolder of the year folder is read.
        sFiles = Directory.GetFiles(sDirectories(0), "*.txt")
        frmSearch.Text = "Matching files with ScopusAPI complete data from: " & iYear
        Application.DoEvents()
        For iFilePtr = 0 To UBound(sFiles) 'Open textbase file and read each record
            ' The file name's four leading digits give the file's narrow field code, used both for
            ' the narrow flag and for the broad slot below.
            iDateCode = CInt(VB.Val(s_FileNameOfFile(sFiles(iFilePtr)).Substring(0, 4)))
            ' The broad slot is the code's hundreds less 10: 1203 gives 12 - 10 = 2, 1000 gives 0
            ' and 3616 gives 26, matching the 0 to 26 range of bCountFields.
            iArt = (iDateCode \ 100) - 10
            srIn = New StreamReader(sFiles(iFilePtr))
            frmSearch.Text = iDateCode & "/3616: " & iYear & " matched " & iMatchingArticlesCount
            Application.DoEvents()
            sRecord = srIn.ReadLine 'Read the header
            If sRecord IsNot Nothing Then sRecord = srIn.ReadLine 'Read the first record
            While sRecord IsNot Nothing
                sRecordFields = sRecord.Split(Chr(9))
                ' Needs at least 22 fields; shorter fragments from abstracts broken across lines
                ' are skipped.
                If UBound(sRecordFields) >= 21 Then 'there can be a return in the Abstract for Scopus API files
                    ' A negative minimum turns off the abstract-length filter; the length is
                    ' counted in characters.
                    If iMinCharsInAbstract < 0 OrElse sRecordFields(AbstractCol).Length >= iMinCharsInAbstract Then 'Exclude those articles with fewer words in their abstracts.
                        ' The country test is a plain substring search on the country field, so an
                        ' empty sCountry accepts every record.
                        If sCountry = "" OrElse sRecordFields(ArticleCountriesCol).IndexOf(sCountry) >= 0 Then 'If an article matches the geographic area
                            If Not bAllAuthorsSameNationality Then 'If A SINGLE AUTHOR IS ENOUGH FROM AN AREA THEN
                                ' With bFirstAuthorMustMatchCountry, the country must start the
                                ' field, which is where the first author's entry sits.
                                If Not bFirstAuthorMustMatchCountry OrElse sRecordFields(ArticleCountriesCol).IndexOf(sCountry) = 0 Then
                                    'Must be first author
                                    If sTitleAbstractKeywordsIndicators = "" Then
                                        If sListOfJournals = "" Then  'If something the search has matched 
                                            ' Grows before inserting so that the next new article
                                            ' has a slot.
                                            If iMatchingArticlesCount = iMaxArticles Then
                                                iMaxArticles = iMaxArticles * 2
                                                ReDim Preserve iArticleAuthorsForOutputByArticle(iMaxArticles), iArticleCountriesForOutputByArticle(iMaxArticles),
                                                            iArticleInstitutionsForOutputByArticle(iMaxArticles), iArticleCitationsForOutputByArticle(iMaxArticles),
                                                            fArticleNlcsForOutputByArticle(iMaxArticles), sArticleId(iMaxArticles), bCountFields(26, iMaxArticles),
                                                            bFieldPresent(iMaxFieldCode, iMaxArticles), iArticleIdLessPtr(iMaxArticles), iArticleIdMorePtr(iMaxArticles)
                                            End If
                                            ' The key is the ID with the SCOPUS_ID: prefix removed
                                            ' and then reversed, e.g. SCOPUS_ID:85012345 becomes
                                            ' 54321058. This trie is later handed to
                                            ' ScopusApiReadNlcsReversed, so the key form must stay
                                            ' in step with it.
                                            iArticlePtr = Trie.i_GetTriePositionForString(StrReverse(sRecordFields(ArticleIdCol).Replace("SCOPUS_ID:", "")), sArticleId, iArticleIdLessPtr, iArticleIdMorePtr, iMatchingArticlesCount, False)
                                            ' Flags are set on every sighting, so an article found
                                            ' in several field files counts once in each of those
                                            ' fields.
                                            bCountFields(iArt, iArticlePtr) = True
                                            bFieldPresent(i_NarrowFieldCodeOrder(iDateCode), iArticlePtr) = True
                                            ' Properties are taken from the record for which the
                                            ' trie position equals the count, as it does right
                                            ' after an insertion.
                                            If iArticlePtr = iMatchingArticlesCount Then 'New one
                                                iArticleAuthorsForOutputByArticle(iArticlePtr) = i_CountUniqueNonEmptyValuesInListIgnoringNA(sRecordFields(ArticleAuthorsCol), "|")
                                                iArticleCountriesForOutputByArticle(iArticlePtr) = i_CountUniqueNonEmptyValuesInListIgnoringNA(sRecordFields(ArticleCountriesCol), "|")
                                                iArticleInstitutionsForOutputByArticle(iArticlePtr) = i_CountUniqueNonEmptyValuesInListIgnoringNA(sRecordFields(ArticleInstitutionsCol), "|")
                                                ' Val reads the leading number, so a blank or
                                                ' non-numeric citation count gives 0.
                                                iArticleCitationsForOutputByArticle(iArticlePtr) = CInt(VB.Val(sRecordFields(ArticleCitationsCol)))
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                sRecord = srIn.ReadLine()
            End While
            srIn.Close()
        Next iFilePtr

        sNlcsFile = sYearFolder & "\publicationNlcsAll.txt"
        ' The NLCS file is rebuilt in the year folder, then read into
        ' fArticleNlcsForOutputByArticle by looking each entry up in the article trie.
        MakePublicationNlcsAllFileForYear(sScopusArchiveRootFolder, iYear, sNlcsFile, frmSearch)
        ScopusApiReadNlcsReversed(sNlcsFile, sArticleId, iArticleIdLessPtr, iArticleIdMorePtr, iMatchingArticlesCount, fArticleNlcsForOutputByArticle)

        ' The row layout must match the header: the year, then counts, the four geomean blocks and
        ' mean NLCS. Narrow blocks span field orders 1 to iMaxFieldCode and broad blocks span 0 to
        ' 26.
        swOutNarrow.Write(iYear)
        swOutBroad.Write(iYear)
        WriteArticleCounts(bFieldPresent, 1, iMaxFieldCode, iMatchingArticlesCount, swOutNarrow) 'No or minimum count value
        WriteArticleCounts(bCountFields, 0, 26, iMatchingArticlesCount, swOutBroad) 'No minimum count value - all count
        WriteGeoMean0ArticleProperty(iArticleAuthorsForOutputByArticle, bFieldPresent, 1, iMaxFieldCode, iMatchingArticlesCount, swOutNarrow)
        WriteGeoMean0ArticleProperty(iArticleAuthorsForOutputByArticle, bCountFields, 0, 26, iMatchingArticlesCount, swOutBroad)
        WriteGeoMean0ArticleProperty(iArticleCountriesForOutputByArticle, bFieldPresent, 1, iMaxFieldCode, iMatchingArticlesCount, swOutNarrow)
        WriteGeoMean0ArticleProperty(iArticleCountriesForOutputByArticle, bCountFields, 0, 26, iMatchingArticlesCount, swOutBroad)
        WriteGeoMean0ArticleProperty(iArticleInstitutionsForOutputByArticle, bFieldPresent, 1, iMaxFieldCode, iMatchingArticlesCount, swOutNarrow)
        WriteGeoMean0ArticleProperty(iArticleInstitutionsForOutputByArticle, bCountFields, 0, 26, iMatchingArticlesCount, swOutBroad)
        WriteGeoMean1ArticleProperty(iArticleCitationsForOutputByArticle, bFieldPresent, 1, iMaxFieldCode, iMatchingArticlesCount, swOutNarrow)
        WriteGeoMean1ArticleProperty(iArticleCitationsForOutputByArticle, bCountFields, 0, 26, iMatchingArticlesCount, swOutBroad)
        WriteMeanArticleProperty(fArticleNlcsForOutputByArticle, bFieldPresent, 1, iMaxFieldCode, iMatchingArticlesCount, swOutNarrow)
        WriteMeanArticleProperty(fArticleNlcsForOutputByArticle, bCountFields, 0, 26, iMatchingArticlesCount, swOutBroad)

        ' Ends this year's row in both files.
        swOutNarrow.WriteLine()
        swOutBroad.WriteLine()
    End Sub
End Module
