' Reads tab-separated bibliographic exports to add up, for each input file, the fractional share
' of papers, citations and altmetric scores that falls to each affiliation country, and it also
' gathers or filters web links. CalculateScopusAuthorData drives the country work. For each data
' row it calls GetCountryAffliationFrequenciesFromScopusAuthorInformation, which cleans the
' pipe-separated author and country cells with TidyCountryCol and TidyCountry and turns them into
' distinct countries with occurrence counts. The caller then spreads the row's weight over those
' countries in a country list shared across files and indexed through Trie.
' ExtractCitationsFromAllFilesInFolder collects one named column from every file in a folder into
' a side-by-side table, and s_ExtractBBCRelatedLinks cuts a links section out of a page and hands
' it to s_GetAllHrefLinksFromHtmlSegment.
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports System.Runtime.InteropServices
Imports System.String

Partial Module WoSandScopus
    ''' <summary>
    ''' Adds one file's records to the shared tallies at row iFile of each two-dimensional share
    ''' array. The caller can call it once per file while the country list, its trie pointers and
    ''' its count carry over from call to call. Column numbers arrive 1-based. A record counts only
    ''' if its row reaches both the citation and the altmetric column, its type cell equals
    ''' sDocumentType when that is set, and its year cell contains sYear when that is set.
    ''' </summary>
    Public Sub CalculateScopusAuthorData(ByRef sScopusInputFile As String, ByVal iFile As Integer, ByVal iLastFile As Integer,
             ByVal iAuthorCol As Integer, ByVal iCountryCol As Integer, ByVal iCitationsCol As Integer, ByVal iAltmetricCol As Integer,
             ByVal iYearCol As Integer, ByRef sYear As String,
             ByVal iSubTypeCol As Integer, ByRef sDocumentType As String,
             ByRef sCountryList() As String, ByRef iCountryListLessPtr() As Integer,
             ByRef iCountryListMorePtr() As Integer, ByRef iCountryListCount As Integer,
             ByRef iCountryListMax As Integer, ByRef iCountryListAllAuthorsCount() As Integer,
             ByRef iCountryListExactAuthorsOnlyCount() As Integer,
             ByRef fCountryListAuthorshipShareAll(,) As Double, ByRef fCountryListAuthorshipShareExactOnly(,) As Double,
             ByRef fCountryListAuthorshipShareAllCitations(,) As Double, ByRef fCountryListAuthorshipShareAllLogCitations(,) As Double,
             ByRef fCountryListAuthorshipShareExactOnlyCitations(,) As Double, ByRef fCountryListAuthorshipShareExactOnlyLogCitations(,) As Double,
             ByRef fCountryListAuthorshipShareAllAltmetric(,) As Double, ByRef fCountryListAuthorshipShareAllLogAltmetric(,) As Double,
             ByRef fCountryListAuthorshipShareExactOnlyAltmetric(,) As Double, ByRef fCountryListAuthorshipShareExactOnlyLogAltmetric(,) As Double)
        '20160707 Add option to filter by document type
        '20160902 Columns provided for Scopus citations/altmetric may be inconsistent
        '          so need to take greater of two, in case one file has citations in last column
        '          but others have blank category for citations and blank for Altmetric
        '          even though the option to include Altmetric was not deliberately taken
        '          or the greatest column number for Altmetric is less than the column of citations

        Dim sScopusLine As String
        Dim sScopusLineParts() As String
        Dim sCountries() As String
        Dim iCountryOfPtr As Integer
        Dim iPtr1 As Integer
        Dim sThisYear As String

        Dim sCountriesDistinct() As String
        Dim iCountriesDistinctFreq() As Int32
        Dim iCountriesDistinctCount As Integer
        Dim iCountriesDistinctMax As Integer = 300
        Dim iPtr2 As Integer
        Dim iAuthors As Integer
        Dim iCountries As Integer
        Dim iRecordInstances As Integer
        Dim iRecordCountries As Integer
        Dim iRecordAuthors As Integer
        Dim i As Integer
        Dim iScopusCitationIntegerValue As Integer
        Dim iAltmetricIntegerValue As Integer
        Dim fLogiScopusCitationIntegerValue As Double
        Dim fLogiAltmetricIntegerValue As Double

        ' Columns come in 1-based and are shifted here to the 0-based indexes of the Split result.
        iAuthorCol -= 1
        iCountryCol -= 1
        iCitationsCol -= 1
        iAltmetricCol -= 1
        iSubTypeCol -= 1
        iYearCol -= 1
        ' Because the larger index is taken, the length check on each row makes sure both the
        ' citation and the altmetric cells exist, whichever of them lies further right.
        Dim iScopusCol As Integer = Math.Max(iCitationsCol, iAltmetricCol)


        ' These scratch arrays are reused for every record and filled from index 1. Through its
        ' ByRef parameters the helper may swap them for larger arrays when a record lists more
        ' countries than they hold.
        ReDim sCountriesDistinct(iCountriesDistinctMax)
        ReDim iCountriesDistinctFreq(iCountriesDistinctMax)

        Dim srReadDataFile As New StreamReader(sScopusInputFile)
        ' The Finally block closes the reader even when a row throws partway through the file.
        Try
        ' The first line is a header and is thrown away. The second read fetches the first data
        ' row and is skipped for an empty file, so the loop then never runs.
        sScopusLine = srReadDataFile.ReadLine
        If sScopusLine IsNot Nothing Then sScopusLine = srReadDataFile.ReadLine
        Do While sScopusLine IsNot Nothing
            sScopusLineParts = sScopusLine.Split(vbTab)
            If UBound(sScopusLineParts) >= iScopusCol Then
                If sDocumentType = "" OrElse sDocumentType = sScopusLineParts(iSubTypeCol) Then
                    If sYear = "" OrElse sScopusLineParts(iYearCol).IndexOf(sYear) >= 0 Then
                        ' Both cells are passed ByRef, so the cleaned author and country text is
                        ' written back into this row's parts array.
                        GetCountryAffliationFrequenciesFromScopusAuthorInformation(sScopusLineParts(iAuthorCol), sScopusLineParts(iCountryCol),
                                sCountriesDistinct, iCountriesDistinctFreq, iCountriesDistinctCount, iCountriesDistinctMax,
                                iAuthors, iCountries)
                        ' A distinct count above zero can only happen when iCountries is at least
                        ' 1, so the divisions by iCountries below never divide by zero.
                        If iCountriesDistinctCount > 0 Then 'one or more countries were identified
                            iCountryListAllAuthorsCount(iFile) += 1
                            ' An exact record has as many country entries as authors, which gives
                            ' one country per author. Such records also feed the ExactOnly arrays
                            ' as a separate, stricter tally.
                            If iCountries = iAuthors Then iCountryListExactAuthorsOnlyCount(iFile) += 1

                            Try
                                ' Val reads the leading number and gives 0 for blank or
                                ' non-numeric text. Assigning its Double to an Integer rounds it,
                                ' and the Catch falls back to 0 if that conversion throws.
                                iScopusCitationIntegerValue = Val(sScopusLineParts(iCitationsCol))
                            Catch ex As Exception
                                iScopusCitationIntegerValue = 0
                            End Try
                            Try
                                iAltmetricIntegerValue = Val(sScopusLineParts(iAltmetricCol))
                            Catch ex As Exception
                                iAltmetricIntegerValue = 0
                            End Try
                            ' Log(1 + x) maps a zero count to 0 and damps large ones. For example,
                            ' 10 citations give ln 11 ≈ 2.398.
                            fLogiScopusCitationIntegerValue = Math.Log(1 + iScopusCitationIntegerValue)
                            fLogiAltmetricIntegerValue = Math.Log(1 + iAltmetricIntegerValue)
                            'split up counts by authors, so share each record between authors
                            '20160627 but then wouldn't be comparable with most other studies, 
                            '        which split equally between countries
                            For i = 1 To iCountriesDistinctCount
                                ' Growth is checked before each trie call so there is always room
                                ' for one new country. ReDim Preserve can resize only the last
                                ' dimension, so every share array must already have first bound
                                ' iLastFile.
                                If iCountryListCount = iCountryListMax Then
                                    iCountryListMax *= 2
                                    ReDim Preserve sCountryList(iCountryListMax), iCountryListLessPtr(iCountryListMax), iCountryListMorePtr(iCountryListMax)
                                    ReDim Preserve fCountryListAuthorshipShareAll(iLastFile, iCountryListMax)
                                    ReDim Preserve fCountryListAuthorshipShareExactOnly(iLastFile, iCountryListMax)
                                    ReDim Preserve fCountryListAuthorshipShareAllCitations(iLastFile, iCountryListMax)
                                    ReDim Preserve fCountryListAuthorshipShareExactOnlyCitations(iLastFile, iCountryListMax)
                                    ReDim Preserve fCountryListAuthorshipShareAllAltmetric(iLastFile, iCountryListMax)
                                    ReDim Preserve fCountryListAuthorshipShareExactOnlyAltmetric(iLastFile, iCountryListMax)
                                    ReDim Preserve fCountryListAuthorshipShareAllLogCitations(iLastFile, iCountryListMax)
                                    ReDim Preserve fCountryListAuthorshipShareExactOnlyLogCitations(iLastFile, iCountryListMax)
                                    ReDim Preserve fCountryListAuthorshipShareAllLogAltmetric(iLastFile, iCountryListMax)
                                    ReDim Preserve fCountryListAuthorshipShareExactOnlyLogAltmetric(iLastFile, iCountryListMax)
                                End If
                                ' Gives the country's slot in the shared list, and the same slot
                                ' is used in every share array. A country seen for the first time
                                ' is inserted and raises iCountryListCount.
                                iPtr2 = Trie.i_GetTriePositionForString(sCountriesDistinct(i), sCountryList, iCountryListLessPtr, iCountryListMorePtr,
                                                                   iCountryListCount, False)
                                ' Each country gets its fraction of the record's country entries,
                                ' so the shares of one record add up to 1. Example: "UK|UK|France"
                                ' gives UK 2/3 and France 1/3. With 10 citations UK gains 6.667
                                ' citations and 1.599 log citations.
                                fCountryListAuthorshipShareAll(iFile, iPtr2) += iCountriesDistinctFreq(i) / iCountries
                                If iCountries = iAuthors Then fCountryListAuthorshipShareExactOnly(iFile, iPtr2) += iCountriesDistinctFreq(i) / iCountries
                                ' Zero counts are skipped. They would add nothing anyway, because
                                ' ln(1) is 0.
                                If iScopusCitationIntegerValue > 0 Then
                                    fCountryListAuthorshipShareAllCitations(iFile, iPtr2) += iScopusCitationIntegerValue * iCountriesDistinctFreq(i) / iCountries
                                    fCountryListAuthorshipShareAllLogCitations(iFile, iPtr2) += fLogiScopusCitationIntegerValue * iCountriesDistinctFreq(i) / iCountries
                                    If iCountries = iAuthors Then
                                        fCountryListAuthorshipShareExactOnlyCitations(iFile, iPtr2) += iScopusCitationIntegerValue * iCountriesDistinctFreq(i) / iCountries
                                        fCountryListAuthorshipShareExactOnlyLogCitations(iFile, iPtr2) += fLogiScopusCitationIntegerValue * iCountriesDistinctFreq(i) / iCountries
                                    End If
                                End If
                                If iAltmetricIntegerValue > 0 Then
                                    fCountryListAuthorshipShareAllAltmetric(iFile, iPtr2) += iAltmetricIntegerValue * iCountriesDistinctFreq(i) / iCountries
                                    fCountryListAuthorshipShareAllLogAltmetric(iFile, iPtr2) += fLogiAltmetricIntegerValue * iCountriesDistinctFreq(i) / iCountries
                                    If iCountries = iAuthors Then
                                        fCountryListAuthorshipShareExactOnlyAltmetric(iFile, iPtr2) += iAltmetricIntegerValue * iCountriesDistinctFreq(i) / iCountries
                                        fCountryListAuthorshipShareExactOnlyLogAltmetric(iFile, iPtr2) += fLogiAltmetricIntegerValue * iCountriesDistinctFreq(i) / iCountries
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If
            sScopusLine = srReadDataFile.ReadLine
        Loop
        Finally
        srReadDataFile.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Parses rows the same way as CalculateScopusAuthorData for a single file, with 1-based
    ''' columns, but it keeps its tallies in local arrays with their own trie and fixed starting
    ''' capacities.
    ''' </summary>
    Private Sub CalculateScopusAuthorData_old(ByRef sScopusInputFile As String, ByVal iAuthorCol As Integer,
                                       ByVal iCountryCol As Integer, ByVal iScopusCol As Integer, ByVal iMendeleyCol As Integer,
                                        ByRef swOut As StreamWriter)

        Dim sScopusLine As String
        Dim sScopusLineParts() As String
        Dim sCountries() As String

        Dim iCountriesDistinctMax As Integer = 300
        Dim sCountriesDistinct(iCountriesDistinctMax) As String
        Dim iCountriesDistinctFreq(iCountriesDistinctMax) As Int32
        Dim iCountriesDistinctCount As Integer
        Dim iPtr1 As Integer
        Dim iPtr2 As Integer
        Dim iAuthors As Integer
        Dim iCountries As Integer
        Dim iRecordInstances As Integer
        Dim iRecordCountries As Integer
        Dim iRecordAuthors As Integer

        Dim iSubjectGroupCountriesDistinctMax As Integer = 500
        Dim sSubjectGroupCountriesDistinct(iSubjectGroupCountriesDistinctMax) As String
        Dim iSubjectGroupCountriesDistinctLessPtr(iSubjectGroupCountriesDistinctMax) As Integer
        Dim iSubjectGroupCountriesDistinctMorePtr(iSubjectGroupCountriesDistinctMax) As Integer
        Dim iSubjectGroupCountriesDistinctFreq(iSubjectGroupCountriesDistinctMax) As Integer
        Dim iSubjectGroupCountriesDistinctCount As Integer

        Dim fSubjectGroupCount(iSubjectGroupCountriesDistinctMax) As Double
        Dim fSubjectGroupCitations(iSubjectGroupCountriesDistinctMax) As Double
        Dim iSubjectGroupRecordsAllAuthors As Integer
        Dim iSubjectGroupExactMatchRecordsAllAuthors As Integer

        iAuthorCol -= 1
        iCountryCol -= 1
        iScopusCol -= 1
        iMendeleyCol -= 1

        Dim iMaxCol As Integer = Math.Max(iScopusCol, iMendeleyCol)
        ' Unlike CalculateScopusAuthorData, the reader is closed only after the loop ends
        ' normally.
        Dim srReadDataFile As New StreamReader(sScopusInputFile)
        sScopusLine = srReadDataFile.ReadLine
        If Not sScopusLine Is Nothing Then sScopusLine = srReadDataFile.ReadLine

        Do While sScopusLine IsNot Nothing
            sScopusLineParts = sScopusLine.Split(vbTab)
            ' A row must reach the later of the score and count columns before its author and
            ' country cells are read.
            If UBound(sScopusLineParts) >= iMaxCol Then
                GetCountryAffliationFrequenciesFromScopusAuthorInformation(sScopusLineParts(iAuthorCol), sScopusLineParts(iCountryCol),
                        sCountriesDistinct, iCountriesDistinctFreq, iCountriesDistinctCount, iCountriesDistinctMax,
                        iAuthors, iCountries)

                If iCountriesDistinctCount > 0 Then 'one or more countries were identified
                    iSubjectGroupRecordsAllAuthors += 1
                    If iCountries = iAuthors Then iSubjectGroupExactMatchRecordsAllAuthors += 1

                    For iPtr2 = 1 To iCountriesDistinctCount
                        ' Growth is checked before each trie insertion, and every parallel array
                        ' is doubled together so a returned slot is valid in all of them.
                        If iSubjectGroupCountriesDistinctCount = iSubjectGroupCountriesDistinctMax Then
                            iSubjectGroupCountriesDistinctMax *= 2

                            ReDim Preserve sSubjectGroupCountriesDistinct(iSubjectGroupCountriesDistinctMax)

                            ReDim Preserve iSubjectGroupCountriesDistinctLessPtr(iSubjectGroupCountriesDistinctMax)
                            ReDim Preserve iSubjectGroupCountriesDistinctMorePtr(iSubjectGroupCountriesDistinctMax)
                            ReDim Preserve iSubjectGroupCountriesDistinctFreq(iSubjectGroupCountriesDistinctMax)

                            ReDim Preserve fSubjectGroupCount(iSubjectGroupCountriesDistinctMax)
                            ReDim Preserve fSubjectGroupCitations(iSubjectGroupCountriesDistinctMax)
                        End If

                        iPtr1 = Trie.i_GetTriePositionForString(sCountriesDistinct(iPtr2), sSubjectGroupCountriesDistinct, iSubjectGroupCountriesDistinctLessPtr,
                                       iSubjectGroupCountriesDistinctMorePtr, iSubjectGroupCountriesDistinctCount, False)

                        ' This is the same fractional share as in CalculateScopusAuthorData: the
                        ' country's frequency divided by the record's number of country entries.
                        fSubjectGroupCount(iPtr1) += iCountriesDistinctFreq(iPtr2) / iCountries
                        If iCountries = iAuthors Then iSubjectGroupExactMatchRecordsAllAuthors += iCountriesDistinctFreq(iPtr2) / iCountries
                    Next

                End If
            End If
            sScopusLine = srReadDataFile.ReadLine
        Loop
        srReadDataFile.Close()

    End Sub
    ''' <summary>
    ''' Removes the fragments "null}]" and "null}", then collapses doubled pipes in two passes, so a
    ''' run of up to four pipes becomes one. It then trims pipes from both ends, so the pipe count
    ''' is one less than the number of entries. Example: "UK||null}|France|" becomes "UK|France".
    ''' </summary>
    Private Sub TidyCountryCol(ByRef sCountryCol As String)
        Dim iStartOfNonsenseUsageString As Integer
        iStartOfNonsenseUsageString = sCountryCol.IndexOf("null}]")
        ' "null}]" must go first. Removing "null}" first would leave a stray "]" behind.
        If iStartOfNonsenseUsageString >= 0 Then sCountryCol = sCountryCol.Replace("null}]", "")
        iStartOfNonsenseUsageString = sCountryCol.IndexOf("null}")
        If iStartOfNonsenseUsageString >= 0 Then sCountryCol = sCountryCol.Replace("null}", "")
        iStartOfNonsenseUsageString = sCountryCol.IndexOf("||")
        If iStartOfNonsenseUsageString >= 0 Then sCountryCol = sCountryCol.Replace("||", "|")

        iStartOfNonsenseUsageString = sCountryCol.IndexOf("||")
        If iStartOfNonsenseUsageString >= 0 Then sCountryCol = sCountryCol.Replace("||", "|")
        sCountryCol = sCountryCol.Trim("|"c)
    End Sub
    ''' <summary>
    ''' Cuts the name at the first double quote, but only when that quote comes after the first
    ''' character. For example, France"} becomes France, while text that starts with a quote is left
    ''' unchanged.
    ''' </summary>
    Private Sub TidyCountry(ByRef sCountry As String)
        Dim iStartOfNonsenseUsageString As Integer

        iStartOfNonsenseUsageString = sCountry.IndexOf(Chr(34))
        If iStartOfNonsenseUsageString > 0 Then sCountry = sCountry.Substring(0, iStartOfNonsenseUsageString)

    End Sub
    ''' <summary>
    ''' Counts the entries in the pipe-separated country and author cells. It then fills
    ''' sCountriesDistinct and iCountriesDistinctFreq from index 1 with each distinct country and
    ''' how many entries name it. iCountries is counted after TidyCountryCol, so it matches the
    ''' entries that are actually split.
    ''' </summary>
    Private Sub GetCountryAffliationFrequenciesFromScopusAuthorInformation(ByRef sAuthorCol As String, ByRef sCountryCol As String,
                ByRef sCountriesDistinct() As String, ByRef iCountriesDistinctFreq() As Integer, ByRef iCountriesDistinctCount As Integer,
                ByRef iCountriesDistinctMax As Integer, ByRef iAuthors As Integer, ByRef iCountries As Integer)

        Dim i As Integer
        Dim sAuthors() As String
        Dim sCountries() As String
        Dim iCountriesDistinctLessPtr() As Integer
        Dim iCountriesDistinctMorePtr() As Integer
        Dim iPtr As Integer
        Dim iPtr2 As Integer
        Dim iTempCountriesDistinctCount As Integer


        If sCountryCol Is Nothing OrElse sCountryCol = "" Then
            iCountries = 0
        Else
            TidyCountryCol(sCountryCol)
            If sCountryCol = "" Then
                iCountries = 0
            Else
                ' The entry count is the pipe count plus one. This relies on TidyCountryCol having
                ' removed empty runs and end pipes.
                iCountries = i_CountMatchingCharsInString(sCountryCol, "|") + 1
            End If
        End If

        If sAuthorCol Is Nothing OrElse sAuthorCol = "" Then
            iAuthors = 0
        Else
            sAuthorCol = sAuthorCol.Trim("|"c)
            If sAuthorCol = "" Then
                iAuthors = 0
            Else
                iAuthors = i_CountMatchingCharsInString(sAuthorCol, "|") + 1
            End If
        End If

        ' One entry needs no split, and two entries are compared directly. Only three or more
        ' entries go through a trie.
        If iCountries = 0 Then
            iCountriesDistinctCount = 0
        ElseIf iCountries = 1 Then
            TidyCountry(sCountryCol)
            ' A lone entry that tidies to nothing yields no countries, so the caller skips the
            ' record.
            If sCountryCol = "" Then
                iCountriesDistinctCount = 0
            Else
                iCountriesDistinctCount = 1
                sCountriesDistinct(1) = sCountryCol
                iCountriesDistinctFreq(1) = 1
            End If
        Else
            sCountries = sCountryCol.Split("|"c)
            For i = 0 To UBound(sCountries)
                TidyCountry(sCountries(i))
            Next
            ' Two entries that match give one country with frequency 2. Otherwise they give two
            ' countries with frequency 1 each.
            If iCountries = 2 Then
                sCountriesDistinct(1) = sCountries(0)
                If sCountries(0) = sCountries(1) Then
                    iCountriesDistinctFreq(1) = 2
                    iCountriesDistinctCount = 1
                Else
                    sCountriesDistinct(2) = sCountries(1)
                    iCountriesDistinctFreq(1) = 1
                    iCountriesDistinctFreq(2) = 1
                    iCountriesDistinctCount = 2
                End If
            Else
                ' Capacity is raised to iCountries so that every entry fits even when all of them
                ' differ. A plain ReDim is enough because this record's list is rebuilt from
                ' scratch.
                If iCountriesDistinctMax < iCountries Then
                    iCountriesDistinctMax = iCountries
                    ReDim sCountriesDistinct(iCountriesDistinctMax)
                    ReDim iCountriesDistinctFreq(iCountriesDistinctMax)
                End If
                ' Fresh pointer arrays and a count reset to 0 mean each record builds its own
                ' distinct list, with no links left over from earlier records.
                ReDim iCountriesDistinctLessPtr(iCountries)
                ReDim iCountriesDistinctMorePtr(iCountries)
                iCountriesDistinctCount = 0
                For i = 0 To UBound(sCountries)
                    iTempCountriesDistinctCount = iCountriesDistinctCount
                    iPtr = Trie.i_GetTriePositionForString(sCountries(i), sCountriesDistinct, iCountriesDistinctLessPtr, iCountriesDistinctMorePtr,
                                                      iCountriesDistinctCount, False)
                    ' An unchanged count means the country was already in the list, so its
                    ' frequency goes up by one. A new country starts at 1, which overwrites any
                    ' value left in that slot by an earlier record. Example: "UK|France|UK" gives
                    ' UK 2 and France 1.
                    If iTempCountriesDistinctCount = iCountriesDistinctCount Then
                        iCountriesDistinctFreq(iPtr) += 1
                    Else
                        iCountriesDistinctFreq(iPtr) = 1
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Counts authors and country entries by their pipes and sets bApproximation when the two
    ''' counts differ. It then gathers distinct countries by a linear search through
    ''' sCountriesDistinct. The early exit for an empty country cell leaves the count at 0.
    ''' </summary>
    Private Sub GetCountriesFromScopusAuthorInformation_old(ByRef sAuthorCol As String,
                ByRef sCountryCol As String, ByRef sCountriesDistinct() As String,
                 ByRef fCountriesDistinctShare() As Double, ByRef iCountryDistinctCount As Integer,
                 ByRef iAuthors As Integer, ByRef iCountries As Integer, ByRef bApproximation As Boolean)

        Dim i, ii, iPtr As Integer
        Dim sAuthors() As String
        Dim sCountries() As String

        ' The count is set before any early exit, so a caller that stops here sees no countries.
        iCountryDistinctCount = 0 'set up to fail correctly

        If sCountryCol Is Nothing OrElse sCountryCol = "" Then Exit Sub

        If sAuthorCol IsNot Nothing AndAlso Not sAuthorCol = "" Then
            iAuthors = i_CountMatchingCharsInString(sAuthorCol, "|") + 1
        Else
            iAuthors = 0
        End If
        If sCountryCol IsNot Nothing AndAlso Not sCountryCol = "" Then
            iCountries = i_CountMatchingCharsInString(sCountryCol, "|") + 1
        Else
            iCountries = 0
        End If

        If iCountries = 0 OrElse iAuthors = 0 Then
            bApproximation = False
            Exit Sub
        Else
            sCountries = sCountryCol.Split("|"c)
            ' The share array is replaced with one of iCountries + 2 slots when it is missing or
            ' too short for the split entries.
            If fCountriesDistinctShare Is Nothing OrElse UBound(fCountriesDistinctShare) < UBound(sCountries) + 1 Then '+1 because stores shares for individual authors as well as total pr country
                ReDim fCountriesDistinctShare(iCountries + 2)
            End If

            If iAuthors = iCountries Then
                bApproximation = False
            Else
                bApproximation = True
            End If

            For i = 0 To UBound(sCountries)

                iPtr = 0

                For ii = 1 To iCountryDistinctCount
                    If sCountries(i) = sCountriesDistinct(ii) Then
                        fCountriesDistinctShare(ii) = 1 / iCountries
                        iPtr = -1
                        Exit For
                    End If
                Next

                If Not iPtr Then
                    iCountryDistinctCount += 1
                    sCountriesDistinct(iCountryDistinctCount) = sCountries(i)
                    fCountriesDistinctShare(ii) += 1 / iCountries 'total
                End If


            Next


        End If
    End Sub
    ''' <summary>
    ''' Keeps one growing country list across records, indexed through Trie. For each record it
    ''' zeroes the share of every known country and then adds 1/iCountriesFound for each entry.
    ''' Example: "UK|UK|France" leaves UK at 2/3 and France at 1/3. bApproximation is set when the
    ''' author and country entry counts differ.
    ''' </summary>
    Private Sub GetCountriesFromScopusAuthorInformationGlobalCountryList_old2(ByRef sAuthorCol As String,
                ByRef sCountryCol As String, ByRef sCountriesDistinct() As String,
                ByRef iCountriesDistinctLessPtr() As Integer, ByRef iCountriesDistinctMorePtr() As Integer,
                 ByRef fCountriesDistinctShare() As Double, ByRef iCountryDistinctCount As Integer,
                 ByRef iCountryDistinctMax As Integer, ByRef iAuthorsFound As Integer, ByRef iCountriesFound As Integer,
                 ByRef bApproximation As Boolean)

        Dim i, ii, iOldCountryDistinctCount As Integer
        Dim iPtr1 As Integer
        Dim iPtr2 As Integer
        Dim sCountries() As String


        If sCountryCol Is Nothing OrElse sCountryCol = "" Then
            iCountriesFound = 0
        Else
            iCountriesFound = i_CountMatchingCharsInString(sCountryCol, "|") + 1

            If sAuthorCol IsNot Nothing AndAlso Not sAuthorCol = "" Then
                iAuthorsFound = i_CountMatchingCharsInString(sAuthorCol, "|") + 1
            Else
                iAuthorsFound = 0
            End If

            If iAuthorsFound = iCountriesFound Then
                bApproximation = False
            Else
                bApproximation = True
            End If

            sCountries = sCountryCol.Split("|"c)
            ' Zeroing first makes the shares describe only the current record, even though the
            ' list itself persists.
            For i = 1 To iCountryDistinctCount
                fCountriesDistinctShare(i) = 0
            Next

            For ii = 0 To UBound(sCountries)

                ' Capacity is doubled before any insertion that could fill the list, keeping
                ' names, trie pointers and shares the same length.
                If iCountryDistinctCount = iCountryDistinctMax Then
                    iCountryDistinctMax *= 2

                    ReDim Preserve sCountriesDistinct(iCountryDistinctMax)
                    ReDim Preserve iCountriesDistinctLessPtr(iCountryDistinctMax),
                                        iCountriesDistinctMorePtr(iCountryDistinctMax)

                    ReDim Preserve fCountriesDistinctShare(iCountryDistinctMax)
                End If

                iOldCountryDistinctCount = iCountryDistinctCount

                iPtr1 = Trie.i_GetTriePositionForString(sCountries(ii), sCountriesDistinct, iCountriesDistinctLessPtr,
                                  iCountriesDistinctMorePtr, iCountryDistinctCount, False)

                fCountriesDistinctShare(iPtr1) += 1 / iCountriesFound

            Next


        End If
    End Sub
    ''' <summary>
    ''' For every file matching sPattern in sFolder, finds the column whose header exactly equals
    ''' sHeading and reads each row's value from it. It then writes one tab-separated table with a
    ''' column per file, headed by the file paths. A file without that heading contributes an empty
    ''' column.
    ''' </summary>
    Public Sub ExtractCitationsFromAllFilesInFolder(ByRef sFolder As String, ByRef sPattern As String, ByRef sHeading As String,
                ByRef sSaveFile As String, ByRef frmSearch As Search)
        ' This is only the starting capacity in records per file. It doubles whenever any file
        ' reaches it.
        Const iMaxRecords As Integer = 20000

        Dim sFiles() As String = Directory.GetFiles(sFolder, sPattern)

        Dim iFile As Integer
        ' Data rows are stored from index 1, starting with room for iMaxRecords rows per file, and
        ' index 0 stays unused.
        Dim iCitations(,) As Integer = New Integer(UBound(sFiles), iMaxRecords) {}
        Dim iRecords(UBound(sFiles)) As Integer
        Dim srRead As StreamReader
        Dim sLine As String
        Dim sParts() As String
        Dim iCol As Integer
        Dim iRecord As Integer
        Dim i As Integer
        Dim iMaxRecordFound As Integer
        Dim srWrite As StreamWriter

        For iFile = 0 To UBound(sFiles)
            srRead = New StreamReader(sFiles(iFile))
            Try
            ' The form title shows the file being read, and DoEvents lets the window repaint
            ' during long reads.
            frmSearch.Text = sFiles(iFile)
            Application.DoEvents()

            sLine = srRead.ReadLine
            If sLine Is Nothing Then sLine = ""
            sParts = sLine.Split(vbTab)

            ' -1 marks a missing heading. The data rows of such a file are never read and its
            ' record count stays 0.
            iCol = -1
            For i = 0 To UBound(sParts)
                If sParts(i) = sHeading Then
                    iCol = i
                    Exit For
                End If
            Next

            If iCol >= 0 Then
                sLine = srRead.ReadLine
                Do While sLine IsNot Nothing
                    sParts = sLine.Split(vbTab)
                    ' Rows too short to reach the column are skipped without being counted, so
                    ' each file's values are packed from record 1.
                    If UBound(sParts) >= iCol Then
                        ' Only the second dimension is doubled, because ReDim Preserve can change
                        ' only the last one. The first bound stays at UBound(sFiles).
                        If iRecords(iFile) = UBound(iCitations, 2) Then ReDim Preserve iCitations(UBound(sFiles), UBound(iCitations, 2) * 2)
                        iRecords(iFile) += 1
                        iCitations(iFile, iRecords(iFile)) = Val(sParts(iCol))
                    End If
                    sLine = srRead.ReadLine
                Loop

            End If

            Finally
            srRead.Close()
            End Try
            ' The longest file decides how many data rows the output gets.
            If iRecords(iFile) > iMaxRecordFound Then iMaxRecordFound = iRecords(iFile)
        Next

        ' With no matching files the output holds only an empty header line.
        srWrite = New StreamWriter(sSaveFile)
        Try
        ' The first path is written without a leading tab so the headers line up with the data
        ' columns below.
        If UBound(sFiles) >= 0 Then srWrite.Write(sFiles(0))
        For iFile = 1 To UBound(sFiles)
            srWrite.Write(vbTab + sFiles(iFile))
        Next
        srWrite.WriteLine()
        ' Rows pair up by record number, with an empty cell where a file has run out. Example: if
        ' file A has 3 values and file B has 1, the rows are "a1<tab>b1", "a2<tab>" and "a3<tab>".
        For iRecord = 1 To iMaxRecordFound
            If iRecord <= iRecords(0) Then srWrite.Write(iCitations(0, iRecord))
            For iFile = 1 To UBound(sFiles)
                If iRecord <= iRecords(iFile) Then
                    srWrite.Write(vbTab & iCitations(iFile, iRecord))
                Else
                    srWrite.Write(vbTab)
                End If
            Next
            srWrite.WriteLine()
        Next

        Finally
        srWrite.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Blanks the link when it contains no "/" or when its lowercased extension names an image
    ''' type. An empty link is returned as it is.
    ''' </summary>
    Public Sub RemoveLinksThatAreNotCitationLinks(ByRef sCitationLink As String)
        Dim sExtension As String

        If sCitationLink = "" Then Exit Sub

        If sCitationLink.IndexOf("/") < 0 Then
            sCitationLink = ""
            Exit Sub
        End If

        sExtension = s_FileNameExtension(sCitationLink).ToLower
        If sExtension = "gif" OrElse sExtension = "jpg" OrElse sExtension = "tiff" OrElse
            sExtension = "png" OrElse sExtension = "jpeg" Then
            sCitationLink = ""
            Exit Sub
        End If

    End Sub
    ''' <summary>
    ''' Tries three pairs of start and end markers in turn, and the first non-empty section found is
    ''' used. It returns that section's absolute links joined with "|", or "" when none of the
    ''' markers frames a section.
    ''' </summary>
    Public Function s_ExtractBBCRelatedLinks(ByRef sHTML As String, ByRef sHTMLLowerC As String) As String

        '<div class="elsewhereH">Elsewhere on the web</div><div class="di">
        Dim sSegment As String
        Dim sLinkList As String

        sSegment = s_TextInMiddle(sHTML, "<div class=" + Chr(34) + "elsewhereH" + Chr(34) + ">", "<div class=" + Chr(34) + "di" + Chr(34) + ">")

        If sSegment = "" Then
            '<h2>RELATED INTERNET LINKS</h2><div class="di">
            sSegment = s_TextInMiddle(sHTML, "RELATED INTERNET LINKS", "The BBC is not responsible")
        End If

        If sSegment = "" Then
            '<b>Internet links:</b>
            sSegment = s_TextInMiddle(sHTML, "<b>Internet links:</b>", "The BBC is not responsible")
        End If

        If sSegment = "" Then Return ""

        ' A lowercase copy is passed so the link scan also matches upper-case attribute names.
        sLinkList = s_GetAllHrefLinksFromHtmlSegment(sSegment, sSegment.ToLower, "|")

        Return sLinkList

    End Function
    ''' <summary>
    ''' Scans the text for href=" attributes and keeps each quoted value that contains "://" after
    ''' its first character and is shorter than 2083 characters. Kept values are joined with
    ''' sSeparator. The result is Nothing when nothing qualifies, which VB's = operator treats as
    ''' equal to "".
    ''' </summary>
    Public Function s_GetAllHrefLinksFromHtmlSegment(ByRef sHTML As String, ByRef sHTMLLowerC As String, ByRef sSeparator As String) As String

        Dim iLinkStarts As Integer
        Dim iLinkEnds As Integer
        Dim sLinkAddress As String
        Dim sLinkAddresses As String
        Dim sT As String

        ' Text shorter than 21 characters is not scanned at all.
        If sHTML = "" OrElse sHTML.Length < 21 Then Return ""

        If sHTMLLowerC = "" Then
            ' Positions are searched in the lowercase copy when one is given, so HREF=" also
            ' matches. They are then used to cut from the original, which assumes both strings
            ' have the same length.
            iLinkStarts = sHTML.IndexOf("href=" + Chr(34))
        Else
            iLinkStarts = sHTMLLowerC.IndexOf("href=" + Chr(34))
        End If

        Do While iLinkStarts >= 0

            ' Moves past the six characters of href=" to the first character of the address.
            iLinkStarts += 6

            ' The scan stops when fewer than five characters remain after the attribute.
            If iLinkStarts > sHTML.Length - 5 Then Return sLinkAddresses

            If sHTMLLowerC = "" Then
                iLinkEnds = sHTML.IndexOf(Chr(34), iLinkStarts)
            Else
                iLinkEnds = sHTMLLowerC.IndexOf(Chr(34), iLinkStarts)
            End If

            ' With no closing quote there is no complete address, so the links gathered so far are
            ' returned.
            If iLinkEnds < 0 Then Return sLinkAddresses

            sLinkAddress = sHTML.Substring(iLinkStarts, iLinkEnds - iLinkStarts)

            ' A value that spans lines is dropped. Other whitespace is normalised and trimmed
            ' before the checks below.
            If Not sLinkAddress.IndexOf(vbCrLf) < 0 Then sLinkAddress = ""
            sLinkAddress = zPARSEURL.s_ConvertWhiteSpaceToSpace(sLinkAddress).Trim

            If sLinkAddress.IndexOf("://") > 0 AndAlso sLinkAddress.Length < 2083 Then  '//IE's maximum URL length
                If sLinkAddresses = "" Then
                    sLinkAddresses = sLinkAddress
                Else
                    sLinkAddresses += sSeparator + sLinkAddress
                End If
            End If

            If sHTMLLowerC = "" Then
                ' The next search starts just after the current href=", and the closing quote
                ' found above cannot itself begin another attribute.
                iLinkStarts = sHTML.IndexOf("href=" + Chr(34), iLinkStarts)
            Else
                iLinkStarts = sHTMLLowerC.IndexOf("href=" + Chr(34), iLinkStarts)
            End If

        Loop

        Return sLinkAddresses

    End Function

End Module
