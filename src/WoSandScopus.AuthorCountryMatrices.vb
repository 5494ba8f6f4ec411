Partial Module WoSandScopus

    ''' <summary>
    ''' Appends one result row per input file to swOut; the first line of the input is skipped as a
    ''' header.
    ''' </summary>
    Public Sub CountCorrespondingAuthorsByAuthorshipPositionFile(ByRef sInputScopusFile As String, ByVal iAuthorCol As Integer, ByVal iCorrespondingAuthorCol As Integer, ByRef sCountry As String, ByRef swOut As System.IO.StreamWriter)
        'output file already has column header line

        Dim i, j As Integer

        Dim iMaxPositionCount As Integer = 20 'assume largest authorship position total
        ' Index 0 is unused. Positions are 1-based, and anything beyond 20 is folded into bucket
        ' 20 by the cap below.
        Dim iSinglePositionCount(iMaxPositionCount + 1) As Integer 'records single instances of specific authorship positions
        Dim iPaperCount As Integer

        Dim inStream As System.IO.StreamReader = New System.IO.StreamReader(sInputScopusFile)
        Dim sLine As String
        sLine = inStream.ReadLine
        If Not sLine Is Nothing Then sLine = inStream.ReadLine 'assume one line of headers
        Dim sAuthorRecord(), sCorrespondingRecord() As String
        Dim sCorrespondingAuthorName As String
        Dim iAuthorsFirstPosition As Integer
        Dim iTotalFirstAuthors As Integer = 0
        Dim iTotalLaterAuthors As Integer = 0
        While Not sLine Is Nothing
            sAuthorRecord = sLine.Split(Chr(9))
            If UBound(sAuthorRecord) < iAuthorCol OrElse UBound(sAuthorRecord) < iCorrespondingAuthorCol Then
                'omit
            Else
                ' Counts every row with enough columns, including those whose corresponding author
                ' is never matched.
                iPaperCount += 1
                sCorrespondingRecord = sAuthorRecord(iAuthorCol).Split(";")
                ' The name is the text before the first ";". With no ";", or with ";" at index 0,
                ' the paper still counts in iPaperCount but in no position bucket.
                j = sAuthorRecord(iCorrespondingAuthorCol).IndexOf(";")
                If j > 0 Then
                    sCorrespondingAuthorName = sAuthorRecord(iCorrespondingAuthorCol).Substring(0, j)
                    'now find which author in the full author list this is:
                    iAuthorsFirstPosition = -1 'assume corresponding author not found or defective record
                    ' j is reused as the loop index; the ";" position is no longer needed once the
                    ' name is extracted.
                    For j = 0 To UBound(sCorrespondingRecord)
                        If sCorrespondingRecord(j).IndexOf(sCorrespondingAuthorName) >= 0 Then
                            ' The country must occur after the first character of the author entry
                            ' (index > 0). A second matching entry resets the position to -1 and
                            ' stops the search, so ambiguous papers are not counted by position.
                            If sCorrespondingRecord(j).IndexOf(sCountry) > 0 Then
                                If iAuthorsFirstPosition >= 0 Then
                                    iAuthorsFirstPosition = -1
                                    Exit For
                                Else
                                    iAuthorsFirstPosition = j + 1
                                End If
                            End If
                        End If
                    Next j
                    If iAuthorsFirstPosition > 0 Then
                        ' For example, a corresponding author in position 27 is counted in bucket
                        ' 20.
                        If iAuthorsFirstPosition > iMaxPositionCount Then iAuthorsFirstPosition = iMaxPositionCount
                        iSinglePositionCount(iAuthorsFirstPosition) += 1
                        If iAuthorsFirstPosition > 1 Then
                            iTotalLaterAuthors += 1
                        Else
                            iTotalFirstAuthors += 1
                        End If
                    End If
                End If
            End If
            sLine = inStream.ReadLine
        End While
        inStream.Close()

        'print results
        swOut.Write(sInputScopusFile & vbTab & CStr(iPaperCount))
        For i = 1 To iMaxPositionCount
            swOut.Write(vbTab & CStr(iSinglePositionCount(i)))
        Next i
        Dim rInstLeadProportion As Double
        rInstLeadProportion = -999
        ' -999 marks a file with no matched corresponding authors; 3 first and 1 later author give
        ' 0.750.
        If iTotalLaterAuthors + iTotalFirstAuthors > 0 Then rInstLeadProportion = iTotalFirstAuthors / (iTotalFirstAuthors + iTotalLaterAuthors)
        ' Output row: file name, paper count, the 20 position buckets, then first, later, total
        ' and proportion.
        swOut.WriteLine(vbTab & CStr(iTotalFirstAuthors) & vbTab & CStr(iTotalLaterAuthors) & vbTab & CStr(iTotalFirstAuthors + iTotalLaterAuthors) & vbTab & Format(rInstLeadProportion, "0.000"))

    End Sub

    ''' <summary>
    ''' For authors with a single country in both files, counts the move from their from-file
    ''' country to their to-file country. Returns the number of to-file rows entered in the matrix,
    ''' including authors who stayed.
    ''' </summary>
    Public Function i_MakeMatrixOfCountryMoves(ByRef sAuthorsFromFile As String, ByRef sAuthorsToFile As String, ByVal iAuthorIdCol As Integer, ByVal iCountryAffiliationCol As Integer, ByRef sMatrixSaveFile As String, ByRef sCountryChangeAuthorListSaveFile As String, ByRef sCountryUnchangedAuthorListFile As String, ByRef frmSearch As Search) As Integer
        ' iCountryAffiliationCol contains the set of countries for that author on that line, separated by |
        'Last updated 13.Oct.2018

        Dim iMaxCountries As Integer = 500 'assume large countries in file
        Dim sCountry(iMaxCountries) As String
        Dim iCountryLessPtr(iMaxCountries), iCountryMorePtr(iMaxCountries) As Integer
        Dim iRowCountry, iColumnCountry As Integer
        Dim iCountryCount, iMaxAuthors As Integer

        ReadTrieOfMultipleColumnValues(sAuthorsFromFile, iCountryAffiliationCol, "|", sCountry, iCountryLessPtr, iCountryMorePtr, iCountryCount, iMaxCountries)
        frmSearch.Text = "From file countries loaded..."
        Application.DoEvents()
        ' Both files load into the same country arrays and count, so the matrix below covers
        ' countries from either file.
        ReadTrieOfMultipleColumnValues(sAuthorsToFile, iCountryAffiliationCol, "|", sCountry, iCountryLessPtr, iCountryMorePtr, iCountryCount, iMaxCountries)
        frmSearch.Text = "To file countries loaded..."
        Application.DoEvents()

        'now read in authors and countries from the from file
        iMaxAuthors = 1000000 'assume larger authors
        Dim sAuthorID(iMaxAuthors) As String
        Dim iAuthorIDsLessPtr(iMaxAuthors), iAuthorIDMorePtr(iMaxAuthors) As Integer
        Dim iAuthorCount As Integer
        ' Holds each author's from-file country at the author's trie position.
        Dim sAuthorCountryMatrix(iMaxAuthors) As String
        ReadAuthorsAndUniqueAffiliations(sAuthorsFromFile, iAuthorIdCol, iCountryAffiliationCol, sAuthorID, iAuthorIDsLessPtr, iAuthorIDMorePtr, iAuthorCount, iMaxAuthors, sAuthorCountryMatrix)
        frmSearch.Text = "From file author info loaded..."
        Application.DoEvents()

        'now initialise array and read in to file
        Dim iCountryMoves(iCountryCount, iCountryCount) As Integer
        Dim inStream As System.IO.StreamReader = New System.IO.StreamReader(sAuthorsToFile)
        Dim swOut, swNoChangeCountryAuthorList As System.IO.StreamWriter
        swOut = New System.IO.StreamWriter(sCountryChangeAuthorListSaveFile)
        swNoChangeCountryAuthorList = New System.IO.StreamWriter(sCountryUnchangedAuthorListFile)
        ' The to-file header is copied to both author lists with the extra column names.
        Dim sLine As String = inStream.ReadLine 'get author id column header line
        swOut.WriteLine(sLine & vbTab & "FromCountry" & vbTab & "ToCountry")
        swNoChangeCountryAuthorList.WriteLine(sLine & vbTab & "Country")

        Dim sAuthorRecord() As String
        Dim iAuthorPositionInTrie As Integer
        Dim iChangeMoCount As Integer = 0 'record number of total authorships counted

        If sLine IsNot Nothing Then sLine = inStream.ReadLine
        While sLine IsNot Nothing
            ' Rows with more than one country ("|"), an empty ID or an empty country are skipped
            ' here and in ReadAuthorsAndUniqueAffiliations, so both sides are single-country.
            sAuthorRecord = sLine.Split(Chr(9))
            'single affiliation only
            If UBound(sAuthorRecord) < iCountryAffiliationCol OrElse sAuthorRecord(iAuthorIdCol) = "" OrElse sAuthorRecord(iCountryAffiliationCol) = "" OrElse sAuthorRecord(iCountryAffiliationCol).IndexOf("|") >= 0 Then
                'do nothing
            Else
                'get position in sAuthorID, sAuthorCountryMatrix and iCountryMoves arrays for relevant author and countries
                iAuthorPositionInTrie = i_GetTriePositionForString(sAuthorRecord(iAuthorIdCol), sAuthorID, iAuthorIDsLessPtr, iAuthorIDMorePtr, iAuthorCount, True)
                ' Authors absent from the from file return 0 and are not counted.
                If iAuthorPositionInTrie > 0 Then
                    'find position of previous and current author affiliation country in country Trie;  absent from trie, records 0
                    iRowCountry = i_GetTriePositionForString(sAuthorCountryMatrix(iAuthorPositionInTrie), sCountry, iCountryLessPtr, iCountryMorePtr, iCountryCount, True)
                    ' Identical strings reuse the row position and skip a second lookup.
                    If sAuthorCountryMatrix(iAuthorPositionInTrie) = sAuthorRecord(iCountryAffiliationCol) Then
                        iColumnCountry = iRowCountry  'previous and current country the same; increment diagonal
                    Else
                        iColumnCountry = i_GetTriePositionForString(sAuthorRecord(iCountryAffiliationCol), sCountry, iCountryLessPtr, iCountryMorePtr, iCountryCount, True) 'find position of current author affiliation country in country Trie
                    End If
                    If iRowCountry > 0 AndAlso iColumnCountry > 0 Then
                        'both countries identified in array
                        'increment value at [to, from]: PrintCountryMatrices prints the second index as the row
                        iCountryMoves(iColumnCountry, iRowCountry) += 1
                        ' Includes diagonal entries, so this is not only the number of changes.
                        iChangeMoCount += 1
                        ' Rows with "NA" on either side still enter the matrix but are left out of
                        ' both author lists.
                        If iRowCountry <> iColumnCountry Then
                            'print co-authors when author changes country
                            If sAuthorCountryMatrix(iAuthorPositionInTrie) <> "NA" AndAlso sAuthorRecord(iCountryAffiliationCol) <> "NA" Then
                                swOut.WriteLine(sLine & vbTab & sAuthorCountryMatrix(iAuthorPositionInTrie) & vbTab & sAuthorRecord(iCountryAffiliationCol))
                            End If
                        Else
                            'same country as before
                            'print co-authors when author does not change country
                            If sAuthorRecord(iCountryAffiliationCol) <> "NA" Then swNoChangeCountryAuthorList.WriteLine(sLine & vbTab & sAuthorRecord(iCountryAffiliationCol))
                        End If
                    End If
                End If
            End If
            sLine = inStream.ReadLine
        End While
        inStream.Close()
        swOut.Close()
        swNoChangeCountryAuthorList.Close()
        Dim sCountHeaderText, sProportionHeaderText As String
        sCountHeaderText = "From [row],  To [col]: " & sAuthorsFromFile & "->" & sAuthorsToFile
        sProportionHeaderText = "Proportion of row [from] total: " & sAuthorsFromFile & "->" & sAuthorsToFile
        PrintCountryMatrices(sCountry, iCountryCount, iCountryMoves, sCountHeaderText, sProportionHeaderText, sMatrixSaveFile)
        Return iChangeMoCount

    End Function

    Private Sub ReadAuthorsAndUniqueAffiliations(ByRef sAuthorInfoFile As String, ByVal iAuthorIdCol As Integer, ByVal iCountryAffiliationCol As Integer, ByRef sAuthorID() As String, ByRef iAuthorIDsLessPtr() As Integer, ByRef iAuthorIDMorePtr() As Integer, ByRef iAuthorIDCount As Integer, ByRef iAuthorIDMax As Integer, ByRef sAuthorAffiliationCountry() As String)
        'relies on routine for creating trie array for new node on input
        'add affiliation data to arrays

        Dim sAuthorRecord() As String
        Dim iAuthorPositionInTrie As Integer

        Dim inStream As System.IO.StreamReader = New System.IO.StreamReader(sAuthorInfoFile)
        Dim sLine As String = inStream.ReadLine 'get author id column header line
        If sLine IsNot Nothing Then sLine = inStream.ReadLine
        While sLine IsNot Nothing
            sAuthorRecord = sLine.Split(Chr(9))
            'single affiliation only
            If UBound(sAuthorRecord) < iCountryAffiliationCol OrElse sAuthorRecord(iAuthorIdCol) = "" OrElse sAuthorRecord(iCountryAffiliationCol) = "" OrElse sAuthorRecord(iCountryAffiliationCol).IndexOf("|") >= 0 Then
                'do nothing
            Else
                ' Grows before adding so the new position fits. iAuthorIDMax and the arrays are
                ' ByRef, so the caller sees the new size, e.g. 1,000,000 to 2,000,000.
                If iAuthorIDCount = iAuthorIDMax Then
                    iAuthorIDMax = iAuthorIDMax * 2
                    ReDim Preserve sAuthorID(iAuthorIDMax), iAuthorIDsLessPtr(iAuthorIDMax), iAuthorIDMorePtr(iAuthorIDMax), sAuthorAffiliationCountry(iAuthorIDMax)
                End If
                'add data to arrays
                iAuthorPositionInTrie = i_GetTriePositionForString(sAuthorRecord(iAuthorIdCol), sAuthorID, iAuthorIDsLessPtr, iAuthorIDMorePtr, iAuthorIDCount, False)
                ' A later row for the same ID overwrites the country, so the last single-country
                ' row per author is used.
                sAuthorAffiliationCountry(iAuthorPositionInTrie) = sAuthorRecord(iCountryAffiliationCol)
            End If
            sLine = inStream.ReadLine
        End While
        inStream.Close()
    End Sub

    Public Function i_ScopusRecordId(ByRef sRecord As String) As Long
        '4.Feb.2019
        Try
            If sRecord.IndexOf("SCOPUS_ID:") >= 0 Then
                ' Substring(10) skips the ten characters of "SCOPUS_ID:", so the prefix is
                ' expected at the start; "SCOPUS_ID:12345" gives 12345. Val reads leading digits
                ' and gives 0 when there are none.
                i_ScopusRecordId = Val(sRecord.Substring(10))
            Else
                i_ScopusRecordId = Val(sRecord)
            End If
        Catch
            ' A Nothing record or a value too large for Long lands here and returns 0.
            i_ScopusRecordId = 0
            Exit Function
        End Try
    End Function
    Public Function i_MatchScopusAuthorIDsToPapers(ByRef sAuthorIdFile As String, ByVal iAuthorIDCol As Integer, ByRef sInputScopusFile As String, ByVal iScopusAuthorIDCol As Integer, ByVal sIdSeparator As String, ByVal bRepeatForAllFiles As Boolean, ByRef sSaveFile As String, ByRef frmSearch As Search) As Integer
        ' Last edit: 2.Jan.2019
        'original extracted for searching Scopus data downloaded per researcher assumes one ID per author linked to more than one record per author, i.e. 'author' X has published more than one document

        Dim iMaxAuthors As Integer = i_CountLinesInFile(sAuthorIdFile, False) + 1
        Dim sColumnValue As String = Nothing
        ' One more than the line count so every author line fits without growing.
        Dim sAuthorID(iMaxAuthors) As String
        Dim iAuthorIDsLessPtr(iMaxAuthors), iAuthorIDMorePtr(iMaxAuthors) As Integer
        Dim iAuthorIDCount As Integer
        Dim sAuthorLine(iMaxAuthors) As String
        Application.DoEvents()
        Call ReadTrieOfColumnValuesAndLinesAndHeader(sAuthorIdFile, iAuthorIDCol, sColumnValue, sAuthorID, iAuthorIDsLessPtr, iAuthorIDMorePtr, sAuthorLine, iAuthorIDCount, iMaxAuthors) 'reads in unique author identifiers

        'now go through the Scopus data 
        'if ID matches, then write linked AuthorID with Scopus record to save to new file
        Dim i As Integer
        Dim iPapersWithMatchingAuthorIDs As Integer = 0
        ' Every .txt file in the input file's folder is processed when bRepeatForAllFiles is set.
        Dim sFileNames() As String = IO.Directory.GetFiles(s_FolderOfFile(sInputScopusFile), "*.txt")
        Dim swOut As System.IO.StreamWriter = New System.IO.StreamWriter(sSaveFile)
        ' sColumnValue holds the author file header. It is written without a line end so the first
        ' Scopus file's header, prefixed with a tab, completes the same line.
        swOut.Write(sColumnValue)

        frmSearch.Text = "Matching with Scopus records..."
        Application.DoEvents()
        If bRepeatForAllFiles = True Then
            For i = 0 To UBound(sFileNames)
                iPapersWithMatchingAuthorIDs += i_MatchScopusAuthorIDsToPapersFile(sFileNames(i), iScopusAuthorIDCol, sIdSeparator, sAuthorID, iAuthorIDsLessPtr, iAuthorIDMorePtr, sAuthorLine, iAuthorIDCount, swOut, i, frmSearch)
            Next i
        Else
            iPapersWithMatchingAuthorIDs += i_MatchScopusAuthorIDsToPapersFile(sInputScopusFile, iScopusAuthorIDCol, sIdSeparator, sAuthorID, iAuthorIDsLessPtr, iAuthorIDMorePtr, sAuthorLine, iAuthorIDCount, swOut, 0, frmSearch)
            Application.DoEvents()
        End If
        swOut.Close()
        Return iPapersWithMatchingAuthorIDs
    End Function

    ''' <summary>
    ''' Returns the number of author-record lines written; a record matching two known IDs counts
    ''' twice.
    ''' </summary>
    Public Function i_MatchScopusAuthorIDsToPapersFile(ByRef sInputScopusFile As String, ByVal iScopusAuthorIDCol As Integer, ByVal sIDSeparator As String, ByRef sAuthor() As String, ByRef iAuthorLessPtr() As Integer, ByRef iAuthorMorePtr() As Integer, ByRef sAuthorLine() As String, ByRef iAuthorCount As Integer, ByRef swOut As System.IO.StreamWriter, ByVal iFileNumber As Integer, ByRef frmSearch As Search) As Integer
        ' Last edit: 4.Feb.2019
        'original extracted for searching Scopus data downloaded only for ORCID records
        'requires multiple Scopus author IDs to be in a single cell, in some cases on multiple lines

        Dim iPapersWithMatchingAuthorIDs As Integer
        Dim sScopusAuthorIDs() As String
        Dim inStream As System.IO.StreamReader = New System.IO.StreamReader(sInputScopusFile)
        Dim sLine As String = inStream.ReadLine 'get column header line
        Dim sRecord() As String
        Dim iScopusRecordAuthor As Integer
        Dim iAuthorIDPosition As Integer
        ' Only file number 0 writes its header, so all files in the folder are expected to share
        ' the first file's columns.
        If sLine IsNot Nothing AndAlso iFileNumber = 0 Then swOut.WriteLine(vbTab & sLine)

        If sLine IsNot Nothing Then sLine = inStream.ReadLine
        While sLine IsNot Nothing
            sRecord = sLine.Split(Chr(9))
            If UBound(sRecord) < iScopusAuthorIDCol OrElse sRecord(iScopusAuthorIDCol) = "" Then
                'do nothing
            Else 'check if record linked to a specific author and record this in the output file
                ' A cell without sIDSeparator is looked up whole; otherwise it is split on sIDSeparator.
                If sRecord(iScopusAuthorIDCol).IndexOf(sIDSeparator) < 0 Then
                    'Only single scopus ID in Scopus iScopusAuthorIDCol
                    iAuthorIDPosition = i_GetTriePositionForString(sRecord(iScopusAuthorIDCol), sAuthor, iAuthorLessPtr, iAuthorMorePtr, iAuthorCount, True)
                    If iAuthorIDPosition > 0 Then
                        swOut.WriteLine(sAuthorLine(iAuthorIDPosition) & vbTab & sLine)
                        iPapersWithMatchingAuthorIDs += 1
                    End If
                Else    'multiple scopus IDs in same cell in Scopus iScopusAuthorIDCol
                    sScopusAuthorIDs = sRecord(iScopusAuthorIDCol).Split(sIDSeparator)
                    For iScopusRecordAuthor = 0 To UBound(sScopusAuthorIDs)
                        ' Only adjacent repeats of an ID are skipped. If 1 and 2 are both known,
                        ' "1|1|2" writes two lines but "1|2|1" writes three.
                        If iScopusRecordAuthor = 0 OrElse sScopusAuthorIDs(iScopusRecordAuthor) <> sScopusAuthorIDs(iScopusRecordAuthor - 1) Then
                            iAuthorIDPosition = i_GetTriePositionForString(sScopusAuthorIDs(iScopusRecordAuthor), sAuthor, iAuthorLessPtr, iAuthorMorePtr, iAuthorCount, True)
                            If iAuthorIDPosition > 0 Then
                                swOut.WriteLine(sAuthorLine(iAuthorIDPosition) & vbTab & sLine)
                                iPapersWithMatchingAuthorIDs += 1
                            End If
                        End If
                    Next iScopusRecordAuthor
                End If
            End If
            sLine = inStream.ReadLine
        End While
        inStream.Close()

        Return iPapersWithMatchingAuthorIDs
    End Function

    Public Function i_MakeMatrixOfCountryCoAffiliations(ByRef sInputScopusFile As String, ByVal bRepeatForAllFiles As Boolean, ByVal iCountryAffiliationCol As Integer, ByRef sSaveFile As String, ByRef frmSearch As Search) As Integer
        ' iCountryAffiliationCol contains the countries of the author on each line, separated by |

        Dim iMaxCountries As Integer = 500  'assume large countries in file
        Dim sCountry(iMaxCountries) As String
        Dim iCountryLessPtr(iMaxCountries), iCountryMorePtr(iMaxCountries) As Integer
        Dim iCountryFound As Integer
        Dim i, iFileCount As Integer

        Dim sFileNames() As String = IO.Directory.GetFiles(s_FolderOfFile(sInputScopusFile), "*.txt")
        ' All files except earlier "_countryMat.txt" output are read into the country trie before any matrix is built. Each per-file
        ' matrix then lists every country found in the folder, even ones absent from that file.
        If bRepeatForAllFiles Then
            For i = 0 To UBound(sFileNames)
                If Not sFileNames(i).EndsWith("_countryMat.txt", StringComparison.OrdinalIgnoreCase) Then ReadTrieOfMultipleColumnValues(sFileNames(i), iCountryAffiliationCol, "|", sCountry, iCountryLessPtr, iCountryMorePtr, iCountryFound, iMaxCountries)
            Next i
        Else
            ReadTrieOfMultipleColumnValues(sInputScopusFile, iCountryAffiliationCol, "|", sCountry, iCountryLessPtr, iCountryMorePtr, iCountryFound, iMaxCountries)
        End If
        If bRepeatForAllFiles Then
            For i = 0 To UBound(sFileNames)
                ' Each file gets its own matrix named after it with "_countryMat.txt"; the return
                ' value sums counted rows across files.
                If Not sFileNames(i).EndsWith("_countryMat.txt", StringComparison.OrdinalIgnoreCase) Then iFileCount += i_MakeMatrixOfCountryCoAffiliationsFile(sFileNames(i), iCountryAffiliationCol, "|", sCountry, iCountryLessPtr, iCountryMorePtr, iCountryFound, iMaxCountries, s_ChopFileNameExtension(sFileNames(i)) & "_countryMat.txt", frmSearch)
            Next i
        Else
            iFileCount = i_MakeMatrixOfCountryCoAffiliationsFile(sInputScopusFile, iCountryAffiliationCol, "|", sCountry, iCountryLessPtr, iCountryMorePtr, iCountryFound, iMaxCountries, sSaveFile, frmSearch)
        End If
        Return iFileCount

    End Function

    Private Function i_MakeMatrixOfCountryCoAffiliationsFile(ByRef sInputScopusFile As String, ByVal iCountryCol As Integer, ByRef sCountrySeparator As String, ByVal sCountry() As String, ByRef iCountryLessPtr() As Integer, ByRef iCountryMorePtr() As Integer, ByRef iCountryCount As Integer, ByRef iCountryMax As Integer, ByRef sSaveFile As String, ByRef frmSearch As Search) As Integer
        'iCountryCol contains the set of countries for that author on that line, separated as indicated by sCountrySeparator

        Dim iAuthorCount(iCountryMax, iCountryMax) As Integer
        Dim iAuthorCountryPosition1, iAuthorCountryPosition2 As Integer 'used for 2-country co-affiliations
        Dim iPapersWithCountry As Integer

        Dim sAuthorCountries(), sTwoAuthorCountries() As String

        Dim inStream As System.IO.StreamReader = New System.IO.StreamReader(sInputScopusFile)
        Dim sLine As String = inStream.ReadLine()
        ' Skips the header line.
        If Not sLine Is Nothing Then sLine = inStream.ReadLine 'get headers
        While Not sLine Is Nothing
            sAuthorCountries = sLine.Split(Chr(9))
            If UBound(sAuthorCountries) < iCountryCol OrElse sAuthorCountries(iCountryCol) = "" Then
                'do nothing if country information missing
            Else
                ' A single country adds to the diagonal.
                If sAuthorCountries(iCountryCol).IndexOf(sCountrySeparator) < 0 Then
                    ' one country only
                    iAuthorCountryPosition1 = i_GetTriePositionForString(sAuthorCountries(iCountryCol), sCountry, iCountryLessPtr, iCountryMorePtr, iCountryCount, True)
                    If iAuthorCountryPosition1 > 0 Then
                        iAuthorCount(iAuthorCountryPosition1, iAuthorCountryPosition1) += 1
                        iPapersWithCountry += 1
                    End If
                Else
                    sTwoAuthorCountries = sAuthorCountries(iCountryCol).Split(sCountrySeparator)
                    ' Only cells with exactly two countries are counted; three or more are
                    ' skipped. A cell such as "A|A" hits the same diagonal cell twice and adds 2.
                    If UBound(sTwoAuthorCountries) = 1 Then
                        iAuthorCountryPosition1 = i_GetTriePositionForString(sTwoAuthorCountries(0), sCountry, iCountryLessPtr, iCountryMorePtr, iCountryCount, True)
                        iAuthorCountryPosition2 = i_GetTriePositionForString(sTwoAuthorCountries(1), sCountry, iCountryLessPtr, iCountryMorePtr, iCountryCount, True)
                        If iAuthorCountryPosition1 > 0 AndAlso iAuthorCountryPosition2 > 0 Then
                            ' Both cells are incremented so the matrix stays symmetric.
                            iAuthorCount(iAuthorCountryPosition1, iAuthorCountryPosition2) += 1
                            iAuthorCount(iAuthorCountryPosition2, iAuthorCountryPosition1) += 1
                            iPapersWithCountry += 1
                        End If
                    End If
                End If
            End If
            sLine = inStream.ReadLine
        End While
        inStream.Close()
        Dim sCountHeaderText, sProportionHeaderText As String
        sCountHeaderText = "Country co-affiliations for authors with two affiliations: " & sInputScopusFile
        sProportionHeaderText = "Proportion of row total: " & sInputScopusFile
        PrintCountryMatrices(sCountry, iCountryCount, iAuthorCount, sCountHeaderText, sProportionHeaderText, sSaveFile)
        Return iPapersWithCountry
    End Function

    Private Sub PrintCountryMatrices(ByRef sCountry() As String, ByRef iCountryCount As Integer, ByRef iAuthorCount(,) As Integer, ByRef sCountHeaderText As String, ByRef sProportionHeaderText As String, ByRef sSaveFile As String)
        Dim iOrderedIndex(iCountryCount) As Integer
        Dim iCountryTotal(iCountryCount) As Integer 'used to order the countries by values
        Dim i, j As Integer
        'first need to sort the countries...
        For i = 1 To iCountryCount
            iOrderedIndex(i) = i
            For j = 1 To iCountryCount
                ' This sums over the first index for a fixed second index, which is the same set
                ' of cells printed as row i below.
                iCountryTotal(i) += iAuthorCount(j, i)
            Next j
        Next i
        ' Countries are printed in descending order of total, largest first.
        Call QuickSortNumbersDescendingViaIndex(iCountryTotal, iOrderedIndex, 1, iCountryCount)
        Dim swOutNewFile As System.IO.StreamWriter
        swOutNewFile = New System.IO.StreamWriter(sSaveFile)
        swOutNewFile.Write(sCountHeaderText)

        For j = 1 To iCountryCount
            swOutNewFile.Write(vbTab & sCountry(iOrderedIndex(j)))
            ' A zero total becomes 1, so an empty row prints proportions of 0.0000 instead of
            ' dividing by zero.
            If iCountryTotal(j) < 1 Then iCountryTotal(j) = 1 'stops row or column sum from being zero
        Next j
        swOutNewFile.WriteLine()
        For i = 1 To iCountryCount  'rows of matrix
            swOutNewFile.Write(sCountry(iOrderedIndex(i)))
            For j = 1 To iCountryCount  'columns of matrix
                swOutNewFile.Write(vbTab & CStr(iAuthorCount(iOrderedIndex(j), iOrderedIndex(i))))
            Next j
            swOutNewFile.WriteLine()
        Next i
        swOutNewFile.WriteLine()
        swOutNewFile.Write(sProportionHeaderText)
        For j = 1 To iCountryCount
            swOutNewFile.Write(vbTab & sCountry(iOrderedIndex(j)))
        Next j
        swOutNewFile.WriteLine()
        For i = 1 To iCountryCount  'rows of matrix
            swOutNewFile.Write(sCountry(iOrderedIndex(i)))
            'print out values for row
            For j = 1 To iCountryCount  'columns of matrix
                ' Printed row i holds iAuthorCount(j, i) for each j, and each cell is divided by
                ' that row's total. A row with counts 3 and 1 (total 4) prints 0.7500 and 0.2500.
                swOutNewFile.Write(vbTab & Format(iAuthorCount(iOrderedIndex(j), iOrderedIndex(i)) / iCountryTotal(iOrderedIndex(i)), "0.0000"))
            Next j
            swOutNewFile.WriteLine()
        Next i
        swOutNewFile.Close()
    End Sub

    Public Sub ReadTrieOfMultipleColumnReferencesFreq(ByRef sTabSepDataFile As String, ByRef iReferenceCol As Integer, ByRef sSeparator As String, ByRef sShortReference() As String, ByRef iNameLessPtr() As Integer, ByRef iNameMorePtr() As Integer, ByRef sLongReference() As String, ByRef iNameFreq() As Integer, ByRef iNameCount As Integer, ByRef iNameMax As Integer)
        ' Last edit: 23.Feb.2019
        ' reads a Scopus reference column into a trie list of unique reference strings
        ' if trie array is empty this routine assumes that the arrays are also empty.
        ' reads in raw references, i.e. cleaned but 'long' unabbreviated references
        ' possible problem if the references in the file are scrambled rather than alphabetically ordered, e.g. unsorted by date

        Dim i As Integer
        Dim sSingleNameCase As String
        Dim sColumn() As String
        Dim sColumnValues() As String
        Dim iNameRecord As Integer
        Dim iNameValueStart As Integer

        ' Arrays are created only when empty; otherwise new references and frequencies are added
        ' to the existing trie, so calls over several files accumulate.
        If iNameMax < 1 Then
            'name TRIE array empty to start
            iNameMax = 1000		' assume fewer than 1000 references in a given list
            ReDim sShortReference(iNameMax), iNameLessPtr(iNameMax), iNameMorePtr(iNameMax), iNameFreq(iNameMax), sLongReference(iNameMax)
            iNameCount = 0
        End If

        Dim sRecord As String
        Dim inStream As System.IO.StreamReader = New System.IO.StreamReader(sTabSepDataFile)
        sRecord = inStream.ReadLine() 'get column headers
        If Not sRecord Is Nothing Then sRecord = inStream.ReadLine
        While Not sRecord Is Nothing
            'read all references into the name TRIE
            sColumn = sRecord.Split(vbTab)
            If UBound(sColumn) < iReferenceCol Then
                'omit
            Else
                If iNameCount = iNameMax Then
                    iNameMax = iNameMax * 2
                    ReDim Preserve sShortReference(iNameMax), iNameLessPtr(iNameMax), iNameMorePtr(iNameMax), iNameFreq(iNameMax), sLongReference(iNameMax)
                End If

                If sColumn(iReferenceCol).IndexOf(sSeparator) < 0 Then
                    'only one reference in single reference column
                    iNameValueStart = sColumn(iReferenceCol).IndexOf(")")
                    ' The key is cut at the first ")" only when it lies at index 30 or later. A
                    ' missing ")" (-1) or an earlier one keeps the whole reference. With ")" at 45
                    ' the key is the first 45 characters.
                    If iNameValueStart < 30 Then
                        sSingleNameCase = sColumn(iReferenceCol).Trim.ToLower
                    Else
                        sSingleNameCase = sColumn(iReferenceCol).Substring(0, iNameValueStart).Trim.ToLower
                    End If
                    ' Normalising after lower-casing lets references that differ only in spacing
                    ' or the listed punctuation share one key.
                    CleanReferencesOfCommonNonASCII(sSingleNameCase)
                    iNameRecord = i_GetTriePositionForString(sSingleNameCase, sShortReference, iNameLessPtr, iNameMorePtr, iNameCount, False)
                    iNameFreq(iNameRecord) += 1
                    ' The long form kept is the first raw text seen for that key; later variants
                    ' only raise the frequency.
                    If sLongReference(iNameRecord) = "" Then
                        sLongReference(iNameRecord) = sColumn(iReferenceCol).Trim
                    End If
                Else
                    'multiple references separated by sSeparator
                    If sColumn(iReferenceCol).IndexOf("#x0026;;") >= 0 Then sColumn(iReferenceCol) = sColumn(iReferenceCol).Replace("#x0026;;", ";")
                    ' This must run after the "#x0026;;" replacement; in the other order that text
                    ' would become "&;" instead of ";".
                    If sColumn(iReferenceCol).IndexOf("#x0026;") >= 0 Then sColumn(iReferenceCol) = sColumn(iReferenceCol).Replace("#x0026;", "&")
                    ' Drops a ";" directly before ")" so a ";" separator cannot split one
                    ' reference in two.
                    If sColumn(iReferenceCol).IndexOf(";)") >= 0 Then sColumn(iReferenceCol) = sColumn(iReferenceCol).Replace(";)", ")")
                    sColumnValues = sColumn(iReferenceCol).Split(sSeparator)
                    ' Makes room for every piece of the cell before the loop. With iNameMax 1000,
                    ' iNameCount 995 and six pieces (UBound 5), the arrays double to 2000.
                    If iNameCount >= iNameMax - UBound(sColumnValues) Then
                        iNameMax = iNameMax * 2
                        ReDim Preserve sShortReference(iNameMax), iNameLessPtr(iNameMax), iNameMorePtr(iNameMax), iNameFreq(iNameMax), sLongReference(iNameMax)
                    End If
                    For i = 0 To UBound(sColumnValues)
                        ' Empty pieces from consecutive separators are skipped.
                        If sColumnValues(i) <> "" Then
                            'make sure it is a real record
                            iNameValueStart = sColumnValues(i).IndexOf(")")
                            If iNameValueStart < 30 Then
                                sSingleNameCase = sColumnValues(i).Trim.ToLower
                            Else
                                sSingleNameCase = sColumnValues(i).Substring(0, iNameValueStart).Trim.ToLower
                            End If
                            CleanReferencesOfCommonNonASCII(sSingleNameCase)
                            iNameRecord = i_GetTriePositionForString(sSingleNameCase, sShortReference, iNameLessPtr, iNameMorePtr, iNameCount, False)
                            If sLongReference(iNameRecord) = "" Then
                                sLongReference(iNameRecord) = sColumnValues(i).Trim
                            End If
                            iNameFreq(iNameRecord) += 1
                        End If
                    Next i
                End If
            End If
            sRecord = inStream.ReadLine()
        End While
        inStream.Close()
    End Sub

    ''' <summary>
    ''' Strips spaces, hyphens, em dashes, colons, double and single quotes, question marks, full
    ''' stops and commas in place, so "smith, j. a" becomes "smithja".
    ''' </summary>
    Private Sub CleanReferencesOfCommonNonASCII(ByRef sShortRef As String)
        'modifies str by reference
        'removes spaces and punctuation from the short references that have been lower cased
        If sShortRef.IndexOf(" ") >= 0 Then sShortRef = sShortRef.Replace(" ", "")
        If sShortRef.IndexOf("-") >= 0 Then sShortRef = sShortRef.Replace("-", "")
        If sShortRef.IndexOf("—") >= 0 Then sShortRef = sShortRef.Replace("—", "")
        If sShortRef.IndexOf(":") >= 0 Then sShortRef = sShortRef.Replace(":", "")
        If sShortRef.IndexOf("""") >= 0 Then sShortRef = sShortRef.Replace("""", "")
        If sShortRef.IndexOf("'") >= 0 Then sShortRef = sShortRef.Replace("'", "")
        If sShortRef.IndexOf("?") >= 0 Then sShortRef = sShortRef.Replace("?", "")
        If sShortRef.IndexOf(".") >= 0 Then sShortRef = sShortRef.Replace(".", "")
        If sShortRef.IndexOf(",") >= 0 Then sShortRef = sShortRef.Replace(",", "")
    End Sub

End Module
