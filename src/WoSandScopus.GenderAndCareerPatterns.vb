' Builds a citation-frequency table from a Scopus reference column, adds a gender column to a
' tab-separated author file by matching first names against per-country male and female name
' lists, and measures how authors' subject categories change between their earliest and latest
' publications. The gender path reads names and countries, orders authors by country through an
' index array, then loads each country's name lists in turn and writes M, F or U into a shared
' gender array, which is appended when the file is rewritten. The career path reads author,
' publication and author-publication link files into parallel arrays. It then finds each author's
' first and last link position and first year, and selects authors by country, start year and
' publication count. For each subject category it tallies whether each author stays in it, leaves
' it, joins it or avoids it, and writes one table for each combination of start year, country and
' window size.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Partial Module WoSandScopus
    ''' <summary>
    ''' Returns the number of entries written. The entry index and arrays are passed to the reader
    ''' for every file, so counts from all files accumulate into one table before anything is saved.
    ''' </summary>
    Public Function i_ConvertScopusReferenceListToCitationIndex(ByRef sInputScopusFile As String, ByVal bRepeatForAllFiles As Boolean, ByVal iReferencesCol As Integer, ByRef sSaveFile As String, ByRef frmSearch As Search) As Integer
        'This procedure reads the reference list part of the data in a Scopus file
        'and uses it to construct a citation index that only contains references
        'appearing in more than one document, in order of descreasing frequency
        'It does not extract the disambiguated author name and publication year
        'references but keeps the full reference in tact so that it can be used 
        'later

        Dim iEntryCount As Integer = 100000
        'temporary arrays for reading and sorting
        Dim sReferenceList(iEntryCount) As String, sReferenceSort(iEntryCount) As String
        ' All files share a fixed capacity of 100000 slots, and the save loop reads slots 1 to
        ' iEntryIndex.
        Dim iSortIndexPos1(iEntryCount) As Integer, iSortIndexPos2(iEntryCount) As Integer, iCitationFreq(iEntryCount) As Integer
        'read the reference strings (cumulative since the arrays were declared)
        Dim iEntryIndex As Integer, sReferenceDelimiter As String
        sReferenceDelimiter = ";"
        If bRepeatForAllFiles Then
            ' Takes every .txt file in the folder that holds the input file, including that file
            ' itself, so in this mode the chosen file only picks the folder.
            For Each sFile As String In IO.Directory.GetFiles(s_FolderOfFile(sInputScopusFile), "*.txt")
                ReadTrieOfMultipleColumnReferencesFreq(sFile, iReferencesCol, sReferenceDelimiter, sReferenceList, iSortIndexPos1, iSortIndexPos2, sReferenceSort, iCitationFreq, iEntryIndex, iEntryCount)
            Next
        Else
            ReadTrieOfMultipleColumnReferencesFreq(sInputScopusFile, iReferencesCol, sReferenceDelimiter, sReferenceList, iSortIndexPos1, iSortIndexPos2, sReferenceSort, iCitationFreq, iEntryIndex, iEntryCount)
        End If

        'save each reference with its citation frequency
        Dim sw As New System.IO.StreamWriter(sSaveFile)
        sw.WriteLine("Count" & vbTab & "References")
        Dim iEntry As Integer
        ' Entries are written in array order, so any ordering comes from how the reader filled
        ' sReferenceSort and iCitationFreq. A zero iEntryIndex writes only the header.
        For iEntry = 1 To iEntryIndex
            sw.WriteLine(CStr(iCitationFreq(iEntry)) & vbTab & sReferenceSort(iEntry))
        Next iEntry
        sw.Close()

        i_ConvertScopusReferenceListToCitationIndex = iEntryIndex
    End Function

    ''' <summary>
    ''' Authors are matched to rows by position: author g is the g-th data row that passed the
    ''' column test. The same test is applied again when the file is rewritten, so gender g lands
    ''' back on that row.
    ''' </summary>
    Public Sub AddAuthorGenderColToEndOfFileByCountryAndFirstName(ByRef sGenderFolder As String, ByRef sAuthorInfoFile As String, ByVal iFirstNameCol As Integer, ByVal bFirstNameColStartsWithLastName As Boolean, ByVal iCountryCol As Integer, ByRef frmSearch As Search)
        ' The arrays run from 0 to the line count and authors are stored from index 1, so every
        ' data row fits.
        Dim iEntryCount As Integer = i_CountLinesInFile(sAuthorInfoFile, False)
        Dim sFirstName(iEntryCount) As String, sCountry(iEntryCount) As String
        Dim sGender(iEntryCount) As String, iCountrySortIndexPos1(iEntryCount) As Integer
        Dim iNumOfAuthors As Integer
        LookBusyAgain("Reading author name and country", frmSearch, 0, 0)
        ReadNamesAndCountries(sAuthorInfoFile, iFirstNameCol, bFirstNameColStartsWithLastName, iCountryCol, sFirstName, sCountry, iNumOfAuthors)

        'make author by country matching indices (faster than sorting)
        Dim g As Integer
        For g = 1 To iNumOfAuthors
            ' The index starts as the identity order so that, after the sort, it lists author
            ' slots grouped by country. b_RecordAuthorGenderByCountryAndFirstName reads names and
            ' countries through this index.
            iCountrySortIndexPos1(g) = g
        Next
        Sort.QuickSort2StringsViaIndex(sCountry, sFirstName, iCountrySortIndexPos1, 1, iNumOfAuthors) 'sort authors by countries

        'generate list of unique countries (not sorted)
        Dim iCountryNameFreq() As Integer
        Dim sCountryList() As String
        Dim iNumOfCountries As Integer
        LookBusyAgain("Counting country frequencies", frmSearch, 0, 0)

        ' Tallies each distinct country among authors 1 to iNumOfAuthors into sCountryList and
        ' iCountryNameFreq, which are read from position 1 below.
        Stats.FrequencyTableOfStringArray(sCountry, 1, iNumOfAuthors, sCountryList, iCountryNameFreq, iNumOfCountries)

        'for each country, process all relevant names
        LookBusyAgain("Annotating first names for gender", frmSearch, 0, 0)

        Dim iCountryNameFreqSortIndexPos1(iNumOfCountries) As Integer
        For g = 1 To iNumOfCountries 'create index array for names within countries
            iCountryNameFreqSortIndexPos1(g) = g
        Next
        ' Countries are visited from most to least authors, so prompts for missing name files come
        ' first for the largest countries. For example, frequencies 50, 200, 7 give the visiting
        ' order 2, 1, 3.
        Sort.QuickSortNumbersDescendingViaIndex(iCountryNameFreq, iCountryNameFreqSortIndexPos1, 1, iNumOfCountries)

        For g = 1 To iNumOfCountries
            LookBusyAgain("Gendering country " & g & ":  " & sCountryList(iCountryNameFreqSortIndexPos1(g)), frmSearch, 0, 0)
            ' Each call fills sGender only for authors of one country. Authors whose country is
            ' skipped keep an empty entry, which is written as an empty column.
            b_RecordAuthorGenderByCountryAndFirstName(sGenderFolder, sCountryList(iCountryNameFreqSortIndexPos1(g)), sFirstName, sCountry, iCountrySortIndexPos1, sGender, iNumOfAuthors)
        Next

        ' File.Move fails when the destination exists, so the message box pauses until the user
        ' clears the old backup name.
        If System.IO.File.Exists(sAuthorInfoFile & ".bak") Then MsgBox("Please delete, remove or rename the backup file " & sAuthorInfoFile & ".bak and then press OK")
        ' Moving the original aside lets the reader stream from the backup while the original path
        ' is written afresh.
        System.IO.File.Move(sAuthorInfoFile, sAuthorInfoFile & ".bak")

        LookBusyAgain("Saving results", frmSearch, 0, 0)

        Dim sr As New System.IO.StreamReader(sAuthorInfoFile & ".bak")
        Dim sw As New System.IO.StreamWriter(sAuthorInfoFile)

        'load each line in turn, add a row for gender and save in other file
        Dim iMaxCol As Integer = Math.Max(iFirstNameCol, iCountryCol)
        Dim sLineText As String

        Dim iLine As Integer
        sLineText = sr.ReadLine         'treat header line
        Dim sWords() As String
        sw.WriteLine(sLineText & vbTab & "Gender")

        sLineText = sr.ReadLine 'read second line
        Dim iGenderPos As Integer
        Do Until sLineText Is Nothing
            sWords = sLineText.Split(vbTab)  'load words into array
            ' Rows with too few columns are not copied, so the rewritten file holds only the
            ' header and the rows that took part in gendering.
            If UBound(sWords) >= iMaxCol Then 'if enough columns, try to process
                ' The counter advances on exactly the rows that ReadNamesAndCountries counted,
                ' which keeps each row aligned with its gender.
                iGenderPos = iGenderPos + 1 'read gender data (synchronised if author count is the same)
                sw.WriteLine(sLineText & vbTab & sGender(iGenderPos))
            End If
            sLineText = sr.ReadLine         'read next line
        Loop
        sr.Close()
        sw.Close()

    End Sub

    ''' <summary>
    ''' Returns False when no usable female or male list is found, and True otherwise. This includes
    ''' a blank or NA country, where nothing is written. Relies on iCountryNameIndex listing authors
    ''' grouped by country.
    ''' </summary>
    Public Function b_RecordAuthorGenderByCountryAndFirstName(ByRef sGenderFolder As String, ByRef sSelectedCountry As String, ByRef sFirstName() As String, ByRef sCountry() As String, ByRef iCountryNameIndex() As Integer, ByRef sGender() As String, ByVal iAuthorCount As Integer) As Boolean
        ' The Static value lasts across calls. Once the user blanks a prompt or names a missing
        ' file, later countries with no default list are skipped without asking.
        Static bStopAskingForFileSearch As Boolean = True 'set to False when a blank file name is given, to stop asking
        Dim sCountryCode As String, sFemaleFileName As String, sMaleFileName As String
        If sSelectedCountry = "" Or sSelectedCountry = "NA" Then Return True
        Dim iMatchFreq As Integer = 0
        ' Two country spellings map to short codes used in list file names, and every other
        ' country is used as written. For example, Japan gives the file name "Female names
        ' Japan.txt" inside sGenderFolder.
        Select Case sSelectedCountry
            Case "United Kingdom"
                sCountryCode = "UK"
            Case "United States"
                sCountryCode = "USA"
            Case Else
                sCountryCode = sSelectedCountry
        End Select
        sFemaleFileName = sGenderFolder & "\Female names " & sCountryCode & ".txt"
        If System.IO.File.Exists(sFemaleFileName) = False And bStopAskingForFileSearch = False Then Return False
        ' Prompts only when the default file is missing and asking is still enabled, offering the
        ' expected path as the default.
        If System.IO.File.Exists(sFemaleFileName) = False Then sFemaleFileName = InputBox("Female file name or blank to skip this and future unknown countries", sSelectedCountry, sFemaleFileName)
        If sFemaleFileName = "" OrElse System.IO.File.Exists(sFemaleFileName) = False Then bStopAskingForFileSearch = False : Return False

        ' The male list is expected beside the female list, with Female replaced by Male. If the
        ' path has no \Female segment the replacement changes nothing, and the user is asked
        ' instead.
        sMaleFileName = sFemaleFileName.Replace("\Female ", "\Male ")
        If sFemaleFileName = sMaleFileName Then sMaleFileName = InputBox("Male file name", sSelectedCountry, sMaleFileName)
        If sMaleFileName = "" OrElse System.IO.File.Exists(sMaleFileName) = False Then Return False

        Dim sFemaleList() As String = s_ReadFile(sFemaleFileName, True, True)
        Dim sMaleList() As String = s_ReadFile(sMaleFileName, True, True)
        ' Element 0 is trimmed and lower-cased so that it compares like the lower-cased author
        ' keys built below.
        sFemaleList(0) = sFemaleList(0).Trim.ToLower : sMaleList(0) = sMaleList(0).Trim.ToLower 'the lists have no header line

        Dim iMaleSortPos1(UBound(sMaleList) + 1) As Integer
        Dim iFemaleSortPos1(UBound(sFemaleList) + 1) As Integer

        'make M-F determination sort indices
        Dim g As Integer
        For g = 1 To UBound(sMaleList)
            iMaleSortPos1(g) = g
        Next
        For g = 1 To UBound(sFemaleList)
            iFemaleSortPos1(g) = g
        Next

        ' These sorts build the index order that i_FastFindStringInIndexSortedList searches below.
        Sort.QuickSortStringsViaIndex(sFemaleList, iFemaleSortPos1, 0, UBound(sFemaleList))
        Sort.QuickSortStringsViaIndex(sMaleList, iMaleSortPos1, 0, UBound(sMaleList))

        'process authors
        Dim sFirstWord As String, iNameSpacePos As Integer

        Dim bAddedMatchDetails As Boolean = False
        Dim iMatchPos As Integer
        ' Walks authors in country order through the index. Only the run belonging to
        ' sSelectedCountry is labelled.
        For g = 1 To iAuthorCount
            If sCountry(iCountryNameIndex(g)) = sSelectedCountry Then
                ' The key is the lower-cased first word, so " Maria Luisa" becomes "maria".
                sFirstWord = sFirstName(iCountryNameIndex(g)).ToLower.Trim
                iNameSpacePos = sFirstWord.IndexOf(" ")
                If iNameSpacePos > 0 Then sFirstWord = sFirstWord.Substring(0, iNameSpacePos)
                ' Keys of two characters or fewer, such as the initial "j.", are not looked up and
                ' are recorded as U.
                If sFirstWord.Length > 2 Then
                    ' The male list is searched first, so a name found in both lists is recorded
                    ' as M.
                    iMatchPos = Sort.i_FastFindStringInIndexSortedList(sFirstWord, sMaleList, iMaleSortPos1, 1, UBound(sMaleList))
                    If iMatchPos > 0 Then
                        sGender(iCountryNameIndex(g)) = "M"
                    Else
                        iMatchPos = Sort.i_FastFindStringInIndexSortedList(sFirstWord, sFemaleList, iFemaleSortPos1, 1, UBound(sFemaleList))
                        If iMatchPos > 0 Then
                            sGender(iCountryNameIndex(g)) = "F"
                        Else
                            sGender(iCountryNameIndex(g)) = "U"
                        End If
                    End If
                Else
                    sGender(iCountryNameIndex(g)) = "U"
                End If
                iMatchFreq = iMatchFreq + 1
            Else
                'countryname sorted so if a change just stop (but don't if iMatchFreq=0 to allow for mis-cased first country)
                If iMatchFreq > 0 Then Exit For
            End If

        Next
        Return True

    End Function
    ''' <summary>
    ''' Stores authors from index iAuthorCount+1 onwards, so the caller's count must start at zero
    ''' for a fresh read. The header line is skipped, and only rows with more fields than the larger
    ''' column index are kept.
    ''' </summary>
    Private Sub ReadNamesAndCountries(ByRef sAuthorInfoFile As String, ByVal iFirstNameCol As Integer, ByVal bFirstNameColStartsWithLastName As Boolean, ByVal iCountryCol As Integer, ByRef sFirstName() As String, ByRef sCountry() As String, ByRef iAuthorCount As Integer)
        Dim iMaxCol As Integer = Math.Max(iFirstNameCol, iCountryCol)
        Dim sr As New System.IO.StreamReader(sAuthorInfoFile)
        Dim sLineText As String = sr.ReadLine         'treat header line
        If sLineText IsNot Nothing Then
            sLineText = sr.ReadLine 'read second line
            Dim sWords() As String
            Dim iNameSpacePos As Integer
            Do Until sLineText Is Nothing
                sWords = sLineText.Split(vbTab)  'load words into array
                If UBound(sWords) >= iMaxCol Then 'if enough columns, try to process
                    iAuthorCount = iAuthorCount + 1

                    ' Quote marks are stripped from both ends before the comma search.
                    If sWords(iFirstNameCol).IndexOf("""") >= 0 Then sWords(iFirstNameCol) = sWords(iFirstNameCol).Trim(""""c)
                    iNameSpacePos = sWords(iFirstNameCol).IndexOf(",")
                    ' With the flag set, or when there is no comma, the text after the first comma
                    ' is taken. With no comma IndexOf gives -1, so Substring(0) keeps the whole
                    ' field. For example, "Smith, John A." gives "John A.". Without the flag, a
                    ' field containing a comma is kept whole.
                    If bFirstNameColStartsWithLastName = True Or iNameSpacePos < 0 Then
                        sFirstName(iAuthorCount) = sWords(iFirstNameCol).Substring(iNameSpacePos + 1).Trim
                    Else
                        sFirstName(iAuthorCount) = sWords(iFirstNameCol)
                    End If

                    iNameSpacePos = sFirstName(iAuthorCount).IndexOf(" ")
                    'make sure leading spaces are ignored.
                    If iNameSpacePos >= 0 Then
                        sFirstName(iAuthorCount) = sFirstName(iAuthorCount).Trim
                        iNameSpacePos = sFirstName(iAuthorCount).IndexOf(" ")
                    End If
                    ' Drops a leading token of up to two characters when more than two characters
                    ' follow the space. For example, "J. Maria" (space at 2, length 8) becomes
                    ' "Maria".
                    If iNameSpacePos >= 0 AndAlso iNameSpacePos < 3 AndAlso sFirstName(iAuthorCount).Length - 3 > iNameSpacePos Then 'for papers with first name initials separated by a space, get rid of first one, treating|V. A.| the same as |A.|
                        sFirstName(iAuthorCount) = sFirstName(iAuthorCount).Substring(iNameSpacePos + 1)
                        iNameSpacePos = sFirstName(iAuthorCount).IndexOf(" ")
                    End If
                    ' Keeps only the first word, so "John A." becomes "John".
                    If iNameSpacePos > 0 Then sFirstName(iAuthorCount) = sFirstName(iAuthorCount).Substring(0, iNameSpacePos).Trim

                    TextProcessing.ConvertEscapedAccentedCharsToUnaccented(sFirstName(iAuthorCount))

                    sCountry(iAuthorCount) = sWords(iCountryCol)
                    If sCountry(iAuthorCount).IndexOf("""") >= 0 Then sCountry(iAuthorCount) = sCountry(iAuthorCount).Trim(""""c)

                End If
                sLineText = sr.ReadLine 'read next line
            Loop
        End If
        sr.Close()

    End Sub

    ''' <summary>
    ''' Reads three fixed-name files from the folder, sizing each set of arrays by its file's line
    ''' count, then runs a nested parameter sweep. Authors and publications are read before the
    ''' links, because the link reader receives both filled arrays.
    ''' </summary>
    Public Sub AnalyseCareers(ByRef sInputScopusFolder As String, ByRef sSaveFile As String, ByRef frmSearch As Search)


        ' Authors with fewer counted publications than this are left out of every analysis.
        Dim iMinimumArticleCount As Integer = 10

        Dim sAuthorIdAuthIdEntryFileName = sInputScopusFolder & "\AuthPaperDetails_authors.txt"
        Dim sPaperIdPaperIdEntryFileName = sInputScopusFolder & "\AuthPaperDetails_ScopusIDs.txt"
        Dim sAuthorScopusLinkEntryFilename = sInputScopusFolder & "\AuthPaperDetails_AuthIdScopusId.txt"

        'allocate arrays for authorID-author record link
        Dim iAuthorIDCount As Integer = i_CountLinesInFile(sAuthorIdAuthIdEntryFileName, False)
        Dim iAuthorID(iAuthorIDCount) As Long, iAuthorIDFreq(iAuthorIDCount) As Integer
        Dim iAuthorIDAuthIdPos(iAuthorIDCount) As Integer, iAuthorIDScopusIdFreq(iAuthorIDCount) As Integer
        Dim iAuthorIDFirstLinkPos(iAuthorIDCount) As Integer, iAuthorIDLastLinkPos(iAuthorIDCount) As Integer
        Dim iAuthorGender(iAuthorIDCount) As Integer
        Dim iReturnedAuthorCount As Integer
        Dim sFirstName(iAuthorIDCount) As String, sLastname(iAuthorIDCount) As String
        'allocate arrays for scopusID-paper record link
        Dim iPaperIDCount As Integer = i_CountLinesInFile(sPaperIdPaperIdEntryFileName, False)
        Dim iScopusID(iPaperIDCount) As Long, iLanguage(iPaperIDCount) As Integer, iCountry(iPaperIDCount) As Integer, iScopusCategoryID(iPaperIDCount) As Integer
        Dim iScopusID2 As Integer
        ' Holds up to four subject category codes per publication, in rows 0 to 3. A 0 ends a
        ' publication's list when patterns are counted.
        Dim iScopusFieldID(3, iPaperIDCount) As Integer

        'allocate arrays for authorID-scopusID link
        Dim iAAlinkCount As Integer = i_CountLinesInFile(sAuthorScopusLinkEntryFilename, False)
        Dim iAAlinkAuthorPos(iAAlinkCount) As Integer, iAAlinkScopusPos(iAAlinkCount) As Integer, iAAlinkYear(iAAlinkCount) As Integer
        Dim iReturnedScopusId As Integer

        'read each authorIdEntry line in turn

        frmSearch.Text = "Reading " & iAuthorIDCount & " author details"

        ' DoEvents lets the form repaint its new title before each long read.
        System.Windows.Forms.Application.DoEvents()

        CareersAuthorFileRead(sAuthorIdAuthIdEntryFileName, iAuthorID, iAuthorIDFreq, iAuthorIDAuthIdPos, iAuthorIDScopusIdFreq, iReturnedAuthorCount, iAuthorGender, sFirstName, sLastname)

        frmSearch.Text = "Reading " & iPaperIDCount & " publication details"
        System.Windows.Forms.Application.DoEvents()
        CareersScopusFileRead(sPaperIdPaperIdEntryFileName, iScopusID, iLanguage, iCountry, iScopusCategoryID, iScopusFieldID, iScopusID2)

        frmSearch.Text = "Reading " & iAAlinkCount & " author/publication links"
        System.Windows.Forms.Application.DoEvents()

        CareersAuthorScopusLinkFileRead(sAuthorScopusLinkEntryFilename, iAuthorID, iAuthorIDFreq, iAuthorIDAuthIdPos, iReturnedAuthorCount, iScopusID, iLanguage, iCountry, iScopusCategoryID, iScopusID2, iAAlinkAuthorPos, iAAlinkScopusPos, iAAlinkYear, iReturnedScopusId)

        frmSearch.Text = "Creating array of first and last link id entry for each author"
        System.Windows.Forms.Application.DoEvents()
        'get record card of all publications for each author (list ordered from first to last)
        CareersAuthorFirstAndLastScopusPubLinkRecord(iAAlinkAuthorPos, iReturnedScopusId, iAuthorIDFirstLinkPos, iAuthorIDLastLinkPos)
        frmSearch.Text = "Finding first publication year for each author"
        Dim iAuthorFirstPubYear(iAuthorIDCount) As Integer
        System.Windows.Forms.Application.DoEvents()
        ' The first year is the minimum over all of an author's links, so it does not depend on
        ' link order.
        CareersAuthorFirstPublicationYear(iAAlinkAuthorPos, iAAlinkYear, iReturnedScopusId, iAuthorFirstPubYear)

        frmSearch.Text = "Saving author info with years"
        System.Windows.Forms.Application.DoEvents()

        CareersSaveAuthorListWithYear(iAuthorID, iAuthorIDScopusIdFreq, sFirstName, sLastname, iAuthorFirstPubYear, iReturnedAuthorCount, s_ChopFileNameExtension(sAuthorIdAuthIdEntryFileName) & "Year.txt")
        CareersSaveAuthorPublicationsForSortedLinks(55396590500, iAuthorID, iScopusID, iScopusCategoryID, iAAlinkAuthorPos, iAAlinkScopusPos, iReturnedScopusId, iScopusFieldID, s_ChopFileNameExtension(sAuthorIdAuthIdEntryFileName) & "Test.txt")
        CareersSaveAuthorPublicationsForLinks(55396590500, iAuthorID, iScopusID, iScopusCategoryID, iAAlinkAuthorPos, iAAlinkScopusPos, iReturnedScopusId, s_ChopFileNameExtension(sAuthorIdAuthIdEntryFileName) & "Test2.txt")

        ' Filled afresh by every selection call below, and sized for every author.
        Dim iSelectedAuthorList(iAuthorIDCount) As Integer, iSelectedAuthorCount As Integer

        frmSearch.Text = "Making author list (e.g., by country, initial field, year, gender)"
        System.Windows.Forms.Application.DoEvents()

        '===============Analysis code

        'loop through planned parameter combinations
        Dim sSubjectFieldList() As String = "|United States|China|United Kingdom|Germany|Japan".Split("|"c)

        Dim iNumberOfArticles As Integer = 5
        Dim iEarliestYear As Integer = 2001
        Dim sSelectedField As String = ""
        ' Rows are gender 0 and 1 and columns are reduced categories 0 to 27.
        ' CareersIdentifyCareerPatterns zeroes the arrays on each call, so each file holds the
        ' counts of one combination.
        Dim iLeaveFirstThenDoesntReapearPattern(1, 27) As Integer
        Dim iStayPattern(1, 27) As Integer
        Dim iJoinPattern(1, 27) As Integer
        Dim iAvoidPattern(1, 27) As Integer  'did not publish in first five or last five

        ' The leading empty entry in the country list selects any country. Each of the six entries
        ' is combined with start years 2001, 2006, 2011 and 2016 and windows of 1 to 5 articles,
        ' giving 4 x 6 x 5 = 120 output files.
        iEarliestYear = 2001
        '5 years at a time
        Do
            'year
            For Each sSelectedField In sSubjectFieldList
                'field
                iNumberOfArticles = 1
                Do
                    frmSearch.Text = "Checking for " & sSelectedField & " " & iNumberOfArticles & "papers"
                    System.Windows.Forms.Application.DoEvents()

                    ' Gender -2 keeps every author whose gender code is not 0.
                    CareersSelectAuthorByPublicationCountCountryGender(-2, sSelectedField, iEarliestYear, iMinimumArticleCount, iAuthorID, iAuthorGender, sLastname, iAuthorFirstPubYear, iAuthorIDScopusIdFreq, iReturnedAuthorCount, iSelectedAuthorList, iSelectedAuthorCount)

                    Dim sFileName As String = s_ChopFileNameExtension(sSaveFile)
                    CareersIdentifyCareerPatterns(iAuthorGender, iAuthorID, iNumberOfArticles, iAuthorIDFirstLinkPos, iAuthorIDLastLinkPos, iAAlinkScopusPos, iScopusFieldID, iSelectedAuthorList, iSelectedAuthorCount, iLeaveFirstThenDoesntReapearPattern, iStayPattern, iJoinPattern, iAvoidPattern)

                    Dim sNature As String
                    sNature = "For each field, the number is " & sSelectedField _
                    & " authors (all positions), first publishing since " & iEarliestYear _
                    & ", that publish at least once in the field in the first or last " & iNumberOfArticles _
                    & " articles and have published at least " & iMinimumArticleCount _
                    & " articles, based on whether they only publish in the first (leave), last (join) or both (stay)"

                    ' The name is the save path passed through s_ChopFileNameExtension, followed
                    ' by, for example, " art3 y2006China.txt" for window 3, year 2006 and China.
                    SaveCareerPatterns(iLeaveFirstThenDoesntReapearPattern, iStayPattern, iJoinPattern, iAvoidPattern, sNature, sFileName & " art" & iNumberOfArticles & " y" & iEarliestYear & sSelectedField & ".txt")

                    iNumberOfArticles = iNumberOfArticles + 1
                Loop While iNumberOfArticles <= 5
            Next
            iEarliestYear = iEarliestYear + 5
        Loop While iEarliestYear <= 2016

    End Sub

    ''' <summary>
    ''' Zero in the output array means no year yet, so the array must start zeroed. Each link can
    ''' only lower the stored year, so links in 2009, 2004 and 2012 give 2004.
    ''' </summary>
    Public Sub CareersAuthorFirstPublicationYear(ByRef iAAlinkAuthorPos() As Integer, ByRef iAAlinkYear() As Integer, ByRef iAAlinkCount As Integer, ByRef iAuthorFirstPublicationYear() As Integer)

        Dim iAAlinkid As Integer, iAuthorPos As Integer
        For iAAlinkid = 1 To iAAlinkCount
            iAuthorPos = iAAlinkAuthorPos(iAAlinkid)
            If iAuthorFirstPublicationYear(iAuthorPos) = 0 OrElse iAAlinkYear(iAAlinkid) < iAuthorFirstPublicationYear(iAuthorPos) Then
                iAuthorFirstPublicationYear(iAuthorPos) = iAAlinkYear(iAAlinkid)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Writes the explanation, two header rows of category codes and names, six rows per gender and
    ''' three comparison rows. Only reduced categories 0 to 26 are written.
    ''' </summary>
    Private Sub SaveCareerPatterns(ByRef iLeave(,) As Integer, ByRef iStay(,) As Integer, ByRef iJoin(,) As Integer, ByRef iAvoid(,) As Integer, ByRef sExplanation As String, ByRef sSaveFile As String)

        Dim iGender As Integer, iPattern As Integer, iAuthorTotal As Integer
        Dim sw As New System.IO.StreamWriter(sSaveFile)
        Dim fProportionFemaleJoinAuthors As Double
        Dim fDirectionFactor(2, 26) As Double
        sw.WriteLine(sExplanation)
        ' iGender is still 0 at this point, so the first header cell reads Male.
        sw.Write(s_CareerPatternGender(iGender))
        For iPattern = 0 To 26
            sw.Write(vbTab & (iPattern + 10))
        Next
        sw.WriteLine()
        For iPattern = 0 To 26
            ' Reduced category p maps back to the full code (p+10)*100. For example, 7 gives 1700,
            ' whose name is written with " (all)" removed.
            sw.Write(vbTab & s_ScopusCategoryName((iPattern + 10) * 100).Replace(" (all)", ""))
        Next
        sw.WriteLine()

        For iGender = 0 To 1
            sw.Write("Leave " & s_CareerPatternGender(iGender))
            For iPattern = 0 To 26
                sw.Write(vbTab & iLeave(iGender, iPattern))
            Next
            sw.WriteLine()
            sw.Write("Stay")
            For iPattern = 0 To 26
                sw.Write(vbTab & iStay(iGender, iPattern))
            Next
            sw.WriteLine()
            sw.Write("Join")
            For iPattern = 0 To 26
                sw.Write(vbTab & iJoin(iGender, iPattern))
            Next
            sw.WriteLine()
            sw.Write("Total")
            For iPattern = 0 To 26
                sw.Write(vbTab & iLeave(iGender, iPattern) + iStay(iGender, iPattern) + iJoin(iGender, iPattern))
            Next
            sw.WriteLine()
            sw.Write("Avoid")
            For iPattern = 0 To 26
                sw.Write(vbTab & iAvoid(iGender, iPattern))
            Next
            sw.WriteLine()
            sw.Write("Direction")
            For iPattern = 0 To 26
                iAuthorTotal = iLeave(iGender, iPattern) + iStay(iGender, iPattern) + iJoin(iGender, iPattern)
                If iAuthorTotal > 0 Then
                    ' Direction is (join - leave) / (leave + stay + join), ranging from -1 when
                    ' all leave to 1 when all join. For example, join 3, leave 1 and stay 4 give
                    ' 2/8 = 0.25.
                    fDirectionFactor(iGender, iPattern) = (iJoin(iGender, iPattern) - iLeave(iGender, iPattern)) / iAuthorTotal
                    sw.Write(vbTab & Format(fDirectionFactor(iGender, iPattern), "0.000000"))
                Else
                    sw.Write(vbTab & "0")
                End If
            Next
            sw.WriteLine()
        Next
        sw.Write("Female %")
        For iPattern = 0 To 26
            Try
                ' This is the female share of all authors present early or late in the category.
                ' Dividing 0 by 0 with / yields NaN rather than an exception, and NaN is mapped to
                ' -1 like a caught error.
                fProportionFemaleJoinAuthors = (iLeave(1, iPattern) + iStay(1, iPattern) + iJoin(1, iPattern)) / (iLeave(1, iPattern) + iStay(1, iPattern) + iJoin(1, iPattern) + iLeave(0, iPattern) + iStay(0, iPattern) + iJoin(0, iPattern))
                If Double.IsNaN(fProportionFemaleJoinAuthors) Then fProportionFemaleJoinAuthors = -1
            Catch ex As Exception
                fProportionFemaleJoinAuthors = -1
            End Try
            sw.Write(vbTab & Format(fProportionFemaleJoinAuthors, "0.000000"))
        Next
        sw.WriteLine()
        sw.Write("F-M direction")
        For iPattern = 0 To 26
            ' A gender with no authors in a category keeps a direction of 0, so the difference
            ' then reflects only the other gender.
            sw.Write(vbTab & Format(fDirectionFactor(1, iPattern) - fDirectionFactor(0, iPattern), "0.000000"))
        Next
        sw.WriteLine()
        sw.Write("F or M direction")
        For iPattern = 0 To 26
            ' A difference of exactly zero leaves the cell empty.
            Select Case fDirectionFactor(1, iPattern) - fDirectionFactor(0, iPattern)
                Case Is > 0
                    sw.Write(vbTab & "F")
                Case Is < 0
                    sw.Write(vbTab & "M")
                Case Else
                    sw.Write(vbTab)
            End Select
        Next
        sw.WriteLine()
        sw.Close()
    End Sub
    ''' <summary>
    ''' Maps gender code 0 to Male, 1 to Female and any other value to Error.
    ''' </summary>
    Private Function s_CareerPatternGender(ByVal iGenderCode1Female0Male As Integer) As String
        If iGenderCode1Female0Male = 0 Then Return "Male"
        If iGenderCode1Female0Male = 1 Then Return "Female"
        Return "Error"
    End Function
    ''' <summary>
    ''' For each selected author, counts category codes in the author's first n and last n link
    ''' positions. It then adds 1 per reduced category to exactly one of the stay, leave, join or
    ''' avoid arrays in the author's gender row. First and last follow link order within the
    ''' author's block.
    ''' </summary>
    Private Sub CareersIdentifyCareerPatterns(ByRef iAuthorGender() As Integer, ByRef iAuthorID() As Long, ByVal iNumberOfArticles As Integer, ByRef iAuthorIDFirstLinkPos() As Integer, ByRef iAuthorIDLastLinkPos() As Integer, ByRef iAAlinkScopusPos() As Integer, ByRef iScopusFieldIDs(,) As Integer, ByRef iSelectedAuthorPosList() As Integer, ByRef iSelectedAuthorListCount As Integer, ByRef iLeave(,) As Integer, ByRef iStay(,) As Integer, ByRef iJoin(,) As Integer, ByRef iAvoid(,) As Integer)
        Dim i As Integer, iReducedCategory As Integer, iFieldPos As Integer, iSelectedAuthorListIndex As Integer, iAuthorPos As Integer
        Dim iEarlyFieldFreq(27) As Integer, iLateFieldFreq(27) As Integer, iFullCategory As Integer
        Dim iGender As Integer, iScopusID As Integer

        'initialise pattern output arrays
        For i = 0 To 27
            iLeave(0, i) = 0 : iStay(0, i) = 0 : iJoin(0, i) = 0 : iAvoid(0, i) = 0
            iLeave(1, i) = 0 : iStay(1, i) = 0 : iJoin(1, i) = 0 : iAvoid(1, i) = 0
        Next
        ' For each pub in first x
        '    we record early use
        ' For each pub in last x
        '    we record late use

        For iSelectedAuthorListIndex = 1 To iSelectedAuthorListCount
            For i = 0 To 27
                iEarlyFieldFreq(i) = 0 : iLateFieldFreq(i) = 0
            Next
            iAuthorPos = iSelectedAuthorPosList(iSelectedAuthorListIndex)

            'do for only the first n and last n articles
            For iScopusID = iAuthorIDFirstLinkPos(iAuthorPos) To iAuthorIDFirstLinkPos(iAuthorPos) + iNumberOfArticles - 1
                iFieldPos = iAAlinkScopusPos(iScopusID)
                For i = 0 To 3
                    iFullCategory = iScopusFieldIDs(i, iFieldPos)
                    If iFullCategory = 0 Then Exit For
                    ' Integer division drops the last two digits: 1700 \ 100 - 10 = 7, so codes
                    ' 1000 to 3799 map to 0 to 27.
                    iReducedCategory = iFullCategory \ 100 - 10
                    iEarlyFieldFreq(iReducedCategory) += 1
                Next i
            Next iScopusID
            ' The late window ends at the author's last link, so with n = 3 and last link 60 it
            ' covers links 58, 59 and 60.
            For iScopusID = iAuthorIDLastLinkPos(iAuthorPos) - iNumberOfArticles + 1 To iAuthorIDLastLinkPos(iAuthorPos)
                iFieldPos = iAAlinkScopusPos(iScopusID)
                For i = 0 To 3
                    iFullCategory = iScopusFieldIDs(i, iFieldPos)
                    If iFullCategory = 0 Then Exit For
                    iReducedCategory = iFullCategory \ 100 - 10
                    iLateFieldFreq(iReducedCategory) += 1
                Next i
            Next iScopusID
            iGender = iAuthorGender(iAuthorPos)
            ' Gender -1 is counted in row 0 together with gender 0.
            If iGender = -1 Then iGender = 0
            For iReducedCategory = 0 To 27
                ' The four tests exclude each other and cover every case, so each selected author
                ' adds exactly 1 per category across the four arrays.
                If iEarlyFieldFreq(iReducedCategory) > 0 AndAlso iLateFieldFreq(iReducedCategory) > 0 Then
                    iStay(iGender, iReducedCategory) += 1
                End If
                If iEarlyFieldFreq(iReducedCategory) > 0 AndAlso iLateFieldFreq(iReducedCategory) = 0 Then
                    iLeave(iGender, iReducedCategory) += 1
                End If
                If iEarlyFieldFreq(iReducedCategory) = 0 AndAlso iLateFieldFreq(iReducedCategory) > 0 Then
                    iJoin(iGender, iReducedCategory) += 1
                End If
                If iEarlyFieldFreq(iReducedCategory) = 0 AndAlso iLateFieldFreq(iReducedCategory) = 0 Then
                    iAvoid(iGender, iReducedCategory) += 1
                End If
            Next
        Next iSelectedAuthorListIndex

    End Sub
    ''' <summary>
    ''' Rebuilds the list from zero on each call. An author is kept only if the gender,
    ''' publication-count, country and start-year tests all pass, and an empty country matches every
    ''' author.
    ''' </summary>
    Private Sub CareersSelectAuthorByPublicationCountCountryGender(ByVal iSelectedGender As Integer, ByVal sSelectedCountry As String, ByVal iEarliestStartYear As Integer, ByVal iMinimumArticleCount As Integer, ByRef iAuthorID() As Long, ByRef iAuthorGender() As Integer, ByRef sAuthorCountry() As String, ByVal iAuthorStartYear() As Integer, ByRef iAuthorIDScopusIdFreq() As Integer, ByVal iAuthorIDCount As Integer, ByRef iSelectedAuthorPosList() As Integer, ByRef iSelectedAuthorListCount As Integer)
        Dim iAuthorPos As Integer
        Dim bAnyCountry As Boolean = False
        If sSelectedCountry = "" Then bAnyCountry = True

        iSelectedAuthorListCount = 0
        For iAuthorPos = 1 To iAuthorIDCount
            ' -2 accepts any gender code except 0, and any other value keeps only that exact code.
            If (iSelectedGender = -2 AndAlso iAuthorGender(iAuthorPos) <> 0) OrElse iAuthorGender(iAuthorPos) = iSelectedGender Then
                If iAuthorIDScopusIdFreq(iAuthorPos) >= iMinimumArticleCount Then
                    If bAnyCountry = True OrElse sSelectedCountry = sAuthorCountry(iAuthorPos) Then
                        ' A start year of 0, meaning the author has no links, fails whenever the
                        ' earliest year is positive.
                        If iAuthorStartYear(iAuthorPos) >= iEarliestStartYear Then
                            iSelectedAuthorListCount = iSelectedAuthorListCount + 1
                            iSelectedAuthorPosList(iSelectedAuthorListCount) = iAuthorPos
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Records the first and last link index of each run of links with the same author, so each
    ''' author's links must be contiguous and at least one link must exist. For example, author
    ''' positions 5, 5, 7, 7, 7 give author 5 links 1 to 2 and author 7 links 3 to 5. An author in
    ''' two separate runs keeps only the later run.
    ''' </summary>
    Public Sub CareersAuthorFirstAndLastScopusPubLinkRecord(ByRef iAAlinkAuthorPos() As Integer, ByRef iAAlinkCount As Integer, ByRef iAuthorPosFirstLinkPos() As Integer, ByRef iAuthorPosLastLinkPos() As Integer)
        Dim iAAlinkid As Integer, iThisAuthorPos As Integer
        Dim iThisFirstLinkPos As Integer = 1

        '===============Link each author to the record of all its entries
        'allocate earliest record to latest record (vs vice versa) : easier to process.

        iThisAuthorPos = iAAlinkAuthorPos(iThisFirstLinkPos)
        For iAAlinkid = 2 To iAAlinkCount
            If iAAlinkAuthorPos(iAAlinkid) <> iThisAuthorPos Then
                ' Closes the run that just ended, using the previous link's author.
                iAuthorPosFirstLinkPos(iAAlinkAuthorPos(iAAlinkid - 1)) = iThisFirstLinkPos
                iAuthorPosLastLinkPos(iAAlinkAuthorPos(iAAlinkid - 1)) = iAAlinkid - 1
                iThisFirstLinkPos = iAAlinkid
                iThisAuthorPos = iAAlinkAuthorPos(iThisFirstLinkPos)
            End If

        Next iAAlinkid
        ' The final run never meets an author change, so it is closed after the loop.
        iAuthorPosFirstLinkPos(iAAlinkAuthorPos(iAAlinkCount)) = iThisFirstLinkPos
        iAuthorPosLastLinkPos(iAAlinkAuthorPos(iAAlinkCount)) = iAAlinkCount
    End Sub

End Module
