' Builds and looks up samples of articles in a Scopus archive of tab-delimited text files, with
' one folder per year and files named by a four-digit field code.
' FindScopusIDsOfArticlesMatchingQuery scans the chosen years and applies the country, gender,
' keyword, journal and abstract-length filters, using b_FindStringGrep and
' b_FirstOrAllAuthorsCountryAffiliationMatch. It collects matching IDs into caller-owned arrays
' and ends with a sort index over them. The three FindFieldAndYear/FindRecords routines take such
' an index-sorted sample and read the same archive, binary-searching each archive line against it
' to fill per-sample year, field, citation or whole-record arrays. All routines write progress
' into the caller's Search form and call Application.DoEvents so it repaints during the long file
' scans.
Imports System.IO
Partial Module WoSandScopus


    ''' <summary>
    ''' Scans years iFirstYear to iLastYear and keeps each archive line that passes every active
    ''' filter. Each filter can only turn bAddThis from True to False, so the order of the filters
    ''' does not change the result. An empty string or zero turns a filter off. The Pub IDs that
    ''' pass are lowercased and added to sScopusId from slot 1 up. iScopusIdCount then holds how
    ''' many were stored, and iScopusIdSortIndex holds the sort order. Passing iScopusIdMax = 0 asks
    ''' for fresh arrays; any other value adds to the arrays already passed in.
    ''' </summary>
    Private Sub FindScopusIDsOfArticlesMatchingQuery(ByVal iMinCharsInAbstract As Int32, ByRef sQueryCountry As String, ByVal bAllAuthorsSameNationality As Boolean,
                                                     ByVal bFirstAuthorMustMatchCountry As Boolean,
                                                     ByRef sQueryGender As String, ByRef sGenderFileF As String, ByRef sGenderFileM As String,
                                                     ByVal iQueryFieldCode As String, ByRef sListOfJournals As String,
                                                     ByRef sQueryKeywords As String, ByRef sScopusArchiveRootFolder As String,
                                                     ByVal iFirstYear As Int32, ByVal iLastYear As Int32,
                                                     ByRef sTitleAbstractKeywordsIndicators As String,
                                                     ByRef sScopusId() As String, ByRef iScopusIdLessPtr() As Int32, ByRef iScopusIdMorePtr() As Int32, ByRef iScopusIdSortIndex() As Int32, ByRef iScopusIdCount As Int32, ByRef iScopusIdMax As Int32, ByRef frmSearch As Search)

        'uses the list of scopus files compiled in FindScopusFilesIncludedInQuery, though covers a maximum of a 25-year time span. Returns query sample of Pub IDs matching the query parameters, stored as a tab-delimited text file
        Dim iYear As Int32, iYearScopusFile As Int32, iFieldScopusFile As Int32
        Dim sScopusYearFolders() As String, sFiles() As String, sScopusLine As String, sLineContents() As String
        Dim bAddThis As Boolean, i As Int32, sGenderCurrent As String
        Dim sKeywordsList() As String, iField As Int32, bKeywordMatch As Boolean
        Dim sJournalList() As String, sJournalString As String
        Dim sPubID As String

        ' The first call allocates 500000 slots and resets the count. Later calls with a non-zero
        ' maximum keep the arrays and the count, so results from several calls add up.
        If iScopusIdMax = 0 Then
            iScopusIdMax = 500000
            ReDim sScopusId(iScopusIdMax), iScopusIdLessPtr(iScopusIdMax), iScopusIdMorePtr(iScopusIdMax)
            iScopusIdCount = 0
        End If

        ' Copies the global column positions into locals for the whole scan; every record is read
        ' through these positions.
        Dim iFirstNamesScopusCol As Int32 = igScopusApiAuthorFirstNamesCol
        Dim iPubIDScopusCol As Int32 = igScopusApiIdCol
        Dim iCountryCitySetCol As Int32 = igScopusApiCountryCol
        Dim iTitleScopusCol As Int32 = igScopusApiTitleCol
        Dim iAbstractScopusCol As Int32 = igScopusApiAbstractCol
        Dim iKeywordsScopusCol As Int32 = igScopusApiKeywordsCol
        Dim iJournalCol As Int32 = igScopusApiPublicationCol

        Dim bQueryTitle As Boolean, bQueryAbstract As Boolean, bQueryKeywords As Boolean

        ' The three flags start False here and are only ever set True, so a letter list with no t,
        ' a or k leaves all three off. In that case no keyword can match, and a keyword query then
        ' rejects every record.
        Call SetTitleAbstractKeywordQueryBooleans(sTitleAbstractKeywordsIndicators, bQueryTitle, bQueryAbstract, bQueryKeywords)

        Dim iGenderArraySize As Int32
        Dim iGenderArrayMFsize As Int32, sGenderFarray() As String, sGenderMarray() As String
        If sQueryGender <> "" Then
            ' The name lists are only loaded when a gender is asked for. They come back sorted,
            ' lowercased and trimmed, so they can be binary-searched against the lowercased first
            ' names below.
            Call ReadAndSortTextFileLcTrim(sGenderFileF, sGenderFarray, iGenderArraySize)
            Call ReadAndSortTextFileLcTrim(sGenderFileM, sGenderMarray, iGenderArrayMFsize)
        End If

        ' Keywords are pipe-separated. Each one keeps any $ markers, which select the match mode
        ' in b_FindStringGrep.
        If sQueryKeywords <> "" Then sKeywordsList = sQueryKeywords.Split("|")


        If sListOfJournals <> "" Then
            ' The journal list is lowercased and sorted once. This allows a binary search per
            ' record against the lowercased journal column further down.
            sJournalList = sListOfJournals.ToLower.Split("|")
            Call QuickSortStrings(sJournalList, 0, UBound(sJournalList), 0)
        End If


        For iYear = iFirstYear To iLastYear

            'get name of scopus folder (folder in each year which is named this way)
            sScopusYearFolders = Directory.GetDirectories(s_ScopusApiFolderMatchingYear(sScopusArchiveRootFolder, iYear), "*.*")
            If sScopusYearFolders.Length = 0 Then
                ' A year folder with no subdirectory stops the whole program through End, rather
                ' than skipping that year as the other routines in this module do.
                MsgBox("Year folders must contain subdirectories! Can't find subdirectories of " & s_ScopusApiFolderMatchingYear(sScopusArchiveRootFolder, iYear))
                End
            End If

            'list the files in that scopus folder (these are the files already identified to match the query filed qualifier, if any)
            sFiles = Directory.GetFiles(sScopusYearFolders(0), "*.txt")
            frmSearch.Text = "Matching files with ScopusAPI complete data from: " & iYear

            Application.DoEvents()

            For i = 0 To UBound(sFiles)
                ' The name must begin with four digits. Val turns a non-numeric start into 0, and
                ' a name shorter than four characters makes Substring throw.
                iYearScopusFile = CInt(Val(s_FileNameOfFile(sFiles(i)).Substring(0, 4)))
                ' Reduces the four-digit code to its two-digit group, for example 1102 / 100 =
                ' 11.02, floored to 11.
                iFieldScopusFile = CInt(Math.Floor((iYearScopusFile / 100)))
                'if this file contains field codes that match the query (should have already been identified as a match and included in the sScopusFiles() array)
                If (iQueryFieldCode = 0) OrElse (iQueryFieldCode = iYearScopusFile) OrElse ((iQueryFieldCode < 40) AndAlso (iQueryFieldCode = iFieldScopusFile)) Then


                    Dim myStreamReader As New StreamReader(sFiles(i))

                    frmSearch.Text = iYearScopusFile & "/3616: " & iYear & ". Articles matching query " & sQueryCountry & sQueryGender & iQueryFieldCode & sQueryKeywords & ": " & iScopusIdCount
                    Application.DoEvents()

                    sScopusLine = myStreamReader.ReadLine()
                    ' The first line of each file holds column headings, so it is read and
                    ' discarded before the record loop.
                    If Not (sScopusLine Is Nothing) Then sScopusLine = myStreamReader.ReadLine()
                    While Not (sScopusLine Is Nothing)
                        sLineContents = sScopusLine.Split(vbTab)
                        ' Lines with too few columns to reach the country column are skipped
                        ' entirely without being counted.
                        If UBound(sLineContents) >= iCountryCitySetCol Then
                            bAddThis = True                                                                                 'bAddThis is the variable that determines whether a record is accepted as a match for the query

                            'abstract character length
                            If iMinCharsInAbstract > 0 Then
                                If sLineContents(iAbstractScopusCol).Length < iMinCharsInAbstract Then bAddThis = False
                            End If

                            'constrain to query country
                            If sQueryCountry <> "" Then
                                If Not b_FirstOrAllAuthorsCountryAffiliationMatch(sQueryCountry, bAllAuthorsSameNationality, bFirstAuthorMustMatchCountry, sLineContents(iCountryCitySetCol)) Then bAddThis = False
                            End If

                            If sQueryGender <> "" Then
                                Dim iGenderBar As Int32
                                ' The first-names column lists authors separated by pipes. A pipe
                                ' at position 0 means the first author has no name, and the record
                                ' is rejected like a blank column.
                                iGenderBar = sLineContents(iFirstNamesScopusCol).IndexOf("|")
                                If sLineContents(iFirstNamesScopusCol) <> "" AndAlso iGenderBar <> 0 Then
                                    If iGenderBar > 0 Then sLineContents(iFirstNamesScopusCol) = sLineContents(iFirstNamesScopusCol).Substring(0, iGenderBar)

                                    sGenderCurrent = sLineContents(iFirstNamesScopusCol).ToLower.Trim
                                    Dim iBarPtr As Int32 = sGenderCurrent.IndexOf(" ")
                                    If iBarPtr > 0 Then sGenderCurrent = sGenderCurrent.Substring(0, iBarPtr)
                                    ' Only the exact codes "M" and "F" filter by name. Any other
                                    ' non-empty gender code rejects records with a blank first
                                    ' name but accepts all the others.
                                    Select Case sQueryGender
                                        Case "M"
                                            'm gender name
                                            If i_FindStringPositionInSortedArray(sGenderCurrent, sGenderMarray, 1, iGenderArrayMFsize) <= 0 Then bAddThis = False
                                        Case "F"
                                            'f gender name
                                            If i_FindStringPositionInSortedArray(sGenderCurrent, sGenderFarray, 1, iGenderArraySize) <= 0 Then bAddThis = False
                                    End Select
                                Else    'a blank gender listing always fails to match
                                    bAddThis = False
                                End If
                            End If
                            If sQueryKeywords <> "" Then    'a blank keyword listing always is accepted as a match

                                bKeywordMatch = False

                                ' Any one keyword found in any selected field is enough. The loop
                                ' exits on the first hit, so later keywords and fields are not
                                ' tested.
                                For iField = 0 To UBound(sKeywordsList)
                                    If bQueryTitle Then
                                        If b_FindStringGrep(sKeywordsList(iField), sLineContents(iTitleScopusCol)) Then
                                            bKeywordMatch = True
                                            Exit For
                                        End If
                                    End If
                                    If bQueryAbstract Then
                                        If b_FindStringGrep(sKeywordsList(iField), sLineContents(iAbstractScopusCol)) Then
                                            bKeywordMatch = True
                                            Exit For
                                        End If
                                    End If
                                    If bQueryKeywords Then
                                        If b_FindStringGrep(sKeywordsList(iField), sLineContents(iKeywordsScopusCol)) Then
                                            bKeywordMatch = True
                                            Exit For
                                        End If
                                    End If
                                Next iField
                                If bKeywordMatch = False Then bAddThis = False
                            End If

                            If sListOfJournals <> "" Then
                                sJournalString = sLineContents(iJournalCol).ToLower
                                ' The journal must equal a list entry exactly after lowercasing.
                                ' This search starts at index 0, so only a negative result means
                                ' no match.
                                If i_FindStringPositionInSortedArray(sJournalString, sJournalList, 0, UBound(sJournalList)) < 0 Then bAddThis = False
                            End If

                            'if we have come through the query sieves, add this couplet to the match list
                            If bAddThis Then
                                ' Before each insert, capacity doubles once the count reaches the
                                ' maximum, for example from 500000 to 1000000 slots. ReDim
                                ' Preserve keeps the IDs and pointers already stored.
                                If iScopusIdCount = iScopusIdMax Then
                                    iScopusIdMax = iScopusIdMax * 2
                                    ReDim Preserve sScopusId(iScopusIdMax), iScopusIdLessPtr(iScopusIdMax), iScopusIdMorePtr(iScopusIdMax)
                                End If
                                sPubID = sLineContents(iPubIDScopusCol).ToLower
                                ' The lowercased Pub ID goes into the trie held in sScopusId and
                                ' its two pointer arrays. That call maintains iScopusIdCount.
                                i_GetTriePositionForString(sPubID, sScopusId, iScopusIdLessPtr, iScopusIdMorePtr, iScopusIdCount, False)
                            End If

                        End If

                        sScopusLine = myStreamReader.ReadLine()
                    End While
                    myStreamReader.Close()
                End If
            Next i
        Next iYear
        ' Sized to the final maximum and filled with 1 to count, so the sort starts from insertion
        ' order. After sorting by the IDs, the index serves searches such as
        ' i_FastFindStringInIndexSortedList, which take an ID array plus its sort index.
        ReDim iScopusIdSortIndex(iScopusIdMax)
        For i = 1 To iScopusIdCount
            iScopusIdSortIndex(i) = i
        Next i
        Call QuickSortStringsViaIndex(sScopusId, iScopusIdSortIndex, 1, iScopusIdCount)
    End Sub


    ''' <summary>
    ''' Reads a letter list such as "TA" without regard to case. It sets flags only to True, so the
    ''' caller must start them False; here that gives title and abstract but not keywords.
    ''' </summary>
    Private Sub SetTitleAbstractKeywordQueryBooleans(ByRef sLetterList As String, ByRef bQueryTitle As Boolean, ByRef bQueryAbstract As Boolean, ByRef bQueryKeywords As Boolean)
        If sLetterList.ToLower.IndexOf("t") >= 0 Then bQueryTitle = True
        If sLetterList.ToLower.IndexOf("a") >= 0 Then bQueryAbstract = True
        If sLetterList.ToLower.IndexOf("k") >= 0 Then bQueryKeywords = True
    End Sub

    ''' <summary>
    ''' Tests whether sFindText occurs in sInText, and the form of sFindText picks one of three
    ''' modes. All comparisons are case-sensitive, and an empty text never matches.
    ''' </summary>
    Public Function b_FindStringGrep(ByRef sFindText As String, ByRef sInText As String) As Boolean
        If sInText.Length = 0 Then Return False
        Dim iDollarPtr As Int32 = sFindText.LastIndexOf("$")
        Dim iFirstDollarPtr As Int32 = sFindText.IndexOf("$")
        ' Mode one: the pattern starts and ends with $, as in "$cell$". The text is split on
        ' spaces, punctuation, brackets and hyphens, and one piece must equal the keyword exactly.
        ' "$cell$" therefore matches "the cell, shown" but not "cells".
        If iFirstDollarPtr = 0 AndAlso iDollarPtr = sFindText.Length - 1 Then
            'if request is for an exact whole Word
            Dim sKeyword As String = sFindText.Trim("$"c)
            ' These characters act as word boundaries for the whole-word mode. The same quote
            ' character appears twice in the list, which has no effect on the split.
            Dim cDelimiters As Char() = Chr(32) & ".,:" & Chr(34) & "';?!\&)(’][" & Chr(34) & Chr(45)
            Dim sWordArray As String() = sInText.Split(cDelimiters)
            For i As Int32 = 0 To UBound(sWordArray)
                If sWordArray(i) = sKeyword Then Return True
            Next i
            Return False
        ElseIf iDollarPtr > 1 AndAlso iDollarPtr = sFindText.Length - 1 Then
            'but if find request is only for the starting string of a Word, not the whole word
            Dim sRootString As String = sFindText.Substring(0, sFindText.Length - 1)
            Dim iRootWordPtr As Int32 = sInText.IndexOf(sRootString)        'find the first instance of the root stirng
            If iRootWordPtr < 0 Then Return False
            While iRootWordPtr >= 0
                ' A root that ends exactly at the end of the text counts as a match. This check
                ' also keeps the Substring below from reading past the end.
                If iRootWordPtr + sRootString.Length = sInText.Length Then Return True      'if the boundary  of the string was the $ at the end, and the boundary is the end of the text being searched then we have a match
                'if the next letter after the found string is a space, comma, ., ', ? or others in a list it is a match; otherwise not
                Dim sPuncAfterRoot As String = sInText.Substring(iRootWordPtr + sRootString.Length, 1)
                Select Case sPuncAfterRoot
                    Case " ", ",", ".", Chr(34), "'", "|", "!", "-", ":", ";"
                        Return True
                    Case Else
                        'check next available location for the root Word
                        iRootWordPtr = sInText.IndexOf(sRootString, iRootWordPtr + 1)
                        If iRootWordPtr < 0 Then Return False
                End Select
            End While
        Else
            ' Mode three covers everything else, including a one-character root like "a$". It is a
            ' plain substring search in which any $ is treated as literal text.
            If sInText.IndexOf(sFindText) >= 0 Then Return True Else Return False
        End If
    End Function
    ''' <summary>
    ''' Splits on the pipe and tries each part with b_FindStringGrep in turn. It returns True on the
    ''' first hit, so parts may mix the three $ modes.
    ''' </summary>
    Public Function b_FindAnyStringGrep(ByRef sFindTextPipeSeparated As String, ByRef sInText As String) As Boolean
        'returns true if any string in a pipe-seprated list of strings is in the text

        Dim sFindTextArray() As String = sFindTextPipeSeparated.Split(Chr(124))
        For i = 0 To UBound(sFindTextArray)
            If b_FindStringGrep(sFindTextArray(i), sInText) Then Return True
        Next i
        Return False
    End Function

    ''' <summary>
    ''' Checks a pipe-separated list of author countries, in author order, against sQueryCountry
    ''' using exact, case-sensitive comparison. For "USA|UK|USA" and "USA": any-author mode gives
    ''' True, first-author mode gives True, and all-authors mode gives False because of "UK".
    ''' </summary>
    Private Function b_FirstOrAllAuthorsCountryAffiliationMatch(ByRef sQueryCountry As String, ByVal bAllAuthorsSameNationality As Boolean,
                                                                    ByVal bFirstAuthorMustMatchCountry As Boolean,
                                                                    ByRef sScopusAffiliationsCol As String) As Boolean
        If sQueryCountry = "" Then Return True
        Dim i As Int32

        If bFirstAuthorMustMatchCountry Then
            ' The first author matches only if the column starts with the country and then either
            ' ends or continues with a pipe. This stops "Niger" from matching "Nigeria|...".
            If sScopusAffiliationsCol.IndexOf(sQueryCountry) = 0 Then
                If sScopusAffiliationsCol.Length = sQueryCountry.Length OrElse sScopusAffiliationsCol.IndexOf(sQueryCountry & Chr(124)) = 0 Then
                    'first author must match the country name and that's it; no pipe char in string and lengths match, string not longer
                    'OR if longer the next char must be a pipe char to indicate another country
                    'fall through to executed outside this IF/ELSE
                Else
                    Return False
                End If
            Else
                Return False
            End If
            ' First-author-only queries end here. When all authors must match as well, the code
            ' goes on to the all-authors test below.
            If bAllAuthorsSameNationality = False Then Return True
        End If


        ' A single-country column has no pipe, so it is compared whole.
        If sScopusAffiliationsCol.IndexOf(Chr(124)) < 0 Then
            If sScopusAffiliationsCol = sQueryCountry Then Return True Else Return False
        End If

        Dim sAffiliationsArray() As String = sScopusAffiliationsCol.Split(Chr(124))
        If bAllAuthorsSameNationality Then
            For i = 0 To UBound(sAffiliationsArray)
                ' Empty entries, from authors with no country, are ignored here. As a result
                ' "USA||USA" still counts as all authors from "USA".
                If sAffiliationsArray(i) <> "" AndAlso sAffiliationsArray(i) <> sQueryCountry Then Return False
            Next i
            Return True
        Else
            If bFirstAuthorMustMatchCountry Then
                If sAffiliationsArray(0) = sQueryCountry Then
                    Return True
                Else
                    Return False
                End If
            End If

            ' Any-author mode: one exact entry match is enough.
            For i = 0 To UBound(sAffiliationsArray)
                If sAffiliationsArray(i) = sQueryCountry Then
                    Return True
                End If
            Next i
            Return False        'failed to find a match country
        End If
    End Function

    ''' <summary>
    ''' Fills year, field code and archive ID arrays for sample records by matching a text column of
    ''' each archive line, such as a title, against a sample column. sSampleMatchCol with
    ''' iSampleMatchSortIndex must be sorted over 1 to iSampleCount, and its entries must be
    ''' lowercased and trimmed to match. Per-sample slots run from 1 to iSampleFieldYearMax.
    ''' </summary>
    Private Sub FindFieldAndYearOfFilesByScopusMatchingFields(ByRef sScopusArchiveRootFolder As String, ByRef sSampleMatchCol() As String, ByRef iSampleMatchSortIndex() As Int32,
                                                              ByRef sSampleLine() As String, ByVal iSampleCount As Int32, ByVal iFirstYear As Int32, ByVal iLastYear As Int32,
                                                              ByVal iMatchCol As Int32, ByVal iYearCol As Int32, ByVal iJournalCol As Int32, ByVal iAuthorsCol As Int32,
                                                              ByRef iSampleYear(,) As Int32, ByRef iSampleField(,) As Int32, ByRef sSampleScopusID(,) As String,
                                                              ByRef iSampleFieldYearCount() As Int32, ByRef iSampleCitationCount() As Int32, ByVal iSampleFieldYearMax As Int32, ByRef frmSearch As Search
        )
        ' Static, so the matched count shown in the form title keeps growing across calls rather
        ' than restarting at zero.
        Static iArticlesMatchedCount As Int32
        Dim iYear As Int32, iSampleScopusFileCount As Int32, iSampleFileScopusYear As Int32, sSampleScopusFolders() As String, sSampleScopusFiles() As String
        Dim sScopusFileLine As String, sScopusFileLineCols() As String, sSampleMatchCurrent As String, iSampleMatchPtr As Int32
        Dim sSampleLineCols() As String

        For iYear = iFirstYear To iLastYear

            sSampleScopusFolders = Directory.GetDirectories(s_ScopusApiFolderMatchingYear(sScopusArchiveRootFolder, iYear), "*.*")
            ' Years without a subdirectory are skipped quietly here, unlike the query routine
            ' above.
            If sSampleScopusFolders.Length = 0 Then Continue For
            sSampleScopusFiles = Directory.GetFiles(sSampleScopusFolders(0), "*.txt")
            frmSearch.Text = "Matching files with ScopusAPI complete data from: " & iYear
            Application.DoEvents()

            For iSampleScopusFileCount = 0 To UBound(sSampleScopusFiles)
                iSampleFileScopusYear = CInt(Val(s_FileNameOfFile(sSampleScopusFiles(iSampleScopusFileCount)).Substring(0, 4)))

                Using myStreamReader As New StreamReader(sSampleScopusFiles(iSampleScopusFileCount))

                frmSearch.Text = iSampleFileScopusYear & "/3616: " & iYear & " matched " & iArticlesMatchedCount & ". Articles: " & iSampleCount
                Application.DoEvents()

                sScopusFileLine = myStreamReader.ReadLine()
                If Not (sScopusFileLine Is Nothing) Then sScopusFileLine = myStreamReader.ReadLine()     'first line is column heads
                While Not (sScopusFileLine Is Nothing)      'returns nothing when end of file is reached
                    sScopusFileLineCols = sScopusFileLine.Split(vbTab)
                    ' Match values of five characters or fewer, and the exact value "Editorial",
                    ' are skipped because such short or generic values would match many unrelated
                    ' records.
                    If UBound(sScopusFileLineCols) >= iMatchCol AndAlso sScopusFileLineCols(iMatchCol).Length > 5 AndAlso sScopusFileLineCols(iMatchCol) <> "Editorial" Then
                        sSampleMatchCurrent = sScopusFileLineCols(iMatchCol).ToLower.Trim      'article must have more than five character title AND not editorial
                        ' A positive result is a position in sort order, not a sample row. The
                        ' next line maps it back to the sample row through the sort index.
                        iSampleMatchPtr = i_FastFindStringInIndexSortedList(sSampleMatchCurrent, sSampleMatchCol, iSampleMatchSortIndex, 1, iSampleCount)
                        If iSampleMatchPtr > 0 Then
                            iSampleMatchPtr = iSampleMatchSortIndex(iSampleMatchPtr)
                            ' Once a sample has iSampleFieldYearMax hits, later archive lines with
                            ' the same value are ignored.
                            If iSampleFieldYearCount(iSampleMatchPtr) < iSampleFieldYearMax Then
                                sSampleLineCols = sSampleLine(iSampleMatchPtr).Split(vbTab)
                                ' The hit is kept only if the sample's own year equals the archive
                                ' year being scanned. This way a title reused in another year is
                                ' not counted.
                                If iYear = i_YearofScopusDate(sSampleLineCols(iYearCol)) Then
                                    ' The count is raised before it is used as an index, so slot 0
                                    ' of each sample's row stays unused.
                                    iSampleFieldYearCount(iSampleMatchPtr) += 1
                                    iArticlesMatchedCount += 1
                                    iSampleYear(iSampleMatchPtr, iSampleFieldYearCount(iSampleMatchPtr)) = iYear
                                    iSampleField(iSampleMatchPtr, iSampleFieldYearCount(iSampleMatchPtr)) = iSampleFileScopusYear
                                    sSampleScopusID(iSampleMatchPtr, iSampleFieldYearCount(iSampleMatchPtr)) = sScopusFileLineCols(0)
                                    Try
                                        ' The citation count is read from column 13 of the sample
                                        ' line, not the archive line. It is -1 when that column is
                                        ' missing or cannot convert, for example through an Int32
                                        ' overflow in CInt.
                                        If UBound(sSampleLineCols) >= 13 Then
                                            iSampleCitationCount(iSampleMatchPtr) = CInt(Val(sSampleLineCols(13)))
                                        Else
                                            iSampleCitationCount(iSampleMatchPtr) = -1
                                        End If
                                    Catch ex As Exception
                                        iSampleCitationCount(iSampleMatchPtr) = -1
                                    End Try

                                End If
                            End If
                        End If

                    End If
                    sScopusFileLine = myStreamReader.ReadLine()
                End While
                myStreamReader.Close()
                End Using

            Next iSampleScopusFileCount
        Next iYear
    End Sub

    ''' <summary>
    ''' Returns the year as a number, or 0 when conversion throws. Val already yields 0 for text
    ''' that does not start with a digit.
    ''' </summary>
    Private Function i_YearofScopusDate(ByRef sDateString As String) As Int32
        Try
            Return CInt(Val(s_GetYearOrScopusYear(sDateString)))
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Same field-and-year fill as above, but keyed by Scopus ID, with the citation count taken
    ''' from the archive's cited-by column. Unlike the title version, there is no check that the
    ''' sample year matches the archive year.
    ''' </summary>
    Private Sub FindFieldAndYearOfFilesByScopusID(ByRef sScopusArchiveRootFolder As String, ByRef sSampleScopusID() As String, ByRef iSampleScopusIDIndex() As Int32,
                                                  ByVal iSampleScopusIDCount As Int32, ByVal iFirstYear As Int32, ByVal iLastYear As Int32,
                                                  ByRef iSampleYear(,) As Int32, ByRef iSampleField(,) As Int32,
                                                  ByRef iSampleFieldYearCount() As Int32, ByRef iScopusIdCitations() As Int32, ByVal iSampleFieldYearMax As Int32, ByRef frmSearch As Search
        )
        Static iScopusIDsMatchedCount As Int32
        Dim iYear As Int32, iSampleScopusFileCount As Int32, iSampleFileScopusYear As Int32, sSampleScopusFolders() As String, sSampleScopusFiles() As String
        Dim sScopusFileLine As String, sScopusFileLineCols() As String, iSampleScopusIDPtr As Int32

        'test if the scopus ID has zeros up front; if not (if >1 row) then current record is unusual and no zero filling of the input scopus ID should be done; IDs match without zeros  then
        Dim bSampleNeedsZeros As Boolean = False
        ' Samples 1 and 2 decide the ID format for the whole run. If either still carries the
        ' "scopus_id:" prefix, archive IDs are only lowercased and trimmed. Otherwise they are
        ' reduced to bare numbers to match. With one or no samples, the lowercase-and-trim form is
        ' used.
        If iSampleScopusIDCount > 1 Then
            If sSampleScopusID(1).ToLower.IndexOf("scopus_id:") >= 0 OrElse sSampleScopusID(2).ToLower.IndexOf("scopus_id:") >= 0 Then
                bSampleNeedsZeros = False
            Else
                bSampleNeedsZeros = True
            End If
        End If

        For iYear = iFirstYear To iLastYear

            sSampleScopusFolders = Directory.GetDirectories(s_ScopusApiFolderMatchingYear(sScopusArchiveRootFolder, iYear), "*.*")
            If sSampleScopusFolders.Length = 0 Then Continue For
            sSampleScopusFiles = Directory.GetFiles(sSampleScopusFolders(0), "*.txt")
            frmSearch.Text = "Matching files with ScopusAPI complete data from: " & iYear
            Application.DoEvents()

            For iSampleScopusFileCount = 0 To UBound(sSampleScopusFiles)

                iSampleFileScopusYear = CInt(Val(s_FileNameOfFile(sSampleScopusFiles(iSampleScopusFileCount)).Substring(0, 4)))

                Dim myStreamReader As New StreamReader(sSampleScopusFiles(iSampleScopusFileCount))

                frmSearch.Text = iSampleFileScopusYear & "/3616: " & iYear & " matched " & iScopusIDsMatchedCount & " Scopus IDs from " & iSampleScopusIDCount
                Application.DoEvents()

                sScopusFileLine = myStreamReader.ReadLine()
                If Not (sScopusFileLine Is Nothing) Then sScopusFileLine = myStreamReader.ReadLine()     'first line is column heads
                While Not (sScopusFileLine Is Nothing)      'returns nothing when end of file is reached

                    sScopusFileLineCols = sScopusFileLine.Split(vbTab)
                    If bSampleNeedsZeros Then
                        ' For example, "SCOPUS_ID:0084567890" becomes "84567890". The sample IDs
                        ' must already be in this numeric form for the binary search to find them.
                        sScopusFileLineCols(0) = s_ScopusIDAsNumberNoTrailingZeros(sScopusFileLineCols(0))
                    Else
                        sScopusFileLineCols(0) = sScopusFileLineCols(0).ToLower.Trim
                    End If
                    ' This is a binary search over sample slots 1 to iSampleScopusIDCount in
                    ' sort-index order. A positive result is a rank, which the next line maps to
                    ' the sample row.
                    iSampleScopusIDPtr = i_FastFindStringInIndexSortedList(sScopusFileLineCols(0), sSampleScopusID, iSampleScopusIDIndex, 1, iSampleScopusIDCount)
                    If iSampleScopusIDPtr > 0 Then
                        iSampleScopusIDPtr = iSampleScopusIDIndex(iSampleScopusIDPtr)
                        If iSampleFieldYearCount(iSampleScopusIDPtr) < iSampleFieldYearMax Then
                            ' The count is raised before it is used as an index, so slot 0 stays
                            ' unused, and the iSampleFieldYearMax cap limits how many archive
                            ' files can record the same ID.
                            iSampleFieldYearCount(iSampleScopusIDPtr) += 1
                            iScopusIDsMatchedCount += 1
                            iSampleYear(iSampleScopusIDPtr, iSampleFieldYearCount(iSampleScopusIDPtr)) = iYear
                            iSampleField(iSampleScopusIDPtr, iSampleFieldYearCount(iSampleScopusIDPtr)) = iSampleFileScopusYear
                            Try
                                ' -1 marks a line too short to hold the cited-by column, or a
                                ' value that overflows Int32.
                                If UBound(sScopusFileLineCols) >= igScopusApiCitedByCol Then
                                    iScopusIdCitations(iSampleScopusIDPtr) = CInt(Val(sScopusFileLineCols(igScopusApiCitedByCol)))
                                Else
                                    iScopusIdCitations(iSampleScopusIDPtr) = -1     'indicates no value avializable in file
                                End If
                            Catch ex As Exception
                                iScopusIdCitations(iSampleScopusIDPtr) = -1
                            End Try
                        End If
                    End If

                    sScopusFileLine = myStreamReader.ReadLine()
                End While
                myStreamReader.Close()

            Next iSampleScopusFileCount
        Next iYear
    End Sub
    ''' <summary>
    ''' Lowercases the ID and removes a leading "scopus_id:" prefix, but keeps the digits exactly as
    ''' written, including leading zeros.
    ''' </summary>
    Private Function s_ScopusIDAsNumberWithTrailingZeros_dontUse(ByVal sScopusIdFull As String) As String
        sScopusIdFull = sScopusIdFull.ToLower
        If sScopusIdFull.Length > 4 AndAlso sScopusIdFull.IndexOf("scopus_id:") = 0 Then       'if legacy id code stripped
            sScopusIdFull = sScopusIdFull.Substring(10)
        End If
        Return sScopusIdFull

    End Function
    ''' <summary>
    ''' Lowercases the ID, removes the "scopus_id:" prefix, then converts through Val and back to a
    ''' string. Leading zeros and any non-digit tail are dropped, so "scopus_id:000123" gives "123".
    ''' </summary>
    Private Function s_ScopusIDAsNumberNoTrailingZeros(ByVal sScopusIdFull As String) As String
        sScopusIdFull = sScopusIdFull.ToLower
        If sScopusIdFull.Length > 4 AndAlso sScopusIdFull.IndexOf("scopus_id:") = 0 Then       'if legacy id code stripped
            sScopusIdFull = sScopusIdFull.Substring(10)
        End If
        sScopusIdFull = CStr(Val(sScopusIdFull))       'strips away any trailing zeros

        Return sScopusIdFull
    End Function

    ''' <summary>
    ''' Gives the normalized ID as an Int64. It returns 0 when CLng throws, which Val's Double
    ''' result can trigger by being too large.
    ''' </summary>
    Private Function i_ScopusID(ByRef sScopusID As String) As Int64
        Try
            Return CLng(Val(s_ScopusIDAsNumberNoTrailingZeros(sScopusID)))
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Copies whole archive lines into sSampleRecord, keyed by column 0 trimmed with no zero
    ''' stripping, so sample IDs must be in that exact form. Only the first hit per sample
    ''' is kept.
    ''' </summary>
    Private Sub FindRecordsOfFilesByScopusID(ByRef sScopusArchiveRootFolder As String, ByRef sSampleScopusID() As String, ByRef iSampleScopusIDIndex() As Int32, ByVal iSampleScopusIDCount As Int32,
                                                  ByVal iFirstYear As Int32, ByVal iLastYear As Int32, ByRef sSampleRecord() As String, ByRef frmSearch As Search
        )
        ' Static, so the progress count carries over between calls.
        Static iRecordsMatchedCount As Int32
        Dim iYear As Int32, iSampleScopusFileCount As Int32, iSampleFileScopusYear As Int32, sSampleScopusFolders() As String, sSampleScopusFiles() As String
        Dim sScopusFileLine As String, sScopusFileLineCols() As String, iSampleScopusIDPtr As Int32


        For iYear = iFirstYear To iLastYear

            sSampleScopusFolders = Directory.GetDirectories(s_ScopusApiFolderMatchingYear(sScopusArchiveRootFolder, iYear), "*.*")
            If sSampleScopusFolders.Length = 0 Then Continue For
            sSampleScopusFiles = Directory.GetFiles(sSampleScopusFolders(0), "*.txt")
            frmSearch.Text = "Matching files with ScopusAPI complete data from: " & iYear
            Application.DoEvents()

            For iSampleScopusFileCount = 0 To UBound(sSampleScopusFiles)

                iSampleFileScopusYear = CInt(Val(s_FileNameOfFile(sSampleScopusFiles(iSampleScopusFileCount)).Substring(0, 4)))

                Dim myStreamReader As New StreamReader(sSampleScopusFiles(iSampleScopusFileCount))

                frmSearch.Text = iSampleFileScopusYear & "/3616: " & iYear & " matched Scopus IDs of " & iRecordsMatchedCount
                Application.DoEvents()

                sScopusFileLine = myStreamReader.ReadLine()
                If Not (sScopusFileLine Is Nothing) Then
                    ' Slot 0 holds the header line of the first file read and is never overwritten
                    ' afterwards. Sample records therefore start at slot 1.
                    If sSampleRecord(0) = "" Then sSampleRecord(0) = sScopusFileLine    'header
                    sScopusFileLine = myStreamReader.ReadLine()
                End If

                While Not (sScopusFileLine Is Nothing)      'returns nothing when end of file is reached
                    sScopusFileLineCols = sScopusFileLine.Split(vbTab)
                    ' Column 0 is trimmed but not lowercased, so case must also agree with the
                    ' sample IDs.
                    iSampleScopusIDPtr = i_FastFindStringInIndexSortedList(sScopusFileLineCols(0).Trim, sSampleScopusID, iSampleScopusIDIndex, 1, iSampleScopusIDCount)
                    If iSampleScopusIDPtr > 0 Then
                        iSampleScopusIDPtr = iSampleScopusIDIndex(iSampleScopusIDPtr)
                        ' A slot holding Nothing or an empty string counts as unfilled. A freshly
                        ' dimensioned array therefore works without any setup.
                        If sSampleRecord(iSampleScopusIDPtr) Is Nothing OrElse sSampleRecord(iSampleScopusIDPtr) = "" Then
                            sSampleRecord(iSampleScopusIDPtr) = sScopusFileLine
                            iRecordsMatchedCount += 1
                        End If
                    End If

                    sScopusFileLine = myStreamReader.ReadLine()
                End While
                myStreamReader.Close()

            Next iSampleScopusFileCount
        Next iYear
    End Sub


End Module
