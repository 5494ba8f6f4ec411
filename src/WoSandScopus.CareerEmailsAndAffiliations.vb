' Links Scopus author and institution data to local tab-separated files in five independent jobs:
' adding corresponding-author emails from Scopus web CSV exports to an author list, filtering a
' careers file, tagging careers authors with field names from Scopus API files, building Scopus
' REF queries from a Gale book list, and collecting and counting Scopus affiliation IDs per query
' or per university name. Most jobs index one column into a binary trie (a key array plus "less"
' and "more" pointer arrays) and then look up or insert keys while streaming through the other
' files. Each job reads its files line by line, drops the header line, and ends by writing a new
' file.
Imports System.IO

Partial Module WoSandScopus

#Region "Create author email list from new Scopus files"

    ''' <summary>
    ''' Indexes the author file on its author ID column, then runs every CSV in the Scopus folder
    ''' through i_AddCorrespondingEmailsFromScopusWebToAuthor against the same trie and email array.
    ''' Authors already in the file keep their row positions 1..original count, and authors added
    ''' during the scan sit above that count. Those two ranges are then written to two separate
    ''' files. Returns the number of emails attached to authors that were already in the author
    ''' file.
    ''' </summary>
    Function i_CareersAddCorrespondingEmailsFromScopusWebToAuthorFile(ByRef sAuthorFile As String, ByVal iAuthorIdCol As Integer, ByRef sScopusWebCsvFolder As String, ByVal iCorrespondingAuthorCol As Integer, ByVal iArticleAuthorNameIdsCol As Integer, ByRef sAuthorEmailFile As String, ByRef frmSearch As Search) As Integer

        Dim iAuthorIdLessPtr() As Integer 'pointer to items less
        Dim iAuthorIdMorePtr() As Integer  'pointer to items more
        Dim iAuthorIdCount As Integer
        Dim sAuthorId() As String
        Dim sAuthorInfo() As String
        ReadFileAndIndexColumn(sAuthorFile, iAuthorIdCol, sAuthorId, sAuthorInfo, _
                                  iAuthorIdLessPtr, iAuthorIdMorePtr, iAuthorIdCount, False, True, False, 0, False)
        ' Records the count before any Scopus file is read, because the scan appends new IDs after
        ' it. This number is the boundary between the main output and the " extra.txt" output.
        Dim iAuthorIdcolOriginalCount As Integer = iAuthorIdCount
        Dim iLastPossibleAuthor As Integer = UBound(sAuthorId)
        ' Email array sized to the current trie capacity. The helper enlarges it with ReDim
        ' Preserve together with the trie arrays, which is why all of them are passed ByRef.
        Dim sAuthorEmail(iLastPossibleAuthor) As String

        Dim sScopusRecordFile() As String = Directory.GetFiles(sScopusWebCsvFolder, "*.csv")
        Dim iCountEmailNew As Integer
        Dim swOut As StreamWriter
        Dim sScopusAuthorEmailfile As String
        For iScopusRecords As Integer = 0 To UBound(sScopusRecordFile)
            iCountEmailNew += i_AddCorrespondingEmailsFromScopusWebToAuthor(sScopusRecordFile(iScopusRecords), iCorrespondingAuthorCol, iArticleAuthorNameIdsCol, sAuthorId, iAuthorIdLessPtr, iAuthorIdMorePtr, iAuthorIdCount, iLastPossibleAuthor, sAuthorInfo, sAuthorEmail)
            LookBusyDoingArray(iScopusRecords, sScopusRecordFile, frmSearch)
        Next iScopusRecords

        OpenFileForWriteOrAskForNewFilename(sAuthorEmailFile, swOut, frmSearch.sfdSaveFileDialog)
        ' Row 1 is overwritten with column labels, so the first indexed row acts as the header
        ' line of both output files.
        sAuthorEmail(1) = "Email"
        sAuthorId(1) = "Author ID (Scopus)"
        ' Each line is email, author ID, then the stored author info. Authors with no email found
        ' get an empty first column.
        For iWriteData = 1 To iAuthorIdcolOriginalCount
            swOut.WriteLine(sAuthorEmail(iWriteData) & vbTab & sAuthorId(iWriteData) & vbTab & sAuthorInfo(iWriteData))
        Next iWriteData
        swOut.Close()

        Application.DoEvents()
        ' The second file takes the main output name with its ending replaced by " extra.txt". It
        ' holds the authors the Scopus records added to the trie. The same author can appear more
        ' than once, as the status text says.
        sScopusAuthorEmailfile = s_FilenameNewEnding(sAuthorEmailFile, " extra.txt")
        OpenFileForWriteOrAskForNewFilename(sScopusAuthorEmailfile, swOut, frmSearch.sfdSaveFileDialog)

        swOut.WriteLine(sAuthorEmail(1) & vbTab & sAuthorId(1) & vbTab & "Corresponding author info")
        For iWriteData = iAuthorIdcolOriginalCount + 1 To iAuthorIdCount
            swOut.WriteLine(sAuthorEmail(iWriteData) & vbTab & sAuthorId(iWriteData) & vbTab & sAuthorInfo(iWriteData))
        Next iWriteData
        swOut.Close()
        frmSearch.sbrStatusBar.Text = iAuthorIdCount - iAuthorIdcolOriginalCount & " extra emails (w. some duplicates)"
        Return iCountEmailNew
    End Function


    ''' <summary>
    ''' Scans one Scopus web CSV and, for each corresponding-author email, finds the article author
    ''' whose surname appears in the corresponding author's name. That author's ID is looked up in
    ''' or added to the trie, and the email is stored only if the slot has none yet, so the first
    ''' email found wins. Returns how many emails went to authors whose info was already filled,
    ''' meaning authors from the original file.
    ''' </summary>
    Private Function i_AddCorrespondingEmailsFromScopusWebToAuthor(ByRef sScopusWebCsv As String, ByVal iCorrespondingAuthorCol As Integer, _
                                                                   ByVal iArticleAuthorNameIdsCol As Integer, ByRef sAuthorId() As String, ByRef iAuthorIdLessPtr() As Integer, _
                                                                   ByRef iAuthorIdMorePtr() As Integer, ByRef iAuthorIdCount As Integer, ByRef iAuthorIdMax As Integer, _
                                                                   ByRef sAuthorInfo() As String, ByRef sAuthorEmail() As String) As Integer
        Dim sr As New StreamReader(sScopusWebCsv)
        Dim iAuthorEmailNew As Integer
        Dim sLine As String = sr.ReadLine
        ' The first line read is the header. It is replaced by the first data line, and an empty
        ' file leaves sLine as Nothing so the loop never runs.
        If Not sLine Is Nothing Then sLine = sr.ReadLine 'discard headers
        Dim sField(), sAuthorNameId(), sAuthorIdOnly, sRecordAuthorNameOnly, sAuthorNameOnly, sEmail As String
        Dim iPosInCaseItIsSuperfluousAuthorID, iCommaPos As Integer

        Do Until sLine Is Nothing
            ' Quoted CSV fields may contain commas. They are converted to a tab-separated line
            ' first, so the tab split below keeps each quoted field whole.
            sLine = s_CSVLineWtihQuotesConvertCommasToTabs(sLine, True)
            sField = sLine.Split(vbTab)
            If UBound(sField) >= iCorrespondingAuthorCol Then
                Dim sCorrespondingAuthorField() As String = sField(iCorrespondingAuthorCol).Split(";"c)
                If UBound(sCorrespondingAuthorField) >= 2 Then
                    Dim iCorrespondingAuthorNameItem, iCorrespondingAuthorItemCount As Integer
                    ' The corresponding-author field is read in groups of three ";" parts, with
                    ' the name at 3k, a second part at 3k+1 and the email text at 3k+2. With 6
                    ' parts (UBound 5) the last group index is (5-2)\3 = 1, so groups 0 and 1 are
                    ' used. With 5 parts it is 0, and the incomplete trailing group is ignored.
                    iCorrespondingAuthorItemCount = (UBound(sCorrespondingAuthorField) - 2) \ 3
                    For iCorrespondingAuthorNameItem = 0 To iCorrespondingAuthorItemCount
                        ' IndexOf > 0 requires an "@" that is not the first character of the part.
                        If sCorrespondingAuthorField(3 * iCorrespondingAuthorNameItem + 2).IndexOf("@") > 0 Then
                            sEmail = s_ExtractEmailAfterLastSpace(sCorrespondingAuthorField(3 * iCorrespondingAuthorNameItem + 2))
                            If Not sEmail = "" Then
                                sAuthorNameId = sField(iArticleAuthorNameIdsCol).Split(";"c)
                                For iArticleAuthor = 0 To UBound(sAuthorNameId)
                                    ' The author ID is taken as the text between the brackets of
                                    ' each article author entry. The surname is the lowercased
                                    ' text before the first comma, and a comma at position 0 or no
                                    ' comma yields "", which blocks any match.
                                    sAuthorIdOnly = s_TextInMiddle(sAuthorNameId(iArticleAuthor), "(", ")")
                                    iCommaPos = sAuthorNameId(iArticleAuthor).IndexOf(",")
                                    If iCommaPos > 0 Then sRecordAuthorNameOnly = sAuthorNameId(iArticleAuthor).Substring(0, iCommaPos).ToLower Else sRecordAuthorNameOnly = ""
                                    sAuthorNameOnly = sCorrespondingAuthorField(3 * iCorrespondingAuthorNameItem).ToLower
                                    ' Substring test, so the record surname "li" also matches a
                                    ' corresponding name such as "williams j.". The first article
                                    ' author that matches takes the email, and the later authors
                                    ' are skipped.
                                    If Not sAuthorNameOnly = "" AndAlso Not sRecordAuthorNameOnly = "" AndAlso sAuthorNameOnly.IndexOf(sRecordAuthorNameOnly) >= 0 Then
                                        ' Doubles the shared capacity when the trie is full. All
                                        ' five parallel arrays must grow together because the trie
                                        ' can add a new ID at position iAuthorIdCount.
                                        If iAuthorIdCount = iAuthorIdMax Then
                                            iAuthorIdMax = iAuthorIdMax * 2
                                            ReDim Preserve sAuthorId(iAuthorIdMax), iAuthorIdLessPtr(iAuthorIdMax), iAuthorIdMorePtr(iAuthorIdMax), sAuthorInfo(iAuthorIdMax), sAuthorEmail(iAuthorIdMax)
                                        End If
                                        ' A position of 0 or less is treated as no usable entry. A
                                        ' new ID lands above the original count and later goes to
                                        ' the extra file.
                                        iPosInCaseItIsSuperfluousAuthorID = i_GetTriePositionForString(sAuthorIdOnly, sAuthorId, iAuthorIdLessPtr, iAuthorIdMorePtr, iAuthorIdCount, False)
                                        If iPosInCaseItIsSuperfluousAuthorID > 0 AndAlso sAuthorEmail(iPosInCaseItIsSuperfluousAuthorID) = "" Then
                                            sAuthorEmail(iPosInCaseItIsSuperfluousAuthorID) = sEmail
                                            ' An empty info means the author was not in the
                                            ' original file. A description (article author entry
                                            ' -> name; second part; email text) is stored instead,
                                            ' and the email is not counted in the return value.
                                            If Not sAuthorInfo(iPosInCaseItIsSuperfluousAuthorID) = "" Then
                                                iAuthorEmailNew += 1
                                            Else : sAuthorInfo(iPosInCaseItIsSuperfluousAuthorID) = sAuthorNameId(iArticleAuthor).Trim & " -> " & sCorrespondingAuthorField(3 * iCorrespondingAuthorNameItem) _
                                            & "; " & sCorrespondingAuthorField(3 * iCorrespondingAuthorNameItem + 1) & "; " & sCorrespondingAuthorField(3 * iCorrespondingAuthorNameItem + 2)
                                            End If
                                        End If
                                        Exit For 'No point in comparing the other values for these author
                                    End If
                                Next iArticleAuthor
                            End If
                        End If
                    Next iCorrespondingAuthorNameItem
                End If
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()
        Return iAuthorEmailNew
    End Function

    Function s_ExtractEmailAfterLastSpace(ByRef sText As String) As String
        'Last in Scopus Web records is email
        Dim iLastSpacePos As Integer = sText.LastIndexOf(" ")
        If iLastSpacePos < 0 Then Return ""
        If iLastSpacePos = sText.Length - 1 Then
            iLastSpacePos = sText.TrimEnd.LastIndexOf(" ")
            If iLastSpacePos < 0 Then Return ""
        End If
        s_ExtractEmailAfterLastSpace = sText.Substring(iLastSpacePos)
        If Not s_ExtractEmailAfterLastSpace.IndexOf(" ") < 0 Then s_ExtractEmailAfterLastSpace = s_ExtractEmailAfterLastSpace.Trim
        ' "@" at index 0 or missing means the result is not accepted as an email.
        If s_ExtractEmailAfterLastSpace.IndexOf("@") < 1 Then Return ""
    End Function


#End Region

#Region "Careers2023+ list"


    ''' <summary>
    ''' Copies the header and every row of a tab-separated careers file whose column 11 value is at
    ''' least the given threshold. When a country is given, column 8 must also equal it exactly.
    ''' Returns the number of rows copied.
    ''' </summary>
    Function i_CreateAuthorSampleFromCareerFileFilter(ByRef sCareersFile As String, ByVal iPublicationYearEarliestEnd As Integer, ByRef sCountry As String, _
        ByRef sResultsFile As String, ByRef frmSearch As Search) As Integer
        Dim iFlAuthorPaperCountCol As Integer = 11
        Dim iFlMajorCol As Integer = 8

        Dim iAuthors, iAuthorsQualify As Integer
        Dim srCareers As New StreamReader(sCareersFile)
        Dim swResults As New StreamWriter(sResultsFile)
        Dim sLine As String = srCareers.ReadLine
        Dim sField() As String
        If Not sLine Is Nothing Then
            swResults.WriteLine(sLine)
            sLine = srCareers.ReadLine
        End If
        Do Until sLine Is Nothing
            sField = sLine.Split(vbTab)
            iAuthors += 1
            If UBound(sField) >= iFlAuthorPaperCountCol Then
                ' Val reads the leading number, so "2024" passes a threshold of 2023, while empty
                ' or non-numeric text becomes 0 and fails any positive threshold.
                If Val(sField(iFlAuthorPaperCountCol)) >= iPublicationYearEarliestEnd Then
                    ' An empty country disables the country test, so only the column 11 threshold
                    ' applies.
                    If sCountry = "" OrElse sField(iFlMajorCol) = sCountry Then
                        swResults.WriteLine(sLine)
                        iAuthorsQualify += 1
                        ' Every 1000 qualifying rows, shows the count and its share of all rows
                        ' read so far. For example, 3000 of 12000 is shown as 25.000%.
                        If iAuthorsQualify Mod 1000 = 0 Then LookBusyAgain(iAuthorsQualify & " " & Format(iAuthorsQualify / iAuthors, "0.000%") & " " & sCountry, frmSearch, 0, 0)
                    End If
                End If
            End If
            sLine = srCareers.ReadLine
        Loop
        srCareers.Close()
        swResults.Close()
        Return iAuthorsQualify
    End Function

    ''' <summary>
    ''' Indexes the careers file on its first column, scans each Scopus API file whose name starts
    ''' with one of the given field names, and collects the field names under which each author ID
    ''' appears. Only authors with at least one field are written, with the fields in an extra last
    ''' column. Returns the number of authors written.
    ''' </summary>
    Function i_CreateSubsampleOfCareerFileAuthors(ByRef sCareersFile As String, ByRef sScopusFolder As String, ByRef sFields() As String, _
                                                  ByRef sResultsFile As String, ByRef frmSearch As Search) As Integer
        Const iAuthorIdCol As Integer = 0
        ' Arrays are sized from the line count of the careers file and are not enlarged later, so
        ' indexing relies on that count being enough.
        Dim iFlAuthorIdCount As Integer = i_CountLinesInFile(sCareersFile, False)
        Dim sAuthorId(iFlAuthorIdCount) As String
        Dim iAuthorIdLessPtr(iFlAuthorIdCount) As Integer 'pointer to items less
        Dim iAuthorIdMorePtr(iFlAuthorIdCount) As Integer 'pointer to items more
        Dim iAuthorIdCount As Integer
        Dim sAuthorInfo(iFlAuthorIdCount) As String
        ReadFileAndIndexColumn(sCareersFile, iAuthorIdCol, sAuthorId, sAuthorInfo, iAuthorIdLessPtr, iAuthorIdMorePtr, iAuthorIdCount, False, False, False, 0, False)

        Dim iScopusFile As Integer
        Dim iField As Integer
        Dim sFieldScopusFiles() As String = Directory.GetFiles(sScopusFolder, sgScopusApiFilenamePattern)
        Dim bMatchOne As Boolean
        Dim sFile As String
        ' One slot per indexed author, aligned with the trie positions that
        ' FindAuthorIdsInScopusFile returns.
        Dim sAuthorFields(iAuthorIdCount) As String
        Dim iAuthorWithFields As Integer
        Dim sFieldFromFile As String
        For iScopusFile = 0 To UBound(sFieldScopusFiles)
            sFile = s_FileNameOfFile(sFieldScopusFiles(iScopusFile))
            bMatchOne = False
            For iField = 0 To UBound(sFields)
                ' A file matches only when its name begins with the field text. The first field in
                ' sFields order that matches wins, so with "Bio" listed before "Biology", files
                ' named "Biology..." are tagged "Bio".
                If sFile.IndexOf(sFields(iField)) = 0 Then
                    bMatchOne = True
                    sFieldFromFile = sFields(iField)
                    LookBusyDoingArray(iScopusFile, sFieldScopusFiles, frmSearch)
                    Exit For
                End If
            Next iField
            If bMatchOne Then FindAuthorIdsInScopusFile(sFieldScopusFiles(iScopusFile), sAuthorId, iAuthorIdLessPtr, iAuthorIdMorePtr, iAuthorIdCount, sFieldFromFile, sAuthorFields)
        Next iScopusFile
        Dim swFile As New StreamWriter(sResultsFile)
        ' Index 0 of the author info holds the careers header here, and a "Fields" column label is
        ' appended to it.
        swFile.WriteLine(sAuthorInfo(0) & vbTab & "Fields")
        For iAuthor = 1 To iAuthorIdCount
            If Not sAuthorFields(iAuthor) = "" Then
                swFile.WriteLine(sAuthorInfo(iAuthor) & vbTab & sAuthorFields(iAuthor))
                iAuthorWithFields += 1
            End If
        Next iAuthor
        swFile.Close()
        Return iAuthorWithFields
    End Function

    ''' <summary>
    ''' Reads a tab-separated Scopus API file, splits column 16 into "|"-separated author IDs, and
    ''' appends the file's field name to the entry of each ID found in the trie. Repeats are kept,
    ''' so an author listed in two rows of a "Physics" file ends up with "Physics|Physics".
    ''' </summary>
    Private Sub FindAuthorIdsInScopusFile(ByRef sScopusFile As String, ByRef sAuthorId() As String, ByRef iAuthorIdLessPtr() As Integer, ByRef iAuthorIdMorePtr() As Integer, _
                                          ByVal iAuthorIdCount As Integer, ByRef sFileField As String, ByRef sAuthorFields() As String)
        'Scopus ID data is in field 16
        Dim iScopusAuthorIdCol As Integer = 16
        ' The trie count is passed ByVal, so nothing this sub does changes the caller's count of
        ' indexed authors.
        Dim srScopus As New StreamReader(sScopusFile)
        Dim sLine As String = srScopus.ReadLine
        If Not sLine Is Nothing Then 'discard headers
            sLine = srScopus.ReadLine
        End If
        Dim sField(), sAuthorIdList() As String
        Dim iField, iAuthorIdRow As Integer
        Do Until sLine Is Nothing
            sField = sLine.Split(vbTab)
            If UBound(sField) >= iScopusAuthorIdCol Then
                If Not sField(iScopusAuthorIdCol) = "" Then
                    sAuthorIdList = sField(iScopusAuthorIdCol).Split("|"c)
                    For iField = 0 To UBound(sAuthorIdList)
                        ' Only positions above 0 are used. Any other result is ignored, so IDs not
                        ' in the careers file add nothing.
                        iAuthorIdRow = i_GetTriePositionForString(sAuthorIdList(iField), sAuthorId, iAuthorIdLessPtr, iAuthorIdMorePtr, iAuthorIdCount, True)
                        If iAuthorIdRow > 0 Then
                            If sAuthorFields(iAuthorIdRow) = "" Then
                                sAuthorFields(iAuthorIdRow) = sFileField
                            Else : sAuthorFields(iAuthorIdRow) &= "|" & sFileField
                            End If
                        End If
                    Next iField
                End If
            End If
            sLine = srScopus.ReadLine
        Loop
        srScopus.Close()
    End Sub

#End Region

#Region "Create Gale Scopus queries"
    ''' <summary>
    ''' Builds one Scopus query per usable row of a tab-separated Gale file and writes every input
    ''' row with either its query or a fail reason in front. Queries are REF(surname AND "title") or
    ''' REF("title"). Duplicates, compared in lowercase, are rejected through a trie. Returns a
    ''' summary of valid queries against all data rows.
    ''' </summary>
    Function s_MakeScopusQueriesForGale(ByRef sGaleTsvfile As String, ByVal iAuthorCol As Integer, ByVal iTitleCol As Integer, ByVal iVolumeCol As Integer, _
                                        ByVal iTitleMinChars As Integer, ByVal iTitleMaxChars As Integer, ByRef sSaveScopusQueriesFile As String) As String
        ' The trie arrays are sized once from the line count plus one and never grow. Each valid
        ' query can add one entry, so the capacity covers every row.
        Dim iFlRowCount As Integer = i_CountLinesInFile(sGaleTsvfile, False) + 1
        Dim sQuery(iFlRowCount) As String
        Dim iTriePtrLess(iFlRowCount) As Integer
        Dim iTriePtrMore(iFlRowCount) As Integer
        Dim iTrieCount, iQueryPos As Integer
        ' Rows are checked against the largest of the three column indexes so that every field
        ' read below exists.
        Dim iTitleVolumeMax As Integer = Math.Max(Math.Max(iAuthorCol, iTitleCol), iVolumeCol)
        Dim srInput As New StreamReader(sGaleTsvfile)
        Dim swResults As New StreamWriter(sSaveScopusQueriesFile)
        Dim sLine As String = srInput.ReadLine
        If Not sLine Is Nothing Then
            swResults.WriteLine("Query" & vbTab & "Fail reason" & vbTab & sLine)
            sLine = srInput.ReadLine
        End If
        Dim sField() As String
        Dim sQueryFirstAuthor, sFailreason As String
        Dim iFirstSpaceInName, iFirstCommaInName, iCountAllRows, iQueryCount As Integer
        Do Until sLine Is Nothing
            sField = sLine.Split(vbTab)
            sQueryFirstAuthor = ""
            sFailreason = ""
            iCountAllRows += 1
            If UBound(sField) >= iTitleVolumeMax Then
                'volume
                If Not sField(iVolumeCol) = "0" AndAlso Not sField(iVolumeCol) = "1" Then sFailreason = "Volume other than 1 or 0"
                ' IndexOf > 0 ignores "..." at the very start of the title.
                If sFailreason = "" AndAlso sField(iTitleCol).IndexOf("...") > 0 Then sFailreason = "Title conains ..."
                If sFailreason = "" Then
                    'First Author name
                    If Not sField(iAuthorCol) = "" Then
                        iFirstSpaceInName = sField(iAuthorCol).IndexOf(" ")
                        iFirstCommaInName = sField(iAuthorCol).IndexOf(",")
                        ' A name with no space is used whole, without surrounding quotes.
                        ' Otherwise a surname is taken only when a comma comes before the first
                        ' space, so "Smith, John" gives "Smith" and "John Smith" gives no author
                        ' and a title-only query.
                        If iFirstSpaceInName < 0 Then
                            sQueryFirstAuthor = sField(iAuthorCol).Trim(Chr(34))
                        ElseIf iFirstCommaInName < iFirstSpaceInName AndAlso iFirstCommaInName > 0 Then
                            sQueryFirstAuthor = sField(iAuthorCol).Substring(0, iFirstCommaInName).Trim(Chr(34))
                        End If
                    End If
                    CleanTextOfUnwantedCharactersGaleBooks(sField(iTitleCol))
                    ' The cleaned title is shortened to the maximum length with
                    ' TruncateBeforeCharacter on " ". The minimum length check below runs on the
                    ' shortened title.
                    If sField(iTitleCol).Length > iTitleMaxChars Then TruncateBeforeCharacter(sField(iTitleCol), iTitleMaxChars, " ")
                    If sField(iTitleCol).Length < iTitleMinChars Then sFailreason = "Title too short"
                    If sFailreason = "" AndAlso Not sField(iTitleCol).IndexOf("[") < 0 Then sFailreason = "Title contains square brackets"
                    If sFailreason = "" Then
                        If sQueryFirstAuthor = "" Then
                            sQueryFirstAuthor = Chr(34) & sField(iTitleCol) & Chr(34)
                        Else : sQueryFirstAuthor &= " AND " & Chr(34) & sField(iTitleCol) & Chr(34)
                        End If
                    End If
                End If
                If sFailreason = "" Then
                    ' Duplicate detection relies on the trie count. If inserting the lowercased
                    ' query leaves the count unchanged, the query was already present.
                    iQueryPos = iTrieCount
                    i_GetTriePositionForString(sQueryFirstAuthor.ToLower, sQuery, iTriePtrLess, iTriePtrMore, iTrieCount, False)
                    If iTrieCount = iQueryPos Then sFailreason = "Duplicate query"
                End If
                If sFailreason = "" Then
                    ' Valid rows get the query in column 1 and an empty fail reason column, so
                    ' both kinds of output line have the same columns.
                    swResults.WriteLine("REF(" & sQueryFirstAuthor & ")" & vbTab & vbTab & sLine)
                    iQueryCount += 1
                Else : swResults.WriteLine(vbTab & sFailreason & vbTab & sLine)
                End If
            Else
                ' Rows with too few columns are still written, so the output keeps one line for
                ' each input data row.
                sFailreason = "Incomplete row of data"
                swResults.WriteLine(vbTab & sFailreason & vbTab & sLine)
            End If
            sLine = srInput.ReadLine
        Loop
        srInput.Close()
        swResults.Close()
        Return iQueryCount & "/" & iCountAllRows & " valid queries built: " & Format(iQueryCount / iCountAllRows, "0.0%")
    End Function


#End Region

#Region "Scopus API affiliations"

    ''' <summary>
    ''' Collects affiliation IDs, names and countries from every "*_ScopusResults.txt" file in the
    ''' folder into one shared trie, then saves the combined list once. The arrays start with room
    ''' for 1,000,000 institutions, and the count carries over from file to file, so an institution
    ''' is stored once across all files.
    ''' </summary>
    Function s_ListScopusAffiliationIDsAllFiles(ByRef sScopusFolder As String, ByRef sInstitutionKeyFile As String, ByRef frmSearch As Search) As String
        Dim iInstitutionMax As Integer = 1000000
        Dim sInstitutionName(iInstitutionMax) As String
        Dim sInstitutionCountry(iInstitutionMax) As String
        Dim iInstitutionId(iInstitutionMax) As Integer
        Dim iInstitutionLessPtr(iInstitutionMax) As Integer 'pointer to items less
        Dim iInstitutionMorePtr(iInstitutionMax) As Integer 'pointer to items more
        Dim iInstitutionCount As Integer
        Dim sScopusFiles() As String = Directory.GetFiles(sScopusFolder, "*_ScopusResults.txt")
        For iFile As Integer = 0 To UBound(sScopusFiles)
            LookBusyDoingArray(iFile, sScopusFiles, frmSearch)
            ListScopusAffiliationIDs(sScopusFiles(iFile), sInstitutionName, sInstitutionCountry, iInstitutionId, iInstitutionLessPtr, iInstitutionMorePtr, iInstitutionCount, iInstitutionMax)
        Next iFile
        SaveScopusAffiliationIDs(sInstitutionName, sInstitutionCountry, iInstitutionId, iInstitutionCount, sInstitutionKeyFile)
        Return iInstitutionCount & " institutions found in " & UBound(sScopusFiles) + 1 & " files"
    End Function

    ''' <summary>
    ''' Groups consecutive rows that share the same query value and writes one line per group: the
    ''' query, the number of rows in the group, and the fractional affiliation counts. Rows with the
    ''' same query that are not adjacent form separate groups and are written twice. Returns the
    ''' groups saved against all data rows read.
    ''' </summary>
    Function s_ScopusApiCountQueryMatchesByAffiliation(ByRef sScopusFile As String, ByRef sAffiliationListFile As String) As String
        Dim iMaxCol As Integer = Math.Max(igScopusApiQueryCol, igScopusApiCountryCol)
        Dim srScopus As New StreamReader(sScopusFile)
        Dim swOut As New StreamWriter(sAffiliationListFile)
        swOut.WriteLine("Query" & vbTab & "Matches" & vbTab & "AffiliationIdList_Aricles_FractionalArticles")
        Dim sLine As String = srScopus.ReadLine
        If Not sLine Is Nothing Then sLine = srScopus.ReadLine 'discard headers
        Dim sField() As String
        Dim sAffiliationIdList, sAffiliationNameList, sAffiliationCountryList, sLastQuery, sAffiliationFractionalCounting As String
        Dim iMatches, iRecordsSaved As Integer
        Do Until sLine Is Nothing
            sField = sLine.Split(vbTab)
            ' Counts every data line, including lines too short to use, so the match total can
            ' exceed the rows that reached a group.
            iMatches += 1
            If UBound(sField) >= iMaxCol Then
                ' A new query value closes the previous group. The empty starting value of
                ' sLastQuery stops a save before the first group. A row whose query is empty joins
                ' the current group and never starts one.
                If Not sLastQuery = sField(igScopusApiQueryCol) Then
                    If Not sLastQuery = "" Then
                        AffilationlistSave(sAffiliationIdList, sAffiliationNameList, sAffiliationCountryList, sAffiliationFractionalCounting, sLastQuery, swOut)
                        iRecordsSaved += 1
                    End If
                    sLastQuery = sField(igScopusApiQueryCol)
                    sAffiliationIdList = sField(igScopusApiAffiliationIdsCol)
                    sAffiliationNameList = sField(igScopusApiAffiliationNamesCol)
                    sAffiliationCountryList = sField(igScopusApiCountryCol)
                Else
                    ' Each row's affiliation fields are appended with "#" between rows. The
                    ' "|"-separated items inside a row are kept as they are and split apart later.
                    sAffiliationIdList &= "#" & sField(igScopusApiAffiliationIdsCol)
                    sAffiliationNameList &= "#" & sField(igScopusApiAffiliationNamesCol)
                    sAffiliationCountryList &= "#" & sField(igScopusApiCountryCol)
                End If
            End If
            sLine = srScopus.ReadLine
        Loop
        ' The final group has no following query to trigger its save, so it is written here after
        ' the loop.
        If Not sLastQuery = "" Then
            AffilationlistSave(sAffiliationIdList, sAffiliationNameList, sAffiliationCountryList, sAffiliationFractionalCounting, sLastQuery, swOut)
            iRecordsSaved += 1
        End If
        srScopus.Close()
        swOut.Close()
        Return iRecordsSaved & " matching records saved from " & iMatches & " matches"
    End Function

    Private Sub AffilationlistSave(ByRef sAffiliationIdList As String, ByRef sAffilationNameList As String, ByRef sAffilationCountryList As String, _
                                   ByRef sAffilationlistFractionalCounting As String, ByRef sQuery As String, ByRef swOut As StreamWriter)
        AffilationlistFractionalCounting(sAffiliationIdList, sAffilationNameList, sAffilationCountryList, sAffilationlistFractionalCounting)
        ' The matches column is the "#" count plus one, which is the number of rows joined into
        ' the group.
        swOut.WriteLine(sQuery & vbTab & i_CountMatchingCharsInString(sAffiliationIdList, "#") + 1 & vbTab & sAffilationlistFractionalCounting)
    End Sub

    ''' <summary>
    ''' Produces "id|name|country|articles|fractional" entries joined by "#", one per distinct
    ''' affiliation ID in the group. A row with n affiliations gives each of them 1/n. For example,
    ''' an affiliation found in a 1-affiliation row and in a 4-affiliation row gets articles 2 and
    ''' fractional 1.25. Returns "" on empty input or when the three lists have different numbers of
    ''' rows.
    ''' </summary>
    Private Sub AffilationlistFractionalCounting(ByRef sAffiliationIdList As String, ByRef sAffilationNameList As String, ByRef sAffilationCountryList As String, _
                                                 ByRef sAffilationlistFractionalCounting As String)
        sAffilationlistFractionalCounting = ""
        If sAffiliationIdList = "" Then Exit Sub
        Dim sRecordAffiliationIds() As String = sAffiliationIdList.Split("#"c)
        Dim sRecordAffiliationNames() As String = sAffilationNameList.Split("#"c)
        Dim sRecordAffiliationCountries() As String = sAffilationCountryList.Split("#"c)
        If Not UBound(sRecordAffiliationIds) = UBound(sRecordAffiliationNames) Then Exit Sub
        If Not UBound(sRecordAffiliationNames) = UBound(sRecordAffiliationCountries) Then Exit Sub

        Dim iAffiliationMax As Integer = 10000
        Dim sAffiliationName(iAffiliationMax) As String
        Dim iAffiliationId(iAffiliationMax) As Integer
        Dim sAffiliationCountry(iAffiliationMax) As String
        Dim iAffiliationLessPtr(iAffiliationMax) As Integer 'pointer to items less
        Dim iAffiliationMorePtr(iAffiliationMax) As Integer 'pointer to items more
        Dim iAffiliationCount, iAffiliationCountBefore, iItem, iAffiliationPos As Integer
        Dim dFraction As Double
        Dim iAffiliationArticles(iAffiliationMax) As Integer
        Dim dAffiliationFractionalArticles(iAffiliationMax) As Double
        Dim sItemIds(), sItemNames(), sItemCountries() As String
        For iRecord As Integer = 0 To UBound(sRecordAffiliationIds)
            sItemIds = sRecordAffiliationIds(iRecord).Split("|"c)
            sItemNames = sRecordAffiliationNames(iRecord).Split("|"c)
            sItemCountries = sRecordAffiliationCountries(iRecord).Split("|"c)
            ' A row is used only when its ID, name and country lists have the same number of "|"
            ' items, so items can be paired by position.
            If UBound(sItemIds) = UBound(sItemNames) AndAlso UBound(sItemNames) = UBound(sItemCountries) Then
                ' The share divides by all items in the row, including items skipped below for
                ' "NA" or empty values, so shares in such a row add up to less than 1.
                dFraction = 1 / (UBound(sItemIds) + 1)
                For iItem = 0 To UBound(sItemIds)
                    If Not sItemNames(iItem) = "NA" AndAlso Not sItemNames(iItem) = "" AndAlso Not sItemIds(iItem) = "" AndAlso Not sItemCountries(iItem) = "" Then
                        ' The seven parallel arrays double together when full, so the trie can
                        ' always store a new ID at the next position.
                        If iAffiliationCount = iAffiliationMax Then
                            iAffiliationMax = iAffiliationMax * 2
                            ReDim Preserve sAffiliationName(iAffiliationMax), iAffiliationId(iAffiliationMax), sAffiliationCountry(iAffiliationMax), iAffiliationLessPtr(iAffiliationMax), _
                                iAffiliationMorePtr(iAffiliationMax), iAffiliationArticles(iAffiliationMax), dAffiliationFractionalArticles(iAffiliationMax)
                        End If
                        iAffiliationCountBefore = iAffiliationCount
                        ' Val makes non-numeric ID text 0, so all such IDs share one entry. A rise
                        ' in the count means the ID is new, and only then are its name and country
                        ' stored, so the first name and country seen for an ID are kept.
                        iAffiliationPos = i_GetTriePositionForInteger(CInt(Val(sItemIds(iItem))), iAffiliationId, iAffiliationLessPtr, iAffiliationMorePtr, iAffiliationCount, 0)
                        If Not iAffiliationCountBefore = iAffiliationCount Then
                            sAffiliationName(iAffiliationPos) = sItemNames(iItem)
                            sAffiliationCountry(iAffiliationPos) = sItemCountries(iItem)
                        End If
                        iAffiliationArticles(iAffiliationPos) += 1
                        dAffiliationFractionalArticles(iAffiliationPos) += dFraction
                    End If
                Next iItem
            End If
        Next iRecord
        If iAffiliationCount < 1 Then Exit Sub
        ' Entries are written from position 1 to the count in the order the trie stored them. The
        ' first entry carries no "#" before it.
        sAffilationlistFractionalCounting = iAffiliationId(1) & "|" & sAffiliationName(1) & "|" & sAffiliationCountry(1) & "|" & iAffiliationArticles(1) & "|" & Format(dAffiliationFractionalArticles(1), "0.00")
        If iAffiliationCount < 2 Then Exit Sub
        For iAffiliation As Integer = 2 To iAffiliationCount
            sAffilationlistFractionalCounting &= "#" & iAffiliationId(iAffiliation) & "|" & sAffiliationName(iAffiliation) & "|" & sAffiliationCountry(iAffiliation) & "|" & _
                iAffiliationArticles(iAffiliation) & "|" & Format(dAffiliationFractionalArticles(iAffiliation), "0.00")
        Next iAffiliation
    End Sub

    ''' <summary>
    ''' For each name and country row, writes the matching Scopus institution IDs in front of the
    ''' row. The institution list is loaded per country from the ID file, and it is reloaded only
    ''' when the country differs from the previous row's. Input grouped by country therefore loads
    ''' each country once, while alternating countries reload on every row.
    ''' </summary>
    Function s_ScopusApiMatchUniversityNamesWithScopusIDs(ByRef sNameAndCountryFile As String, ByVal iNacNameCol As Integer, ByVal iNacCountryCol As Integer, _
                                                          ByRef sIdNameAndCountryFile As String, ByVal iInacIdCol As Integer, ByVal iInacNameCol As Integer, ByVal iInacCountryCol As Integer, _
                                                          ByRef sSaveNameAndCountryWithIdlistFile As String, ByRef frmSearch As Search) As String
        Dim sResult As String
        Dim iFlLineCount As Integer = i_CountLinesInFile(sNameAndCountryFile, False)
        Dim sLastCountry As String
        Dim iInstitutionMax As Integer = 10000
        Dim sInstitutionNoDiacritics(iInstitutionMax) As String
        Dim iInstitutionId(iInstitutionMax) As Integer
        Dim iInstitutionCount As Integer
        Dim srNames As New StreamReader(sNameAndCountryFile)
        Dim swResults As New StreamWriter(sSaveNameAndCountryWithIdlistFile)
        Dim sLine As String = srNames.ReadLine
        If Not sLine Is Nothing Then
            swResults.WriteLine("ID List" & vbTab & sLine)
            sLine = srNames.ReadLine
        End If
        Dim sField() As String
        Dim sIdList As String
        Dim iLine As Integer
        Do Until sLine Is Nothing
            sField = sLine.Split(vbTab)
            ' Rows without a name or a country are skipped and not written, so the output can have
            ' fewer lines than the input.
            If UBound(sField) >= Math.Max(iNacNameCol, iNacCountryCol) AndAlso Not sField(iNacCountryCol) = "" AndAlso Not sField(iNacNameCol) = "" Then
                iLine += 1
                ' Progress counts only the rows that are used and compares them with the total
                ' line count of the file, header included.
                LookBusyAgain(sField(iNacNameCol), frmSearch, iLine, iFlLineCount)
                ' Surrounding spaces are trimmed before the country comparison and the lookup, so
                ' "UK " and "UK" count as the same country.
                If Not sField(iNacCountryCol).IndexOf(" ") < 0 Then sField(iNacCountryCol) = sField(iNacCountryCol).Trim
                If Not sLastCountry = sField(iNacCountryCol) Then
                    sLastCountry = sField(iNacCountryCol)
                    LoadInstitutionNamesAndIdsNoDiacritics(sIdNameAndCountryFile, iInacIdCol, iInacNameCol, iInacCountryCol, sLastCountry, sInstitutionNoDiacritics, iInstitutionId, iInstitutionCount, iInstitutionMax)
                End If
                sIdList = s_InstitutionIdsOfUniversity(sField(iNacNameCol), sField(iNacCountryCol), sInstitutionNoDiacritics, iInstitutionId, iInstitutionCount)
                swResults.WriteLine(sIdList & vbTab & sLine)
            End If
            sLine = srNames.ReadLine
        Loop
        srNames.Close()
        swResults.Close()
        Return sResult
    End Function

    ''' <summary>
    ''' Expands the university name into alternative forms, compares each form with each loaded
    ''' institution name by exact string equality, and returns "id#name" entries joined by "|". The
    ''' Exit For adds each institution at most once, even when several alternatives match. Returns
    ''' "" when nothing matches.
    ''' </summary>
    Function s_InstitutionIdsOfUniversity(ByRef sUniNameList As String, ByRef sCountry As String, ByRef sInstitutionNoDiacritics() As String, _
                                          ByRef iInstitutionId() As Integer, ByRef iInstitutionCount As Integer) As String
        Dim sIdList As String = ""
        Dim sUniNameAlternatives() As String
        Dim iAlternativeCount, iAlternative As Integer
        UniversityNamesAddAlternativesNoDiacritics(sUniNameList, sCountry, sUniNameAlternatives, iAlternativeCount)
        For iInstitution As Integer = 1 To iInstitutionCount
            ' The count is used as the last index, so alternatives run from 0 through
            ' iAlternativeCount inclusive.
            For iAlternative = 0 To iAlternativeCount
                If sUniNameAlternatives(iAlternative) = sInstitutionNoDiacritics(iInstitution) Then
                    sIdList &= "|" & iInstitutionId(iInstitution) & "#" & sInstitutionNoDiacritics(iInstitution)
                    Exit For
                End If
            Next iAlternative
        Next iInstitution
        ' Each entry is added with a "|" in front, and trimming removes that extra leading
        ' separator.
        Return sIdList.Trim("|"c)
    End Function

#End Region

End Module
