' Post-processes tab-separated Scopus result files in three ways: tallying articles per query by
' the status of their affiliation ids, matching a PI name to one author entry and a correspondence
' email, and drawing per-journal article samples by broad field across years. Every routine
' streams its file line by line, treats the first line as a header, and splits rows on tabs at
' column indexes that are passed in or named igScopusApi.... Affiliation ids and journal names are
' mapped to integer positions by Trie.i_GetTriePositionForString over parallel arrays (string,
' less pointer, more pointer, plus per-entry data), which callers grow by doubling when the count
' reaches capacity. ReadGaleSubscriberStatus must fill the status array before
' ConsolidateScopusResultsFileBySubscriberStatus reads it. Journal sampling makes a counting pass
' over every file before a second pass writes each file's sample, using the same eligibility test.
Partial Module WoSandScopus

    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    'CONSOLIDATE SCOPUS RESULTS BY SUBSCRIBER STATUS
    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Sub ConsolidateScopusResultsFileBySubscriberStatus(ByRef sScopusFile As String, _
                                                               ByVal iMinYear As Integer, _
                                                               ByRef sUniId() As String, _
                                                               ByRef iUniIdLessPtr() As Integer, _
                                                               ByRef iUniIdMorePtr() As Integer, _
                                                               ByRef iUniIdCount As Integer, _
                                                               ByRef iUniIdGaleStatus() As Integer, _
                                                               ByRef sSaveFile As String)

        ' Writes one row for each run of consecutive input lines that share a query, counting
        ' articles that have affiliation ids and classifying each article by the values
        ' ReadGaleSubscriberStatus stored for those ids. The trie arrays and iUniIdGaleStatus must
        ' already be filled. A row is flushed whenever the query text changes, so lines for the
        ' same query that are not adjacent produce separate output rows.
        Dim sFileLineArray() As String
        Dim sQueryTemp As String
        Dim iCitationsTemp As Integer
        Dim iSubscriberAnyTemp As Integer
        Dim iSubscriberAllTemp As Integer
        Dim iNot1SubscriberTemp As Integer
        Dim iPos As Integer
        Dim iScopusAffUniIdCount As Integer

        ' The flag names do not match their use below: bAllScopusAffAreSubscribers becomes True
        ' when any id is missing from the trie, bAnyScopusAffAreKnownNonSubscribers becomes True
        ' when any found id has a status of zero or more, and bAnyScopusAffAreSubscribers stays
        ' True only if no found id has a negative status.
        Dim bAllScopusAffAreSubscribers As Boolean
        Dim bAnyScopusAffAreSubscribers As Boolean
        Dim bAnyScopusAffAreKnownNonSubscribers As Boolean
        Dim bPubIsInMinYear As Boolean

        Dim objInStream As System.IO.StreamReader
        Dim objOutStream As System.IO.StreamWriter
        Dim sLine As String
        Dim sScopusAffUniIdArray() As String

        'Initialise string variables
        sQueryTemp = ""

        'Initialise integer variables
        iCitationsTemp = 0
        iSubscriberAnyTemp = 0
        iSubscriberAllTemp = 0
        iNot1SubscriberTemp = 0

        objInStream = New System.IO.StreamReader(sScopusFile)
        objOutStream = New System.IO.StreamWriter(sSaveFile)

        ' The input header is discarded and the output header is written in its place. An empty
        ' input leaves an empty output file.
        sLine = objInStream.ReadLine
        If Not sLine Is Nothing Then
            objOutStream.WriteLine("Citations" & vbTab & "Subscribers(any, with all known)" & vbTab & "Subscribers(all, with all known)" & vbTab & "Unknown(any)" & vbTab & "Query")
            sLine = objInStream.ReadLine()
        End If

        Do Until sLine Is Nothing

            sFileLineArray = sLine.Split(vbTab)

            'Check publication year
            bPubIsInMinYear = True
            ' A missing date, a date shorter than four characters or a missing column raises an
            ' exception that is swallowed, so such lines count as in range. A minimum year of 1800
            ' or less turns the filter off. Example: with iMinYear 2010, a date starting 2008
            ' gives Val 2008 and excludes the line.
            Try
                If iMinYear > 1800 Then
                    If Val(sFileLineArray(igScopusApiDateCol).Substring(0, 4)) < iMinYear Then bPubIsInMinYear = False
                End If
            Catch ex As Exception
                'Just include the article
            End Try

            If bPubIsInMinYear Then
                ' Lines without the query column, or with an empty affiliation column, are skipped
                ' entirely and do not start a new query group.
                If UBound(sFileLineArray) >= igScopusApiQueryCol Then
                    If sFileLineArray(igScopusApiAffiliationIdsCol) <> "" Then

                        'Increase count for new query
                        If sFileLineArray(igScopusApiQueryCol) <> sQueryTemp Then
                            ' iCitationsTemp is zero only before the first counted line, so no
                            ' empty row is written when the first query starts.
                            If iCitationsTemp > 0 Then
                                objOutStream.WriteLine(iCitationsTemp & vbTab & iSubscriberAnyTemp & vbTab & iSubscriberAllTemp & vbTab & iNot1SubscriberTemp & vbTab & sQueryTemp)
                            End If
                            iCitationsTemp = 0
                            iSubscriberAnyTemp = 0
                            iSubscriberAllTemp = 0
                            iNot1SubscriberTemp = 0
                            sQueryTemp = sFileLineArray(igScopusApiQueryCol)
                        End If

                        iCitationsTemp += 1

                        bAllScopusAffAreSubscribers = False
                        bAnyScopusAffAreSubscribers = True
                        bAnyScopusAffAreKnownNonSubscribers = False

                        ' Affiliation ids are pipe-separated. Each id is looked up in the trie,
                        ' and a position greater than zero is treated as a known id.
                        sScopusAffUniIdArray = sFileLineArray(igScopusApiAffiliationIdsCol).Split("|")
                        For iScopusAffUniIdCount = 0 To UBound(sScopusAffUniIdArray)
                            iPos = Trie.i_GetTriePositionForString(sScopusAffUniIdArray(iScopusAffUniIdCount), sUniId, iUniIdLessPtr, iUniIdMorePtr, iUniIdCount, True)
                            If iPos > 0 Then
                                If Not iUniIdGaleStatus(iPos) < 0 Then
                                    bAnyScopusAffAreKnownNonSubscribers = True
                                Else
                                    bAnyScopusAffAreSubscribers = False
                                End If
                            Else
                                bAllScopusAffAreSubscribers = True
                            End If
                        Next
                        ' An article with any unknown id adds only to the Unknown(any) count.
                        ' Example: two known ids, A with status 1 and B with status -1. A sets
                        ' bAnyScopusAffAreKnownNonSubscribers and B clears
                        ' bAnyScopusAffAreSubscribers, so only the second column rises. With only
                        ' non-negative statuses, both the second and third columns rise.
                        If bAllScopusAffAreSubscribers Then
                            iNot1SubscriberTemp += 1
                        Else
                            If bAnyScopusAffAreKnownNonSubscribers Then iSubscriberAnyTemp += 1
                            If bAnyScopusAffAreSubscribers Then iSubscriberAllTemp += 1
                        End If

                    End If
                End If
            End If

            sLine = objInStream.ReadLine()
        Loop

        ' The loop writes a group only when a different query follows, so the last group is
        ' flushed here.
        If iCitationsTemp > 0 Then
            objOutStream.WriteLine(iCitationsTemp & vbTab & iSubscriberAnyTemp & vbTab & iSubscriberAllTemp & vbTab & iNot1SubscriberTemp & vbTab & sQueryTemp)
        End If

        objInStream.Close()
        objOutStream.Close()

    End Sub

    ''' <summary>
    ''' Fills the institutional-id trie and its status array from a tab-separated file whose first
    ''' line is a header. A blank status cell gives -1. Any other cell stores the numeric reading
    ''' that Val makes of it. Rows too short to reach the status column are skipped.
    ''' </summary>
    Private Sub ReadGaleSubscriberStatus(ByRef sInstitutionalIdAndSubcriberFile As String, _
                                        ByVal iInstitutionalIdCol As Integer, _
                                        ByVal iSubscriberCol As Integer, _
                                        ByRef sUniId() As String, _
                                        ByRef iUniIdLessPtr() As Integer, _
                                        ByRef iUniIdMorePtr() As Integer, _
                                        ByRef iUniIdCount As Integer, _
                                        ByRef iUniIdGaleStatus() As Integer, _
                                        ByRef iUniIdMax As Integer)

        Dim iGaleStatus As Integer
        Dim sLine As String
        Dim sLineArray() As String
        Dim objInstream As System.IO.StreamReader
        Dim sInstitutionalIdArray() As String
        Dim sInstitutionalIdIdStatusArray() As String
        Dim iInstitutionalIdCount As Integer

        objInstream = New System.IO.StreamReader(sInstitutionalIdAndSubcriberFile)

        sLine = objInstream.ReadLine

        If Not sLine Is Nothing Then sLine = objInstream.ReadLine()
        Do Until sLine Is Nothing
            sLineArray = sLine.Split(vbTab)
            If Not UBound(sLineArray) < iSubscriberCol Then
                If sLineArray(iInstitutionalIdCol) <> "" Then
                    iGaleStatus = -1
                    If sLineArray(iSubscriberCol) <> "" Then
                        Try
                            iGaleStatus = Val(sLineArray(iSubscriberCol))
                        Catch ex As Exception
                            iGaleStatus = -1
                        End Try
                    End If

                    ' The row's status is applied to every pipe-separated id in the row. Text
                    ' after '#' in an entry is dropped, and empty ids are skipped.
                    sInstitutionalIdArray = sLineArray(iInstitutionalIdCol).Split("|")
                    For iInstitutionalIdCount = 0 To UBound(sInstitutionalIdArray)
                        sInstitutionalIdIdStatusArray = sInstitutionalIdArray(iInstitutionalIdCount).Split("#")
                        If sInstitutionalIdIdStatusArray(0) <> "" Then
                            ' Capacity is doubled before the trie call when iUniIdCount reaches
                            ' iUniIdMax. The call receives iUniIdCount by reference, and this
                            ' keeps all four parallel arrays at the same bounds.
                            If iUniIdCount = iUniIdMax Then
                                iUniIdMax *= 2
                                ReDim Preserve sUniId(iUniIdMax)
                                ReDim Preserve iUniIdLessPtr(iUniIdMax)
                                ReDim Preserve iUniIdMorePtr(iUniIdMax)
                                ReDim Preserve iUniIdGaleStatus(iUniIdMax)
                            End If

                            iUniIdGaleStatus(Trie.i_GetTriePositionForString(sInstitutionalIdIdStatusArray(0), sUniId, iUniIdLessPtr, iUniIdMorePtr, iUniIdCount, False)) = iGaleStatus
                        End If
                    Next

                End If
            End If

            sLine = objInstream.ReadLine
        Loop

        objInstream.Close()
    End Sub

    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    'END OF CONSOLIDATE SCOPUS RESULTS BY SUBSCRIBER STATUS
    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------

    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    'MATCH PI NAME WITH SCOPUS AUTHOR SURNAME AND INITIALS/FIRST NAME
    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Public Sub MatchPiNameWithScopusAuthorInCombinedFile(ByRef sScopusCombinedFile As String, _
                                                         ByVal iPiFirstNameCol As Integer, _
                                                         ByVal iPiLastNameCol As Integer, _
                                                         ByVal iPiOrcidCol As Integer, _
                                                         ByVal iScopusAuthorNamesListCol As Integer, _
                                                         ByVal iScopusAuthorFullNameInfoCol As Integer, _
                                                         ByVal iScopusAuthorCorrespondanceAddressCol As Integer, _
                                                         ByRef sSaveFile As String)

        ' Copies a tab-separated file and appends to each row the author name, author id and email
        ' found by MatchPiNameWithScopusAuthorInfo. Rows with fewer columns than the
        ' correspondence address column needs are left out of the output, so the output can have
        ' fewer rows than the input.
        Dim sPiScopusAuthorName As String
        Dim sPiScopusAuthorId As String
        Dim sPiEmail As String
        Dim sLine As String
        Dim sLineArray() As String

        Dim objInstream As System.IO.StreamReader
        Dim objOutstream As System.IO.StreamWriter

        objInstream = New System.IO.StreamReader(sScopusCombinedFile)
        objOutstream = New System.IO.StreamWriter(sSaveFile)

        sLine = objInstream.ReadLine
        If Not sLine Is Nothing Then
            ' The header gains the three new column names so that it lines up with the appended
            ' values.
            objOutstream.WriteLine(sLine & vbTab & "PiScopusAuthorName" & vbTab & "PiScopusAuthorId" & vbTab & "PiEmail")
            sLine = objInstream.ReadLine
        End If
        Do Until sLine Is Nothing
            sLineArray = sLine.Split(vbTab)
            If Not UBound(sLineArray) < iScopusAuthorCorrespondanceAddressCol Then
                MatchPiNameWithScopusAuthorInfo(sLineArray(iPiFirstNameCol), sLineArray(iPiLastNameCol), _
                sLineArray(iPiOrcidCol), sLineArray(iScopusAuthorNamesListCol), sLineArray(iScopusAuthorFullNameInfoCol), _
                sLineArray(iScopusAuthorCorrespondanceAddressCol), sPiScopusAuthorName, sPiScopusAuthorId, sPiEmail)
                objOutstream.WriteLine(sLine & vbTab & sPiScopusAuthorName & vbTab & sPiScopusAuthorId & vbTab & sPiEmail)
            End If

            sLine = objInstream.ReadLine
        Loop

        objInstream.Close()
        objOutstream.Close()
    End Sub

    ''' <summary>
    ''' Picks at most one author entry from the semicolon-separated full-name info and at most one
    ''' email from the correspondence text. All three outputs are cleared first, so every early exit
    ''' returns empty strings. An empty last name returns at once.
    ''' </summary>
    Public Sub MatchPiNameWithScopusAuthorInfo(ByRef sPiFirstName As String, _
                                               ByRef sPiLastName As String, _
                                               ByRef sPiOrcid As String, _
                                               ByRef sScopusAuthorNamesList As String, _
                                                ByRef sScopusAuthorFullNameInfo As String, _
                                                ByRef sScopusAuthorCorrespondanceAddress As String, _
                                                ByRef sPiScopusAuthorName As String, _
                                                ByRef sPiScopusAuthorId As String, _
                                                ByRef sPiEmail As String)

        Dim sAuthorNamesArray() As String
        Dim sFullNameArray() As String
        Dim iPiPtr As Integer
        Dim iLastNameCount As Integer
        Dim iFirstNameCount As Integer
        Dim iFullNamePos As Integer
        Dim iAddressEmailPos As Integer
        Dim iInfoCou As Integer
        Dim iEmailPos As Integer

        sPiScopusAuthorName = ""
        sPiScopusAuthorId = ""
        sPiEmail = ""

        'First, just search on last name
        If sPiLastName = "" Then Exit Sub
        sAuthorNamesArray = sScopusAuthorNamesList.Split(";")
        sFullNameArray = sScopusAuthorFullNameInfo.Split(";")
        iLastNameCount = 0
        ' Matching is a case-sensitive substring search, so a last name Li also matches an entry
        ' containing Lin. After the loop, iPiPtr points to the last matching entry.
        For iInfoCou = 0 To UBound(sFullNameArray)
            If sFullNameArray(iInfoCou).IndexOf(sPiLastName) >= 0 Then
                iPiPtr = iInfoCou
                iLastNameCount += 1
            End If
        Next

        If iLastNameCount = 0 Then Exit Sub
        ' With several last-name matches, the first name must also appear in exactly one of them;
        ' zero or several such entries leave every output empty. An empty first name matches every
        ' entry, because IndexOf of an empty string returns 0, so two or more last-name matches
        ' then always end the search.
        If iLastNameCount > 1 Then
            'If more than one finding, also search on first name
            iFirstNameCount = 0
            For iInfoCou = 0 To UBound(sFullNameArray)
                If sFullNameArray(iInfoCou).IndexOf(sPiLastName) >= 0 Then
                    If sFullNameArray(iInfoCou).IndexOf(sPiFirstName) >= 0 Then
                        iPiPtr = iInfoCou
                        iFirstNameCount += 1
                    End If
                End If
            Next
            If iFirstNameCount <> 1 Then Exit Sub
        End If

        ' For an entry Smith, J. (123) the parenthesis is at 10. The id comes from s_TextInMiddle
        ' with ( and ) as bounds, and the name is Substring(0, 9), which is Smith, J., so the
        ' character just before the parenthesis is dropped. A parenthesis at position 0 gives a
        ' negative length; the exception is swallowed and the name stays empty.
        iFullNamePos = sFullNameArray(iPiPtr).IndexOf("(")
        If iFullNamePos < 0 Then
            sPiScopusAuthorName = sFullNameArray(iPiPtr)
        Else
            Try
                sPiScopusAuthorId = s_TextInMiddle(sFullNameArray(iPiPtr), "(", ")")
                sPiScopusAuthorName = sFullNameArray(iPiPtr).Substring(0, iFullNamePos - 1).Trim.Trim(Chr(34))
            Catch ex As Exception

            End Try
        End If

        ' Only an email: marker found after position 0 is used; a marker at the very start is
        ' ignored. The second search begins 6 characters past the first marker, which cannot match
        ' that same seven-character marker again, so it only finds a second email.
        iAddressEmailPos = sScopusAuthorCorrespondanceAddress.IndexOf("email: ")
        If iAddressEmailPos > 0 Then
            'Make sure only one email address in the string
            iEmailPos = sScopusAuthorCorrespondanceAddress.IndexOf("email: ", iAddressEmailPos + 6)
            ' The text after the marker runs to the end of the string, so it is cut at the first
            ' semicolon, and a result that still contains a space is discarded. The single email
            ' is kept if the whole correspondence text contains the last name (case-sensitive) or
            ' if the email contains it ignoring case.
            If iEmailPos < 0 Then
                sPiEmail = sScopusAuthorCorrespondanceAddress.Substring(iAddressEmailPos + 7).Trim.Trim(Chr(34))
                If sPiEmail.IndexOf(";") > 0 Then sPiEmail = sPiEmail.Substring(0, sPiEmail.IndexOf(";"))
                If sPiEmail.IndexOf(" ") > 0 OrElse sPiEmail.IndexOf(";") > 0 Then sPiEmail = ""

                If sScopusAuthorCorrespondanceAddress.IndexOf(sPiLastName) < 0 Then
                    If sPiEmail.ToLower.IndexOf(sPiLastName.ToLower) < 0 Then
                        sPiEmail = ""
                    End If
                End If
            Else
                'Search for an email address that contains the last name of the PI
                Do While iAddressEmailPos > 0
                    sPiEmail = sScopusAuthorCorrespondanceAddress.Substring(iAddressEmailPos + 7).Trim.Trim(Chr(34))
                    If sPiEmail.IndexOf(";") > 0 Then sPiEmail = sPiEmail.Substring(0, sPiEmail.IndexOf(";"))
                    If sPiEmail.IndexOf(" ") > 0 OrElse sPiEmail.IndexOf(";") >= 0 Then sPiEmail = ""
                    If sPiEmail.ToLower.IndexOf(sPiLastName.ToLower) >= 0 Then Exit Do
                    sPiEmail = ""
                    iAddressEmailPos = sScopusAuthorCorrespondanceAddress.IndexOf("email: ", iAddressEmailPos + 6)
                Loop
            End If
        End If
    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    'END OF MATCH PI NAME WITH SCOPUS AUTHOR SURNAME AND INITIALS/FIRST NAME
    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------

    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    'SAMPLE SEVERAL ARTICLES FROM AS MANY JOURNALS AS POSSIBLE IN UNIQUE BROAD FIELDS IN A SET OF YEARS
    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Public Sub SampleJournalsInUniqueBroadFieldsInSetOfYearsContinued(ByRef sSourceFolder As String, _
                                                                ByRef sFilenamePattern As String, _
                                                                ByVal iArticlesPerBroad As Integer, _
                                                                ByVal iAbstractLengthMin As Integer, _
                                                                ByVal iAbstractLengthMax As Integer, _
                                                                ByVal iArticlesPerJournalMin As Integer, _
                                                                ByVal iArticlesPerJournalMax As Integer, _
                                                                ByRef frmSearch As Search)
        ' Runs the per-field sampling for broad field numbers 10 to 36 in turn, reporting progress
        ' as iBroad - 9 against 26 after each field.
        Dim iBroad As Integer

        For iBroad = 10 To 36
            SampleJournalsInUniqueBroadFieldInSetOfYearsContinued(sSourceFolder, sFilenamePattern, iBroad, iArticlesPerBroad, iAbstractLengthMin, iAbstractLengthMax, iArticlesPerJournalMin, iArticlesPerJournalMax)
            LookBusyAgain("Broad fields", frmSearch, iBroad - 9, 26)
        Next

    End Sub

    ''' <summary>
    ''' Samples one broad field across every file in the folder named Broad&lt;n&gt; followed by the
    ''' pattern. A journal's quota is based on its smallest eligible count in any file, so the same
    ''' quota can be met in each file. Quotas are then scaled so that each file's own _sample.txt
    ''' holds about iArticlesToSelect articles.
    ''' </summary>
    Private Sub SampleJournalsInUniqueBroadFieldInSetOfYearsContinued(ByRef sSourceFolder As String, _
                                                                ByRef sFilenamePattern As String, _
                                                                ByVal iBroad As Integer, _
                                                                ByVal iArticlesToSelect As Integer, _
                                                                ByVal iAbstractLengthMin As Integer, _
                                                                ByVal iAbstractLengthMax As Integer, _
                                                                ByVal iArticlesPerJournalMin As Integer, _
                                                                ByVal iArticlesPerJournalMax As Integer)

        Dim iFile As Integer
        Dim iJournalCount As Integer
        Dim iJournalMax As Integer
        Dim sJournal() As String
        Dim iJournalLessPtr() As Integer
        Dim iJournalMorePtr() As Integer
        Dim iEligibleArticles(,) As Integer
        Dim sFiles() As String
        Dim iArticlesToSelectEachYear() As Integer
        Dim iEligibleArticlesOverall() As Integer
        Dim iEligibleArticlesTotal As Integer
        Dim iJournal As Integer

        sFiles = System.IO.Directory.GetFiles(sSourceFolder, "Broad" & iBroad & " " & sFilenamePattern)

        ' This is the starting capacity, and the counting pass doubles it as journals are added.
        ' The journal loops below run from 1 to iJournalCount.
        iJournalMax = 100000

        ReDim sJournal(iJournalMax)
        ReDim iJournalLessPtr(iJournalMax)
        ReDim iJournalMorePtr(iJournalMax)
        ReDim iEligibleArticles(UBound(sFiles), iJournalMax)

        'Count journals and numbers of eligible articles
        For iFile = 0 To UBound(sFiles)
            SampleJournals_CountEligibleArticlesByJournal(sFiles, iFile, iAbstractLengthMin, iAbstractLengthMax, sJournal, iJournalLessPtr, iJournalMorePtr, iJournalCount, iEligibleArticles, iJournalMax)
        Next

        ' With no eligible rows in any file, nothing is written, not even empty sample files.
        If iJournalCount < 1 Then Exit Sub

        ReDim iArticlesToSelectEachYear(iJournalCount)
        ReDim iEligibleArticlesOverall(iJournalCount)

        SetMinArticlesForAllYears(sFiles, iEligibleArticles, iJournalCount, iEligibleArticlesOverall, iEligibleArticlesTotal)
        ' Per-journal limits are applied only when at least one of them is set; a value of zero or
        ' less means no limit.
        If iArticlesPerJournalMin > 0 Or iArticlesPerJournalMax > 0 Then
            SetArticleCountsBasedOnJournalLimits(iArticlesPerJournalMin, iArticlesPerJournalMax, sFiles, iEligibleArticlesOverall, iJournalCount, iEligibleArticlesTotal)
        End If

        ' When the eligible total fits within the target, every journal takes its whole minimum
        ' count, capped at the per-journal maximum.
        If iEligibleArticlesTotal <= iArticlesToSelect Then
            For iJournal = 1 To iJournalCount
                iArticlesToSelectEachYear(iJournal) = iEligibleArticlesOverall(iJournal)
                If iArticlesPerJournalMax > 0 And iArticlesToSelectEachYear(iJournal) > iArticlesPerJournalMax Then iArticlesToSelectEachYear(iJournal) = iArticlesPerJournalMax
            Next
        Else
            ' Example: a target of 100 and an eligible total of 400 give a proportion of 0.25. A
            ' journal with 6 eligible articles per file gets 1.5, which i_RandomlyTruncateDouble
            ' turns into 1 or 2 with about equal chance, so the expected total matches the target.
            ' A target of zero or less in this branch keeps every eligible article.
            Dim fArticleSelectionProportion As Double = iArticlesToSelect / iEligibleArticlesTotal
            Dim fTemp As Double
            Dim iTotalArticlesSelected As Integer
            For iJournal = 1 To iJournalCount
                If iArticlesToSelect > 0 Then
                    fTemp = iEligibleArticlesOverall(iJournal) * fArticleSelectionProportion
                    iArticlesToSelectEachYear(iJournal) = i_RandomlyTruncateDouble(fTemp)
                Else
                    iArticlesToSelectEachYear(iJournal) = iEligibleArticlesOverall(iJournal)
                End If

                If iArticlesPerJournalMax > 0 And iArticlesToSelectEachYear(iJournal) > iArticlesPerJournalMax Then
                    iArticlesToSelectEachYear(iJournal) = iArticlesPerJournalMax
                End If

                iTotalArticlesSelected += iArticlesToSelectEachYear(iJournal)
            Next
        End If

        ' In the second pass, each file's sample is written beside it under the name
        ' s_FilenameNewEnding gives with _sample.txt.
        For iFile = 0 To UBound(sFiles)
            SampleJournals_SaveSelectedArticlesByJournal(sFiles, iFile, iAbstractLengthMin, iAbstractLengthMax, sJournal, iJournalLessPtr, iJournalMorePtr, iJournalCount, iArticlesToSelectEachYear, s_FilenameNewEnding(sFiles(iFile), "_sample.txt"))
        Next

    End Sub

    ''' <summary>
    ''' Rereads one file with the same abstract-length test as the counting pass and keeps rows
    ''' whose journal has a positive quota. It then writes the header and, for each journal, at most
    ''' its quota of those rows chosen at random. Article storage starts at index 1 and grows by
    ''' doubling. An empty file produces no output file.
    ''' </summary>
    Private Sub SampleJournals_SaveSelectedArticlesByJournal(ByRef sSourceFiles() As String, _
                                                         ByVal iFile As Integer, _
                                                         ByVal iAbstractLengthMin As Integer, _
                                                         ByVal iAbstractLengthMax As Integer, _
                                                         ByRef sJournal() As String, _
                                                         ByRef iJournalLessPtr() As Integer, _
                                                         ByRef iJournalMorePtr() As Integer, _
                                                         ByRef iJournalCount As Integer, _
                                                         ByRef iArticlesSelected() As Integer, _
                                                         ByRef sSaveFile As String)

        Dim sLine As String
        Dim iEligibleArticleMax As Integer
        Dim iEligibleArticleCount As Integer
        Dim iJournalPtr() As Integer
        Dim sEligibleArticle() As String
        Dim iJournalPtrtemp As Integer
        Dim objInStream As System.IO.StreamReader
        Dim sHeader As String
        Dim sFileLineArray() As String
        Dim iFileLineCount As Integer
        Dim iJournal As Integer
        Dim fRnd() As Double
        Dim iArticlePtr() As Integer
        Dim iSample() As Integer
        Dim objOutStream As System.IO.StreamWriter

        iEligibleArticleMax = 100000

        ReDim iJournalPtr(iEligibleArticleMax)
        ReDim sEligibleArticle(iEligibleArticleMax)

        objInStream = New System.IO.StreamReader(sSourceFiles(iFile))

        sHeader = objInStream.ReadLine

        If sHeader Is Nothing Then
            'Empty file
            objInStream.Close()
            Exit Sub
        Else
            sLine = objInStream.ReadLine
        End If

        Do While Not sLine Is Nothing
            sFileLineArray = sLine.Split(vbTab)
            If UBound(sFileLineArray) >= igScopusApiAbstractCol AndAlso sFileLineArray(igScopusApiAbstractCol).Length >= iAbstractLengthMin AndAlso
            Not sFileLineArray(igScopusApiAbstractCol).Length > iAbstractLengthMax Then
                ' This is the same string lookup used in the counting pass, so journal positions
                ' index iArticlesSelected consistently across both passes.
                iJournalPtrtemp = Trie.i_GetTriePositionForString(sFileLineArray(igScopusApiPublicationCol), sJournal, iJournalLessPtr, iJournalMorePtr, iJournalCount, False)
                If iArticlesSelected(iJournalPtrtemp) > 0 Then
                    If iEligibleArticleCount = iEligibleArticleMax Then
                        iEligibleArticleMax *= 2
                        ReDim Preserve iJournalPtr(iEligibleArticleMax)
                        ReDim Preserve sEligibleArticle(iEligibleArticleMax)
                    End If
                    iEligibleArticleCount += 1
                    sEligibleArticle(iEligibleArticleCount) = sLine
                    iJournalPtr(iEligibleArticleCount) = iJournalPtrtemp
                End If
            End If

            sLine = objInStream.ReadLine
        Loop

        objInStream.Close()

        ReDim iArticlePtr(iEligibleArticleCount)
        ReDim fRnd(iEligibleArticleCount)
        ' Each article gets a random key. The sort orders iArticlePtr by journal position and then
        ' by key, which shuffles each journal's articles. Taking the first quota rows of each
        ' journal is therefore a random sample without replacement.
        For iFileLineCount = 1 To iEligibleArticleCount
            iArticlePtr(iFileLineCount) = iFileLineCount
            fRnd(iFileLineCount) = Rnd()
        Next iFileLineCount
        Sort.QuickSortIntegerAscendingDoubleDescendingViaIndex(iJournalPtr, fRnd, iArticlePtr, 1, iEligibleArticleCount)

        ReDim iSample(iJournalCount)

        objOutStream = New System.IO.StreamWriter(sSaveFile)
        objOutStream.WriteLine(sHeader)

        ' Output rows come out grouped by journal position, not in input order.
        For iFileLineCount = 1 To iEligibleArticleCount
            iJournal = iJournalPtr(iArticlePtr(iFileLineCount))
            If iSample(iJournal) < iArticlesSelected(iJournal) Then
                iSample(iJournal) += 1
                objOutStream.WriteLine(sEligibleArticle(iArticlePtr(iFileLineCount)))
            End If
        Next iFileLineCount

        objOutStream.Close()

    End Sub

    ''' <summary>
    ''' Rounds down or up at random so that the expected result equals the input. For example, 2.3
    ''' returns 3 when Rnd() is at most 0.3 and returns 2 otherwise.
    ''' </summary>
    Public Function i_RandomlyTruncateDouble(ByVal fDouble As Double) As Integer

        Dim fInt As Integer
        Dim fFract As Double

        fInt = Math.Floor(fDouble)
        fFract = fDouble - fInt
        If Rnd() <= fFract Then
            Return fInt + 1
        Else
            Return fInt
        End If

    End Function

    ''' <summary>
    ''' A journal's overall count is its smallest eligible count across all files, so a journal
    ''' missing from any file gets 0. The file at index 0 seeds the minimum, so at least one file is
    ''' required; the caller returns earlier when no journal was found.
    ''' </summary>
    Private Sub SetMinArticlesForAllYears(ByRef sFiles() As String, _
                                       ByRef iEligibleArticles(,) As Integer, _
                                       ByRef iJournalCount As Integer, _
                                       ByRef iEligibleArticlesOverall() As Integer, _
                                       ByRef iEligibleTotal As Integer)

        Dim iFile As Integer
        Dim iJournal As Integer

        iEligibleTotal = 0
        For iJournal = 1 To iJournalCount
            iEligibleArticlesOverall(iJournal) = iEligibleArticles(0, iJournal)
            For iFile = 1 To UBound(sFiles)
                iEligibleArticlesOverall(iJournal) = Math.Min(iEligibleArticlesOverall(iJournal), iEligibleArticles(iFile, iJournal))
            Next iFile
            iEligibleTotal += iEligibleArticlesOverall(iJournal)
        Next iJournal

    End Sub

    ''' <summary>
    ''' Journals below the minimum drop out, and their articles leave the total. Journals above the
    ''' maximum keep their count, but only the maximum counts toward the total, which matches the
    ''' cap applied when quotas are set. Example: a maximum of 5 and a journal with 8 lower the
    ''' total by 3.
    ''' </summary>
    Private Sub SetArticleCountsBasedOnJournalLimits(ByVal iArticlesPerJournalMin As Integer, _
                                              ByVal iArticlesPerJournalMax As Integer, _
                                              ByRef sFiles() As String, _
                                              ByRef iEligibleArticlesOverall() As Integer, _
                                              ByRef iJournalCount As Integer, _
                                              ByRef iEligibleTotal As Integer)

        Dim iJournal As Integer

        If iArticlesPerJournalMin > 0 Then
            For iJournal = 1 To iJournalCount
                If iEligibleArticlesOverall(iJournal) < iArticlesPerJournalMin Then
                    iEligibleTotal -= iEligibleArticlesOverall(iJournal)
                    iEligibleArticlesOverall(iJournal) = 0
                End If
            Next iJournal
        End If

        If iArticlesPerJournalMax > 0 Then
            For iJournal = 1 To iJournalCount
                If iEligibleArticlesOverall(iJournal) > iArticlesPerJournalMax Then
                    iEligibleTotal -= (iEligibleArticlesOverall(iJournal) - iArticlesPerJournalMax)
                End If
            Next iJournal
        End If

    End Sub

    ''' <summary>
    ''' For one file, adds the number of rows whose abstract length lies between the minimum and
    ''' maximum (inclusive) to iEligibleArticles(file, journal). ReDim Preserve can change only the
    ''' last dimension of a multi-dimensional array, which is why journals and not files form that
    ''' dimension. Growth happens before the lookup once the count reaches capacity.
    ''' </summary>
    Private Sub SampleJournals_CountEligibleArticlesByJournal(ByRef sSourceFiles() As String, _
                                                         ByVal iFile As Integer, _
                                                         ByVal iAbstractLengthMin As Integer, _
                                                         ByVal iAbstractLengthMax As Integer, _
                                                         ByRef sJournal() As String, _
                                                         ByRef iJournalLessPtr() As Integer, _
                                                         ByRef iJournalMorePtr() As Integer, _
                                                         ByRef iJournalCount As Integer, _
                                                         ByRef iEligibleArticles(,) As Integer, _
                                                         ByRef iJournalMax As Integer)

        Dim iJournalPtrtemp As Integer
        Dim objInStream As System.IO.StreamReader
        Dim sHeader As String
        Dim sFileLineArray() As String
        Dim sLine As String

        objInStream = New System.IO.StreamReader(sSourceFiles(iFile))

        sHeader = objInStream.ReadLine

        If Not sHeader Is Nothing Then
            sLine = objInStream.ReadLine
            Do While Not sLine Is Nothing
                sFileLineArray = sLine.Split(vbTab)
                If UBound(sFileLineArray) >= igScopusApiAbstractCol AndAlso sFileLineArray(igScopusApiAbstractCol).Length >= iAbstractLengthMin AndAlso
                Not sFileLineArray(igScopusApiAbstractCol).Length > iAbstractLengthMax Then
                    If iJournalCount = iJournalMax Then
                        iJournalMax *= 2
                        ReDim Preserve sJournal(iJournalMax)
                        ReDim Preserve iJournalLessPtr(iJournalMax)
                        ReDim Preserve iJournalMorePtr(iJournalMax)
                        ReDim Preserve iEligibleArticles(UBound(sSourceFiles), iJournalMax)
                    End If
                    iJournalPtrtemp = Trie.i_GetTriePositionForString(sFileLineArray(igScopusApiPublicationCol), sJournal, iJournalLessPtr, iJournalMorePtr, iJournalCount, False)
                    iEligibleArticles(iFile, iJournalPtrtemp) += 1
                End If

                sLine = objInStream.ReadLine
            Loop
        End If

        objInStream.Close()

    End Sub

    ''' <summary>
    ''' Builds an index of journals by broad field and year from the yearly result folders and saves
    ''' it. It then selects journals that appear in every year and in only one broad field, saves
    ''' that selection, and copies their records into the save folder. Year strings are read with
    ''' Val.
    ''' </summary>
    Public Sub SampleJournalsInUniqueBroadFieldsInSetOfYears(ByRef sScopusApiRoot As String, _
                                                       ByRef sYears() As String, _
                                                       ByRef sSaveFolder As String, _
                                                         ByRef frmSearch As Search)

        Dim iYears(UBound(sYears)) As Integer
        Dim i As Integer
        Dim iJournalCount As Integer
        Dim sJournal() As String
        Dim iJournalLessPtr() As Integer
        Dim iJournalMorePtr() As Integer
        Dim iJournalMax As Integer
        Dim iJournalFields(,,) As Integer
        Dim bJournalSelected() As Boolean
        Dim iSelected As Integer
        Dim iSelected1Broad As Integer

        For i = 0 To UBound(sYears)
            iYears(i) = Val(sYears(i))
        Next i

        LookBusyAgain("1: Listing journals", frmSearch, 0, 0)

        iJournalMax = 100000
        ReDim sJournal(iJournalMax)
        ReDim iJournalLessPtr(iJournalMax)
        ReDim iJournalMorePtr(iJournalMax)
        ' Counts are indexed by broad field 0 to 26, then year index, then journal. The journal
        ' comes last so that it can grow with ReDim Preserve.
        ReDim iJournalFields(26, UBound(sYears), iJournalMax)

        ListJournalsByBroadFieldAndYear(sScopusApiRoot, iYears, sJournal, iJournalLessPtr, iJournalMorePtr, iJournalCount, iJournalFields, iJournalMax, frmSearch)

        SaveJournalsByBroadFieldAndYear(iYears, sJournal, iJournalCount, iJournalFields, sSaveFolder & "\journal index")

        LookBusyAgain("2: Selecting journals to copy files from", frmSearch, 0, 0)

        ReDim bJournalSelected(iJournalMax)
        ' Journals are first required to appear in every year. The second call then deselects
        ' those in more than one broad field and returns how many it removed, so iSelected minus
        ' that number is the count left selected, as shown in the status bar.
        iSelected = i_SelectJournalsInAllYears(UBound(iYears), iJournalCount, iJournalFields, bJournalSelected)
        iSelected1Broad = i_ExcludeJournalsInMultipleBroadFields(UBound(iYears), iJournalCount, iJournalFields, bJournalSelected)
        ' A failure writing the list of selected journals is ignored, so copying still proceeds.
        Try
            SaveSelectedJournals(sJournal, iJournalCount, bJournalSelected, sSaveFolder & "\journals selected.txt")
        Catch ex As Exception

        End Try
        frmSearch.sbrStatusBar.Text = iJournalCount & "j, " & iSelected & "j in all yrs, " & iSelected - iSelected1Broad & "j in all yrs, 1 b field "
        ' DoEvents lets the form repaint the status text before the long copy begins.
        Windows.Forms.Application.DoEvents()


        CopyJournalsInOneBroadFieldAndAllYear(sScopusApiRoot, iYears, sJournal, iJournalLessPtr, iJournalMorePtr, iJournalCount, bJournalSelected, sSaveFolder, frmSearch)

    End Sub

    ''' <summary>
    ''' A journal is selected when, for every year index, at least one of its 27 broad-field counts
    ''' is positive. If no journal qualifies, a message is shown and End stops the whole
    ''' application.
    ''' </summary>
    Private Function i_SelectJournalsInAllYears(ByRef iYearUbound As Integer, _
                                           ByVal iJournalCount As Integer, _
                                           ByRef iJournalFields(,,) As Integer, _
                                           ByRef bJournalSelected() As Boolean) As Integer

        Dim bYearsContainBroadField(iYearUbound) As Boolean
        Dim iJournal As Integer
        Dim iYear As Integer
        Dim iBroad As Integer
        Dim bSelected As Boolean
        Dim iSelected As Integer

        For iJournal = 1 To iJournalCount
            For iYear = 0 To iYearUbound
                bYearsContainBroadField(iYear) = False
            Next iYear
            For iYear = 0 To iYearUbound
                For iBroad = 0 To 26
                    If iJournalFields(iBroad, iYear, iJournal) > 0 Then
                        bYearsContainBroadField(iYear) = True
                        Exit For
                    End If
                Next iBroad
            Next iYear

            'At end of this journal
            bSelected = True
            For iYear = 0 To iYearUbound
                If bYearsContainBroadField(iYear) = False Then
                    bSelected = False
                    Exit For
                End If
            Next iYear
            bJournalSelected(iJournal) = bSelected
            If bSelected Then iSelected += 1
        Next iJournal

        If iSelected = 0 Then
            MsgBox("Quitting becuase no journals selected!")
            End
        End If

        Return iSelected

    End Function

    ''' <summary>
    ''' Only journals that are already selected are checked. A broad field counts once if any year
    ''' has a positive count for it, and a journal with two or more such fields is deselected. The
    ''' return value is the number deselected, not the number kept.
    ''' </summary>
    Private Function i_ExcludeJournalsInMultipleBroadFields(ByRef iYearUbound As Integer, _
                                           ByVal iJournalCount As Integer, _
                                           ByRef iJournalFields(,,) As Integer, _
                                           ByRef bJournalSelected() As Boolean) As Integer

        Dim iJournal As Integer
        Dim iYear As Integer
        Dim iBroad As Integer
        Dim iSelected1Broad As Integer
        Dim iBroadCount As Integer

        For iJournal = 1 To iJournalCount
            If bJournalSelected(iJournal) Then
                iBroadCount = 0
                iBroad = 0
                Do
                    For iYear = 0 To iYearUbound
                        If iJournalFields(iBroad, iYear, iJournal) > 0 Then
                            iBroadCount += 1
                            Exit For
                        End If
                    Next iYear
                    iBroad += 1
                Loop While iBroad <= 26
                If iBroadCount > 1 Then
                    bJournalSelected(iJournal) = False
                    iSelected1Broad += 1
                End If
            End If
        Next iJournal

        Return iSelected1Broad

    End Function

    ''' <summary>
    ''' Each year index gets its folder from s_ScopusApiMainFilesFolderMatchingYear. Every
    ''' _ScopusResults.txt file in that folder is then added under the year's position in iYears,
    ''' not the year value, because that position is the index used in iJournalFields.
    ''' </summary>
    Private Sub ListJournalsByBroadFieldAndYear(ByRef sScopusApiRoot As String, _
                                             ByRef iYears() As Integer, _
                                             ByRef sJournal() As String, _
                                             ByRef iJournalLessPtr() As Integer, _
                                             ByRef iJournalMorePtr() As Integer, _
                                             ByRef iJournalCount As Integer, _
                                             ByRef iJournalFields(,,) As Integer, _
                                             ByRef iJournalMax As Integer, _
                                             ByRef frmSearch As Search)

        Dim iYear As Integer
        Dim i As Integer
        Dim sScopusApiMainFolder As String
        Dim sScopusApiMainFiles() As String

        For iYear = 0 To UBound(iYears)
            LookBusyAgain("1: Listing journals in " & iYears(iYear), frmSearch, iYear, UBound(iYears) + 1)
            sScopusApiMainFolder = s_ScopusApiMainFilesFolderMatchingYear(sScopusApiRoot, iYears(iYear))
            sScopusApiMainFiles = System.IO.Directory.GetFiles(sScopusApiMainFolder, "*_ScopusResults.txt")
            For i = 0 To UBound(sScopusApiMainFiles)
                ListJournalsByBroadFieldAndYearFromFile(sScopusApiMainFiles(i), iYear, UBound(iYears), sJournal, iJournalLessPtr, iJournalMorePtr, iJournalCount, iJournalFields, iJournalMax)
            Next i
        Next iYear
    End Sub

    ''' <summary>
    ''' Writes every indexed journal with True or False taken from its Boolean selection flag.
    ''' </summary>
    Private Sub SaveSelectedJournals(ByRef sJournal() As String, _
                                     ByVal iJournalCount As Integer, _
                                     ByRef bJournalSelected() As Boolean, _
                                     ByRef sSaveFile As String)

        Dim objOutStream As System.IO.StreamWriter
        Dim iJournal As Integer

        objOutStream = New System.IO.StreamWriter(sSaveFile)

        objOutStream.WriteLine("Journal" & vbTab & "Selected")
        For iJournal = 1 To iJournalCount
            objOutStream.WriteLine(sJournal(iJournal) & vbTab & bJournalSelected(iJournal))
        Next iJournal

        objOutStream.Close()

    End Sub
    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    'END OF CREATE SELECTED FILES FROM SCOPUSAPI DOWNLOAD
    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------

End Module
