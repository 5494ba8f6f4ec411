''' <summary>
''' One cited work per record, held in parallel arrays indexed from 1 to igDocumentCount. Slot 0 is
''' never used, because a canonical pointer of 0 means the record is its own root. igCanonicalRecord
''' links duplicates to a lower-numbered root, and ConsolidateIndex folds their citation counts into
''' that root.
''' </summary>
Public Class CitationIndex
    ''' <summary>
    ''' Highest usable index of every per-record array, not the number of records. Each array is
    ''' sized with ReDim to this bound, so it has one more slot than the capacity, and records can
    ''' run from 1 up to the capacity itself.
    ''' </summary>
    Private igDocumentCountMax As Int32 = 100000
    ''' <summary>
    ''' Holds the DOI after StandardiseCitation, so it has been trimmed if it contained a space, and
    ''' it has always been lowercased.
    ''' </summary>
    Private sgDoi() As String
    Private sgTitle() As String
    Private sgYear() As String
    Private sgPubMed() As String
    Private sgVol() As String
    Private sgIssue() As String
    Private sgFirstPage() As String
    Private sgLastPage() As String
    Private sgJournal() As String
    Private sgAuthor1Surname() As String
    Private sgAuthor2Surname() As String
    ''' <summary>
    ''' Key text of each record, either as s_MakeCitationIndexKey built it or as b_Load read it
    ''' back. It is passed to Trie.i_GetTriePositionForString together with the two link arrays
    ''' below and the record count, and ConsolidateKeys sorts records by it.
    ''' </summary>
    Private sgKeyInfo() As String
    ''' <summary>
    ''' Zero marks a root. Any other value is the number of the record this one was merged into.
    ''' PointDocumentToRootEqualDocuments keeps every pointer aimed at a lower number, so following
    ''' pointers always ends, and the consolidation loops can start at record 2.
    ''' </summary>
    Private igCanonicalRecord() As Int32
    ''' <summary>
    ''' In this class these link arrays are only resized and handed to
    ''' Trie.i_GetTriePositionForString. They must keep the same bound as sgKeyInfo.
    ''' </summary>
    Private igKeyLessPtr() As Int32
    Private igKeyMorePtr() As Int32
    ''' <summary>
    ''' Number of times a key was added. After ConsolidateCitationCounts each merged record holds 0
    ''' and its root holds the group's total, so the sum over all records is the same before and
    ''' after consolidation.
    ''' </summary>
    Private igCitationCount() As Int32
    ''' <summary>
    ''' Number of records, which is also the highest record number in use. i_AddCitation and b_Load
    ''' pass it to the trie call and treat a change in its value as the sign that a new key was
    ''' stored.
    ''' </summary>
    Private igDocumentCount As Int32
    '==========================================================================================================================================================================================
    Public Sub Initialise(Optional ByVal iDocumentCountMax As Int32 = 0)
        ' Zero or less keeps the current capacity, which starts at 100000 and is changed by
        ' ExpandArrays and b_Load. Calling this again discards all records.
        If iDocumentCountMax > 0 Then igDocumentCountMax = iDocumentCountMax
        ' ReDim without Preserve allocates fresh arrays with every element empty or zero, so the
        ' old records, pointers and trie links all go at once.
        ReDim sgDoi(igDocumentCountMax)
        ReDim sgTitle(igDocumentCountMax)
        ReDim sgYear(igDocumentCountMax)
        ReDim sgPubMed(igDocumentCountMax)
        ReDim sgVol(igDocumentCountMax)
        ReDim sgIssue(igDocumentCountMax)
        ReDim sgFirstPage(igDocumentCountMax)
        ReDim sgLastPage(igDocumentCountMax)
        ReDim sgJournal(igDocumentCountMax)
        ReDim sgAuthor1Surname(igDocumentCountMax)
        ReDim sgAuthor2Surname(igDocumentCountMax)
        ReDim sgKeyInfo(igDocumentCountMax)
        ReDim igKeyLessPtr(igDocumentCountMax)
        ReDim igKeyMorePtr(igDocumentCountMax)
        ReDim igCitationCount(igDocumentCountMax)
        ReDim igCanonicalRecord(igDocumentCountMax)
        igDocumentCount = 0
    End Sub
    '==========================================================================================================================================================================================
    Private Sub ExpandArrays()
        ' Doubling with Preserve keeps the records and trie links at their positions. Any new
        ' per-record array has to be added here, in Initialise and in b_Load, or the indexes stop
        ' lining up.
        igDocumentCountMax *= 2
        ' i_AddCitation calls this when the count reaches the capacity, so a run that starts from
        ' the default of 100000 grows the arrays to a bound of 200000, then 400000.
        ReDim Preserve sgDoi(igDocumentCountMax)
        ReDim Preserve sgTitle(igDocumentCountMax)
        ReDim Preserve sgYear(igDocumentCountMax)
        ReDim Preserve sgPubMed(igDocumentCountMax)
        ReDim Preserve sgVol(igDocumentCountMax)
        ReDim Preserve sgIssue(igDocumentCountMax)
        ReDim Preserve sgFirstPage(igDocumentCountMax)
        ReDim Preserve sgLastPage(igDocumentCountMax)
        ReDim Preserve sgJournal(igDocumentCountMax)
        ReDim Preserve sgAuthor1Surname(igDocumentCountMax)
        ReDim Preserve sgAuthor2Surname(igDocumentCountMax)
        ReDim Preserve sgKeyInfo(igDocumentCountMax)
        ReDim Preserve igKeyLessPtr(igDocumentCountMax)
        ReDim Preserve igKeyMorePtr(igDocumentCountMax)
        ReDim Preserve igCitationCount(igDocumentCountMax)
        ReDim Preserve igCanonicalRecord(igDocumentCountMax)
    End Sub
    '==========================================================================================================================================================================================
    Private Function s_MakeCitationIndexKey(ByRef sAuthor1LastName As String, ByRef sAuthor2LastName As String, ByRef sYear As String, ByRef sJournal As String, ByRef sVol As String,
                                            ByRef sIssue As String, ByRef sFirstPage As String, ByRef sLastPage As String, ByRef sDoi As String, ByRef sPubMed As String) As String
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        Dim sDisambiguate As String
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        If sDoi.Length > 6 Then Return sDoi
        ' A DOI and then a PubMed ID longer than six characters is the whole key, so citations
        ' sharing one share a record whatever their other fields. p_DocumentsAreTheSame already
        ' trusts identifiers over five characters, so a six-character one is keyed by
        ' bibliographic details yet still matched by it.
        If sPubMed.Length > 6 Then Return sPubMed
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        sDisambiguate = ""
        ' Any empty bibliographic field appends the current record count, so incomplete citations
        ' normally get a key of their own instead of merging on partial data. With 17 records,
        ' "smith", "jones", "2001", "nature", "12", no issue, and pages "45" and "50" give
        ' "smith|jones2001nature|12||45|5017". The title is never part of the key.
        If sAuthor1LastName = "" Then
            ' Every branch stores the same value, so it does not matter which field is empty, only
            ' that one is. Assigning the Int32 count to this String stores its decimal text, and
            ' this is the count before the citation is added.
            sDisambiguate = igDocumentCount
        ElseIf sAuthor2LastName = "" Then
            sDisambiguate = igDocumentCount
        ElseIf sYear = "" Then
            sDisambiguate = igDocumentCount
        ElseIf sJournal = "" Then
            sDisambiguate = igDocumentCount
        ElseIf sVol = "" Then
            sDisambiguate = igDocumentCount
        ElseIf sIssue = "" Then
            sDisambiguate = igDocumentCount
        ElseIf sFirstPage = "" Then
            sDisambiguate = igDocumentCount
        ElseIf sLastPage = "" Then
            sDisambiguate = igDocumentCount
        End If
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        Return sAuthor1LastName & "|" & sAuthor2LastName & sYear & sJournal & "|" & sVol & "|" & sIssue & "|" & sFirstPage & "|" & sLastPage & sDisambiguate
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
    End Function
    '==========================================================================================================================================================================================
    Private Sub StandardiseCitation(ByRef sAuthor1Surname As String, ByRef sAuthor2Surname As String, ByRef sYear As String, ByRef sTitle As String, ByRef sJournal As String, ByRef sVol As String,
                                    ByRef sIssue As String, ByRef sFirstPage As String, ByRef sLastPage As String, ByRef sDoi As String, ByRef sPmID As String)
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        If sAuthor1Surname.IndexOf(" ") >= 0 Then sAuthor1Surname = sAuthor1Surname.Trim
        ' Only strings that contain a space are trimmed. The DOI is then lowercased so that case
        ' variants share one key.
        If sAuthor2Surname.IndexOf(" ") >= 0 Then sAuthor2Surname = sAuthor2Surname.Trim
        ' Every field must be a String and not Nothing, or IndexOf throws before anything is
        ' stored. Fields other than the DOI keep their case, so "Smith" and "smith" produce
        ' different keys.
        If sYear.IndexOf(" ") >= 0 Then sYear = sYear.Trim
        If sTitle.IndexOf(" ") >= 0 Then sTitle = sTitle.Trim
        If sJournal.IndexOf(" ") >= 0 Then sJournal = sJournal.Trim
        If sVol.IndexOf(" ") >= 0 Then sVol = sVol.Trim
        If sIssue.IndexOf(" ") >= 0 Then sIssue = sIssue.Trim
        If sFirstPage.IndexOf(" ") >= 0 Then sFirstPage = sFirstPage.Trim
        If sLastPage.IndexOf(" ") >= 0 Then sLastPage = sLastPage.Trim
        If sDoi.IndexOf(" ") >= 0 Then sDoi = sDoi.Trim
        If sPmID.IndexOf(" ") >= 0 Then sPmID = sPmID.Trim
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        sDoi = sDoi.ToLower
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
    End Sub
    '==========================================================================================================================================================================================
    Public Function i_AddCitation(ByRef sAuthor1Surname As String, ByRef sAuthor2Surname As String, ByRef sYear As String, ByRef sTitle As String, ByRef sJournal As String, ByRef sVol As String,
                                  ByRef sIssue As String, ByRef sFirstPage As String, ByRef sLastPage As String, ByRef sDoi As String, ByRef sPmID As String) As Int32
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        Dim sKey As String
        Dim iPtr As Int32
        ' Count before the trie call. It is compared with the count afterwards to tell a new key
        ' from a repeated one.
        Dim iDocumentCountPrev As Int32
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        If igDocumentCount = igDocumentCountMax Then ExpandArrays()
        ' The arguments are ByRef, so the caller's strings come back trimmed and the DOI
        ' lowercased.
        StandardiseCitation(sAuthor1Surname, sAuthor2Surname, sYear, sTitle, sJournal, sVol, sIssue, sFirstPage, sLastPage, sDoi, sPmID)
        ' The key is built from the standardised values, so two DOIs that differ only in case or
        ' in surrounding spaces give the same key. The title goes into neither the key nor the
        ' trie; it is only stored.
        sKey = s_MakeCitationIndexKey(sAuthor1Surname, sAuthor2Surname, sYear, sJournal, sVol, sIssue, sFirstPage, sLastPage, sDoi, sPmID)
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        iDocumentCountPrev = igDocumentCount
        ' The code below relies on two things: a new key raises igDocumentCount, and iPtr is that
        ' key's record position whether the key is new or already present.
        iPtr = Trie.i_GetTriePositionForString(sKey, sgKeyInfo, igKeyLessPtr, igKeyMorePtr, igDocumentCount, False)                        ';not perfect but about 2-3 times faster, separates keys hopefully good enough
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        If igDocumentCount <> iDocumentCountPrev Then
            ' Fields are written only for the first citation of a key. A later citation with the
            ' same key may carry a different title or a PubMed ID the first one lacked, but it
            ' changes only the count.
            sgDoi(iPtr) = sDoi
            sgTitle(iPtr) = sTitle
            sgYear(iPtr) = sYear
            sgPubMed(iPtr) = sPmID
            sgVol(iPtr) = sVol
            sgIssue(iPtr) = sIssue
            sgFirstPage(iPtr) = sFirstPage
            sgLastPage(iPtr) = sLastPage
            sgJournal(iPtr) = sJournal
            sgAuthor1Surname(iPtr) = sAuthor1Surname
            sgAuthor2Surname(iPtr) = sAuthor2Surname
            ' The canonical pointer is not set here, so a slot that was never used starts as a
            ' root.
            igCitationCount(iPtr) = 1
        Else
            ' Example: three citations whose DOIs differ only in case all return the same ID and
            ' leave that record with a count of 3.
            igCitationCount(iPtr) += 1
        End If
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        Return iPtr
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
    End Function
    '==========================================================================================================================================================================================
    Public Function i_CitationCount(ByVal iDocID As Int32) As Int32
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        If iDocID > igDocumentCount Then
            ' IDs above the record count give -1. A record with a pointer reports its root's
            ' count, which holds the merged total only after ConsolidateIndex.
            Return -1
        ElseIf igCanonicalRecord(iDocID) = Nothing Then
            ' For an Int32 field Nothing is 0, so this tests for a root. A negative ID passes the
            ' first test, and the array read then throws, so a caller that can pass negatives has
            ' to catch the exception.
            Return igCitationCount(iDocID)
        Else
            ' After consolidation every member of a group reports the root's total. A root with 3
            ' citations and a merged record with 2 both give 5, although the merged record's own
            ' count is now 0.
            Return igCitationCount(igCanonicalRecord(iDocID))
        End If
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
    End Function
    '==========================================================================================================================================================================================
    Public Function i_CanonicalDocID(ByVal iDocID As Int32) As Int32
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        If iDocID > igDocumentCount Then
            ' Gives -1 above the record count and the ID itself for a root. The pointer is the
            ' root only once ConsolidateCitationCounts has flattened the chains.
            Return -1
        ElseIf igCanonicalRecord(iDocID) = Nothing Then
            Return iDocID
        Else
            ' Before consolidation the pointer can be an intermediate record. With 9 pointing at 5
            ' and 5 pointing at 2, ID 9 gives 5 here, and it gives 2 once the chains are
            ' flattened.
            Return igCanonicalRecord(iDocID)
        End If
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
    End Function
    '==========================================================================================================================================================================================
    Public Sub ConvertSpaceListOfIDsToCanonicalIDsOrCitationCounts(ByRef sInputFile As String, ByVal iColWithIDs As Int32, ByRef sCanonicalIDsFile As String, ByRef sCitationCountIDsFile As String)
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        Dim InFile As System.IO.StreamReader
        Dim OutFileCanonicalIDs, OutFileCitationCounts As System.IO.StreamWriter
        Dim sR() As String
        Dim sInputLine As String
        Dim liRefIDs() As String
        Dim iPos As Int32
        Dim iRefCount, iRefID, iCitationCount As Int32

        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        InFile = New System.IO.StreamReader(sInputFile)
        OutFileCanonicalIDs = New System.IO.StreamWriter(sCanonicalIDsFile)
        OutFileCitationCounts = New System.IO.StreamWriter(sCitationCountIDsFile)
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        sInputLine = InFile.ReadLine()
        ' The first line is copied unchanged to both outputs as a header. On an empty input it is
        ' Nothing, WriteLine writes a blank line, and the loop below does not run.
        OutFileCanonicalIDs.WriteLine(sInputLine)
        OutFileCitationCounts.WriteLine(sInputLine)
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        sInputLine = InFile.ReadLine()
        Do Until sInputLine Is Nothing
            sR = sInputLine.Split(vbTab)
            ' Rows whose ID column is missing or empty are copied unchanged.
            If UBound(sR) >= iColWithIDs AndAlso sR(iColWithIDs).Length > 0 Then
                ' IDs are split on single spaces, so two spaces in a row give an empty entry,
                ' which Val reads as 0 and which is written as -1. The list "12  7" therefore
                ' gives three output entries.
                liRefIDs = sR(iColWithIDs).Split(" ")
                ' Everything after the last tab is replaced by the converted list, so the IDs are
                ' expected in the last column. iColWithIDs only chooses which column is read.
                iPos = sInputLine.LastIndexOf(vbTab)
                ' The last tab itself is kept, so the converted list goes straight after it. For a
                ' line with columns a, b and "3 4", the kept prefix is a, a tab, b and a tab.
                sInputLine = sInputLine.Substring(0, iPos + 1)
                OutFileCanonicalIDs.Write(sInputLine)
                OutFileCitationCounts.Write(sInputLine)
                Try
                    ' Val reads the leading number, so a non-numeric ID gives 0 and is written as
                    ' -1. An ID above the record count makes i_CanonicalDocID return -1, the count
                    ' lookup at -1 throws, and the catch writes -1 to both files. Both files thus
                    ' keep the same number of entries per row.
                    iRefID = Val(liRefIDs(0))
                    ' Val returns a Double, which is rounded when stored in the Int32, so "3.7"
                    ' becomes 4. A number too large for Int32 throws and reaches the catch. Zero
                    ' and negative IDs never reach the lookups.
                    If iRefID > 0 Then
                        iRefID = i_CanonicalDocID(iRefID)
                        ' Both lookups finish before either file is written, so when one of them
                        ' throws, neither file has received anything for this ID, and the catch
                        ' adds exactly one -1 to each. The count is read for the canonical ID,
                        ' which gives the group total after consolidation.
                        iCitationCount = i_CitationCount(iRefID)
                        OutFileCanonicalIDs.Write(iRefID)
                        OutFileCitationCounts.Write(iCitationCount)
                    Else
                        OutFileCanonicalIDs.Write("-1")
                        OutFileCitationCounts.Write("-1")
                    End If
                Catch ex As Exception
                    OutFileCanonicalIDs.Write("-1")
                    OutFileCitationCounts.Write("-1")
                End Try
                ' The first ID is written without a leading space and each later one with a space
                ' before it. The output list therefore keeps the input's single-space layout and
                ' its number of entries.
                For iRefCount = 1 To UBound(liRefIDs)
                    Try
                        iRefID = Val(liRefIDs(iRefCount))
                        If iRefID > 0 Then
                            iRefID = i_CanonicalDocID(iRefID)
                            iCitationCount = i_CitationCount(iRefID)
                            OutFileCanonicalIDs.Write(" " & iRefID)
                            OutFileCitationCounts.Write(" " & iCitationCount)
                        Else
                            OutFileCanonicalIDs.Write(" -1")
                            OutFileCitationCounts.Write(" -1")
                        End If
                    Catch ex As Exception
                        OutFileCanonicalIDs.Write(" -1")
                        OutFileCitationCounts.Write(" -1")
                    End Try
                Next iRefCount
                OutFileCanonicalIDs.WriteLine()
                OutFileCitationCounts.WriteLine()
            Else
                OutFileCanonicalIDs.WriteLine(sInputLine)
                OutFileCitationCounts.WriteLine(sInputLine)
            End If
            sInputLine = InFile.ReadLine()
        Loop
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        InFile.Close()
        OutFileCanonicalIDs.Close()
        OutFileCitationCounts.Close()
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
    End Sub
    '==========================================================================================================================================================================================
    Private Function p_DocumentsAreTheSame(ByRef sAuthor1Surname As String, ByRef sAuthor2Surname As String, ByRef sYear As String, ByRef sTitle As String, ByRef sJournal As String, ByRef sVol As String,
                                           ByRef sIssue As String, ByRef sFirstPage As String, ByRef sLastPage As String, ByRef sDoi As String, ByRef sPmID As String, ByRef sAuthor1Surname2 As String,
                                           ByRef sAuthor2Surname2 As String, ByRef sYear2 As String, ByRef sTitle2 As String, ByRef sJournal2 As String, ByRef sVol2 As String,
                                           ByRef sIssue2 As String, ByRef sFirstPage2 As String, ByRef sLastPage2 As String, ByRef sDoi2 As String, ByRef sPmID2 As String) As Double
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        Dim fResult As Double
        ' Starts at 0. It counts the fields present on both sides, whether they match or not; a
        ' mismatch only lowers fResult.
        Dim iElementsTestedAndPassed As Int32
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        If sDoi.Length > 5 AndAlso sDoi2.Length > 5 Then
            ' A DOI longer than five characters on both sides decides the pair alone. Equal DOIs
            ' give 1, and different ones give 0 even if every other field agrees. The DOI test
            ' comes first, so matching PubMed IDs cannot rescue differing DOIs.
            If sDoi = sDoi2 Then Return 1 Else Return 0
        End If
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        If sPmID.Length > 5 AndAlso sPmID2.Length > 5 Then
            ' Reached only when at least one DOI has five characters or fewer.
            If sPmID = sPmID2 Then Return 1 Else Return 0
        End If
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        fResult = 1 '... calculates negatively
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        If sYear.Length = 4 AndAlso sYear2.Length = 4 Then
            Try
                ' Val reads only leading digits, so a four-character year such as "19xx" gives 19,
                ' and the gap is large enough to return 0. Any gap other than exactly 0, 1 or 2
                ' returns 0, including a fractional one.
                Select Case Math.Abs(Val(sYear) - Val(sYear2))
                    Case 0
                    Case 1
                        ' A one-year gap costs 0.9 and a two-year gap costs 0.5, so with a
                        ' two-year gap the pair can never pass the 0.8 threshold that the callers
                        ' use.
                        fResult *= 0.9
                    Case 2
                        fResult *= 0.5
                    Case Else
                        ' Three or more years apart returns 0 at once, before any other field is
                        ' looked at.
                        Return 0
                End Select
            Catch ex As Exception
            End Try
        End If
        ' The year counts toward the seven required elements whenever both years have four
        ' characters.
        If sYear.Length = 4 AndAlso sYear2.Length = 4 Then
            iElementsTestedAndPassed += 1
        End If
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        If sVol.Length > 0 AndAlso sVol2.Length > 0 Then
            ' Each field below multiplies the score by 0.9 when it differs and counts toward seven
            ' either way. With equal titles, two differing fields give 0.81 and still pass the
            ' callers' 0.8 threshold, while three give 0.729 and fail.
            If sVol <> sVol2 Then fResult *= 0.9
            iElementsTestedAndPassed += 1
        End If
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        If sIssue.Length > 0 AndAlso sIssue2.Length > 0 Then
            If sIssue <> sIssue2 Then fResult *= 0.9
            iElementsTestedAndPassed += 1
        End If
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        If sFirstPage.Length > 0 AndAlso sFirstPage2.Length > 0 Then
            If sFirstPage <> sFirstPage2 Then fResult *= 0.9
            iElementsTestedAndPassed += 1
        End If
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        If sLastPage.Length > 0 AndAlso sLastPage2.Length > 0 Then
            If sLastPage <> sLastPage2 Then fResult *= 0.9
            iElementsTestedAndPassed += 1
        End If
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        If sJournal.Length > 0 AndAlso sJournal2.Length > 0 Then
            If sJournal <> sJournal2 Then fResult *= 0.9
            iElementsTestedAndPassed += 1
        End If
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        If sAuthor1Surname.Length > 0 AndAlso sAuthor1Surname2.Length > 0 Then
            If sAuthor1Surname <> sAuthor1Surname2 Then fResult *= 0.9
            iElementsTestedAndPassed += 1
        End If
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        If sAuthor2Surname.Length > 0 AndAlso sAuthor2Surname2.Length > 0 Then
            If sAuthor2Surname <> sAuthor2Surname2 Then fResult *= 0.9
            iElementsTestedAndPassed += 1
        End If
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        If sTitle.Length > 0 AndAlso sTitle2.Length > 0 Then
            ' A differing title always loses 0.9 on top of the containment factor (0.95) or the
            ' word-overlap factor, so it caps the score at 0.855. Add a one-year gap and the score
            ' falls to 0.9 × 0.855 = 0.7695, under 0.8.
            If sTitle <> sTitle2 Then
                ' IndexOf is case-sensitive here, so a title that contains the other only when
                ' case is ignored is scored by word overlap instead.
                If sTitle.IndexOf(sTitle2) >= 0 Then
                    fResult *= 0.95
                ElseIf sTitle2.IndexOf(sTitle) >= 0 Then
                    fResult *= 0.95
                Else
                    ' Word overlap ranges from 0 to 1. "gene expression in yeast" against "yeast
                    ' gene expression" scores 6/7 ≈ 0.857 here, and 0.771 after the 0.9 below, so
                    ' the pair fails even with every other field equal.
                    fResult *= fTwoSentencesSimilarity(sTitle, sTitle2)
                End If
                fResult *= 0.9
            End If
            ' A title present on both sides counts as one element whether or not it matches.
            iElementsTestedAndPassed += 1
            ' Long titles count as up to three elements. Two records with titles over 60
            ' characters on both sides therefore need only four other shared fields to reach
            ' seven.
            If sTitle.Length > 30 AndAlso sTitle2.Length > 30 Then
                iElementsTestedAndPassed += 1
                If sTitle.Length > 60 AndAlso sTitle2.Length > 60 Then
                    iElementsTestedAndPassed += 1
                End If
            End If
        Else
            ' A title missing on either side costs 0.85. With one other field mismatch the score
            ' is 0.765, and the pair fails the 0.8 threshold.
            fResult *= 0.85
        End If
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        If iElementsTestedAndPassed < 7 Then
            ' Fewer than seven elements returns 0 whatever the score. Without a title, a pair
            ' needs seven of the eight other fields on both sides. A title on both sides lowers
            ' that to six, and titles over 30 characters on both sides lower it to five.
            Return 0
        Else
            ' The score lies between 0 and 1, and only a score above 0.8 makes the callers merge
            ' the pair.
            Return fResult
        End If
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
    End Function
    '==========================================================================================================================================================================================
    Private Function p_DocumentsAreTheSame(ByVal iD1 As Int32, ByVal iD2 As Int32) As Double
        ' The year gap is taken either way round, so the year test does not depend on argument
        ' order.
        Return p_DocumentsAreTheSame(sgAuthor1Surname(iD1), sgAuthor2Surname(iD1), sgYear(iD1), sgTitle(iD1), sgJournal(iD1), sgVol(iD1), sgIssue(iD1), sgFirstPage(iD1), sgLastPage(iD1), sgDoi(iD1), sgPubMed(iD1),
                                     sgAuthor1Surname(iD2), sgAuthor2Surname(iD2), sgYear(iD2), sgTitle(iD2), sgJournal(iD2), sgVol(iD2), sgIssue(iD2), sgFirstPage(iD2), sgLastPage(iD2), sgDoi(iD2), sgPubMed(iD2))
    End Function
    '==========================================================================================================================================================================================
    Private Function s_FirstAuthorLastName(ByRef sAuthors As String) As String
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        Dim iPos As Int32
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        iPos = sAuthors.IndexOf(" ")
        If iPos > 0 Then
            Return sAuthors.Substring(0, iPos)
        Else
            Return ""
        End If
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
    End Function
    '==========================================================================================================================================================================================
    Public Sub ConsolidateIndex()
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        If igDocumentCount < 2 Then Exit Sub
        ' PubMed matches are linked first, then titles, then keys. Each pass only adds links
        ' through PointDocumentToRootEqualDocuments, which joins whole groups, so a record merged
        ' in one pass brings its group into later merges.
        ConsolidatePubMedIds()
        ConsolidateTitles()
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        ConsolidateKeys()
        ' This must run last. It flattens the pointers and moves counts onto roots, so any link
        ' made after it would leave a count on a record that is no longer a root.
        ConsolidateCitationCounts()
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
    End Sub
    '==========================================================================================================================================================================================
    Private Sub ConsolidateKeys()
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        Dim aiIndex(igDocumentCount) As Int32
        Dim iD1 As Int32
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        For iD1 = 1 To igDocumentCount
            ' Starts as the identity list of record numbers, which the sort below reorders by key.
            aiIndex(iD1) = iD1
        Next iD1
        ' Only neighbours in key order are compared, so two copies of a work merge only if their
        ' keys sort next to each other. DOI, PubMed and bibliographic keys are all sorted together
        ' in one list.
        Sort.QuickSortStringsViaIndex(sgKeyInfo, aiIndex, 1, igDocumentCount)
        ' The later record in sort order is passed first. The year test in p_DocumentsAreTheSame
        ' takes the gap either way round, so swapping the arguments does not change it.
        For iD1 = 2 To igDocumentCount
            ' A score of exactly 0.8 does not merge. Neighbours are joined pair by pair, so
            ' records A, B and C in key order end up in one group even if A and C alone would
            ' score 0.8 or less.
            If p_DocumentsAreTheSame(aiIndex(iD1), aiIndex(iD1 - 1)) > 0.8 Then '... no need to test here, not yet decrementing incrementing citation counts
                ' The argument order does not matter, because the callee swaps the two so that the
                ' higher record number points toward the lower.
                PointDocumentToRootEqualDocuments(aiIndex(iD1), aiIndex(iD1 - 1))
            End If
        Next iD1
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
    End Sub
    '==========================================================================================================================================================================================
    Private Sub ConsolidateCitationCounts()
        '***first, need to traverse through pointers until a root is found - do more than twice to ensure removal of chains
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        Dim iD1, iD2, iPointerChangeCount As Int32
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        Do
            ' Counts the pointers changed in this pass. The loop ends after a pass with no
            ' changes.
            iPointerChangeCount = 0
            ' Starts at 2 because pointers only go to lower numbers, so record 1 never has one.
            ' Going upward, a record's target has usually been flattened earlier in the same pass,
            ' so often one pass and a confirming pass are enough.
            For iD1 = 2 To igDocumentCount
                ' This repeats until a full pass changes nothing, so every record points straight
                ' at its root. For a chain 9 → 5 → 2, the first pass sets 9 to 2.
                If (igCanonicalRecord(iD1) > 0) AndAlso (igCanonicalRecord(igCanonicalRecord(iD1)) > 0) Then
                    ' Each change moves the pointer one step nearer the root, and because every
                    ' target is a lower number, the repetition ends.
                    igCanonicalRecord(iD1) = igCanonicalRecord(igCanonicalRecord(iD1))      '... only step if not step already confirmed as exist by last if statement
                    iPointerChangeCount += 1
                End If
            Next iD1
        Loop While iPointerChangeCount <> 0
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        For iD1 = 2 To igDocumentCount
            ' Counts move only after the pointers are flattened, so each count lands on a root
            ' rather than on a merged record. Moved counts are zeroed, so running consolidation
            ' again does not add them twice.
            If (igCanonicalRecord(iD1) > 0) AndAlso (igCitationCount(iD1) > 0) Then
                ' Example: root 2 has count 3, and records 5 and 9, with counts 1 and 2, both
                ' point at 2. Afterwards record 2 holds 6 and records 5 and 9 hold 0.
                igCitationCount(igCanonicalRecord(iD1)) += igCitationCount(iD1)
                igCitationCount(iD1) = 0
            End If
        Next iD1
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
    End Sub
    '==========================================================================================================================================================================================
    Private Sub ConsolidateTitles()
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        Dim iTitleCount, iBestMatch As Int32
        Dim aiIndex(igDocumentCount) As Int32
        Dim iD1, iD2 As Int32
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        For iD1 = 1 To igDocumentCount
            ' In VB a Nothing string equals "", so records whose title was never set are left out
            ' along with empty ones.
            If sgTitle(iD1) <> "" Then
                iTitleCount += 1
                ' Packs the titled records into positions 1 to iTitleCount so that the sort covers
                ' only them.
                aiIndex(iTitleCount) = iD1
            End If
        Next iD1
        ' Only records with a title are sorted, and each is compared only with the title just
        ' before it. Near-identical titles therefore merge only when they sort next to each other.
        Sort.QuickSortStringsViaIndex(sgTitle, aiIndex, 1, iTitleCount)
        For iD1 = 2 To iTitleCount
            iD2 = aiIndex(iD1)
            ' The record just before in title order is the only candidate compared.
            iBestMatch = aiIndex(iD1 - 1)
            If sgTitle(iD2) <> "" AndAlso p_DocumentsAreTheSame(iD2, iBestMatch) > 0.8 Then '... no need to test here, not yet decrementing incrementing citation counts
                ' Identical titles still fail to merge when the years differ by three or more,
                ' because p_DocumentsAreTheSame returns 0 for them.
                PointDocumentToRootEqualDocuments(iBestMatch, iD2)
            End If
        Next
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
    End Sub
    '==========================================================================================================================================================================================
    Private Sub ConsolidatePubMedIds()
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        Dim aiIndex(igDocumentCount) As Int32
        Dim iD1 As Int32
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        For iD1 = 1 To igDocumentCount
            ' Identity list of record numbers, reordered below by PubMed ID.
            aiIndex(iD1) = iD1
        Next iD1
        ' This is an exact string match on non-empty PubMed IDs, with no scoring. Empty IDs sort
        ' together and are skipped.
        Sort.QuickSortStringsViaIndex(sgPubMed, aiIndex, 1, igDocumentCount)
        For iD1 = 2 To igDocumentCount
            ' Unlike p_DocumentsAreTheSame, this accepts any non-empty equal PubMed IDs, however
            ' short, and ignores every other field. A run of three equal IDs is joined pair by
            ' pair into one group.
            If sgPubMed(aiIndex(iD1)) <> "" AndAlso sgPubMed(aiIndex(iD1)) = sgPubMed(aiIndex(iD1 - 1)) Then PointDocumentToRootEqualDocuments(aiIndex(iD1), aiIndex(iD1 - 1))
        Next iD1
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
    End Sub
    '==========================================================================================================================================================================================
    Private Sub ConsolidateDOIs()
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        Dim aiIndex(igDocumentCount) As Int32
        Dim iD1, iD2, iE, iNumberOfDois As Int32
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        For iD1 = 1 To igDocumentCount
            If sgDoi(iD1) <> "" Then
                iNumberOfDois += 1
                aiIndex(iNumberOfDois) = iD1
            End If
        Next iD1
        Sort.QuickSortStringsViaIndex(sgDoi, aiIndex, 1, iNumberOfDois)
        For iE = 2 To iNumberOfDois
            iD2 = aiIndex(iE)
            iD1 = aiIndex(iE - 1)
            If sgDoi(iD2) <> "" Then
                If sgDoi(iD2) = sgDoi(iD1) Then PointDocumentToRootEqualDocuments(iD1, iD2)
            End If
        Next
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
    End Sub
    '==========================================================================================================================================================================================
    Private Sub ConsolidateDOIs_oldfail()
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        Dim aiIndex(igDocumentCount) As Int32
        Dim iD1, iD2, iE As Int32
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        For iD1 = 1 To igDocumentCount
            aiIndex(iD1) = iD1
        Next iD1
        Sort.QuickSortStringsViaIndex(sgDoi, aiIndex, 1, igDocumentCount)
        For iE = 2 To igDocumentCount
            iD1 = aiIndex(iE)
            iD2 = aiIndex(iE - 1)
            If sgDoi(iD1) <> "" Then
                If sgDoi(iD1) = sgDoi(iD2) Then PointDocumentToRootEqualDocuments(iD2, iD1)
            End If
        Next iE
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
    End Sub
    '==========================================================================================================================================================================================
    '==========================================================================================================================================================================================
    Private Sub PointDocumentToRootEqualDocuments_old(ByVal iHigherDocument As Int32, ByVal iLowerDocument As Int32)
        If igCanonicalRecord(iLowerDocument) = Nothing Then
            igCanonicalRecord(iHigherDocument) = iLowerDocument
        Else
            PointDocumentToRootEqualDocuments_old(iLowerDocument, igCanonicalRecord(iLowerDocument))
            igCanonicalRecord(iHigherDocument) = igCanonicalRecord(iLowerDocument)
        End If
    End Sub
    '==========================================================================================================================================================================================
    Private Function i_RootDocument(ByVal iDoc As Int32) As Int32
        ' Follows pointers until one is 0. It ends because each pointer leads to a lower number.
        ' For 9 to 5 to 2 it returns 2, and for a root it returns the argument itself.
        Do While igCanonicalRecord(iDoc) > 0
            iDoc = igCanonicalRecord(iDoc)
        Loop
        Return iDoc
    End Function
    '==========================================================================================================================================================================================
    Private Sub PointDocumentToRootEqualDocuments(ByVal iHigherDocument As Int32, ByVal iLowerDocument As Int32)
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        Dim iholder As Int32
        Dim iRootLower, iRootHigher As Int32
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        If iHigherDocument = iLowerDocument Then
            ' Merging a record with itself is treated as fatal. The message shows the record
            ' number, and End stops the whole application, not just this call.
            MsgBox("Citation index error: " & iHigherDocument)
            End
        End If
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        If iHigherDocument < iLowerDocument Then
            ' After the swap, iLowerDocument holds the smaller number, which every branch below
            ' relies on to keep pointers going downward.
            iholder = iLowerDocument
            iLowerDocument = iHigherDocument
            iHigherDocument = iholder
        End If
        If (igCanonicalRecord(iLowerDocument) = Nothing) AndAlso (igCanonicalRecord(iHigherDocument) = Nothing) Then
            ' Both are roots. For records 4 and 7, record 7 now points at 4.
            igCanonicalRecord(iHigherDocument) = iLowerDocument
        ElseIf igCanonicalRecord(iHigherDocument) = Nothing Then
            ' Only the higher record is a root, so it joins the lower record's target. That target
            ' is the root when the lower record's pointer is already direct; otherwise a chain
            ' remains for ConsolidateCitationCounts to shorten.
            igCanonicalRecord(iHigherDocument) = igCanonicalRecord(iLowerDocument)
        ElseIf igCanonicalRecord(iLowerDocument) = Nothing Then
            ' The higher record already points somewhere and the lower one is a root. Whichever of
            ' the lower record and the higher record's root is larger is pointed at the smaller. If
            ' they are equal, the two are already linked and nothing changes.
            iholder = i_RootDocument(iHigherDocument)
            If iholder < iLowerDocument Then
                ' Example: the higher record 8 has root 3 and the lower record 5 is a root, so 5
                ' now points at 3.
                igCanonicalRecord(iLowerDocument) = iholder
            ElseIf iLowerDocument < iholder Then
                ' Example: the higher record 8 has root 6 and the lower root is 5, so both 6 and 8
                ' point at 5, and the other members of 6's group reach 5 through 6.
                igCanonicalRecord(iholder) = iLowerDocument
                igCanonicalRecord(iHigherDocument) = iLowerDocument
            End If
        Else
            ' Both records already have pointers. The larger root is re-pointed at the smaller,
            ' and the record that led to it follows, so both groups meet at the smaller root.
            ' Equal roots need no change.
            iRootLower = i_RootDocument(iLowerDocument)
            ' Both roots are found by walking the chains, so this branch works even before the
            ' pointers are flattened.
            iRootHigher = i_RootDocument(iHigherDocument)
            If iRootLower < iRootHigher Then
                ' Other members of the larger root's group still point at that root, which now
                ' points at the smaller one. They form chains until ConsolidateCitationCounts
                ' flattens the pointers.
                igCanonicalRecord(iHigherDocument) = iRootLower
                igCanonicalRecord(iRootHigher) = iRootLower
            ElseIf iRootLower > iRootHigher Then
                igCanonicalRecord(iLowerDocument) = iRootHigher
                igCanonicalRecord(iRootLower) = iRootHigher
            End If
        End If
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
    End Sub
    '==========================================================================================================================================================================================
    Public Function b_Load(ByRef sFilename As String) As Boolean
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        Const iD1ID As Int32 = 0
        ' Column positions in the tab-separated rows that Save writes. Columns 13 and 14 are read
        ' by number below.
        Const iD1Doi As Int32 = 1
        Const iD1Title As Int32 = 2
        Const iD1Year As Int32 = 3
        Const iD1PubMedID As Int32 = 4
        Const iD1Vol As Int32 = 5
        Const iD1Issue As Int32 = 6
        Const iD1FirstPage As Int32 = 7
        Const iD1LastPage As Int32 = 8
        Const iD1Journal As Int32 = 9
        Const iD1Authors As Int32 = 10

        Const iD1AuthorsNext As Int32 = 11

        Const iD1KeyInfo As Int32 = 12
        Dim sInputLine As String
        Dim sR() As String
        Dim iPtr As Int32
        Dim bWarningGiven As Boolean
        Dim InFile As System.IO.StreamReader
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        igDocumentCountMax = modBasicFileOperations.i_CountLinesInFile(sFilename, False)
        ' An empty or header-only file returns False, the function's default, without reading any
        ' rows.
        If igDocumentCountMax < 2 Then Exit Function
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        ReDim sgDoi(igDocumentCountMax)
        ReDim sgTitle(igDocumentCountMax)
        ReDim sgYear(igDocumentCountMax)
        ReDim sgPubMed(igDocumentCountMax)
        ReDim sgVol(igDocumentCountMax)
        ReDim sgIssue(igDocumentCountMax)
        ReDim sgFirstPage(igDocumentCountMax)
        ReDim sgLastPage(igDocumentCountMax)
        ReDim sgJournal(igDocumentCountMax)
        ReDim sgAuthor1Surname(igDocumentCountMax)
        ReDim sgAuthor2Surname(igDocumentCountMax)
        ReDim sgKeyInfo(igDocumentCountMax)
        ReDim igKeyLessPtr(igDocumentCountMax)
        ReDim igKeyMorePtr(igDocumentCountMax)
        ReDim igCitationCount(igDocumentCountMax)
        ReDim igCanonicalRecord(igDocumentCountMax)
        ' Lets the Windows Forms message loop run after the large allocation.
        System.Windows.Forms.Application.DoEvents()
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        igDocumentCount = 0
        bWarningGiven = False
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        InFile = New System.IO.StreamReader(sFilename)

        sInputLine = InFile.ReadLine
        ' The first line is a header and is skipped.
        If Not sInputLine Is Nothing Then sInputLine = InFile.ReadLine
        Do Until sInputLine Is Nothing
            sR = sInputLine.Split(vbTab)
            ' Rows with fewer than 15 columns are skipped. The trie is rebuilt from the saved key
            ' in column 12, and the ID in column 0 is not read.
            If UBound(sR) >= 14 Then
                ' The key is rebuilt from the saved key text, not from the fields. Keys that took
                ' in the record count when first made therefore come back exactly as they were.
                iPtr = Trie.i_GetTriePositionForString(sR(iD1KeyInfo), sgKeyInfo, igKeyLessPtr, igKeyMorePtr, igDocumentCount, False)
                ' A position below the current count is taken as a repeated key. Only the first
                ' one is reported, and its row still overwrites the earlier record's fields.
                If iPtr < igDocumentCount AndAlso Not bWarningGiven Then
                    MsgBox("Load error! Citation counts will be incorred. Duplicte key at " & sR(iD1KeyInfo))
                    bWarningGiven = True
                End If
                sgDoi(iPtr) = sR(iD1Doi)
                sgTitle(iPtr) = sR(iD1Title)
                sgYear(iPtr) = sR(iD1Year)
                sgPubMed(iPtr) = sR(iD1PubMedID)
                sgVol(iPtr) = sR(iD1Vol)
                sgIssue(iPtr) = sR(iD1Issue)
                sgFirstPage(iPtr) = sR(iD1FirstPage)
                sgLastPage(iPtr) = sR(iD1LastPage)
                sgJournal(iPtr) = sR(iD1Journal)
                sgAuthor1Surname(iPtr) = sR(iD1Authors)
                sgAuthor2Surname(iPtr) = sR(iD1AuthorsNext)
                ' Columns 13 and 14 must be integers, or CInt throws out of the method. The
                ' canonical pointers are record numbers, so they stay valid only if each row lands
                ' at the position it had when saved.
                igCitationCount(iPtr) = CInt(sR(13))
                igCanonicalRecord(iPtr) = CInt(sR(14))

            End If
            sInputLine = InFile.ReadLine
        Loop
        ' The result is True only when no repeated key was seen. That includes a file whose rows
        ' were all too short to load.
        InFile.Close()
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        Return Not bWarningGiven
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
    End Function
    '==========================================================================================================================================================================================
    Public Sub Save(ByRef sFilename As String)
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        Dim OutFile As System.IO.StreamWriter
        Dim i As Int32
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        OutFile = New System.IO.StreamWriter(sFilename, False)
        ' Column order must match the constants in b_Load: ID 0 through KeyInfo 12, then citation
        ' count 13 and canonical pointer 14. Slot 0 is never written.
        OutFile.WriteLine("ID" & vbTab & "Doi" & vbTab & "Title" & vbTab & "Year" & vbTab & "PubMed" & vbTab & "Vol" & vbTab & "Issue" & vbTab & "FirstPage" & vbTab & "LastPage" & vbTab & "Journal" & vbTab & "Author1Surname" & vbTab & "Author2Surname" & vbTab & "KeyInfo " & vbTab & "CitationCount" & vbTab & "CanonicalKeyID")
        ' Records are written in position order from 1, and the ID column is just the position. A
        ' field containing a tab or a line break would shift columns on reload, so stored fields
        ' must not contain them.
        For i = 1 To igDocumentCount
            ' Counts and pointers are written as plain integers, which CInt in b_Load reads back.
            OutFile.WriteLine(CStr(i) & vbTab & sgDoi(i) & vbTab & sgTitle(i) & vbTab & sgYear(i) & vbTab & sgPubMed(i) & vbTab & sgVol(i) & vbTab & sgIssue(i) & vbTab & sgFirstPage(i) & vbTab & sgLastPage(i) & vbTab & sgJournal(i) & vbTab & sgAuthor1Surname(i) & vbTab & sgAuthor2Surname(i) & vbTab & sgKeyInfo(i) & vbTab & CStr(igCitationCount(i)) & vbTab & CStr(igCanonicalRecord(i)))
        Next
        OutFile.Close()
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
    End Sub
    '==========================================================================================================================================================================================
    Private Function fTwoSentencesSimilarity(ByRef sSentence1 As String, ByRef sSentence2 As String) As Double
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        Dim asSentence1(), asSentence2() As String
        Dim a, b, iMatches As Int32
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        If sSentence1 = "" OrElse sSentence2 = "" Then
            ' Either title empty gives 0. p_DocumentsAreTheSame calls this only with both titles
            ' non-empty.
            Return 0
        Else
            ' After s_StripAccentMarks, commas, semicolons and full stops are removed, hyphens
            ' become spaces, and the text is lowercased and split on single spaces. "Cell-cycle
            ' control." becomes the words cell, cycle and control.
            asSentence1 = (modBasicFileOperations.s_StripAccentMarks(sSentence1)).Replace(",", "").Replace(";", "").Replace(".", "").Replace("-", " ").ToLower.Split(" ")
            asSentence2 = (modBasicFileOperations.s_StripAccentMarks(sSentence2)).Replace(",", "").Replace(";", "").Replace(".", "").Replace("-", " ").ToLower.Split(" ")

            If UBound(asSentence1) < 0 OrElse UBound(asSentence2) < 0 Then
                Return 0
            Else
                ' The same words in the same order score 1 at once.
                If UBound(asSentence1) = UBound(asSentence2) Then
                    ' Words are compared position by position only when both titles have the same
                    ' number of words.
                    For a = 0 To UBound(asSentence1)
                        If asSentence1(a) = asSentence2(a) Then iMatches += 1
                    Next a
                    If iMatches = UBound(asSentence1) + 1 Then Return 1
                End If

                ' Otherwise each word of either title that is found anywhere in the other counts
                ' once, and the total is divided by the combined word count. "a b c" against "a b
                ' d" gives (2 + 2) / 6 ≈ 0.67. Consecutive spaces yield empty words, which match
                ' each other.
                iMatches = 0
                ' First pass: each word of the first title found anywhere in the second adds 1.
                ' Exit For stops at the first hit, so a word adds at most 1.
                For a = 0 To UBound(asSentence1)
                    For b = 0 To UBound(asSentence2)
                        If asSentence1(a) = asSentence2(b) Then
                            iMatches += 1       '...could be multiple matches, from a to several b's but unlikely and will just slightly increase match rate 
                            Exit For
                        End If
                    Next b
                Next a
                ' The second pass does the same from the second title's side, so the total is at
                ' most the combined word count.
                For b = 0 To UBound(asSentence2)
                    For a = 0 To UBound(asSentence1)
                        If asSentence2(b) = asSentence1(a) Then
                            iMatches += 1
                            Exit For
                        End If
                    Next a
                Next b
                ' The denominator is the total word count of both titles, since each UBound is one
                ' less than its count. "data data" against "data" finds 2 and then 1, giving 3 / 3
                ' = 1.
                Return iMatches / (UBound(asSentence1) + UBound(asSentence2) + 2)
            End If
        End If
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
    End Function
    '==========================================================================================================================================================================================
    Public Sub ConvertSpaceListOfIDsToYears(ByRef sInputFile As String, ByVal iColWithIDs As Int32, ByRef sYearFile As String)
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        Dim InFile As System.IO.StreamReader
        Dim OutFileYears As System.IO.StreamWriter
        Dim sR() As String
        Dim sInputLine As String
        Dim liRefIDs() As String
        Dim iPos As Int32
        Dim iRefCount, iRefID As Int32

        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        InFile = New System.IO.StreamReader(sInputFile)
        ' There is only one output file. The header line and unconverted rows are copied to it
        ' unchanged, as in ConvertSpaceListOfIDsToCanonicalIDsOrCitationCounts.
        OutFileYears = New System.IO.StreamWriter(sYearFile)
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        sInputLine = InFile.ReadLine()
        OutFileYears.WriteLine(sInputLine)
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        sInputLine = InFile.ReadLine()
        Do Until sInputLine Is Nothing
            sR = sInputLine.Split(vbTab)
            ' Years come from the listed record itself, not its canonical record. An ID beyond the
            ' arrays throws, and it is written as -1 just like an ID with no stored year.
            If UBound(sR) >= iColWithIDs AndAlso sR(iColWithIDs).Length > 0 Then
                liRefIDs = sR(iColWithIDs).Split(" ")
                iPos = sInputLine.LastIndexOf(vbTab)
                ' As in the other converter, only the part up to and including the last tab is
                ' kept before the years are appended.
                sInputLine = sInputLine.Substring(0, iPos + 1)
                OutFileYears.Write(sInputLine)
                Try
                    iRefID = Val(liRefIDs(0))
                    If iRefID > 0 Then
                        ' An ID above the record count but within the arrays reads an unset slot,
                        ' which equals "" here and gives -1. Only IDs beyond the arrays reach the
                        ' catch.
                        If sgYear(iRefID) <> "" Then
                            ' The stored year text is written as it is, so it need not be four
                            ' digits.
                            OutFileYears.Write(sgYear(iRefID))
                        Else
                            OutFileYears.Write("-1")
                        End If
                    Else
                        OutFileYears.Write("-1")
                    End If
                Catch ex As Exception
                    OutFileYears.Write("-1")
                End Try
                ' Later years are written with a leading space, so each input entry gives exactly
                ' one output entry.
                For iRefCount = 1 To UBound(liRefIDs)
                    Try
                        iRefID = Val(liRefIDs(iRefCount))
                        If iRefID > 0 Then
                            If sgYear(iRefID) <> "" Then
                                OutFileYears.Write(" " & sgYear(iRefID))
                            Else
                                OutFileYears.Write(" -1")
                            End If
                        Else
                            OutFileYears.Write(" -1")
                        End If
                    Catch ex As Exception
                        OutFileYears.Write(" -1")
                    End Try
                Next iRefCount
                OutFileYears.WriteLine()
            Else
                OutFileYears.WriteLine(sInputLine)
            End If
            sInputLine = InFile.ReadLine()
        Loop
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
        InFile.Close()
        OutFileYears.Close()
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------
    End Sub
    '==========================================================================================================================================================================================
End Class
