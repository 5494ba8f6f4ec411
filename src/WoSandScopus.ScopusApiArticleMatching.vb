' Reads per-year field-normalised citation score files into tries keyed on reversed Scopus IDs,
' writes per-field means and counts of article scores, and matches input article lists against
' year folders of Scopus API results. Inputs come from a query, a title list, ScopusIDs or DOIs.
' Each is read and indexed, the Find* helpers locate records across the year folders, and the
' results go out as tab-separated lines. Arrays are 1-based, with slot 0 unused or holding a
' header. A score of -1 marks an article with no value. Input files open with a header line, and
' year folders are named "<publication year> in <gathering year>".
Imports System.IO
Imports System.Text.RegularExpressions

Partial Module WoSandScopus

    ''' <summary>
    ''' Fills fArticleNcs only for IDs found in the existing reversed-ID trie, so the arrays are not
    ''' resized here, unlike ScopusApiReadNlcsReversedQuick. Lines whose ID yields no positive
    ''' position are ignored.
    ''' </summary>
    Private Sub ScopusApiReadNlcsReversed(ByRef sNlcsFile As String, _
                                           ByRef sArticleIdReversed() As String,
                                           ByRef iArticleIdReversedLessPtr() As Integer,
                                           ByRef iArticleIdReversedMorePtr() As Integer,
                                           ByRef iArticlesCount As Integer,
                                           ByRef fArticleNcs() As Single)
        'Reads in publicationNlcs.txt from SCOPUS API data collection file (-CovertToLine for each year).
        Dim i As Integer
        Dim sLine As String
        Dim sLineParts() As String
        Dim sArticleId As String
        Dim dMNLCS As Double
        Dim iPos As Integer

        'Initiate
        For i = 1 To iArticlesCount
            ' -1 marks "no score". WriteMeanArticleProperty keeps only values above -1, so
            ' articles absent from the file drop out of the means.
            fArticleNcs(i) = -1
        Next

        ' A missing file leaves every score at -1 rather than failing.
        If Not File.Exists(sNlcsFile) Then Exit Sub
        Dim srIn As New StreamReader(sNlcsFile)
        sLine = srIn.ReadLine
        ' Discards the header line before the loop.
        If sLine IsNot Nothing Then sLine = srIn.ReadLine
        Do While sLine IsNot Nothing
            sLineParts = sLine.Split(vbTab)
            ' Needs at least three columns: the ID in column 0 and the score in column 2. Column 1
            ' is not read.
            If UBound(sLineParts) >= 2 Then
                ' The "scopus_id:" prefix is stripped before reversing, so "scopus_id:12345"
                ' becomes the key "54321". This matches how the trie keys are built.
                sArticleId = StrReverse(sLineParts(0).Replace("scopus_id:", ""))
                ' Val reads the leading number and gives 0 for non-numeric text. The Double is
                ' narrowed to Single when stored.
                dMNLCS = Val(sLineParts(2))
                iPos = i_GetTriePositionForString(sArticleId, sArticleIdReversed, iArticleIdReversedLessPtr, iArticleIdReversedMorePtr, iArticlesCount, True)
                If iPos > 0 Then fArticleNcs(iPos) = dMNLCS
            End If
            sLine = srIn.ReadLine
        Loop
        srIn.Close()
    End Sub
    ''' <summary>
    ''' Loads each year's publicationNlcsAll.txt into one shared trie and score array. The count and
    ''' capacity carry over between years, and a later year overwrites the score of an ID seen
    ''' earlier.
    ''' </summary>
    Private Sub ScopusApiReadNlcsReversedAllYears(ByRef sScopusApiFolder As String,
                                           iFirstYear As Integer,
                                           iLastYear As Integer,
                                           ByRef sScopusIdReversed() As String,
                                           ByRef iScopusIdReversedLessPtr() As Integer,
                                           ByRef iScopusIdReversedMorePtr() As Integer,
                                           ByRef iScopusIdReversedCount As Integer,
                                           ByRef iScopusIdMax As Integer,
                                           ByRef fNlcs() As Single,
                                           frmSearch As Search)
        Dim sFolder As String
        Dim sNlcsFile As String
        Dim iPublicationYear As Integer

        For iPublicationYear = iFirstYear To iLastYear
            ' Takes the first subfolder whose name starts "<year> in", such as "2015 in 2022".
            ' Indexing (0) needs such a folder to exist for every year in the range.
            sFolder = Directory.GetDirectories(sScopusApiFolder, iPublicationYear & " in*")(0)
            LookBusyAgain(sFolder, frmSearch, 0, 0)
            sNlcsFile = sFolder & "\publicationNlcsAll.txt"
            If Not File.Exists(sNlcsFile) Then
                ' End stops the whole application after the message, so no later year is read.
                MsgBox("Cant find " & sNlcsFile)
                End
            End If

            ScopusApiReadNlcsReversedQuick(sNlcsFile, _
                                           sScopusIdReversed,
                                           iScopusIdReversedLessPtr,
                                           iScopusIdReversedMorePtr,
                                           iScopusIdReversedCount,
                                           iScopusIdMax,
                                           fNlcs)
        Next

    End Sub
    ''' <summary>
    ''' Unlike ScopusApiReadNlcsReversed, this does not reset scores to -1, and it can enlarge all
    ''' four arrays. Successive calls across years therefore accumulate into the same structures.
    ''' iArticlesMax must start above zero for the doubling to grow anything.
    ''' </summary>
    Private Sub ScopusApiReadNlcsReversedQuick(ByRef sNlcsFile As String, _
                                           ByRef sArticleIdReversed() As String,
                                           ByRef iArticleIdReversedLessPtr() As Integer,
                                           ByRef iArticleIdReversedMorePtr() As Integer,
                                           ByRef iArticlesCount As Integer,
                                           ByRef iArticlesMax As Integer,
                                           ByRef fArticleNcs() As Single)
        'Reads in publicationNlcs.txt from SCOPUS API data collection file (-CovertToLine for each year).
        If Not File.Exists(sNlcsFile) Then Exit Sub
        Dim sLine As String
        Dim sLineParts() As String
        Dim sArticleId As String
        Dim dMNLCS As Double
        Dim iPos As Integer

        Dim srIn As New StreamReader(sNlcsFile)
        sLine = srIn.ReadLine
        If sLine IsNot Nothing Then sLine = srIn.ReadLine
        Do While sLine IsNot Nothing
            sLineParts = sLine.Split(vbTab)
            If UBound(sLineParts) >= 2 Then

                ' Checked before each lookup so the trie always has one free slot. For example,
                ' count 1000 with max 1000 raises max to 2000, and ReDim Preserve keeps the
                ' existing entries.
                If iArticlesCount = iArticlesMax Then
                    iArticlesMax = iArticlesMax * 2
                    ReDim Preserve sArticleIdReversed(iArticlesMax)
                    ReDim Preserve iArticleIdReversedLessPtr(iArticlesMax)
                    ReDim Preserve iArticleIdReversedMorePtr(iArticlesMax)
                    ReDim Preserve fArticleNcs(iArticlesMax)
                End If

                sArticleId = StrReverse(sLineParts(0).Replace("scopus_id:", ""))
                dMNLCS = Val(sLineParts(2))
                ' The False argument differs from the True in ScopusApiReadNlcsReversed, and this
                ' call is the one preceded by the capacity check.
                iPos = i_GetTriePositionForString(sArticleId, sArticleIdReversed, iArticleIdReversedLessPtr, iArticleIdReversedMorePtr, iArticlesCount, False)
                If iPos > 0 Then fArticleNcs(iPos) = dMNLCS
            End If
            sLine = srIn.ReadLine
        Loop
        srIn.Close()
    End Sub

    ''' <summary>
    ''' For each field from iFirstField to iLastField, gathers the scores above -1 of articles
    ''' flagged in that field and writes a tab plus their sample mean to six decimals. For example,
    ''' scores 0.5, 1.5 and -1 in one field give iM = 2 and "\t1.000000". The caller ends the line.
    ''' </summary>
    Private Sub WriteMeanArticleProperty(ByRef fArticleProperty() As Single,
                                         ByRef bArticleInField(,) As Boolean,
                                         ByVal iFirstField As Integer,
                                         ByVal iLastField As Integer,
                                         ByVal iArticleCount As Integer,
                                         ByRef swOut As StreamWriter)

        Dim i As Integer
        Dim iField As Integer
        Dim iM As Integer
        ' The upper bound iArticleCount allows indexes 1..iArticleCount, with slot 0 unused. That
        ' is enough even if every article is in the field.
        Dim fArticles(iArticleCount) As Double
        For iField = iFirstField To iLastField
            'Fill fArticles
            For i = 1 To iArticleCount
                If bArticleInField(iField, i) Then
                    If fArticleProperty(i) > -1 Then
                        iM += 1
                        ' Scores are kept unrounded, so the mean is of the values themselves.
                        fArticles(iM) = fArticleProperty(i)
                    End If
                End If
            Next
            ' Only slots 1..iM are averaged, so stale values beyond iM would not matter. The
            ' buffer is still cleared below.
            swOut.Write(vbTab & Format(f_SampleMean(fArticles, 1, iM), "0.000000"))
            ' The reset is skipped after the last field because the buffer is not used again.
            If iField < iLastField Then
                For i = 1 To iM
                    fArticles(i) = 0
                Next
                iM = 0
            End If
        Next
    End Sub
    ''' <summary>
    ''' Same loop as WriteMeanArticleProperty, but for integer values. Zeros are kept (test &gt; -1)
    ''' and passed to f_GeometricMean1.
    ''' </summary>
    Private Sub WriteGeoMean1ArticleProperty(ByRef iArticleProperty() As Integer,
                                         ByRef bArticleInField(,) As Boolean,
                                         ByVal iFirstField As Integer,
                                         ByVal iLastField As Integer,
                                         ByVal iArticleCount As Integer,
                                         ByRef swOut As StreamWriter)
        Dim i As Integer
        Dim iField As Integer
        Dim iM As Integer
        Dim iArticles(iArticleCount) As Integer
        For iField = iFirstField To iLastField
            'Fill iArticles
            For i = 1 To iArticleCount
                If bArticleInField(iField, i) Then
                    If iArticleProperty(i) > -1 Then
                        iM += 1
                        iArticles(iM) = iArticleProperty(i)
                    End If
                End If
            Next
            swOut.Write(vbTab & Format(f_GeometricMean1(iArticles, 1, iM), "0.000000"))
            If iField < iLastField Then
                For i = 1 To iM
                    iArticles(i) = 0
                Next
                iM = 0
            End If
        Next
    End Sub
    ''' <summary>
    ''' Unlike WriteGeoMean1ArticleProperty, the test is &gt; 0, so zero values are excluded along
    ''' with -1 before f_GeometricMean0.
    ''' </summary>
    Private Sub WriteGeoMean0ArticleProperty(ByRef iArticleProperty() As Integer,
                                         ByRef bArticleInField(,) As Boolean,
                                         ByVal iFirstField As Integer,
                                         ByVal iLastField As Integer,
                                         ByVal iArticleCount As Integer,
                                         ByRef swOut As StreamWriter)
        Dim i As Integer
        Dim iField As Integer
        Dim iM As Integer
        Dim iArticles(iArticleCount) As Integer
        For iField = iFirstField To iLastField
            'Fill iArticles
            For i = 1 To iArticleCount
                If bArticleInField(iField, i) Then
                    If iArticleProperty(i) > 0 Then
                        iM += 1
                        iArticles(iM) = iArticleProperty(i)
                    End If
                End If
            Next
            swOut.Write(vbTab & Format(f_GeometricMean0(iArticles, 1, iM), "0.000000"))
            If iField < iLastField Then
                For i = 1 To iM
                    iArticles(i) = 0
                Next
                iM = 0
            End If
        Next
    End Sub
    ''' <summary>
    ''' Counts the articles flagged in each field and writes one tab-prefixed count per field. An
    ''' article in three fields adds one to each of the three counts.
    ''' </summary>
    Private Sub WriteArticleCounts(ByRef bArticleInField(,) As Boolean,
                                         ByVal iFirstField As Integer,
                                         ByVal iLastField As Integer,
                                         ByVal iArticleCount As Integer,
                                         ByRef swOut As StreamWriter)
        ' Sized by iLastField so a field code can index it directly. Slots below iFirstField stay
        ' unused.
        Dim iFieldArticleCount(iLastField) As Integer
        Dim iArticle As Integer
        Dim iField As Integer
        For iArticle = 1 To iArticleCount
            For iField = iFirstField To iLastField
                If bArticleInField(iField, iArticle) Then
                    iFieldArticleCount(iField) += 1
                End If
            Next
        Next
        For iField = iFirstField To iLastField
            swOut.Write(vbTab & iFieldArticleCount(iField))
        Next
    End Sub

    Function i_ScopusAuthorCount(ByRef sAuthorList As String) As Integer
        ' Nothing and empty lists give 0 without calling the counter. Otherwise the count comes
        ' from i_CountUniqueNonEmptyValuesInListIgnoringNA, split on "|".
        If sAuthorList = Nothing OrElse sAuthorList = "" Then
            Return 0
        Else
            Return i_CountUniqueNonEmptyValuesInListIgnoringNA(sAuthorList, "|")
        End If
    End Function

    Sub MakePublicationNlcsAllFileForYear(ByRef sScopusArchiveRootFolder As String, iYear As Integer, ByRef sSavePublicationNlcsAllFile As String, ByRef frmSearch As Search)
        ' An existing output file is kept as is, so repeated runs do no work for years already
        ' built.
        If File.Exists(sSavePublicationNlcsAllFile) Then Exit Sub
        ' Passes zero or empty values for every search criterion, and the single year as both the
        ' first and last year.
        FindArticlesWithinScopusAPIFiles(0, "", False, False, "", "", "", 0, "", "", "", sScopusArchiveRootFolder, iYear, iYear, sSavePublicationNlcsAllFile, frmSearch)
    End Sub

    ''' <summary>
    ''' First gets the matched ScopusIDs, then reads the MLCS table for the year range and saves it
    ''' beside the output as "_fields". It then finds the year and fields of each match and writes
    ''' one line per matched ID. The ID is followed by the mean MLCS, NLCS, first year, first field,
    ''' field count, field name and citations.
    ''' </summary>
    Sub FindArticlesWithinScopusAPIFiles(iMinCharsInAbstract As Integer,
                                                  ByRef sCountry As String,
                                                  bAllAuthorsSameNationality As Boolean,
                                                  bFirstAuthorMustMatchCountry As Boolean,
                                                  ByRef sGender As String,
                                                  ByRef sGenderFileF As String,
                                                  ByRef sGenderFileM As String,
                                                  iFieldCode As Integer,
                                                  ByRef sListOfJournals As String,
                                                  ByRef sQuery As String,
                                                  ByRef sTitleAbstractKeywordsIndicators As String,
                                                  ByRef sScopusArchiveRootFolder As String,
                                                  iFirstYear As Integer,
                                                  iLastYear As Integer,
                                                  ByRef sSaveFile As String,
                                                  ByRef frmSearch As Search)
        'Read in list of Scopus IDs and Labels found by a database search subject to criteria.
        'Find the year, field and ncs of each of this articles, getting the ncs average for the field if more than one.
        'Save results by ScopusID with: year, field and ncs if only one field matched, or the average recs if more than one year matched.
        Dim iMaxFieldsPerArticle As Integer = 20
        Dim sScopusIdMatched() As String
        Dim iScopusIdMatchedField(), iScopusIdMatchedYear(), iScopusIdMatchedIndex() As Integer
        Dim iScopusIdMatchedCount As Integer, iScopusIdMatchedMax As Integer
        FindScopusIDsOfArticlesMatchingQuery(iMinCharsInAbstract,
                                        sCountry,
                                        bAllAuthorsSameNationality,
                                        bFirstAuthorMustMatchCountry,
                                        sGender,
                                        sGenderFileF,
                                        sGenderFileM,
                                        iFieldCode,
                                        sListOfJournals,
                                        sQuery,
                                            sScopusArchiveRootFolder,
                                            iFirstYear,
                                            iLastYear,
                                            sTitleAbstractKeywordsIndicators,
                                            sScopusIdMatched,
                                            iScopusIdMatchedField,
                                            iScopusIdMatchedYear,
                                            iScopusIdMatchedIndex,
                                            iScopusIdMatchedCount,
                                            iScopusIdMatchedMax,
                                            frmSearch)
        ' With no matches, no files are written, not even the "_fields" file.
        If iScopusIdMatchedCount < 1 Then
            Exit Sub
        End If

        ' Each article can record at most 20 year/field pairs, which fills column indexes 1..20.
        Dim iYearMatched(iScopusIdMatchedCount, iMaxFieldsPerArticle), iFieldMatched(iScopusIdMatchedCount, iMaxFieldsPerArticle) As Integer

        'Get the NCSs of all the articles
        Dim fMNLCSall(iScopusIdMatchedCount, iMaxFieldsPerArticle) As Double
        Dim iFieldsMatched(iScopusIdMatchedCount) As Integer
        Dim iFirstFieldMatched(iScopusIdMatchedCount) As Integer
        ' Indexed by year offset and by field code minus 1000, so codes 1000..3616 fit. For
        ' example, field 1702 in 2015 with iFirstYear 2014 reads dMLCS(1, 702).
        Dim dMLCS(iLastYear - iFirstYear, 2616) As Double
        frmSearch.Text = "Reading indicator files Result.txt from subfolders of " & sScopusArchiveRootFolder
        Application.DoEvents()
        'Save the average indicator for MLCS each year (search only for Cxxx_MLCS)
        Dim swOut As StreamWriter
        ReadIndicatorStatisticsFromResultsFilesInSubfolders(sScopusArchiveRootFolder, iFirstYear, iLastYear, 7, dMLCS)
        SaveIndicatorStatisticsFromResultsFilesInSubfolders(dMLCS, iFirstYear, iLastYear, s_ChopFileNameExtension(sSaveFile) & "_fields.txt")

        'Find the fields each year of each scopus article
        frmSearch.Text = "Matching files with ScopusAPI complete data from:" & sScopusArchiveRootFolder
        Application.DoEvents()
        ' Fills iYearMatched and iFieldMatched for j = 1..iFieldsMatched(i). iFirstFieldMatched(i)
        ' is what the loop below writes under "Citations" and uses as c in ln(1+c).
        FindFieldAndYearOfFilesByScopusID(sScopusArchiveRootFolder, sScopusIdMatched, iScopusIdMatchedIndex, iScopusIdMatchedCount, iFirstYear, iLastYear, iYearMatched, iFieldMatched, iFieldsMatched, iFirstFieldMatched, iMaxFieldsPerArticle, frmSearch)

        'Save the articles with data by ScopusID with: year, field and ncs if only one field matched, or the average recs if more than one field matched.
        Dim i As Integer, j As Integer
        Dim iMNCS As Double
        Dim dMNLCS As Double
        swOut = New StreamWriter(sSaveFile)
        swOut.WriteLine("ScopusId" & vbTab & "MLCS (field mean log citation [average if multiple])" & vbTab & "ln(1+c)/MLCS (NLCS: average for MNLCS)" & vbTab & "YearMatched" & vbTab & "OneFieldMatched" & vbTab & "FieldsMatched" & vbTab & "OneFieldName" & vbTab & "Citations")
        ' The MLCS is averaged over all matched fields, while the year, field and name columns
        ' show only the first match. For example, MLCS 1.2 and 0.8 average to 1.0, and 6 citations
        ' give ln(7)/1.0 ≈ 1.946.
        For i = 1 To iScopusIdMatchedCount
            If iFieldsMatched(i) > 0 Then
                iMNCS = 0
                For j = 1 To iFieldsMatched(i)
                    iMNCS += dMLCS(iYearMatched(i, j) - iFirstYear, iFieldMatched(i, j) - 1000)
                Next
                iMNCS = iMNCS / iFieldsMatched(i)
                Try
                    dMNLCS = Math.Log(1 + iFirstFieldMatched(i)) / iMNCS
                Catch ex As Exception
                    dMNLCS = Double.NaN
                End Try
                swOut.WriteLine(sScopusIdMatched(i) & vbTab &
                                Format(iMNCS, "0.000") & vbTab &
                                Format(dMNLCS, "0.000") & vbTab &
                                iYearMatched(i, 1) & vbTab &
                                iFieldMatched(i, 1) & vbTab &
                                iFieldsMatched(i) & vbTab &
                                s_ScopusCategoryName(iFieldMatched(i, 1)) & vbTab &
                                iFirstFieldMatched(i))
            Else
                ' Unmatched IDs still get a line, with NA in the numeric columns and 0 fields, so
                ' the column count equals the header's.
                swOut.WriteLine(sScopusIdMatched(i) & vbTab & "NA" & vbTab & "NA" & vbTab & "NA" & vbTab & "NA" & vbTab & "0" & vbTab & "" & vbTab & "NA")
            End If
        Next
        swOut.Close()
    End Sub

    ''' <summary>
    ''' Does the same calculation as FindArticlesWithinScopusAPIFiles, but the articles come from
    ''' rows of an input file matched on the iMatchCol column. The original row is copied, and an
    ''' extra AllScopusIDs column joins every matched ID with "|".
    ''' </summary>
    Sub MatchArticlesWithScopusAPIFilesByTitle(ByRef sInputFile As String,
                                           iMatchCol As Integer,
                                           iYearCol As Integer,
                                           iJournalCol As Integer,
                                           iAuthorsCol As Integer,
                                           ByRef sScopusArchiveRootFolder As String,
                                           iFirstYear As Integer,
                                           iLastYear As Integer,
                                           bColIsDoi As Boolean,
                                            ByRef sSaveFile As String,
                                           ByRef frmSearch As Search)
        'Read in list of articles found by title, authors and journal.
        'Find the year, field and ncs of each of this articles, getting the ncs average for the field if more than one.
        'Save results by ScopusID with: year, field and ncs if only one field matched, or the average recs if more than one year matched.
        Dim iMaxFieldsPerArticle As Integer = 20
        frmSearch.Text = "Reading " & sInputFile
        Application.DoEvents()

        'Get list of matching articles sorted by first match coulmn
        Dim sMatchList(), sLines() As String
        Dim iYearList(), iJournalList(), iAuthorsList(), iListLen As Integer
        ' sLines(1) holds the header and data rows start at index 2, which is why the output loop
        ' begins at 2.
        ReadFileAndIndexSortColumn(sInputFile, iMatchCol, sMatchList, sLines, iYearList, iJournalList, iAuthorsList, iListLen, True, True, bColIsDoi)
        ' Nothing is written when the input yields no rows.
        If iListLen < 1 Then
            Exit Sub
        End If

        'Find the fields each year of each matching article
        Dim iYearMatched(iListLen, iMaxFieldsPerArticle), iFieldMatched(iListLen, iMaxFieldsPerArticle) As Integer
        Dim sScopusIdMatched(iListLen, iMaxFieldsPerArticle) As String
        Dim fMNLCSall(iListLen, iMaxFieldsPerArticle) As Double
        Dim iFieldsMatched(iListLen) As Integer
        Dim iFirstFieldMatched(iListLen) As Integer
        Dim dMLCS(iLastYear - iFirstYear, 2616) As Double
        frmSearch.Text = "Reading indicator files Result.txt from subfolders of" & sScopusArchiveRootFolder
        Application.DoEvents()
        'Save the average indicator for MLCS each year (search only for Cxxx_MLCS)
        Dim swOut As StreamWriter
        ReadIndicatorStatisticsFromResultsFilesInSubfolders(sScopusArchiveRootFolder, iFirstYear, iLastYear, 7, dMLCS)
        ' Fills the same per-article arrays as FindFieldAndYearOfFilesByScopusID. It also fills
        ' sScopusIdMatched(i, j) for each matched field, and these feed the AllScopusIDs column.
        FindFieldAndYearOfFilesByScopusMatchingFields(sScopusArchiveRootFolder, sMatchList, iAuthorsList, sLines, iListLen, iFirstYear, iLastYear, iMatchCol, iYearCol, iJournalCol, iAuthorsCol, iYearMatched, iFieldMatched, sScopusIdMatched, iFieldsMatched, iFirstFieldMatched, iMaxFieldsPerArticle, frmSearch)

        'Save the articles found by title with data by ScopusID with: year, field and ncs if only one field matched, or the average recs if more than one field matched.
        Dim i As Integer, j As Integer
        Dim iMNCS As Double
        Dim dMNLCS As Double
        swOut = New StreamWriter(sSaveFile)
        swOut.WriteLine(sLines(1) & vbTab & "MLCS (field mean log citation [average if multiple])" & vbTab & "ln(1+c)/MLCS [NLCS: average for MNLCS]" & vbTab & "YearMatched" & vbTab & "OneFieldMatched" & vbTab & "FieldsMatched" & vbTab & "AllScopusIDs" & vbTab & "OneFieldName" & vbTab & "Citations")

        For i = 2 To iListLen
            If iFieldsMatched(i) > 0 Then
                iMNCS = 0
                For j = 1 To iFieldsMatched(i)
                    iMNCS += dMLCS(iYearMatched(i, j) - iFirstYear, iFieldMatched(i, j) - 1000)
                Next
                iMNCS = iMNCS / iFieldsMatched(i)
                Try
                    dMNLCS = Math.Log(1 + iFirstFieldMatched(i)) / iMNCS
                Catch ex As Exception
                    dMNLCS = Double.NaN
                End Try
                ' The joined IDs come from row i, columns 1..iFieldsMatched(i), of
                ' sScopusIdMatched.
                swOut.WriteLine(sLines(i) & vbTab &
                                Format(iMNCS, "0.000") & vbTab &
                                Format(dMNLCS, "0.000") & vbTab &
                                iYearMatched(i, 1) & vbTab &
                                iFieldMatched(i, 1) & vbTab &
                                iFieldsMatched(i) & vbTab &
                                s_ConvertStringDoubleArrayToString(sScopusIdMatched, i, 1, iFieldsMatched(i), "|") & vbTab &
                                s_ScopusCategoryName(iFieldMatched(i, 1)) & vbTab &
                                iFirstFieldMatched(i))
            Else
                ' Eight added columns, matching the eight added header names. The empty
                ' AllScopusIDs and OneFieldName columns keep the NA columns aligned.
                swOut.WriteLine(sLines(i) & vbTab & "NA" & vbTab & "NA" & vbTab & "NA" & vbTab & "NA" & vbTab & "0" & vbTab & "" & vbTab & "" & vbTab & "NA")
            End If
        Next
        swOut.Close()

    End Sub
    ''' <summary>
    ''' Gathers the unique ScopusIDs from every input file and looks up one extended record per ID.
    ''' Each input is then rewritten as "&lt;name&gt;record.txt" with that record appended.
    ''' sExtendedRecord(0) supplies the header extension.
    ''' </summary>
    Public Sub MatchArticlesWithScopusAPIFilesSaveLine_Allfiles(ByRef sInputFiles() As String,
                                                        iScopusIdCol As Integer,
                                                        ByRef sScopusArchiveRootFolder As String,
                                                        iFirstYear As Integer,
                                                        iLastYear As Integer,
                                                        ByRef frmSearch As Search)
        'Reads in a file with at least one ScopusId.
        Dim iMaxFieldsPerArticle As Integer = 20

        'Read in the Scopus IDs
        frmSearch.Text = "Reading from " & sInputFiles(0)
        Application.DoEvents()
        Dim iScopusID() As Long
        Dim iScopusIDCount As Integer
        ReadAndSortScopusIds(sInputFiles, iScopusIdCol, iScopusID, iScopusIDCount)
        If iScopusIDCount < 1 Then
            Exit Sub
        End If
        Dim sExtendedRecord(iScopusIDCount) As String

        'Find the fields each year of each matching article
        frmSearch.Text = "Finding from " & sInputFiles(0)
        Application.DoEvents()
        FindRecordOfArticlesByScopusIDInt64(sScopusArchiveRootFolder, iScopusID, iScopusIDCount, iFirstYear, iLastYear, sExtendedRecord, frmSearch)

        'Save the file with the additional data
        frmSearch.Text = "Saving from " & sInputFiles(0)
        Application.DoEvents()
        Dim j As Integer
        Dim srIn As StreamReader
        Dim swOut As StreamWriter
        Dim sLine As String, sLineParts() As String
        Dim iScopusIdNumber As Long
        Dim iPos As Long
        ' One output file per input file, all sharing the record table built above.
        For j = 0 To UBound(sInputFiles)
            swOut = New StreamWriter(s_ChopFileNameExtension(sInputFiles(j)) & "record.txt")


            srIn = New StreamReader(sInputFiles(j))
            sLine = srIn.ReadLine
            If sLine IsNot Nothing Then
                swOut.WriteLine(sLine & vbTab & sExtendedRecord(0))
                sLine = srIn.ReadLine
            End If
            Do While sLine IsNot Nothing
                sLineParts = sLine.Split(vbTab)
                ' Lines with fewer columns than iScopusIdCol + 1 are not copied to the output.
                If UBound(sLineParts) >= iScopusIdCol Then
                    Try
                        ' Skips the first ten characters, the length of "scopus_id:", and parses
                        ' the rest. A field shorter than ten characters throws and becomes 0. A
                        ' field of exactly ten gives Val("") = 0.
                        iScopusIdNumber = CLng(Val(sLineParts(iScopusIdCol).Substring(10)))
                    Catch ex As Exception
                        iScopusIdNumber = 0
                    End Try
                    If iScopusIdNumber > 0 Then
                        ' A lookup over the sorted IDs. An ID that is not found leaves the line
                        ' unchanged.
                        iPos = i_FastFindInt64InSortedList(iScopusIdNumber, iScopusID, 1, iScopusIDCount)
                        If iPos > 0 Then
                            swOut.WriteLine(sLine & vbTab & sExtendedRecord(iPos))
                        Else
                            swOut.WriteLine(sLine)
                        End If
                    Else
                        swOut.WriteLine(sLine)
                    End If
                End If
                sLine = srIn.ReadLine
            Loop
            swOut.Close()
            srIn.Close()
            Application.DoEvents()
        Next

    End Sub

    ''' <summary>
    ''' Sizes the arrays from the total line count of all files, so every ID fits. It inserts each
    ''' positive ID through the trie so duplicates are kept once, then sorts slots 1..count.
    ''' iScopusIDCount is not reset, so the caller passes it as 0.
    ''' </summary>
    Sub ReadAndSortScopusIds(ByRef sInputFiles() As String, ByRef iScopusIdCol As Integer, ByRef iScopusID() As Long, ByRef iScopusIDCount As Integer)
        Dim iArrayMax As Integer
        Dim i As Integer
        Dim iScopusIdNumber As Long
        Dim srIn As StreamReader
        Dim sLine As String, sLineParts() As String

        'Trie structure temporary variables
        Dim iTriePtrLess() As Integer
        Dim iTriePtrMore() As Integer

        'Count lines in input files
        For i = 0 To UBound(sInputFiles)
            ' Header lines are counted too, which only adds spare capacity.
            iArrayMax += i_CountLinesInFile(sInputFiles(i), False)
        Next
        ReDim iScopusID(iArrayMax)
        ReDim iTriePtrLess(iArrayMax)
        ReDim iTriePtrMore(iArrayMax)

        'Read the file
        iArrayMax = 0
        For i = 0 To UBound(sInputFiles)
            srIn = New StreamReader(sInputFiles(i))
            sLine = srIn.ReadLine
            If sLine IsNot Nothing Then sLine = srIn.ReadLine
            Do While sLine IsNot Nothing
                sLineParts = sLine.Split(vbTab)
                If UBound(sLineParts) >= iScopusIdCol Then
                    Try
                        iScopusIdNumber = CLng(Val(sLineParts(iScopusIdCol).Substring(10)))
                    Catch ex As Exception
                        iScopusIdNumber = 0
                    End Try
                    ' Zero marks an unparsable field, so such lines add nothing.
                    If iScopusIdNumber > 0 Then
                        'Check the ScopusId is not already in the array
                        'Look for the ID in the sorted list by searching down the tree
                        i_GetTriePositionForInt64(iScopusIdNumber, iScopusID, iTriePtrLess, iTriePtrMore, iScopusIDCount, 0)
                    End If
                End If
                'Get the next article ID
                sLine = srIn.ReadLine
            Loop
            srIn.Close()
            Application.DoEvents()
        Next

        'Sort the list
        QuickSortInt64(iScopusID, 1, iScopusIDCount)
    End Sub

    ''' <summary>
    ''' Appends the extended record and field list found for each row's ScopusID, or its DOI when
    ''' bColIsDoi is set. A second file, "&lt;name&gt;Fields.txt", gets the row with only the
    ''' fields.
    ''' </summary>
    Sub MatchArticlesWithScopusAPIFilesSaveLine(ByRef sInputFile As String,
                                           iScopusIdOrDoiCol As Integer,
                                           ByRef sScopusArchiveRootFolder As String,
                                           iFirstYear As Integer,
                                           iLastYear As Integer,
                                           bColIsDoi As Boolean,
                                            ByRef sSaveFile As String,
                                           ByRef frmSearch As Search)
        'Read in list of articles found by title, authors and journal.
        'Find the year, field and ncs of each of this articles, getting the ncs average for the field if more than one.
        'Save results by ScopusID with: year, field and ncs if only one field matched, or the average recs if more than one year matched.
        frmSearch.Text = "Reading " & sInputFile
        Application.DoEvents()

        'Get list of matching articles sorted by first match coulmn
        Dim sMatchList(), sLines() As String
        Dim iYearList(), iJournalList(), iAuthorsList(), iListLen As Integer
        ReadFileAndIndexSortColumn(sInputFile, iScopusIdOrDoiCol, sMatchList, sLines, iYearList, iJournalList, iAuthorsList, iListLen, True, True, bColIsDoi)
        If iListLen < 1 Then
            Exit Sub
        End If

        'Find the fields each year of each matching article
        Dim sExtendedRecord(iListLen) As String
        Dim sField(iListLen) As String
        ' The DOI and ID lookups fill the same sExtendedRecord and sField arrays, so the writing
        ' below is the same for both.
        If bColIsDoi Then
            FindRecordOfArticlesByScopusDoi(sScopusArchiveRootFolder, sMatchList, iAuthorsList, iListLen, iFirstYear, iLastYear, sExtendedRecord, sField, frmSearch)
        Else
            FindRecordOfArticlesByScopusId(sScopusArchiveRootFolder, sMatchList, iAuthorsList, iListLen, iFirstYear, iLastYear, sExtendedRecord, sField, frmSearch)
        End If

        'Save the articles found by title with data by ScopusID with: year, field and ncs if only one field matched, or the average recs if more than one field matched.
        Dim swOut As New StreamWriter(sSaveFile)
        Dim swOutFields As New StreamWriter(s_ChopFileNameExtension(sSaveFile) & "Fields.txt")
        swOut.WriteLine(sLines(1) & vbTab & sExtendedRecord(0) & vbTab & "Field(s)")
        swOutFields.WriteLine(sLines(1) & vbTab & "Field(s)")

        Dim i As Integer
        For i = 2 To iListLen
            ' A Nothing record means the row was not found, and both outputs then get the original
            ' line alone.
            If sExtendedRecord(i) IsNot Nothing Then
                swOut.WriteLine(sLines(i) & vbTab & sExtendedRecord(i) & vbTab & sField(i))
                swOutFields.WriteLine(sLines(i) & vbTab & sField(i))
            Else
                swOut.WriteLine(sLines(i))
                swOutFields.WriteLine(sLines(i))
            End If
        Next

        swOut.Close()
        swOutFields.Close()
    End Sub


    ''Gets the ncs and year of a publication for all Scopus API results files in a folder and sub-folders.
    Public Sub ScopusApiMakeArticleIdTabNlcsFiles(ByRef sScopusArchiveRootFolder As String, ByRef frmSearch As Search)
        ' Only the immediate subfolders of the root are visited here. Each one is handled
        ' recursively with the root as both its parent and the archive root.
        Dim sFolderList() As String = Directory.GetDirectories(sScopusArchiveRootFolder, "*.*")

        Dim iSubFolder As Integer
        For iSubFolder = 0 To UBound(sFolderList)
            ScopusApiMakeArticleIdTabNlcsFilesForFolderOrSubfolder(sFolderList(iSubFolder), sScopusArchiveRootFolder, sScopusArchiveRootFolder, frmSearch)
        Next
    End Sub
    ''' <summary>
    ''' Works post-order: all subfolders first, then this folder if it holds any
    ''' "*ScopusResults.txt". The ID and NLCS files are written in the parent folder, so sibling
    ''' folders share one pair. The first sibling processed creates the pair and the later ones find
    ''' it and skip it.
    ''' </summary>
    Private Sub ScopusApiMakeArticleIdTabNlcsFilesForFolderOrSubfolder(ByRef sMainFolder As String, ByRef sParentFolder As String, ByRef sScopusArchiveRootFolder As String, ByRef frmSearch As Search)
        Dim sFolderList() As String = Directory.GetDirectories(sMainFolder, "*.*")

        'Do all the subfolders recursively
        frmSearch.Text = sMainFolder & " reading"
        Application.DoEvents()
        Dim iSubFolder As Integer
        For iSubFolder = 0 To UBound(sFolderList)
            ScopusApiMakeArticleIdTabNlcsFilesForFolderOrSubfolder(sFolderList(iSubFolder), sMainFolder, sScopusArchiveRootFolder, frmSearch)
        Next

        'Now do this one subfolder
        Dim sNlcsFilePath() As String = Directory.GetFiles(sMainFolder, "*ScopusResults.txt")
        If UBound(sNlcsFilePath) < 0 Then Exit Sub
        ' The year comes from the folder name, for example 2015 from "2015 in 2022". It becomes
        ' both the first and last year of the match.
        Dim iPublicationYear As Integer = i_ScopusApiFolderYear(sMainFolder)
        Dim sOutputPublicationIDsFile As String = sParentFolder & "\publicationIDs.txt"
        Dim sOutputPublicationNlcsFile As String = sParentFolder & "\publicationNlcs.txt"
        ' Existing output files are reused, so an interrupted run can resume without rebuilding
        ' them.
        If Not File.Exists(sOutputPublicationIDsFile) Then
            ScopusApiSaveAllPublicationIds(sMainFolder, sOutputPublicationIDsFile)
            frmSearch.Text = sMainFolder & " matching"
            Application.DoEvents()
        End If

        If Not File.Exists(sOutputPublicationNlcsFile) Then
            ' Column 0 of publicationIDs.txt holds the ScopusId, written by
            ' ScopusApiSaveAllPublicationIds.
            MatchArticlesWithScopusAPIFilesSaveFieldNormalised(sOutputPublicationIDsFile, 0, sScopusArchiveRootFolder, iPublicationYear, iPublicationYear, sOutputPublicationNlcsFile, frmSearch)
        End If
    End Sub

    ''' <summary>
    ''' Returns the four characters before " in " as a number, checking the last path segment first
    ''' and then the whole path. "2015 in 2022" gives 2015. At least four characters must come
    ''' before " in ". The result is 0 when " in " is absent.
    ''' </summary>
    Private Function i_ScopusApiFolderYear(ByRef sFolderFilePath As String) As Integer
        Dim sFolder As String, iPos As Integer
        sFolder = sFolderFilePath.Trim(New Char() {"\"c})
        sFolder = s_FileNameOfFile(sFolder)
        iPos = sFolder.IndexOf(" in ")
        If iPos >= 0 Then
            Return CInt(Val(sFolder.Substring(iPos - 4, 4)))
        Else
            iPos = sFolderFilePath.LastIndexOf(" in ")
            If iPos >= 0 Then
                Return CInt(Val(sFolderFilePath.Substring(iPos - 4, 4)))
            Else
                Return 0
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns the number after " in ", so "2015 in 2022" gives 2022. Val reads only the leading
    ''' digits. If neither the folder name nor the path contains " in ", subfolders are searched
    ''' depth first.
    ''' </summary>
    Function i_ScopusApiFolderDataGatheringYear(ByRef sFolderFilePath As String) As Integer
        'Returns the data gathering year for a path of one of the folders containing filter results. 
        Dim sFolder As String, iPos As Integer
        sFolder = sFolderFilePath.Trim(New Char() {"\"c})
        sFolder = s_FileNameOfFile(sFolder)
        iPos = sFolder.IndexOf(" in ")
        Try 'May throw a system exception if sFolder does not not have any characters after ' in '
            If iPos >= 0 Then
                ' Returns as soon as " in " is found, even when Val gives 0 for the text after it.
                Return CInt(Val(sFolder.Substring(iPos + 4)))
            End If
            iPos = sFolderFilePath.LastIndexOf(" in ")
            If iPos >= 0 Then
                Return CInt(Val(sFolderFilePath.Substring(iPos + 4)))
            End If
        Catch ex As Exception
            'Dont do anything, just get subfolders
        End Try

        'Recurse into subfolders to look for year code
        Dim sFolderList() As String = Directory.GetDirectories(sFolderFilePath)

        Dim iSubFolder As Integer, iFolderYear As Integer
        For iSubFolder = 0 To UBound(sFolderList)
            iFolderYear = i_ScopusApiFolderDataGatheringYear(sFolderList(iSubFolder))
            ' Only years above 2020 end the search, so a subfolder giving 0 or an older year lets
            ' the next subfolder be tried.
            If iFolderYear > 2020 Then
                Return iFolderYear
            End If
        Next
        Return 0 'No sub-folder is >2020
    End Function

    ''' <summary>
    ''' Collects the distinct ScopusIDs from every "*ScopusResults.txt" in the folder into one trie,
    ''' with capacity fixed at 100,000,000 IDs. It writes them one per line, in array order
    ''' 1..count, under a "ScopusId" header that readers skip.
    ''' </summary>
    Private Sub ScopusApiSaveAllPublicationIds(ByRef sMainFolder As String, ByRef sSaveFile As String)
        Dim iArrayMax As Integer = 100000000
        Dim iPublicationIDs(iArrayMax) As Long
        Dim iTriePtrLess(iArrayMax) As Integer
        Dim iTriePtrMore(iArrayMax) As Integer
        Dim iPublicationIDsCount As Integer
        Dim sNlcsFilePath() As String = Directory.GetFiles(sMainFolder, "*ScopusResults.txt")
        ' With no results files, no output file is created.
        If UBound(sNlcsFilePath) < 0 Then Exit Sub
        Dim i As Integer
        For i = 0 To UBound(sNlcsFilePath)
            ScopusApiGetAllPublicationIds(sNlcsFilePath(i), iPublicationIDs, iTriePtrLess, iTriePtrMore, iPublicationIDsCount, iArrayMax)
        Next
        Dim swOut As New StreamWriter(sSaveFile)
        swOut.WriteLine("ScopusId")
        For i = 1 To iPublicationIDsCount
            swOut.WriteLine(iPublicationIDs(i))
        Next
        swOut.Close()
    End Sub

End Module
