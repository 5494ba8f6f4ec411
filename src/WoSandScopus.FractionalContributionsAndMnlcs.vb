' Turns tab-delimited Scopus exports into summary tables: per-author totals with fractional
' credit, per-country mean normalised log citation scores by field, R-ready rows with fractional
' country columns, and grouped summaries of the per-author tables. Each routine skips a header
' line, splits lines on tabs and multi-valued cells on "|", and files each value under the slot
' that Trie.i_GetTriePositionForString returns. Parallel arrays indexed by that slot therefore
' hold one entity's totals. The country path runs in a fixed order: the public routine walks year
' folders, the field routine adds into arrays it receives ByRef, and the save routine writes them
' once all input is read.
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports System.String
Imports System.Math

Partial Module WoSandScopus

    ''' <summary>
    ''' Builds one table row per distinct author ID from a Scopus file whose column positions are
    ''' passed in, and returns how many trie slots were filled, which is also the number of data
    ''' rows written.
    ''' </summary>
    Function i_ListAuthorsAndFractionalContributionsByAuthorIdFile(ByRef sInputScopusFile As String, ByVal bFirstAuthorsOnly As Boolean,
                                          ByVal iScopusIDCol As Int32, ByVal iAuthorIDCol As Int32, ByVal iAuthorFirstNameCol As Int32, ByVal iAuthorLastNameCol As Int32,
                                          ByVal iAuthorAffiliationNameCol As Int32, ByVal iAuthorAffiliationCountryCol As Int32,
                                          ByVal iScoreCol As Int32, ByVal iAdditionalAuthorsCol As Int32, ByVal iQueryCol As Int32) As Int32
        '---------------------------------------------------------------------------------
        'To be run on rows contsining only one address
        'Counts the fractional contributions of each site
        '---------------------------------------------------------------------------------
        '---------------------------------------------------------------------------------
        'Counts single author id articles and weighted scores
        '---------------------------------------------------------------------------------

        Dim iEstimatedMaxAuthors As Int32 = 200000 'just a guess and will expand automatically if necessary
        Dim iRowsInScopusFile As Int32
        Dim sSaveFile As String
        ' These arrays are parallel and indexed by trie slot: sAuthorID, iTploc and iTpSign are
        ' handed to the trie, and every other array keeps one author's values at the same slot.
        Dim sAuthorID(iEstimatedMaxAuthors) As String
        Dim iTploc(iEstimatedMaxAuthors) As Int32
        Dim iTpSign(iEstimatedMaxAuthors) As Int32
        Dim sFirstName(iEstimatedMaxAuthors) As String
        Dim sLastName(iEstimatedMaxAuthors) As String
        Dim sMainCountry(iEstimatedMaxAuthors) As String
        Dim sMainNames(iEstimatedMaxAuthors) As String
        Dim sScopusIDAndScore(iEstimatedMaxAuthors) As String
        Dim iScore(iEstimatedMaxAuthors) As Int32
        Dim iArticleCount(iEstimatedMaxAuthors) As Int32
        Dim fScoreSum(iEstimatedMaxAuthors) As Double
        Dim fFractionalArticles(iEstimatedMaxAuthors) As Double
        Dim iTrieLoc As Int32
        Dim iNextAvailable As Int32
        Dim iAuthorCount As Int32
        Dim i As Int32
        Dim iDotsToDotCom As Int32
        Dim bInSequence As Boolean
        Dim iMaxAuthors As Int32
        Dim iAdditionalAuthors As Int32
        Dim iInputScopusFile As StreamReader
        Dim sLineIn As String 'line of the Scopus file being read
        iInputScopusFile = New StreamReader(sInputScopusFile)
        ' The first line holds column headings and is discarded; an empty file leaves sLineIn as
        ' Nothing, so the loop never runs and only the heading row is written.
        sLineIn = iInputScopusFile.ReadLine 'read header line and disregard
        If sLineIn IsNot Nothing Then
            sLineIn = iInputScopusFile.ReadLine
        End If
        While sLineIn IsNot Nothing
            Dim sCurrentAuthorArray() As String = sLineIn.Split(vbTab)
            ' A row is used only if it reaches iScoreCol. Every other column index passed in must
            ' also fall within that row, or indexing fails.
            If UBound(sCurrentAuthorArray) >= iScoreCol Then
                ' ID, name, country and affiliation cells are parallel "|" lists: entry k of each
                ' belongs to the same author, so each list needs at least as many entries as the
                ' IDs processed.
                Dim sAuthorIdArray() As String = sCurrentAuthorArray(iAuthorIDCol).Split("|")

                If UBound(sAuthorIdArray) >= 0 Then
                    Dim sFirstNameArray() As String = sCurrentAuthorArray(iAuthorFirstNameCol).Split("|")
                    Dim sLastNameArray() As String = sCurrentAuthorArray(iAuthorLastNameCol).Split("|")
                    Dim sCountryArray() As String = sCurrentAuthorArray(iAuthorAffiliationCountryCol).Split("|")
                    Dim sAffiliationNameArray() As String = sCurrentAuthorArray(iAuthorAffiliationNameCol).Split("|")
                    ' Val yields 0 for text that does not start with a number, so such rows add a
                    ' score of 0 but still count as articles.
                    Dim iScopusScore As Int32 = Val(sCurrentAuthorArray(iScoreCol))
                    ' The divisor is the additional-authors value plus one, raised to the number
                    ' of listed IDs if that is larger. Example: a value of 4 with 3 IDs gives 5; a
                    ' negative column index with 3 IDs gives 3. Because Split returns at least one
                    ' element, the divisor is at least 1.
                    If iAdditionalAuthorsCol >= 0 Then
                        iAdditionalAuthors = Val(sCurrentAuthorArray(iAdditionalAuthorsCol)) + 1
                    Else
                        iAdditionalAuthors = 0
                    End If
                    If UBound(sAuthorIdArray) + 1 > iAdditionalAuthors Then
                        iAdditionalAuthors = UBound(sAuthorIdArray) + 1
                    End If
                    ' All arrays double together before any ID on this row is looked up, so a row
                    ' can never run past the end. Example: capacity 200000, 199998 slots used, 3
                    ' IDs on the row: 199998 >= 200000 - 2 - 1, so capacity becomes 400000.
                    If iAuthorCount >= iEstimatedMaxAuthors - UBound(sAuthorIdArray) - 1 Then
                        'expand tpArray By twice its current size
                        iEstimatedMaxAuthors = iEstimatedMaxAuthors * 2
                        ReDim Preserve sAuthorID(iEstimatedMaxAuthors)
                        ReDim Preserve iTploc(iEstimatedMaxAuthors)
                        ReDim Preserve iTpSign(iEstimatedMaxAuthors)
                        ReDim Preserve sMainCountry(iEstimatedMaxAuthors)
                        ReDim Preserve sMainNames(iEstimatedMaxAuthors)
                        ReDim Preserve sFirstName(iEstimatedMaxAuthors)
                        ReDim Preserve sLastName(iEstimatedMaxAuthors)
                        ReDim Preserve sScopusIDAndScore(iEstimatedMaxAuthors)
                        ReDim Preserve iScore(iEstimatedMaxAuthors)
                        ReDim Preserve iArticleCount(iEstimatedMaxAuthors)
                        ReDim Preserve fScoreSum(iEstimatedMaxAuthors)
                        ReDim Preserve fFractionalArticles(iEstimatedMaxAuthors)
                    End If

                    ' With bFirstAuthorsOnly only entry 0 is credited, but the divisor still
                    ' counts every author. Example: the first author of a four-author paper gets
                    ' 0.25 of a fractional article.
                    If bFirstAuthorsOnly AndAlso UBound(sAuthorIdArray) > 0 Then
                        iMaxAuthors = 0
                    Else
                        iMaxAuthors = UBound(sAuthorIdArray)
                    End If
                    For iAuthorOrder = 0 To iMaxAuthors
                        ' The returned slot is shared by every occurrence of the same ID string,
                        ' so totals from all rows for one author land in one place.
                        iTrieLoc = Trie.i_GetTriePositionForString(sAuthorIdArray(iAuthorOrder), sAuthorID, iTploc, iTpSign, iAuthorCount, False)
                        ' The first non-empty last name seen for an ID is kept; later spellings
                        ' are ignored.
                        If sLastName(iTrieLoc) = "" Then
                            sLastName(iTrieLoc) = s_ExtractAuthorLastName(sLastNameArray(iAuthorOrder), False)
                        End If
                        ' The longest first-name form seen wins, so a full name replaces an
                        ' initial such as "J." whichever row comes first.
                        If sFirstName(iTrieLoc) Is Nothing OrElse sFirstNameArray(iAuthorOrder).Length > sFirstName(iTrieLoc).Length Then
                            sFirstName(iTrieLoc) = sFirstNameArray(iAuthorOrder)
                        End If
                        ' An empty or "NA" country or affiliation is replaced by the next row's
                        ' value, so the first real value sticks.
                        If sMainCountry(iTrieLoc) = "" OrElse sMainCountry(iTrieLoc) = "NA" Then
                            sMainCountry(iTrieLoc) = sCountryArray(iAuthorOrder)
                        End If
                        If sMainNames(iTrieLoc) = "" OrElse sMainNames(iTrieLoc) = "NA" Then
                            sMainNames(iTrieLoc) = sAffiliationNameArray(iAuthorOrder)
                        End If
                        ' Plain totals count each article once, while the fractional totals weight
                        ' it by 1/divisor. Example: score 3 on a five-author paper adds 3 and 1 to
                        ' the plain totals, and 0.6 and 0.2 to the fractional ones.
                        iScore(iTrieLoc) += iScopusScore
                        iArticleCount(iTrieLoc) += 1
                        fScoreSum(iTrieLoc) += iScopusScore / iAdditionalAuthors
                        fFractionalArticles(iTrieLoc) += 1 / iAdditionalAuthors
                        ' The audit trail is "score/divisor/id" items joined by "|", with the
                        ' "SCOPUS_ID:" prefix removed from the ID.
                        If sScopusIDAndScore(iTrieLoc) = "" Then
                            sScopusIDAndScore(iTrieLoc) = CStr(iScopusScore) & "/" & CStr(iAdditionalAuthors) & "/" & sCurrentAuthorArray(iScopusIDCol).Replace("SCOPUS_ID:", "")
                        Else
                            sScopusIDAndScore(iTrieLoc) &= "|" & CStr(iScopusScore) & "/" & CStr(iAdditionalAuthors) & "/" & sCurrentAuthorArray(iScopusIDCol).Replace("SCOPUS_ID:", "")
                        End If
                    Next

                End If
            End If
            sLineIn = iInputScopusFile.ReadLine
        End While
        iInputScopusFile.Close()
        ' The output ending depends on the mode, so both modes can run on the same input without
        ' overwriting each other.
        If bFirstAuthorsOnly = True Then
            sSaveFile = "FirstAuthorStats.txt"
        Else
            sSaveFile = "AuthorStats.txt"
        End If
        Dim iStatsFile As StreamWriter = New StreamWriter(modSiteNameExtractionAndSiteADMs.s_FilenameNewEnding(sInputScopusFile, sSaveFile))
        iStatsFile.WriteLine("Author ID" & vbTab & "Last name" & vbTab & "First name" & vbTab & "Affiliation" &
                             vbTab & "Country" & vbTab & "Average score" & vbTab & "Articles" & vbTab &
                             "Average score (fractional)" & vbTab & "Fractional articles" & vbTab &
                             "Score/Authors/ScopusId|...")
        ' Slots run from 1 to iAuthorCount. Average score is iScore/iArticleCount, while the
        ' fractional average is fScoreSum/fFractionalArticles, a mean weighted by 1/divisor.
        ' Example: score 3 alone plus score 1 with three co-authors gives 2.000 plain but
        ' 3.25/1.25 = 2.600 fractional.
        For iNextAvailable = 1 To iAuthorCount
            iStatsFile.WriteLine(sAuthorID(iNextAvailable) & vbTab & sLastName(iNextAvailable) & vbTab & sFirstName(iNextAvailable) & vbTab &
                                 sMainNames(iNextAvailable) & vbTab & sMainCountry(iNextAvailable) & vbTab &
                                 Format(iScore(iNextAvailable) / iArticleCount(iNextAvailable), "0.000") & vbTab & CStr(iArticleCount(iNextAvailable)) &
                                  vbTab & Format(fScoreSum(iNextAvailable) / fFractionalArticles(iNextAvailable), "0.000") & vbTab &
                                  Format(fFractionalArticles(iNextAvailable), "0.000000") & vbTab &
                                 sScopusIDAndScore(iNextAvailable))
        Next
        iStatsFile.Close()
        Return iAuthorCount
    End Function

    ''' <summary>
    ''' Computes each country's mean normalised log citation score per narrow field for a span of
    ''' years, pooling all years into the same totals, then saves one table to sSaveFile.
    ''' </summary>
    Sub ScopusApiCalculateCountryMnlcs(ByRef sScopusApiFolder As String, ByVal iFirstYear As Int32, ByVal iLastYear As Int32,
                                        ByRef sSaveFile As String, ByRef frmSearch As Search)
        ' Country slots are fixed at 400 and are not enlarged here, so the inputs must hold fewer
        ' distinct countries than that.
        Dim iEstimatedMaxCountries As Int32 = 400
        ' The value i_NarrowFieldCodeOrder returns for -1 is used as the highest field column;
        ' column 0 is left free for the "All" totals filled in by the save routine.
        Dim iMaxFields As Int32 = i_NarrowFieldCodeOrder(-1)
        Dim iFieldOrderId(iMaxFields) As Int32
        Dim sCountry(iEstimatedMaxCountries) As String
        Dim iCountryLessPtr(iEstimatedMaxCountries) As Int32
        Dim iCountryMorePtr(iEstimatedMaxCountries) As Int32
        Dim iCountryCount As Int32
        Dim fCountryFreq(iEstimatedMaxCountries, iMaxFields) As Double
        Dim fCountryNlcsSum(iEstimatedMaxCountries, iMaxFields) As Double
        ' Field averages are indexed directly by field code, so codes must lie in 0 to 3616.
        Dim fFieldAverageLog(3616) As Double
        Dim sYearDirs() As String
        Dim sFieldDirs() As String
        Dim sFieldFiles() As String
        Dim iCurrentYear As Int32
        Dim iCurrentField As Int32
        Dim iFieldFileCount As Int32
        Dim iFieldOrder As Int32
        ' Nothing is reset between years, so a country's totals for a field add up across every
        ' year in the range.
        For iYear = iFirstYear To iLastYear
            ' Only the first folder whose name is the year followed by " in " is used, and the
            ' year must have one, or sYearDirs(0) fails.
            sYearDirs = Directory.GetDirectories(sScopusApiFolder, CStr(iYear) & " in *")
            ' This fills fFieldAverageLog for the year before any field file is scored, because
            ' each score is divided by its field's value.
            ReadFieldAverageLogCitations(sYearDirs(0) & "\publicationNlcsAll_fields.txt", fFieldAverageLog)
            sFieldDirs = Directory.GetDirectories(sYearDirs(0), "*")
            ' Field files are taken from the first subdirectory only, and are selected by the
            ' shared Scopus API name pattern.
            sFieldFiles = Directory.GetFiles(sFieldDirs(0), sgScopusApiFilenamePattern)
            For iSubFile = 0 To UBound(sFieldFiles)
                ' Despite its name, iCurrentYear holds the number formed by the first four
                ' characters of the file name, which is used as the field code.
                iCurrentYear = Val(s_FileNameOfFile(sFieldFiles(iSubFile)).Substring(0, 4))
                iCurrentField = i_NarrowFieldCodeOrder(iCurrentYear)
                ' iFieldOrderId maps each column back to its field code so the save routine can
                ' label columns; a later file with the same column overwrites the code.
                iFieldOrderId(iCurrentField) = iCurrentYear
                ScopusApiCalculateCountryMnlcsField(sFieldFiles(iSubFile), iCurrentField, fFieldAverageLog(iCurrentYear),
                                                        sCountry, iCountryLessPtr, iCountryMorePtr, iCountryCount,
                                                        fCountryFreq, fCountryNlcsSum)
                LookBusyDoingArray(iSubFile, sFieldFiles, frmSearch)
            Next
        Next
        ' Saving runs once, after every year and field has been added in.
        ScopusApiSaveCountryMnlcsField(sCountry, iCountryCount, iFieldOrderId, iMaxFields, fCountryFreq, fCountryNlcsSum, sSaveFile)
    End Sub

    ''' <summary>
    ''' Writes three blocks (mean score, score sums, fractional articles), each with a column per
    ''' field that has data and an "All" column, one row per country. It writes into column 0 of the
    ''' caller's arrays.
    ''' </summary>
    Private Sub ScopusApiSaveCountryMnlcsField(ByRef sCountry() As String, ByVal iCountryCount As Int32,
                                               ByRef iFieldOrderId() As Int32, ByVal iFieldsMax As Int32,
                                               ByRef fCountryFreq(,) As Double, ByRef fCountryNlcsSum(,) As Double,
                                               ByRef sSaveFile As String)
        Dim i As Int32
        Dim j As Int32
        Dim bFieldPresentAtSite(iFieldsMax) As Boolean
        Dim oFile As StreamWriter
        ' A field is shown only if at least one country has a positive fractional count in it; the
        ' inner loop stops at the first such country.
        For j = 1 To iFieldsMax
            For i = 1 To iCountryCount
                If fCountryFreq(i, j) > 0 Then
                    bFieldPresentAtSite(j) = True
                    Exit For
                End If
            Next i
        Next j
        oFile = New StreamWriter(sSaveFile)
        oFile.Write("Country")
        For j = 1 To iFieldsMax
            If bFieldPresentAtSite(j) = True Then
                ' The first heading row names fields through s_ScopusCategoryName; the block
                ' heading rows below repeat the numeric field codes instead.
                oFile.Write(vbTab & s_ScopusCategoryName(iFieldOrderId(j)))
            End If
        Next j
        oFile.WriteLine(vbTab & "All")
        oFile.Write("MNLCS")
        For j = 1 To iFieldsMax
            If bFieldPresentAtSite(j) = True Then
                oFile.Write(vbTab & iFieldOrderId(j))
            End If
        Next j
        oFile.WriteLine(vbTab & "All")
        ' The "All" totals in column 0 are built here, adding only fields whose score sum is
        ' positive. Example: a field with 2.0 articles but only uncited papers has a sum of 0,
        ' prints "0" and adds nothing to All, neither sum nor count.
        For i = 1 To iCountryCount
            oFile.Write(sCountry(i))
            For j = 1 To iFieldsMax
                If bFieldPresentAtSite(j) = True Then
                    If fCountryNlcsSum(i, j) > 0 Then
                        fCountryNlcsSum(i, 0) += fCountryNlcsSum(i, j)
                        fCountryFreq(i, 0) += fCountryFreq(i, j)
                        oFile.Write(vbTab & Format(fCountryNlcsSum(i, j) / fCountryFreq(i, j), "0.000000"))
                    Else
                        oFile.Write(vbTab & "0")
                    End If
                End If
            Next j
            ' A country with no positive field sum prints "0" here instead of dividing by a zero
            ' count.
            If fCountryNlcsSum(i, 0) > 0 Then
                oFile.WriteLine(vbTab & Format(fCountryNlcsSum(i, 0) / fCountryFreq(i, 0), "0.000000"))
            Else
                oFile.WriteLine(vbTab & "0")
            End If
        Next i
        oFile.WriteLine()
        ' This block and the last one read column 0 as filled by the mean-score block, so the
        ' blocks must stay in this order.
        oFile.Write("NLCS sum")
        For j = 1 To iFieldsMax
            If bFieldPresentAtSite(j) = True Then
                oFile.Write(vbTab & iFieldOrderId(j))
            End If
        Next j
        oFile.WriteLine(vbTab & "All")
        For i = 1 To iCountryCount
            oFile.Write(sCountry(i))
            For j = 1 To iFieldsMax
                If bFieldPresentAtSite(j) = True Then
                    If fCountryNlcsSum(i, j) > 0 Then
                        oFile.Write(vbTab & Format(fCountryNlcsSum(i, j), "0.000"))
                    Else
                        oFile.Write(vbTab & "0")
                    End If
                End If
            Next j
            oFile.WriteLine(vbTab & Format(fCountryNlcsSum(i, 0), "0.000"))
        Next i
        oFile.WriteLine()
        ' The "All" fractional count excludes fields whose score sum was 0, so it can be lower
        ' than the row's field counts added up.
        oFile.Write("Articles (frac)")
        For j = 1 To iFieldsMax
            If bFieldPresentAtSite(j) = True Then
                oFile.Write(vbTab & iFieldOrderId(j))
            End If
        Next j
        oFile.WriteLine(vbTab & "All")
        For i = 1 To iCountryCount
            oFile.Write(sCountry(i))
            For j = 1 To iFieldsMax
                If bFieldPresentAtSite(j) = True Then
                    If fCountryFreq(i, j) > 0 Then
                        oFile.Write(vbTab & Format(fCountryFreq(i, j), "0.000000"))
                    Else
                        oFile.Write(vbTab & "0")
                    End If
                End If
            Next j
            oFile.WriteLine(vbTab & Format(fCountryFreq(i, 0), "0.000"))
        Next i
        oFile.Close()
    End Sub

    ''' <summary>
    ''' Adds one field file's articles into the shared country arrays at column iFieldOrder,
    ''' splitting each article's credit evenly across its country entries.
    ''' </summary>
    Private Sub ScopusApiCalculateCountryMnlcsField(ByRef sFieldFile As String, ByVal iFieldOrder As Int32, _
                                                    ByVal fFieldAverageLog As Double, _
                                                        ByRef sCountry() As String, ByRef iCountryLessPtr() As Int32, _
                                                        ByRef iCountryMorePtr() As Int32, ByRef iCountryCount As Int32, _
                                                        ByRef fCountryFreq(,) As Double, ByRef fCountryNlcsSum(,) As Double)
        Dim iInputFile As New StreamReader(sFieldFile)
        Dim sLineIn As String
        Dim sCols() As String
        Dim sFirstPartCountries() As String
        Dim iCountryFoundPtr As Int32
        Dim fNlcsSharedPerCountry As Double
        Dim fScore As Double
        Dim i As Int32
        Dim j As Int32
        sLineIn = iInputFile.ReadLine
        If Not sLineIn Is Nothing Then
            sLineIn = iInputFile.ReadLine 'skipping heading line
        End If
        Do Until sLineIn Is Nothing
            sCols = sLineIn.Split(vbTab)
            ' Rows too short to reach the cited-by column are skipped.
            If UBound(sCols) >= igScopusApiCitedByCol Then
                ' The score is ln(cited-by + 1) divided by the field's average log value. Example:
                ' 9 citations give ln 10 ≈ 2.3026, and with a field value of 1.1513 the score is
                ' 2.0. Uncited papers score 0.
                fScore = Log(Val(sCols(igScopusApiCitedByCol)) + 1) / fFieldAverageLog
                sFirstPartCountries = sCols(igScopusApiCountryCol).Split("|")
                ' Each country entry gets 1/n of the article. Repeated entries hit the same trie
                ' slot, so "UK|UK|France" gives the UK 2/3 of the count and of the score.
                fNlcsSharedPerCountry = 1 / (UBound(sFirstPartCountries) + 1)
                For i = 0 To UBound(sFirstPartCountries)
                    j = Trie.i_GetTriePositionForString(sFirstPartCountries(i), sCountry, iCountryLessPtr, iCountryMorePtr, iCountryCount, False)
                    fCountryFreq(j, iFieldOrder) += fNlcsSharedPerCountry
                    fCountryNlcsSum(j, iFieldOrder) += fNlcsSharedPerCountry * fScore
                Next i
            End If
            sLineIn = iInputFile.ReadLine
        Loop
        iInputFile.Close()
    End Sub


    ''' <summary>
    ''' Converts every file in sFolder that matches the Scopus API pattern, writing each result
    ''' under the input name with the " R.txt" ending.
    ''' </summary>
    Public Sub ScopusApiConvertToRInputAllFiles(ByRef sFolder As String, ByVal fMinFracCount As Double, ByRef frmSearch As Search)
        Dim sFiles() As String = Directory.GetFiles(sFolder, sgScopusApiFilenamePattern)

        For i As Int32 = 0 To UBound(sFiles)
            ScopusApiConvertToRInput_File(sFiles(i), fMinFracCount, modSiteNameExtractionAndSiteADMs.s_FilenameNewEnding(sFiles(i), " R.txt"))
            LookBusyDoingArray(i, sFiles, frmSearch)
        Next i

    End Sub
    ''' <summary>
    ''' Writes one row per article, with score, NLCS, citation, log-author and year columns, then
    ''' one fractional column per country whose total reaches fMinFracCount, and a final "Other"
    ''' column for the rest.
    ''' </summary>
    Private Sub ScopusApiConvertToRInput_File(ByRef sScopusTaraFile As String, ByVal fMinFracCount As Double,
                                            ByRef sSaveFile As String)
        Dim iRowsIn As Int32 = modBasicFileOperations.i_CountLinesInFile(sScopusTaraFile, False)
        ' Files with fewer than three lines produce no output file at all.
        If iRowsIn < 3 Then
            'asuming tab-delimited
            Return
        End If
        ' Input columns are fixed by number: 10 year, 13, 18, 20 and 76.
        Dim iScoreCol As Int32 = 13 'modTaraExtraction.igTaraScoreCol
        Dim igCountryListCol As Int32 = 18 'modTaraExtraction.igCountryList
        Dim igCountriesCiteThisArticle As Int32 = 20 'modTaraExtraction.igCountriesCiteThisArticle
        Dim igUniqueIdentifierCol As Int32 = 76 'modTaraExtraction.igUniqueId
        Dim igYearCol As Int32 = 10
        Dim iRecordCount As Int32
        ' Arrays are sized by the line count and records are stored from index 1, so the header
        ' line leaves one spare slot.
        Dim iScore(iRowsIn) As Int32
        Dim iCitedBy(iRowsIn) As Int32
        Dim iYear(iRowsIn) As Int32
        Dim iNumberOfAuthors(iRowsIn) As Int32
        Dim fNlcs(iRowsIn) As Double
        Dim sCountries(iRowsIn) As String

        Dim iInputFile As StreamReader = New StreamReader(sScopusTaraFile)
        Dim sLineIn As String
        sLineIn = iInputFile.ReadLine
        If Not sLineIn Is Nothing Then
            sLineIn = iInputFile.ReadLine 'skipping column headings
        End If
        While Not (sLineIn Is Nothing)
            Dim sColsIn() As String = sLineIn.Split(vbTab)
            ' Only rows reaching column 76 are kept, and only they advance iRecordCount.
            If UBound(sColsIn) >= igUniqueIdentifierCol Then
                iRecordCount = iRecordCount + 1
                iScore(iRecordCount) = Val(sColsIn(iScoreCol))
                ' Each array takes exactly the column named on its line. The output writes them in
                ' the order iCitedBy, fNlcs, iScore under the headings "Score", "NLCS",
                ' "Citations".
                iCitedBy(iRecordCount) = Val(sColsIn(igUniqueIdentifierCol))
                fNlcs(iRecordCount) = Val(sColsIn(igCountryListCol))
                sCountries(iRecordCount) = sColsIn(igCountriesCiteThisArticle)
                ' CInt throws on a year cell that is not numeric, unlike Val on the other columns.
                iYear(iRecordCount) = CInt(sColsIn(igYearCol))
            End If
            sLineIn = iInputFile.ReadLine
        End While
        iInputFile.Close()

        'read countries to trie
        Dim iMaxCountries As Int32 = 250
        Dim sCountryArray(iMaxCountries) As String
        Dim sArrayOfCountries() As String
        Dim iTploc(iMaxCountries) As Int32
        Dim iTpSign(iMaxCountries) As Int32
        Dim iTrieNextAvailable As Int32
        Dim iCountryCount(iMaxCountries) As Int32
        Dim iTriePos As Int32
        Dim iIndividualCountry As Int32
        Dim fFractionalArticles(iRecordCount, iMaxCountries) As Double
        Dim fSumOfFractionsInteresting(iMaxCountries) As Double
        Dim iOutputFile As StreamWriter
        Dim fSumOfFractionsOther() As Double

        For i As Int32 = 1 To iRecordCount
            ' Records with an empty country cell keep iNumberOfAuthors at 0, so they are left out
            ' of the output.
            If sCountries(i) <> "" Then
                sArrayOfCountries = sCountries(i).Split("|")
                iNumberOfAuthors(i) = UBound(sArrayOfCountries) + 1
                For iIndividualCountry = 0 To UBound(sArrayOfCountries)
                    ' Empty entries inside a list become "NA" so they share one slot; it is
                    ' renamed "None" only when written.
                    If sArrayOfCountries(iIndividualCountry) = "" Then
                        sArrayOfCountries(iIndividualCountry) = "NA"
                    End If
                    iTriePos = Trie.i_GetTriePositionForString(sArrayOfCountries(iIndividualCountry), sCountryArray, iTploc, iTpSign, iTrieNextAvailable, False)
                    iCountryCount(iTriePos) += 1
                    ' Example: "UK||US" has three entries, so each of UK, NA and US gets 1/3, and
                    ' LogAuthors is ln 3 ≈ 1.098612.
                    fFractionalArticles(i, iTriePos) += 1 / (UBound(sArrayOfCountries) + 1)
                    fSumOfFractionsInteresting(iTriePos) += 1 / (UBound(sArrayOfCountries) + 1)
                Next iIndividualCountry
            End If
        Next i
        'Save
        iOutputFile = New StreamWriter(sSaveFile)
        ReDim fSumOfFractionsOther(iTrieNextAvailable)
        iOutputFile.Write("Score" & vbTab & "NLCS" & vbTab & "Citations" & vbTab & "LogAuthors" & vbTab & "Year")
        For i = 1 To iTrieNextAvailable
            ' The rename happens after counting, so the data is unchanged and only the column
            ' label differs.
            If sCountryArray(i) = "NA" Then
                sCountryArray(i) = "None"
            End If
            ' The heading uses the same threshold test as the row loop, which keeps country
            ' columns aligned with their values; spaces become underscores to give R-friendly
            ' names.
            If fSumOfFractionsInteresting(i) >= fMinFracCount Then
                iOutputFile.Write(vbTab & sCountryArray(i).Replace(" ", "_"))
            End If
        Next i
        iOutputFile.WriteLine(vbTab & "Other")
        For iRecord As Int32 = 1 To iRecordCount
            If iNumberOfAuthors(iRecord) > 0 Then
                Dim fNlcsOther As Double = 0
                iOutputFile.Write(CStr(iCitedBy(iRecord)) & vbTab & Format(fNlcs(iRecord), "0.000000") &
                                  vbTab & CStr(iScore(iRecord)) & vbTab & Format(Math.Log(iNumberOfAuthors(iRecord)), "0.000000") &
                                  vbTab & CStr(iYear(iRecord)))
                ' Countries below the threshold get no column; their fractions for this record are
                ' added into fNlcsOther, so each written row's country columns plus Other still
                ' sum to 1.
                For i = 1 To iTrieNextAvailable
                    If fSumOfFractionsInteresting(i) >= fMinFracCount Then
                        If fFractionalArticles(iRecord, i) > 0 Then
                            iOutputFile.Write(vbTab & Format(fFractionalArticles(iRecord, i), "0.000000"))
                        Else
                            iOutputFile.Write(vbTab & "0")
                        End If
                    Else
                        fNlcsOther += fFractionalArticles(iRecord, i)
                    End If
                Next i
                If fNlcsOther > 0 Then
                    iOutputFile.WriteLine(vbTab & Format(fNlcsOther, "0.000000"))
                Else
                    iOutputFile.WriteLine(vbTab & "0")
                End If
            End If
        Next iRecord
        iOutputFile.Close()
    End Sub
    ''' <summary>
    ''' Summarises every file in sFolder whose name ends with "Stats.txt", writing each summary
    ''' under the input name with the "ByCountryLastName.txt" ending.
    ''' </summary>
    Public Sub ListAuthorsAndFractionalContributionsByAuthorIdAverages(ByRef sFolder As String, ByRef frmSearch As Search)
        Dim sFiles() As String = Directory.GetFiles(sFolder, "*Stats.txt")
        For i As Int32 = 0 To UBound(sFiles)
            ListAuthorsAndFractionalContributionsByAuthorIdAverages_File(sFiles(i))
            LookBusyDoingArray(i, sFiles, frmSearch)
        Next i
    End Sub

    ''' <summary>
    ''' Column numbers are zero-based. In the table written by
    ''' i_ListAuthorsAndFractionalContributionsByAuthorIdFile, column 1 is the last name and column
    ''' 4 the country, which is why the blocks below are headed "Country" and "Last name".
    ''' </summary>
    Private Sub ListAuthorsAndFractionalContributionsByAuthorIdAverages_File(ByRef sFile As String)
        Const iAuthorIdCol As Int32 = 1
        Const iLastNameCol As Int32 = 4
        Const iAverageScoreCol As Int32 = 5
        Const iArticleCountCol As Int32 = 6
        Const iFractionalAverageScoreCol As Int32 = 7
        Const iFractionalArticleCol As Int32 = 8
        Dim iRows As Int32 = modBasicFileOperations.i_CountLinesInFile(sFile, False)
        ' Files with only a heading line, or none, are skipped.
        If iRows < 2 Then Exit Sub
        Dim sAuthorId(iRows) As String
        Dim sLastName(iRows) As String
        Dim fFractionalScore(iRows) As Double
        Dim fAverageScore(iRows) As Double
        Dim fFractionalCount(iRows) As Double
        Dim iArticleCount(iRows) As Int32
        Dim sLineIn As String
        Dim iInputFile As StreamReader = New StreamReader(sFile)
        sLineIn = iInputFile.ReadLine
        If sLineIn IsNot Nothing Then
            sLineIn = iInputFile.ReadLine
        End If
        Dim iRowsInSavedSample As Int32
        Do Until sLineIn Is Nothing
            Dim sCols() As String = sLineIn.Split(vbTab)
            ' Rows need at least nine columns to reach the fractional article count.
            If UBound(sCols) >= iFractionalArticleCol Then
                iRowsInSavedSample = iRowsInSavedSample + 1
                sAuthorId(iRowsInSavedSample) = sCols(iAuthorIdCol)
                sLastName(iRowsInSavedSample) = sCols(iLastNameCol)
                fAverageScore(iRowsInSavedSample) = Val(sCols(iAverageScoreCol))
                iArticleCount(iRowsInSavedSample) = Val(sCols(iArticleCountCol))
                fFractionalScore(iRowsInSavedSample) = Val(sCols(iFractionalAverageScoreCol))
                fFractionalCount(iRowsInSavedSample) = Val(sCols(iFractionalArticleCol))
                ' A zero fractional count stops for the user by showing the offending line,
                ' because such a row adds no weight to the fractional figures.
                If fFractionalCount(iRowsInSavedSample) = 0 Then
                    MsgBox(sLineIn)
                End If
            End If
            sLineIn = iInputFile.ReadLine
        Loop
        iInputFile.Close()
        Dim iSortFromHere As Int32
        Dim iSortedValueOrder(iRowsInSavedSample) As Int32
        Dim j As Int32
        Dim fBottom As Double
        Dim fBelow95Mean As Double
        Dim fAbove95Mean As Double
        Dim fTop As Double
        Dim fBottomWeighted As Double
        Dim fBottomWeightedPossible As Double
        Dim fTopWeighted As Double
        Dim fTopWeightedPossible As Double
        Dim iArticles As Int32
        Dim fFractionalArticles As Double
        ' iRows is reused here as a loop index; from this point it no longer holds the line count.
        For iRows = 1 To iRowsInSavedSample
            iSortedValueOrder(iRows) = iRows
        Next iRows
        ' The grouping below depends on this call leaving rows with equal keys next to each other
        ' in index order.
        Call QuickSortStringsViaIndex(sLastName, iSortedValueOrder, 1, iRowsInSavedSample)
        Dim iFile As StreamWriter = New StreamWriter(modSiteNameExtractionAndSiteADMs.s_FilenameNewEnding(sFile, "ByCountryLastName.txt"))
        iSortFromHere = 1
        iFile.WriteLine("Country" & vbTab & "Average score" & vbTab & "L95" & vbTab & "U95" & vbTab & "Articles" &
                            vbTab & "Average score (frac)" & vbTab & "L95" & vbTab & "U95" & vbTab & "Articles (frac)" &
                            vbTab & "Authors")
        For iRows = 1 To iRowsInSavedSample
            ' A group ends at the last row or where the next key differs; OrElse stops iRows + 1
            ' being read past the end on the last row. Example: sorted rows 5 to 8 sharing a key
            ' form one group with Authors = 4.
            If iRows = iRowsInSavedSample OrElse sLastName(iSortedValueOrder(iRows)) <> sLastName(iSortedValueOrder(iRows + 1)) Then
                Call ConfidenceInterval(fAverageScore, iSortedValueOrder, iSortFromHere, iRows, fBottom, fBelow95Mean, fAbove95Mean, fTop)
                Call ConfidenceIntervalWeightedPossible(fFractionalScore, fFractionalCount, iSortedValueOrder, iSortFromHere, iRows,
                                                        fBottomWeighted, fBottomWeightedPossible, fTopWeighted, fTopWeightedPossible)
                ' Article counts are summed over the group through the sorted index, so they match
                ' the rows the interval routines saw.
                iArticles = i_SumIndexed(iArticleCount, iSortedValueOrder, iSortFromHere, iRows)
                fFractionalArticles = f_SumIndexed(fFractionalCount, iSortedValueOrder, iSortFromHere, iRows)
                If fFractionalArticles = 0 Then
                    fFractionalArticles = f_SumIndexed(fFractionalCount, iSortedValueOrder, iSortFromHere, iRows)
                End If
                iFile.WriteLine(sLastName(iSortedValueOrder(iRows)) & vbTab & Format(fBottom, "0.000000") & vbTab & Format(fAbove95Mean, "0.000000") &
                                vbTab & Format(fTop, "0.000000") & vbTab & CStr(iArticles) &
                                vbTab & Format(fBottomWeighted, "0.000000") & vbTab & Format(fTopWeighted, "0.000000") &
                                vbTab & Format(fTopWeightedPossible, "0.000000") &
                                vbTab & Format(fFractionalArticles, "0.000000") & vbTab & CStr(iRows - iSortFromHere + 1))
                ' The next group starts right after this one.
                iSortFromHere = iRows + 1
            End If
        Next iRows
        iFile.WriteLine()
        ' The index is reset because the first sort left it in key order, and the second sort must
        ' start again from the original row order.
        For iRows = 1 To iRowsInSavedSample
            iSortedValueOrder(iRows) = iRows
        Next iRows
        Call QuickSortStringsViaIndex(sAuthorId, iSortedValueOrder, 1, iRowsInSavedSample)
        iSortFromHere = 1
        iFile.WriteLine("Last name" & vbTab & "Average score" & vbTab & "L95" & vbTab & "U95" & vbTab & "Articles" &
                        vbTab & "Average score (frac)" & vbTab & "L95" & vbTab & "U95" & vbTab & "Articles (frac)" &
                        vbTab & "Authors")
        For iRows = 1 To iRowsInSavedSample
            ' Same grouping as above, now on column 1 of the input.
            If iRows = iRowsInSavedSample OrElse sAuthorId(iSortedValueOrder(iRows)) <> sAuthorId(iSortedValueOrder(iRows + 1)) Then
                Call ConfidenceInterval(fAverageScore, iSortedValueOrder, iSortFromHere, iRows, fBottom, fBelow95Mean, fAbove95Mean, fTop)
                Call ConfidenceIntervalWeightedPossible(fFractionalScore, fFractionalCount, iSortedValueOrder, iSortFromHere, iRows,
                                                        fBottomWeighted, fBottomWeightedPossible, fTopWeighted, fTopWeightedPossible)
                iArticles = i_SumIndexed(iArticleCount, iSortedValueOrder, iSortFromHere, iRows)
                fFractionalArticles = f_SumIndexed(fFractionalCount, iSortedValueOrder, iSortFromHere, iRows)
                iFile.WriteLine(sAuthorId(iSortedValueOrder(iRows)) & vbTab & Format(fBottom, "0.000000") & vbTab & Format(fAbove95Mean, "0.000000") &
                                vbTab & Format(fTop, "0.000000") & vbTab & CStr(iArticles) &
                                vbTab & Format(fBottomWeighted, "0.000000") & vbTab & Format(fTopWeighted, "0.000000") &
                                vbTab & Format(fTopWeightedPossible, "0.000000") &
                                vbTab & Format(fFractionalArticles, "0.000000") & vbTab & CStr(iRows - iSortFromHere + 1))
                iSortFromHere = iRows + 1
            End If
        Next iRows
        iFile.Close()
    End Sub


End Module
