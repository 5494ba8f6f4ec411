' Builds tab-separated summary tables from research-document data. One routine turns each
' document's topic proportions into per-year totals, and the others tally readers, self-readers or
' author shares by country across a list of tabfiles. Each lookup table is a string array kept
' with two pointer arrays and a count, searched and extended through i_GetTriePositionForString,
' so a name or ID maps to a stable integer position that indexes parallel numeric arrays. The
' country routines first preload fixed country names so those take the leading positions. They
' then run a per-file counter for each file against the same shared list and arrays, and only then
' write the output.
Imports Microsoft.VisualBasic.FileIO
Imports System.IO

Partial Module WoSandScopus
    ''' <summary>
    ''' Works in two passes. The first maps each document ID in the ID/date file to its publication
    ''' year, and the second adds each document's topic proportions from the topic file to its
    ''' year's row. A final step writes one row per year, from the earliest to the latest year
    ''' found.
    ''' </summary>
    Public Sub ConvertMalletTopicModelIntoTimeSeries(ByRef sSourceOfMalletFile As String, ByVal iSourceIDCol As Integer, ByVal iSourceDateCol As Integer, ByRef sDocKeywordFile As String, ByRef sSaveFile As String)
        '*****************************************************************
        'Purpose:   Turns a document-topic assignments file output by
        '           Mallet, combined with a doc-id/pubdate tabfile, into
        '           a time series file, which represents topic usage
        '           by document and by year
        'Inputs:    sSourceOfMalletFile = tabfile with doc-id/pub date pairs (ID in the first column, date in the second)
        '           iSourceIDCol = the column with the doc ID
        '           iSourceDateCol = the column with the doc date
        '           sDocKeywordFile = the document-topic assignments file output by Mallet
        '           
        'Returns:   sSaveFile = tabfile that contains year as rows, topic as columns, and usage as cell values
        '
        'Date:      June 2017
        '*****************************************************************
        Dim j As Integer, I_count As Integer
        Dim iDocYear As Integer, iMinYr As Integer, iMaxYr As Integer, iNumOfYears As Integer, iMaxVar As Integer
        Dim iDocCountForYr() As Integer
        Dim dUsagePropotions As Double
        Dim dTotalVarOccurForYr() As Double
        ' Rows are offsets from iMinYr and columns are topic numbers; each cell is a sum of
        ' proportions.
        Dim dUsageByYearProportions(,) As Double
        ' iFileLine counts topic-file lines whose ID found no match or whose year was not
        ' positive.
        Dim iDocCountAllYears As Integer, iFileLine As Integer, iFileCount As Integer
        Dim iTopic As Integer, iDocNum As Integer
        Dim sa() As String
        ' sDocYrIDs, the two pointer arrays and I_count form the ID lookup; sDocYrs holds each
        ' document's year text at the same position as its ID.
        Dim sDocYrIDs() As String
        Dim sDocYrs() As String = {}
        Dim piDocYrLessPtrs() As Integer = {}
        Dim piDocYrMorePtrs() As Integer = {}
        Dim soReader As StreamReader
        Dim soWriter As StreamWriter
        Dim sLine As String
        Dim bResult As Boolean

        ' The column arguments are 1-based; subtracting one turns them into indexes into the array
        ' that Split returns.
        iSourceIDCol -= 1
        iSourceDateCol -= 1

        ' Sizes the ID lookup from the source file's line count plus one, so there is a slot even
        ' if every line carries a distinct ID; iFileCount - 1 is later reported as the number of
        ' documents.
        iFileCount = 1 + i_CountLinesInFile(sSourceOfMalletFile, False)
        ReDim sDocYrIDs(iFileCount)
        ReDim sDocYrs(iFileCount)
        ReDim piDocYrLessPtrs(iFileCount)
        ReDim piDocYrMorePtrs(iFileCount)

        soReader = New StreamReader(sSourceOfMalletFile)
        sLine = soReader.ReadLine
        Do Until sLine Is Nothing
            sa = sLine.Split(vbTab)
            ' Only the ID and date columns are read; lines too short to hold both are skipped.
            If UBound(sa) >= Math.Max(iSourceIDCol, iSourceDateCol) Then
                bResult = False
                ' The returned position is the document's slot in sDocYrs; an ID that appears
                ' twice maps to the same slot, so its later line overwrites the earlier year.
                iDocNum = i_GetTriePositionForString(sa(iSourceIDCol), sDocYrIDs, piDocYrLessPtrs, piDocYrMorePtrs, I_count, bResult)
                Try
                    ' Val reads only the leading number of the year text, so a date that yields no
                    ' number stores 0, and later steps skip any document whose year is not
                    ' positive. The empty Catch drops a line whose year cannot be stored rather
                    ' than stopping the import.
                    sDocYrs(iDocNum) = Val(s_GetYearOrScopusYear(sa(iSourceDateCol)))
                Catch ex As Exception
                End Try
            End If
            sLine = soReader.ReadLine()
        Loop
        soReader.Close()
        ' Lets the form process pending events between the long file passes.
        Application.DoEvents()

        ' Finds the earliest and latest positive year, using an iMinYr of 0 to mean no year seen
        ' yet. For years 2015, 2013 and 2018 in that order, the first sets both bounds to 2015,
        ' the second lowers iMinYr to 2013 and the third raises iMaxYr to 2018, giving six year
        ' rows.
        For iDocNum = 1 To I_count
            iDocYear = sDocYrs(iDocNum)
            If iDocYear > 0 Then
                'Initialization
                If iMinYr = 0 Then
                    iMinYr = iDocYear
                    iMaxYr = iDocYear
                Else
                    If iDocYear < iMinYr Then
                        iMinYr = iDocYear
                    ElseIf iDocYear > iMaxYr Then
                        iMaxYr = iDocYear
                    End If
                End If
            End If
        Next
        ' Makes room for topic numbers 0 to 1000; iMaxVar is then reset so that it records the
        ' highest topic number actually read, which sets how many output columns are written.
        iMaxVar = 1000
        iNumOfYears = iMaxYr - iMinYr + 1
        ' A document's row is its year minus iMinYr, so a 2015 document with iMinYr 2013 goes to
        ' row 2; ReDim takes upper bounds, so the year dimension has one more slot than there are
        ' years.
        ReDim dUsageByYearProportions(iNumOfYears, iMaxVar)
        ReDim dTotalVarOccurForYr(iMaxVar)
        ReDim iDocCountForYr(iNumOfYears)

        iMaxVar = 0

        soReader = New StreamReader(sDocKeywordFile)
        sLine = soReader.ReadLine
        Do Until sLine Is Nothing
            sa = sLine.Split(vbTab)
            ' A usable line needs at least four fields: sa(1) holds the document ID, and from
            ' sa(2) on the fields alternate between topic number and proportion.
            If UBound(sa) >= 3 Then
                ' Unlike the first pass, bResult is set True here, and the returned position
                ' counts as a match only when it is positive.
                bResult = True
                iDocNum = i_GetTriePositionForString(sa(1), sDocYrIDs, piDocYrLessPtrs, piDocYrMorePtrs, I_count, bResult)
                ' A document with no matching ID or no positive year adds nothing and is counted
                ' in iFileLine for the closing warning.
                If iDocNum > 0 AndAlso CDbl(sDocYrs(iDocNum)) > 0 Then
                    j = 2
                    ' Each matched document is counted once for its year, even if none of its
                    ' topic pairs parse.
                    iDocCountForYr(CInt(CDbl(sDocYrs(iDocNum)) - iMinYr)) += 1
                    ' Reads pairs while both fields exist. With UBound 7 the pairs are (2,3),
                    ' (4,5) and (6,7); j then reaches 8 and the loop stops because 9 exceeds 7, so
                    ' an unpaired last field is ignored.
                    Do Until j + 1 > UBound(sa)
                        Try
                            iTopic = CInt(Val(sa(j)))
                            If iTopic > iMaxVar Then iMaxVar = iTopic
                            dUsagePropotions = Val(sa(j + 1))
                            ' Because iMaxVar was just raised to at least iTopic, this test in
                            ' effect only rejects negative topic numbers.
                            If iTopic >= 0 AndAlso iTopic <= iMaxVar Then
                                ' Proportions are summed, not averaged, so a year's cell is the
                                ' total share of that topic over all its documents; dividing by
                                ' DocsInYear gives a mean.
                                dUsageByYearProportions(CInt(CDbl(sDocYrs(iDocNum)) - iMinYr), iTopic) += dUsagePropotions
                                ' This array has no year index: it collects the same proportions
                                ' over all years for the closing AllYears row.
                                dTotalVarOccurForYr(iTopic) += dUsagePropotions
                            End If
                        Catch ex As Exception
                        End Try
                        j += 2
                    Loop
                Else
                    iFileLine += 1
                End If
            End If
            sLine = soReader.ReadLine
        Loop
        soReader.Close()
        Application.DoEvents()

        ' The output has one column per topic from 0 to the highest seen and one row per year in
        ' the full range. Years with no documents show zeros, a closing AllYears row follows, and
        ' values use three decimals.
        soWriter = New StreamWriter(sSaveFile)
        soWriter.Write("Year" & vbTab & "DocsInYear")
        For iTopic = 0 To iMaxVar
            soWriter.Write(vbTab & iTopic)
        Next
        soWriter.WriteLine()
        For iDocYear = iMinYr To iMaxYr
            soWriter.Write(iDocYear & vbTab & iDocCountForYr(iDocYear - iMinYr))
            ' Sums the yearly document counts so the AllYears row gives the total number of
            ' matched documents.
            iDocCountAllYears += iDocCountForYr(iDocYear - iMinYr)
            For iTopic = 0 To iMaxVar
                soWriter.Write(vbTab & Format(dUsageByYearProportions(iDocYear - iMinYr, iTopic), "0.000"))
            Next
            soWriter.WriteLine()
        Next
        soWriter.Write("AllYears" & vbTab & iDocCountAllYears)
        For iTopic = 0 To iMaxVar
            soWriter.Write(vbTab & Format(dTotalVarOccurForYr(iTopic), "0.000"))
        Next
        soWriter.WriteLine()
        soWriter.Close()

        ' The warning sets unmatched lines from the topic file against the line count of the
        ' ID/date file, so its two numbers come from different files.
        If iFileLine > 0 Then
            MsgBox("Warning! " & iFileLine & " out of " & (iFileCount - 1) & " documents had IDs that could not be matched")
        End If

    End Sub
    ''' <summary>
    ''' Adds fifteen Mendeley-style country names, written without spaces, in a fixed order so these
    ''' countries keep the same leading positions in every output. The lookup's return value is
    ''' discarded; only its effect on the list and count matters.
    ''' </summary>
    Private Sub PreloadMainMendeleyCountries(ByRef sCountryList() As String, ByRef iCountryListLessPtr() As Integer, ByRef iCountryListMorePtr() As Integer, ByRef iCountryListCount As Integer)
        '*****************************************************************
        'Purpose:   Preload some major country names in a certain order, so that indexes to the different columns in the array can be consistent
        'Returns:   sCountryList
        '
        'Date:      Dec 2023
        '*****************************************************************
        Dim s As String, bResult As Boolean

        'making sure we have these specific country names in the array, for consistency of index numbers between all countries
        s = "UnitedKingdom"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "Canada"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "Italy"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "Germany"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "UnitedStates"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "France"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "Japan"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "China"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "Russia"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "Brazil"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "India"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "SouthAfrica"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "Australia"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "Spain"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "Netherlands"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)

    End Sub
    ''' <summary>
    ''' Adds the same fifteen countries in the same order as the Mendeley preload, but with Scopus
    ''' spellings that contain spaces and with "Russian Federation" in place of "Russia".
    ''' </summary>
    Private Sub PreloadMainScopusCountries(ByRef sCountryList() As String, ByRef iCountryListLessPtr() As Integer, ByRef iCountryListMorePtr() As Integer, ByRef iCountryListCount As Integer)
        '*****************************************************************
        'Purpose:   Preload some major country names in a certain order, so that indexes to the different columns in the array can be consistent
        'Returns:   sCountryList
        '
        'Date:      Dec 2023
        '*****************************************************************
        Dim s As String, bResult As Boolean

        'making sure we have these specific country names in the array, for consistency of index numbers between all countries
        s = "United Kingdom"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "Canada"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "Italy"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "Germany"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "United States"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "France"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "Japan"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "China"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "Russian Federation"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "Brazil"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "India"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "South Africa"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "Australia"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "Spain"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)
        s = "Netherlands"
        bResult = False
        i_GetTriePositionForString(s, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, bResult)

    End Sub
    ''' <summary>
    ''' Returns the index of the first country column in a header, or -1 for an empty header. It
    ''' first takes the leftmost column whose name exactly matches a listed country. It then moves
    ''' that start to just after the nearest column whose name contains an underscore, if such a
    ''' column lies between index 45 and the match.
    ''' </summary>
    Private Function i_GetFirstCountryReaderCountColumn(ByRef sHeaderLine As String) As Integer
        '*****************************************************************
        'Purpose:   if the country reader count columns are present in a tabfile,
        '           get the index of the first column containing country reader counts
        'Inputs:    a tabfile header line
        '
        'Returns:   index of the first column with country reader counts
        '
        'Date:      March 2024
        '*****************************************************************
        Dim sa(), saCountryList() As String, i As Integer, i_HeaderColCount As Integer, iCountryListCount As Integer

        If sHeaderLine Is Nothing OrElse sHeaderLine = "" Then Return -1

        'find out what the index number of the first country column is
        saCountryList = "UnitedStates|Canada|China|Brazil|Spain|Australia|Italy|France|Ecuador|Germany|UnitedKingdom|India|Argentina|Portugal|Italy|SouthAfrica|Australia|Japan|Norway|Switzerland|Mexico|Russia".Split("|")
        sa = sHeaderLine.Split(vbTab)
        ' The last column index stands for "no match"; if no listed country is found, that index
        ' is returned.
        i_HeaderColCount = UBound(sa)
        For iCountryListCount = 0 To UBound(saCountryList)
            ' Scanning from the right stops at each name's rightmost occurrence, and the smallest
            ' of these over all names becomes the start; with UnitedStates at 47 and Canada at 48,
            ' the start is 47.
            For i = UBound(sa) To 0 Step -1
                If saCountryList(iCountryListCount) = sa(i) Then
                    If i < i_HeaderColCount Then i_HeaderColCount = i
                    Exit For
                End If
            Next
        Next

        ' Skipped when the match is the last column or none was found, so this refinement needs a
        ' listed country before the final column.
        If i_HeaderColCount < UBound(sa) Then
            ' Walks left from the column before the match. If no underscore is found the loop
            ' leaves i at 43, and if the match is at 44 or less the loop does not run; in both
            ' cases the test below keeps the start unchanged.
            For i = i_HeaderColCount - 1 To 44 Step -1
                If sa(i).IndexOf("_") >= 0 Then Exit For
            Next
            ' For example, with the first listed country at 60 and an underscore name at 52,
            ' columns 53 to 59 are taken as country columns too and 53 is returned.
            If i > 44 Then i_HeaderColCount = i + 1
        End If

        Return i_HeaderColCount

    End Function
    ''' <summary>
    ''' Builds one matrix of author country (rows, Scopus names) by reader country (columns,
    ''' Mendeley names) over all files. It writes one row per author-country position, passing each
    ''' file to CountReadersByAuthorCountry with both lookup lists, their capacities and the same
    ''' matrix.
    ''' </summary>
    Public Sub MakeNationalityReadershipAuthorshipMatrix(ByRef sFileList() As String, ByRef iCitationCol As Integer, ByRef iAltmetricCol As Integer, ByRef iYearCol As Integer, ByRef sYear As String, ByRef iAuthorCol As Integer, ByRef iAuthorCountryCol As Integer, ByRef iSubTypeCol As Integer, ByRef sDocumentType As String, ByRef sSaveFile As String, ByRef frmSearch As Search)
        '*****************************************************************
        'Purpose:   Count readers by author country (rows) and reader country (columns)
        '           over all tabfiles in sFileList
        '
        'Returns:   sSaveFile, a tabfile with one line per author country
        '
        'Date:      Dec 2023
        '*****************************************************************
        Dim f As Integer, i_numOfFiles As Integer = UBound(sFileList)
        Dim i As Integer
        ' Each country list holds up to 700 positions plus slot 0; in d_FileData the first index
        ' is the Scopus position and the second the Mendeley position, as the output loop reads
        ' it.
        Dim I_Mendeley_maxnumOfCountries As Integer = 700
        Dim sMendeleyCountryList(I_Mendeley_maxnumOfCountries) As String
        Dim iCountryListLessPtr(I_Mendeley_maxnumOfCountries) As Integer
        Dim iCountryListMorePtr(I_Mendeley_maxnumOfCountries) As Integer
        Dim iCountryListCount As Integer
        Dim I_Scopus_maxnumOfCountries As Integer = 700
        Dim sScopusCountryList(I_Scopus_maxnumOfCountries) As String
        Dim iScopusCountryListLessPtr(I_Scopus_maxnumOfCountries) As Integer
        Dim iScopusCountryListMorePtr(I_Scopus_maxnumOfCountries) As Integer
        Dim iScopusCountryListCount As Integer
        Dim soWriter As StreamWriter
        Dim i_DocID As Integer
        Dim d_FileData(,) As Double

        '--------------------------------------------------
        'preload main country names in the right order:
        PreloadMainMendeleyCountries(sMendeleyCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount)

        '--------------------------------------------------
        'preload main country names in the right order:
        PreloadMainScopusCountries(sScopusCountryList, iScopusCountryListLessPtr, iScopusCountryListMorePtr, iScopusCountryListCount)

        'initialize output array
        ReDim d_FileData(I_Mendeley_maxnumOfCountries, I_Scopus_maxnumOfCountries)

        For f = 0 To i_numOfFiles
            ' Shows "n/total: file name" in the form's title and lets the form repaint before the
            ' file is processed.
            frmSearch.Text = (f + 1) & "/" & (i_numOfFiles + 1) & ": " & sFileList(f)
            Application.DoEvents()

            CountReadersByAuthorCountry(sFileList(f),
                                        iAuthorCol, iAuthorCountryCol, iYearCol, sYear,
                                        iSubTypeCol, sDocumentType,
                                        sMendeleyCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, I_Mendeley_maxnumOfCountries,
                                        sScopusCountryList, iScopusCountryListLessPtr, iScopusCountryListMorePtr, iScopusCountryListCount, I_Scopus_maxnumOfCountries,
                                        d_FileData)

        Next

        '--------------------------------------------------
        'output analysis file
        soWriter = New StreamWriter(sSaveFile)
        ' The header cell names the layout; columns follow Mendeley positions from 1, covering the
        ' preloaded countries and any added while reading the files.
        soWriter.Write("AuthorsRowsReadersCols")
        For i = 1 To iCountryListCount
            soWriter.Write(vbTab & sMendeleyCountryList(i))
        Next
        soWriter.WriteLine()

        'Loop through data
        For i_DocID = 1 To iScopusCountryListCount

            ' Each row is labelled with the Scopus country at position i_DocID and holds its
            ' values against every reader country, written to one decimal.
            soWriter.Write(sScopusCountryList(i_DocID))

            For i = 1 To iCountryListCount
                soWriter.Write(vbTab & Format(d_FileData(i_DocID, i), "0.0"))
            Next

            soWriter.WriteLine()

        Next

        soWriter.Close()

    End Sub
    ''' <summary>
    ''' Builds a per-file table giving, for each reader country, a reader count and a self-reader
    ''' percentage computed by CountReadersAndSelfReadersByCountry against one shared country list.
    ''' Each call receives the file index f for its row in the arrays, plus that file's two total
    ''' counters.
    ''' </summary>
    Public Sub CalculateSelfReadershipRatesForCountries(ByRef sFileList() As String, ByRef iCitationCol As Integer, ByRef iAltmetricCol As Integer, ByRef iYearCol As Integer, ByRef sYear As String, ByRef iAuthorCol As Integer, ByRef iAuthorCountryCol As Integer, ByRef iSubTypeCol As Integer, ByRef sDocumentType As String, ByRef sSaveFile As String, ByRef frmSearch As Search)
        '*****************************************************************
        'Purpose:   Analyze a tabfile with reader country columns:
        '           - Get the numbers of readers by country
        '           - Get the numbers of self readers by country (based on self-assigned authorship country, readership country, cross-years
        '
        'Returns:   sSaveFile, a tabfile with one line per file
        '
        'Date:      March 2024
        '*****************************************************************
        Dim f As Integer, i_numOfFiles As Integer = UBound(sFileList)
        Dim i As Integer
        ' All per-country arrays are indexed by (file, country position), with file indexes
        ' running from 0 to UBound(sFileList) and country positions up to 1000.
        Dim iMaxCountryCount As Integer = 1000
        Dim sCountryList(iMaxCountryCount) As String
        Dim iCountryListLessPtr(iMaxCountryCount) As Integer
        Dim iCountryListMorePtr(iMaxCountryCount) As Integer
        Dim iCountryListCount As Integer
        Dim iCountryReaderCount(i_numOfFiles, iMaxCountryCount) As Integer
        Dim iFinalReaderCount(i_numOfFiles) As Integer
        Dim iSelfReadersCount(i_numOfFiles) As Integer
        Dim dSelfReaderPercentage(i_numOfFiles, iMaxCountryCount) As Double
        Dim dSelfReaderDoubleCountedPercentage(i_numOfFiles, iMaxCountryCount) As Double
        Dim soWriter As StreamWriter

        '--------------------------------------------------
        'preload main country names in the right order:
        PreloadMainMendeleyCountries(sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount)

        For f = 0 To i_numOfFiles
            frmSearch.Text = (f + 1) & "/" & (i_numOfFiles + 1) & ": " & sFileList(f)
            Application.DoEvents()

            CountReadersAndSelfReadersByCountry(sFileList(f), f, i_numOfFiles, iAuthorCol, iAuthorCountryCol, iCitationCol, iAltmetricCol, iYearCol, sYear, iSubTypeCol, sDocumentType,
                                                sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, iMaxCountryCount, iCountryReaderCount, dSelfReaderPercentage, dSelfReaderDoubleCountedPercentage,
                                                iFinalReaderCount(f), iSelfReadersCount(f))

        Next

        '--------------------------------------------------
        'output analysis file
        soWriter = New StreamWriter(sSaveFile)
        ' The header is written only after every file is read, so it covers each country any file
        ' added; cells that no call filled hold 0, the arrays' default.
        soWriter.Write("File" & vbTab & "ReadersWithCountry" & vbTab & "AllReaders")
        For i = 1 To iCountryListCount
            ' Each country gets two columns: its reader count, and its percentage to one decimal
            ' under "selfreaders_" plus the country name.
            soWriter.Write(vbTab & sCountryList(i) & vbTab & "selfreaders_" & sCountryList(i))
        Next
        soWriter.WriteLine()
        For f = 0 To i_numOfFiles
            ' The second and third columns come from iFinalReaderCount and iSelfReadersCount, in
            ' that order.
            soWriter.Write(sFileList(f) & vbTab & iFinalReaderCount(f) & vbTab & iSelfReadersCount(f))
            For i = 1 To iCountryListCount
                soWriter.Write(vbTab & iCountryReaderCount(f, i) & vbTab & Format(dSelfReaderPercentage(f, i), "0.0"))
            Next
            soWriter.WriteLine()
        Next

        soWriter.Close()


    End Sub
    ''' <summary>
    ''' Writes one row per file with a reader count for each country. It uses the preloaded Mendeley
    ''' names, and CountReadersByCountry fills row f of iCountryReaderCount and the file's two
    ''' totals.
    ''' </summary>
    Public Sub CalculateTotalMendeleyReadersFromCountries(ByRef sFileList() As String, ByRef iCitationCol As Integer, ByRef iAltmetricCol As Integer, ByRef iYearCol As Integer, ByRef sYear As String, ByRef iAuthorCol As Integer, ByRef iAuthorCountryCol As Integer, ByRef iSubTypeCol As Integer, ByRef sDocumentType As String, ByRef sSaveFile As String, ByRef frmSearch As Search)
        '*****************************************************************
        'Purpose:   Count readers by reader country for each tabfile in sFileList
        '
        'Returns:   sSaveFile, a tabfile with one line per file
        '
        'Date:      October 2023
        '*****************************************************************
        Dim f As Integer, i_numOfFiles As Integer = UBound(sFileList)
        Dim i As Integer
        Dim iMaxCountryCount As Integer = 1000
        Dim sCountryList(iMaxCountryCount) As String
        Dim iCountryListLessPtr(iMaxCountryCount) As Integer
        Dim iCountryListMorePtr(iMaxCountryCount) As Integer
        Dim iCountryListCount As Integer
        Dim iCountryReaderCount(i_numOfFiles, iMaxCountryCount) As Integer
        Dim iFinalReaderCount(i_numOfFiles) As Integer
        Dim iNameReaderCount(i_numOfFiles) As Integer
        Dim soWriter As StreamWriter
        Dim sProgress As String

        ' UBound of an empty file list is -1, so the routine reports this and stops before
        ' creating the output file.
        If i_numOfFiles < 0 Then
            MsgBox("No files found")
            Exit Sub
        End If

        '--------------------------------------------------
        'preload main country names in the right order:
        PreloadMainMendeleyCountries(sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount)

        For f = 0 To i_numOfFiles
            sProgress = (f + 1) & "/" & (i_numOfFiles + 1) & ": " & sFileList(f)
            ' LookBusyAgain is given the progress text and the form, where the other routines set
            ' the title and call DoEvents themselves.
            LookBusyAgain(sProgress, frmSearch, 0, 0)

            CountReadersByCountry(sFileList(f), f, i_numOfFiles, iAuthorCol, iAuthorCountryCol, iCitationCol, iAltmetricCol, iYearCol, sYear, iSubTypeCol, sDocumentType,
                                   sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, iMaxCountryCount, iCountryReaderCount,
                                   iFinalReaderCount(f), iNameReaderCount(f))

        Next

        '--------------------------------------------------
        'output analysis file
        soWriter = New StreamWriter(sSaveFile)
        ' Same layout as the self-readership table but with one count column per country;
        ' iFinalReaderCount and iNameReaderCount fill the second and third columns.
        soWriter.Write("File" & vbTab & "ReadersWithCountry" & vbTab & "AllReaders")
        For i = 1 To iCountryListCount
            soWriter.Write(vbTab & sCountryList(i))
        Next
        soWriter.WriteLine()
        For f = 0 To i_numOfFiles
            soWriter.Write(sFileList(f) & vbTab & iFinalReaderCount(f) & vbTab & iNameReaderCount(f))
            For i = 1 To iCountryListCount
                soWriter.Write(vbTab & iCountryReaderCount(f, i))
            Next
            soWriter.WriteLine()
        Next

        soWriter.Close()

    End Sub
    ''' <summary>
    ''' Runs two passes over the files. CalculateScopusAuthorData first fills per-file, per-country
    ''' arrays for every file using the Scopus country list, and only then does
    ''' CalculateAndSaveScopusAuthorData write a result file for each source file. By the time any
    ''' file is saved, the country list and the per-file author and country counts already reflect
    ''' all files.
    ''' </summary>
    Public Sub CalculateAuthorshipSharesForCountries(ByRef sFileList() As String, ByVal iIDCol As Integer, ByRef iCitationCol As Integer, ByRef iAltmetricCol As Integer, ByRef iYearCol As Integer, ByRef sYear As String, ByRef iAuthorCol As Integer, ByRef iCountryCol As Integer, ByRef iSubTypeCol As Integer, ByRef sDocumentType As String, ByRef sSaveFile As String, ByRef frmSearch As Search)
        '*****************************************************************
        'Purpose:   Analyze a tabfile with country reader counts for each doc:
        '           - get fractionalized author shares for countries
        '           - get fractionalized altmetric attention scores (AAS) for countries based on these author shares
        '           - combine these author shares and AAS by author institutions based on their sharing a same country
        '
        'Date:      March 2023, rewritten Jan 2023
        '*****************************************************************
        Dim f As Integer, i_numOfFiles As Integer = UBound(sFileList)
        ' Every per-country array has one row per file index and country positions 0 to 500,
        ' position 0 being unused by the output loops elsewhere in this module.
        Dim iMaxCountryCount As Integer = 500 'originally 1000, then 800, but now maybe 500 seems enough?!
        Dim sCountryList(iMaxCountryCount) As String
        Dim iCountryListLessPtr(iMaxCountryCount) As Integer
        Dim iCountryListMorePtr(iMaxCountryCount) As Integer
        Dim iCountryListCount As Integer
        Dim dUsAndAuthorCountryAuthorCount(i_numOfFiles, iMaxCountryCount) As Double
        Dim dAASPerCountryAndAuthorCountry(i_numOfFiles, iMaxCountryCount) As Double
        Dim dAASOfReadersInCountry(i_numOfFiles, iMaxCountryCount) As Double
        Dim dTSASPerCountryAndAuthorCountry(i_numOfFiles, iMaxCountryCount) As Double
        Dim dTSASOfReadersInCountry(i_numOfFiles, iMaxCountryCount) As Double
        Dim dAASPerCountryTotal(i_numOfFiles, iMaxCountryCount) As Double
        Dim dTSASPerCountryTotal(i_numOfFiles, iMaxCountryCount) As Double
        Dim iArticleCountPerCountry(i_numOfFiles, iMaxCountryCount) As Double
        Dim iReviewCountPerCountry(i_numOfFiles, iMaxCountryCount) As Double
        Dim dAASPerArticles(i_numOfFiles, iMaxCountryCount) As Double
        Dim iFinalAuthorCount(i_numOfFiles) As Integer
        Dim iFinalCountryCount(i_numOfFiles) As Integer

        '--------------------------------------------------
        'preload main country names in the right order:
        PreloadMainScopusCountries(sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount)

        For f = 0 To i_numOfFiles
            frmSearch.Text = (f + 1) & "/" & (i_numOfFiles + 1) & ": " & sFileList(f)
            Application.DoEvents()

            CalculateScopusAuthorData(sFileList(f), f, i_numOfFiles, iAuthorCol, iCountryCol, iCitationCol, iAltmetricCol, iYearCol, sYear, iSubTypeCol, sDocumentType,
                                      sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, iMaxCountryCount, iFinalAuthorCount, iFinalCountryCount,
                                      dUsAndAuthorCountryAuthorCount, dAASPerCountryAndAuthorCountry, dAASOfReadersInCountry,
                                      dTSASPerCountryAndAuthorCountry, dTSASOfReadersInCountry,
                                      dAASPerCountryTotal, dTSASPerCountryTotal,
                                      iArticleCountPerCountry, iReviewCountPerCountry,
                                      dAASPerArticles)

        Next

        ' This loop has to follow the first one over all files, because each call is given the
        ' country list and count arrays that the first pass built.
        For f = 0 To i_numOfFiles
            frmSearch.Text = (f + 1) & "/" & (i_numOfFiles + 1) & ": " & sFileList(f)
            Application.DoEvents()

            ' Each result file is named from the value s_ChopFileNameExtension returns for the
            ' source path, with "_NatShar.txt" appended.
            CalculateAndSaveScopusAuthorData(sFileList(f), f, i_numOfFiles,
                                               iIDCol, iAuthorCol, iCountryCol,
                                               iCitationCol, iAltmetricCol,
                                               iYearCol, sYear, iSubTypeCol, sDocumentType,
                                               sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, iMaxCountryCount, iFinalAuthorCount, iFinalCountryCount,
                                               s_ChopFileNameExtension(sFileList(f)) & "_NatShar.txt")

        Next

    End Sub

End Module
