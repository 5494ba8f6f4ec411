' Matches publication records between tab-separated files by DOI and, failing that, by year,
' journal and title. It also counts how often each publication's DOI appears among the cited
' references of another file. Each input file is read as a header line followed by tab-separated
' records. DOIs and year-plus-journal keys are stored in parallel arrays (strings, less pointers,
' more pointers) that i_GetTriePositionForString fills when called with False and searches when
' called with True, where a result above zero is treated as a hit.
' MatchTitleAuthorYearJournalBetweenFiles builds both indexes from File1 and then streams File2
' through MatchPublicationsByJournal, while MatchDOIsOfPapersWithDOIsOfReferences builds a DOI
' index and then scans a references file through MatchCitedRefDoisWithPublicationDOIs.
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Web
Imports System.Math
Imports Microsoft.VisualBasic.FileIO

Partial Module WoSandScopus

    Public igWoSCitationCountMax As Integer = 500000
    Private swgJournalInfoList As StreamWriter
    Private ogCi As CitationIndex

    'PMC Text Mining Analysis Mode Constants
    Public ReadOnly igPmcExtractEmails As Integer = 0
    Public ReadOnly igPmcListReferences As Integer = 1
    Public ReadOnly igPmcListReferencesBySection As Integer = 2
    Public ReadOnly igPmcSummariseSections As Integer = 3
    Public ReadOnly igPmcTextMatch As Integer = 4
    Public ReadOnly igPmcCitationIndex As Integer = 5
    Public ReadOnly igPmcCitationIndexAndIdListBySection As Integer = 6
    Public ReadOnly igPmcDataSharingStatementsExtract As Integer = 7
    Public ReadOnly igPmcTextMatchContextSave As Integer = 8
    Public ReadOnly igPmcPubDates As Integer = 9

    ''' <summary>
    ''' Section ids run 1 to 6 and igPmcSectionCount equals the highest id, so an array declared
    ''' with that bound has a slot for every id, because VB includes the upper bound.
    ''' </summary>
    Private ReadOnly igPmcSection_Intro As Integer = 1
    Private ReadOnly igPmcSection_Background As Integer = 2
    Private ReadOnly igPmcSection_Methods As Integer = 3
    Private ReadOnly igPmcSection_Results As Integer = 4
    Private ReadOnly igPmcSection_Discussion As Integer = 5
    Private ReadOnly igPmcSection_Conclusion As Integer = 6
    Private ReadOnly igPmcSectionCount As Integer = 6
    Public igPmcWordsBeforeAndAfterQueryInContextWindow As Integer = 20
    ''' <summary>
    ''' A DOI index in the same layout that the routines below pass to i_GetTriePositionForString:
    ''' strings, less and more pointer arrays, a count and a capacity.
    ''' </summary>
    Private sgPmcDoiList() As String
    Private igPmcDoiListLessPtr() As Integer
    Private igPmcDoiListMorePtr() As Integer
    Private igPmcDoiListCount As Integer
    Private igPmcDoiListMax As Integer

    ''' <summary>
    ''' Semicolon-separated pairs of an abbreviated subject name and a two-digit code; the codes run
    ''' from 10 to 36 with 30 absent.
    ''' </summary>
    Public sgScopusBroadCategoryAbbreviatedList As String = "Multidisc 10; Ag & Bio 11; Art & Hum 12; Bio Genet 13; Bus 14; Chem Eng 15; Chem 16; Comp 17; Dec Sci 18; Earth plan 19; Econ 20; Energy 21; Eng 22; Env Sci 23; Imm & Micro 24; Mat Sci 25; Math 26; Medi 27; Neuro 28; Nurs 29; Phys 31; Psych 32; SocSci 33; Vet 34; Dent 35; Health 36"
    Public igScopusApiFirstYear As Integer = 1900
    Public igScopusApiLastYear As Integer = 2023
    Public sgScopusApiFilenamePattern As String = "*_ScopusResults.txt"
    ''' <summary>
    ''' Zero-based column positions. Positions 4, 5, 7, 8 and 18 have no constant here, and pages
    ''' (6) is declared after country (20).
    ''' </summary>
    Public ReadOnly igScopusApiIdCol As Integer = 0
    Public ReadOnly igScopusApiTitleCol As Integer = 1
    Public ReadOnly igScopusApiPublicationCol As Integer = 2
    Public ReadOnly igScopusApiIssnCol As Integer = 3
    Public ReadOnly igScopusApiDoiCol As Integer = 9
    Public ReadOnly igScopusApiDateCol As Integer = 10
    Public ReadOnly igScopusApiAbstractCol As Integer = 11
    Public ReadOnly igScopusApiKeywordsCol As Integer = 12
    Public ReadOnly igScopusApiCitedByCol As Integer = 13
    Public ReadOnly igScopusApiAuthorNamesCol As Integer = 14
    Public ReadOnly igScopusApiAuthorFirstNamesCol As Integer = 15
    Public ReadOnly igScopusApiAuthorIdsCol As Integer = 16
    Public ReadOnly igScopusApiAffiliationIdsCol As Integer = 17
    Public ReadOnly igScopusApiAffiliationNamesCol As Integer = 19
    Public ReadOnly igScopusApiCountryCol As Integer = 20
    Public ReadOnly igScopusApiPagesCol As Integer = 6
    Public ReadOnly igScopusApiQueryCol As Integer = 21

    Public sgScopusCountryList As String = ""
    Private ReadOnly igMaleGender As Integer = 1
    Private ReadOnly igFemaleGender As Integer = 0
    Private ReadOnly igUnknownGender As Integer = 2

    Public Sub MatchTitleAuthorYearJournalBetweenFiles(ByRef sFile1 As String, ByVal iDoi1Col As Integer, ByVal iTitle1Col As Integer, ByVal iAuthor1Col As Integer, ByVal iYear1Col As Integer, ByVal iJournal1Col As Integer, ByRef sFile2 As String, ByVal iDoi2Col As Integer, ByVal iTitle2Col As Integer, ByVal iAuthor2Col As Integer, ByVal iYear2Col As Integer, ByVal iJournal2Col As Integer, ByRef sSaveFile As String, ByRef iRecords As Integer, ByRef iUnmatched As Integer, ByRef iDoiMatch As Integer, ByRef iTitleMatch As Integer)
        'take each record in File2 and search File1 for the Journal (+ the year).
        'If found, then search that year of that journal
        '    if DOI present, then search for the record with that DOI in File1. If not found, then look to find a match
        '    if DOI not present or File1 is missing a record of that DOI, then:
        '        search all records for that year in the journal for a matching title (need to allow for different cases in titles!). 
        '        If that fails, then search by the first author's last name (could extract initials. which would first need to be standardised between the files)
        '        if still not found, then record the paper in the Save File as being Unmatched. 
        Dim sFile1HeaderLine As String
        Dim iMissingCount As Integer
        ' Column arguments arrive 1-based and are turned into the 0-based indexes used on
        ' String.Split results, e.g. a DOI in the third column passed as 3 becomes 2. The counters
        ' passed ByRef are only added to, so the caller must start them at zero.
        iDoi1Col = iDoi1Col - 1
        iTitle1Col = iTitle1Col - 1
        iAuthor1Col = iAuthor1Col - 1
        iYear1Col = iYear1Col - 1
        iJournal1Col = iJournal1Col - 1
        iDoi2Col = iDoi2Col - 1
        iTitle2Col = iTitle2Col - 1
        iAuthor2Col = iAuthor2Col - 1
        iYear2Col = iYear2Col - 1
        iJournal2Col = iJournal2Col - 1

        ' Capacity is one more than File1's line count, so slots from 1 upward cover every data
        ' line, since the header is not indexed.
        Dim iRecMax As Integer = 1 + i_CountLinesInFile(sFile1, False)
        Dim sSourceDoi(iRecMax) As String
        Dim sSourceRecord(iRecMax) As String
        Dim iSourceDoiLessPtr(iRecMax) As Integer
        Dim iSourceDoiMorePtr(iRecMax) As Integer
        Dim iSourceDoiCount As Integer
        IndexPublicationsByDoi(sFile1, iDoi1Col, sSourceDoi, sSourceRecord, iSourceDoiLessPtr, iSourceDoiMorePtr, iSourceDoiCount, iRecMax, iMissingCount)

        ' Starting capacity for distinct year-plus-journal keys. IndexPublicationsByJournal
        ' doubles these arrays when they are full, and because they are passed ByRef the caller's
        ' variables see the larger arrays.
        Dim iSourceYearMax As Integer = 1000
        Dim sSourceYear(iSourceYearMax) As String
        Dim iSourceYearLessPtr(iSourceYearMax) As Integer
        Dim iSourceYearMorePtr(iSourceYearMax) As Integer
        Dim iSourceYearFirstPub(iSourceYearMax) As Integer
        Dim iSourceYearLastPub(iSourceYearMax) As Integer
        Dim iSourceYearCount As Integer
        ' The per-record arrays are not grown while indexing, so they take the DOI index capacity,
        ' which gives at least one slot per data line.
        Dim iPublicationMax As Integer = iRecMax
        Dim iRecSourceYearID(iPublicationMax) As Integer
        Dim sRecTitle(iPublicationMax) As String
        Dim sRecAuthors(iPublicationMax) As String
        Dim sRecDoi(iPublicationMax) As String
        Dim sRecRecord(iPublicationMax) As String
        Dim iRecIndex(iPublicationMax) As Integer
        Dim iRecCount As Integer
        ' The last argument receives the File1 header line. It is later written as the File1
        ' half of the save file's header.
        IndexPublicationsByJournal(sFile1, iDoi1Col, iTitle1Col, iAuthor1Col, iYear1Col, iJournal1Col, sSourceYear, iSourceYearLessPtr, iSourceYearMorePtr, iSourceYearFirstPub, iSourceYearLastPub, iSourceYearCount, iSourceYearMax, iRecSourceYearID, sRecTitle, sRecAuthors, sRecDoi, sRecRecord, iRecIndex, iRecCount, iPublicationMax, sFile1HeaderLine)

        ' Streams File2 against both File1 indexes and writes one output line per non-empty File2
        ' record, whether matched or not.
        MatchPublicationsByJournal(sFile2, iDoi2Col, iTitle2Col, iAuthor2Col, iYear2Col, iJournal2Col, sSourceDoi, sSourceRecord, iSourceDoiLessPtr, iSourceDoiMorePtr, iSourceDoiCount, sSourceYear, iSourceYearLessPtr, iSourceYearMorePtr, iSourceYearFirstPub, iSourceYearLastPub, iSourceYearCount, iSourceYearMax, iRecSourceYearID, sRecTitle, sRecAuthors, sRecDoi, sRecRecord, iRecIndex, iRecCount, iPublicationMax, sFile1HeaderLine, sSaveFile, iRecords, iUnmatched, iDoiMatch, iTitleMatch)
    End Sub
    ''' <summary>
    ''' Groups File1 records by a key of year followed by journal name, so that
    ''' MatchPublicationsByJournal scans only the records of one journal-year. Records take slots 1
    ''' to iRecCount. After iIndex is sorted by key id, iSourceYearFirstIndexedPub and
    ''' iSourceYearLastIndexedPub hold, for each key id, the first and last positions in iIndex
    ''' whose records carry that key. iRecSourceYearID is passed ByVal, but as an array reference
    ''' its element writes still reach the caller.
    ''' </summary>
    Public Sub IndexPublicationsByJournal(ByRef sFile1 As String, ByVal iDoi1Col As Integer, ByVal iTitle1Col As Integer, ByVal iAuthor1Col As Integer, ByVal iYear1Col As Integer, ByVal iJournal1Col As Integer, ByRef sSourceYear() As String, ByRef iSourceYearLessPtr() As Integer, ByRef iSourceYearMorePtr() As Integer, ByRef iSourceYearFirstIndexedPub() As Integer, ByRef iSourceYearLastIndexedPub() As Integer, ByRef iSourceYearCount As Integer, ByRef iSourceYearMax As Integer, ByVal iRecSourceYearID() As Integer, ByRef sRecTitle() As String, ByRef sRecAuthors() As String, ByRef sRecDoi() As String, ByRef sRecRecord() As String, ByRef iIndex() As Integer, ByRef iRecCount As Integer, ByRef iPublicationMax As Integer, ByRef sFile1HeaderLine As String)
        Dim i As Integer
        Dim sRecord As String = Nothing
        Dim s1List() As String
        Dim sr1 As StreamReader = New StreamReader(sFile1)

        ' The header goes back to the caller for the save file. An empty file leaves sRecord as
        ' Nothing, so the loop does not run.
        sFile1HeaderLine = sr1.ReadLine()
        If sFile1HeaderLine IsNot Nothing Then
            sRecord = sr1.ReadLine()
        End If
        While sRecord IsNot Nothing
            If sRecord <> "" Then
                s1List = sRecord.Split(vbTab)
                ' The same standardisation is applied to File2 journal names before their keys are
                ' looked up.
                JournalNameMedicalAbbreviationsStandardise(s1List(iJournal1Col))
                ' Keeps only the last four characters of a longer year field, e.g. "Mar 2019"
                ' becomes "2019". Shorter values are left as they are.
                If s1List(iYear1Col).Length > 4 Then
                    s1List(iYear1Col) = s1List(iYear1Col).Substring(s1List(iYear1Col).Length - 4)
                End If
                ' Slots start at 1, so slot 0 stays unused.
                iRecCount = iRecCount + 1
                ' The key arrays are grown before the insert when every slot is in use, doubling
                ' 1000 to 2000 and so on. ReDim Preserve keeps the existing keys and pointers.
                If iSourceYearCount = iSourceYearMax Then
                    iSourceYearMax *= 2
                    ReDim Preserve sSourceYear(iSourceYearMax)
                    ReDim Preserve iSourceYearLessPtr(iSourceYearMax)
                    ReDim Preserve iSourceYearMorePtr(iSourceYearMax)
                    ReDim Preserve iSourceYearFirstIndexedPub(iSourceYearMax)
                    ReDim Preserve iSourceYearLastIndexedPub(iSourceYearMax)
                End If
                ' The key is the year then the journal, e.g. "2019" & "Lancet" gives "2019Lancet".
                ' False adds the key, and the returned slot is stored as the record's key id. The
                ' grouping below treats equal ids as one journal-year.
                iRecSourceYearID(iRecCount) = i_GetTriePositionForString(s1List(iYear1Col) & s1List(iJournal1Col), sSourceYear, iSourceYearLessPtr, iSourceYearMorePtr, iSourceYearCount, False)
                ' Dots are trimmed from both ends before question marks, so "Title?." becomes
                ' "Title" but "Title.?" keeps its dot. MatchPublicationsByJournal trims File2
                ' titles in the same order.
                sRecTitle(iRecCount) = s1List(iTitle1Col).Trim("."c).Trim("?"c)
                sRecAuthors(iRecCount) = s1List(iAuthor1Col)
                sRecDoi(iRecCount) = s1List(iDoi1Col)
                ' The whole line is kept so that a title match can append File1's full record to
                ' the output.
                sRecRecord(iRecCount) = sRecord
                iIndex(iRecCount) = iRecCount
            End If
            sRecord = sr1.ReadLine()
        End While
        sr1.Close()

        'sort each YearID
        Call QuickSortNumbersWithStringsViaIndex(iRecSourceYearID, sRecTitle, iIndex, 1, iRecCount)

        ' Walks the sorted positions and closes a group each time the id changes. For example, ids
        ' 3, 3, 5 in index order give id 3 the range 1 to 2 and id 5 the range 3 to 3.
        Dim iLastYearID As Integer = 1
        For i = 2 To iRecCount
            If iRecSourceYearID(iIndex(i)) <> iRecSourceYearID(iIndex(iLastYearID)) Then
                iSourceYearFirstIndexedPub(iRecSourceYearID(iIndex(iLastYearID))) = iLastYearID
                iSourceYearLastIndexedPub(iRecSourceYearID(iIndex(iLastYearID))) = i - 1
                iLastYearID = i
            End If
        Next
        ' The final group is closed after the loop and ends at iRecCount.
        iSourceYearFirstIndexedPub(iRecSourceYearID(iIndex(iLastYearID))) = iLastYearID
        iSourceYearLastIndexedPub(iRecSourceYearID(iIndex(iLastYearID))) = iRecCount
    End Sub


    ''' <summary>
    ''' Classifies each non-empty File2 record as a DOI match, a title match within the same
    ''' year-plus-journal group, or unmatched. It writes one line per record and adds to iRecords
    ''' and to one of iDoiMatch, iTitleMatch or iUnmatched. The arrays must come from
    ''' IndexPublicationsByDoi and IndexPublicationsByJournal built over the same File1.
    ''' </summary>
    Public Sub MatchPublicationsByJournal(ByRef sFile2 As String, ByVal iDoi2Col As Integer, ByVal iTitle2Col As Integer, ByVal iAuthor2Col As Integer, ByVal iYear2Col As Integer, ByVal iJournal2Col As Integer,
                                          ByRef sPublicationDoi() As String, ByRef sPublicationDoiInfo() As String, ByRef iPublicationDoiLessPtr() As Integer, ByRef iPublicationDoiMorePtr() As Integer, ByRef iPublicationDoiCount As Integer,
                                          ByRef sSourceYear() As String, ByRef iSourceYearLessPtr() As Integer, ByRef iSourceYearMorePtr() As Integer, ByRef iSourceYearFirstIndexedPub() As Integer,
                                          ByRef iSourceYearLastIndexedPub() As Integer, ByRef iSourceYearCount As Integer, ByRef iSourceYearMax As Integer, ByRef iRecSourceYearID() As Integer, ByRef sRecTitle() As String,
                                          ByRef sRecAuthors() As String, ByRef sRecDoi() As String, ByRef sRecRecord() As String, ByRef iRecIndex() As Integer, ByRef iRecCount As Integer, ByRef iPublicationMax As Integer,
                                          ByRef sFile1HeaderLine As String, ByRef sSaveFile As String, ByRef iRecords As Integer, ByRef iUnmatched As Integer, ByRef iDoiMatch As Integer, ByRef iTitleMatch As Integer)
        'Match based on doi, then title
        Dim j As Integer
        Dim iDoiMatchTo As Integer
        Dim sRecord As String = Nothing
        Dim sHeader As String
        Dim s2List() As String
        Dim iTitleMatchTo As Integer
        Dim sTitle As String
        Dim sr2 As StreamReader = New StreamReader(sFile2)
        ' Creating the writer overwrites any existing save file.
        Dim sw1 As StreamWriter = New StreamWriter(sSaveFile)

        sHeader = sr2.ReadLine()
        If sHeader IsNot Nothing Then
            sRecord = sr2.ReadLine()
        End If

        ' The header order mirrors each data line: three match columns, then the File2 header,
        ' then the File1 header. If File2 is empty, sHeader is Nothing and & treats it as an empty
        ' string.
        sw1.WriteLine("DOI" & vbTab & "Journal" & vbTab & "JournalYear" & vbTab & sHeader & vbTab & sFile1HeaderLine)

        While sRecord IsNot Nothing
            If sRecord <> "" Then
                s2List = sRecord.Split(vbTab)
                ' A value of -1 means no match yet. The same variable later serves as the matched
                ' flag for the title search.
                iDoiMatchTo = -1
                iRecords = iRecords + 1
                JournalNameMedicalAbbreviationsStandardise(s2List(iJournal2Col))
                If s2List(iDoi2Col) <> "" Then
                    CleanDoi(s2List(iDoi2Col))
                End If
                'Extract info from publication
                If s2List(iDoi2Col).Length > 6 Then
                    ' True makes this a lookup only. File1 DOIs were passed through CleanDoi when
                    ' indexed, just as this one was above.
                    iDoiMatchTo = i_GetTriePositionForString(s2List(iDoi2Col), sPublicationDoi, iPublicationDoiLessPtr, iPublicationDoiMorePtr, iPublicationDoiCount, True)
                    If iDoiMatchTo > 0 Then
                        sw1.WriteLine(s2List(iDoi2Col) & vbTab & s2List(iJournal2Col) & vbTab & s2List(iYear2Col) & vbTab & sRecord & vbTab & sPublicationDoiInfo(iDoiMatchTo))
                        iDoiMatch = iDoiMatch + 1
                    End If
                End If
                ' Title fallback: find the group of File1 records for this year and journal, then
                ' compare titles case-insensitively after the same trimming used in
                ' IndexPublicationsByJournal.
                If iDoiMatchTo <= 0 Then
                    ' The File2 year is used as found, without the cut to four characters applied
                    ' to File1 years. The key is therefore found only when this field already
                    ' holds the bare year.
                    iTitleMatchTo = i_GetTriePositionForString(s2List(iYear2Col) & s2List(iJournal2Col), sSourceYear, iSourceYearLessPtr, iSourceYearMorePtr, iSourceYearCount, True)
                    If iTitleMatchTo > 0 Then
                        sTitle = s2List(iTitle2Col).Trim("."c).Trim("?"c).ToLower
                        ' Only the iIndex positions belonging to this key id are scanned, and the
                        ' first equal title wins. Later records with the same title in that
                        ' journal-year are not reported.
                        For j = iSourceYearFirstIndexedPub(iTitleMatchTo) To iSourceYearLastIndexedPub(iTitleMatchTo)
                            If sRecTitle(iRecIndex(j)).ToLower = sTitle Then
                                ' This writes File1's DOI column as stored by
                                ' IndexPublicationsByJournal, which has not been through CleanDoi.
                                sw1.WriteLine(sRecDoi(iRecIndex(j)) & vbTab & s2List(iJournal2Col) & vbTab & s2List(iYear2Col) & vbTab & sRecord & vbTab & sRecRecord(iRecIndex(j)))
                                ' Set to 1 only so that the unmatched branch below is skipped.
                                iDoiMatchTo = 1
                                iTitleMatch = iTitleMatch + 1
                                Exit For
                            End If
                        Next
                    End If
                End If
                If iDoiMatchTo <= 0 Then
                    ' Unmatched lines carry no File1 columns, so they have fewer fields than
                    ' matched lines.
                    sw1.WriteLine(s2List(iDoi2Col) & vbTab & s2List(iJournal2Col) & vbTab & s2List(iYear2Col) & vbTab & sRecord)
                    iUnmatched = iUnmatched + 1
                End If
            End If
            sRecord = sr2.ReadLine()
        End While
        sr2.Close()
        sw1.Close()
    End Sub
    ''' <summary>
    ''' Counts, for each publication in the cited file, how many reference lists in the references
    ''' file contain its DOI, and collects the DOIs of those citing records. It then writes the
    ''' cited file back with two added columns. Column arguments here are used as 0-based indexes
    ''' directly. iCitedPublicationsDoiCol also picks the citing record's own DOI from the
    ''' references file, so both files need the DOI in the same column.
    ''' </summary>
    Public Sub MatchDOIsOfPapersWithDOIsOfReferences(ByRef sCitedPublicationsFile As String, ByVal iCitedPublicationsDoiCol As Integer, ByRef sReferencesFile As String, ByVal iReferenceDoiCol As Integer, ByVal sSaveFile As String,
                                                     ByRef iMissingCount As Integer)

        'Index the DOIs of publications that we want to find the references made to
        Dim iRecMax As Integer = 1 + i_CountLinesInFile(sCitedPublicationsFile, False)
        Dim sCitedPublicationDoi(iRecMax) As String
        Dim sCitedPublicationRecord(iRecMax) As String
        Dim iCitedPublicationDoiLessPtr(iRecMax) As Integer
        Dim iCitedPublicationDoiMorePtr(iRecMax) As Integer
        Dim iCitedPublicationDoiCount As Integer
        IndexPublicationsByDoi(sCitedPublicationsFile, iCitedPublicationsDoiCol, sCitedPublicationDoi, sCitedPublicationRecord, iCitedPublicationDoiLessPtr, iCitedPublicationDoiMorePtr, iCitedPublicationDoiCount, iRecMax, iMissingCount)

        'Create these arrays to store the references made to each paper and how many references were made to each paper
        Dim sReferencedByDoiList(iRecMax) As String
        ' These slots line up with the DOI index slots, so index i holds the count and DOI list
        ' for sCitedPublicationDoi(i).
        Dim iReferencedByCount(iRecMax) As Integer
        MatchCitedRefDoisWithPublicationDOIs(sReferencesFile, iReferenceDoiCol, iCitedPublicationsDoiCol, sCitedPublicationDoi, iCitedPublicationDoiLessPtr, iCitedPublicationDoiMorePtr, iCitedPublicationDoiCount, sReferencedByDoiList, iReferencedByCount)

        'Save original cited publication filewith referencing info column added
        'First, retrieve the header info from the file
        Dim i As Integer
        Dim sHeader As String
        ' The cited file is reopened only to copy its header line.
        Dim sr As StreamReader = New StreamReader(sCitedPublicationsFile)
        sHeader = sr.ReadLine()
        sr.Close()
        Dim sw As StreamWriter = New StreamWriter(sSaveFile)
        sw.WriteLine(sHeader & vbTab & "CitedRefs" & vbTab & "CitedRefDoiList")
        ' Output follows DOI index slot order and includes only indexed records, so lines without
        ' a DOI containing a dot are left out. A publication that is never cited gets 0 and an
        ' empty list.
        For i = 1 To iCitedPublicationDoiCount
            sw.WriteLine(sCitedPublicationRecord(i) & vbTab & iReferencedByCount(i) & vbTab & sReferencedByDoiList(i))
        Next
        sw.Close()
    End Sub

    ''' <summary>
    ''' Scans the references file, splits the reference column into ';'-separated entries, and pulls
    ''' a DOI from each entry containing "DOI ". Each DOI found in the publication index adds one to
    ''' iCitingDoiCount at its slot. It also appends the citing line's own DOI, taken from
    ''' iPublicationDoiCol, plus ';' to sCitingDois. A line that cites the same publication twice is
    ''' counted twice.
    ''' </summary>
    Public Sub MatchCitedRefDoisWithPublicationDOIs(ByRef sReferencesFile As String, ByVal iReferenceDoiCol As Integer, ByVal iPublicationDoiCol As Integer, ByRef sPublicationDoi() As String, ByRef iPublicationDoiLessPtr() As Integer, ByRef iPublicationDoiMorePtr() As Integer, ByRef iPublicationDoiCount As Integer, ByRef sCitingDois() As String, ByRef iCitingDoiCount() As Integer)
        Dim sRecord As String
        Dim s1List() As String
        Dim sDois() As String
        Dim sDoi As String
        Dim i As Integer
        Dim iIndex As Integer
        Dim iDoiPtr As Integer
        Dim sr As StreamReader = New StreamReader(sReferencesFile)

        'Scan the references file for doi
        sRecord = sr.ReadLine()
        If sRecord IsNot Nothing Then
            sRecord = sr.ReadLine()
        End If
        While sRecord IsNot Nothing
            s1List = sRecord.Split(vbTab)
            ' Lines too short to reach the reference column, or whose reference column has no '.',
            ' are skipped.
            If UBound(s1List) >= iReferenceDoiCol AndAlso s1List(iReferenceDoiCol).IndexOf(".") >= 0 Then
                sDois = s1List(iReferenceDoiCol).Split(";"c)
                For i = 0 To UBound(sDois)
                    If sDois(i).IndexOf("DOI ") >= 0 Then
                        ' The DOI is the text after the last space. For example, "Smith J, 2010,
                        ' V1, DOI 10.1000/abc" gives " 10.1000/abc", which ToLower and Trim turn
                        ' into "10.1000/abc".
                        iIndex = sDois(i).LastIndexOf(" ")
                        sDoi = sDois(i).Substring(iIndex).ToLower.Trim
                        If sDoi.IndexOf(".") >= 0 Then
                            ' This is a lookup only (True). A hit returns the slot that
                            ' IndexPublicationsByDoi gave that DOI, which is the slot the output
                            ' arrays share.
                            iDoiPtr = i_GetTriePositionForString(sDoi, sPublicationDoi, iPublicationDoiLessPtr, iPublicationDoiMorePtr, iPublicationDoiCount, True)
                            If iDoiPtr > 0 Then
                                iCitingDoiCount(iDoiPtr) += 1
                                ' The count is raised even when the citing line lacks the DOI
                                ' column; only the list append is skipped.
                                If UBound(s1List) >= iPublicationDoiCol Then
                                    sCitingDois(iDoiPtr) &= s1List(iPublicationDoiCol) & ";"
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            sRecord = sr.ReadLine()
        End While
        sr.Close()
    End Sub

    ''' <summary>
    ''' Reads a header line, then adds each record whose DOI column contains a '.' to the DOI index,
    ''' storing the whole line at the returned slot. Non-empty lines without such a DOI add to
    ''' iMissingCount, which is not reset here. The arrays and iPublicationDoiMax are ByRef, so any
    ''' growth reaches the caller.
    ''' </summary>
    Public Sub IndexPublicationsByDoi(ByRef sCitedPublicationsFile As String, ByVal iCitedPublicationsDoiCol As Integer, ByRef sPublicationDoi() As String, ByRef sPublicationInfo() As String, ByRef iPublicationDoiLessPtr() As Integer, ByRef iPublicationDoiMorePtr() As Integer, ByRef iPublicationDoiCount As Integer, ByRef iPublicationDoiMax As Integer, ByRef iMissingCount As Integer)
        'Index the DOIs of publications that we want to find the references made to
        Dim iPtr As Integer
        Dim sRecord As String
        Dim s1List() As String
        Dim sr As StreamReader = New StreamReader(sCitedPublicationsFile)
        ' Skips the header line.
        sRecord = sr.ReadLine
        If sRecord IsNot Nothing Then
            sRecord = sr.ReadLine
        End If
        While sRecord IsNot Nothing
            s1List = sRecord.Split(vbTab)
            If UBound(s1List) >= iCitedPublicationsDoiCol AndAlso s1List(iCitedPublicationsDoiCol).IndexOf(".") >= 0 Then
                ' Capacity is checked before each insert and doubled when full, so a new DOI
                ' always has a free slot.
                If iPublicationDoiCount = iPublicationDoiMax Then
                    iPublicationDoiMax *= 2
                    ReDim Preserve sPublicationDoi(iPublicationDoiMax)
                    ReDim Preserve sPublicationInfo(iPublicationDoiMax)
                    ReDim Preserve iPublicationDoiLessPtr(iPublicationDoiMax)
                    ReDim Preserve iPublicationDoiMorePtr(iPublicationDoiMax)
                End If
                ' The DOI is cleaned before insertion, and MatchPublicationsByJournal cleans
                ' non-empty File2 DOIs the same way before looking them up.
                CleanDoi(s1List(iCitedPublicationsDoiCol))
                iPtr = i_GetTriePositionForString(s1List(iCitedPublicationsDoiCol), sPublicationDoi, iPublicationDoiLessPtr, iPublicationDoiMorePtr, iPublicationDoiCount, False)
                sPublicationInfo(iPtr) = sRecord
            Else
                If sRecord <> "" Then
                    iMissingCount += 1
                End If
            End If
            sRecord = sr.ReadLine()
        End While
        sr.Close()
    End Sub

End Module
