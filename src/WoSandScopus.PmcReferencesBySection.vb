' Turns PubMed Central article XML and tab-separated section tables into tab-separated reports of
' which references are cited in which section, and which section headings each journal uses. The
' per-article routines read the metadata, filter by document type, extract the reference list and
' sort an index over the reference IDs. They then walk the body section by section, collecting the
' rid of each xref and expanding ranges such as 3–7 through PmcListOfRefIDs, and write one row per
' section plus a final row for references never cited. The header routines must run first because
' they write the column headers and reset the shared DOI list arrays. The journal report reads
' rows grouped by journal folder, counts headings in a trie and prints each group when the folder
' changes.
Option Strict Off
Option Explicit On

Partial Module WoSandScopus

    ''' <summary>
    ''' Tells whether a raw section heading belongs to the chosen standard section, and an empty
    ''' choice accepts every heading. The parameter is ByRef, so once the early returns are passed
    ''' the caller's heading is left lowercased and standardised.
    ''' </summary>
    Private Function b_PmcSectionNamesMatch(ByRef sSectionToCheck As String, ByRef sSectionToProcessStandardName As String) As Boolean


        If sSectionToProcessStandardName = "" Then Return True ' Selected all
        If sSectionToCheck = "" Then Return False
        ' An exact, case-sensitive match succeeds before any lowercasing, e.g. "Methods" against
        ' "Methods".
        If sSectionToCheck = sSectionToProcessStandardName Then Return True

        sSectionToCheck = sSectionToCheck.ToLower

        Call PmcStandardiseSectionHeading(sSectionToCheck)

        ' i_PmcIdentifySection maps the standardised heading to an igPmcSection constant. Types
        ' other than the six checked below fall through to False, and the Conclusion type accepts
        ' both "Conclusion" and "Conclusions".
        Dim iSectionTypeToProcess As Integer = i_PmcIdentifySection(sSectionToCheck)
        If iSectionTypeToProcess = igPmcSection_Intro Then
            If sSectionToProcessStandardName = "Introduction" Then Return True
        ElseIf iSectionTypeToProcess = igPmcSection_Background Then
            If sSectionToProcessStandardName = "Background" Then Return True
        ElseIf iSectionTypeToProcess = igPmcSection_Methods Then
            If sSectionToProcessStandardName = "Methods" Then Return True
        ElseIf iSectionTypeToProcess = igPmcSection_Results Then
            If sSectionToProcessStandardName = "Results" Then Return True
        ElseIf iSectionTypeToProcess = igPmcSection_Discussion Then
            If sSectionToProcessStandardName = "Discussion" Then Return True
        ElseIf iSectionTypeToProcess = igPmcSection_Conclusion Then
            If sSectionToProcessStandardName = "Conclusion" Then Return True
            If sSectionToProcessStandardName = "Conclusions" Then Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Reads a tab-separated table whose rows must arrive grouped by the folder in column 3, since
    ''' a group is printed as soon as that column changes; a folder that reappears later starts a
    ''' new output row. Column 4 holds the journal name, and the even columns from 6 on hold section
    ''' headings, which are counted per group.
    ''' </summary>
    Public Sub PmcSectionsByJournal(ByRef sSourceFile As String, ByRef sTargetFile As String,
       ByRef frmSearch As Search)

        Dim iColumnJournal As Integer = 3
        Dim iColumnSection As Integer = 4
        Dim iColumnFirstAuthor As Integer = 6
        Dim sLine() As String
        Dim sJournal As String
        Dim sJournalPrev As String = ""
        Dim sJournalFolder As String
        Dim iArticles As Integer
        Dim i As Integer
        Dim iJournals As Integer
        ' Capacities start at 10000 and double whenever the count reaches them: once 10000 entries
        ' are stored, the next insert first grows the arrays to 20000. The journal-name arrays
        ' below follow the same rule.
        Dim iSectionNameCountMax As Integer = 10000
        Dim sSectionName(iSectionNameCountMax) As String
        Dim iSectionNameFreq(iSectionNameCountMax) As Integer
        Dim iSectionNameLength(iSectionNameCountMax) As Integer
        ' The array passed here as iSectionNameBytePosInRecord is the one
        ' PmcPrintSectionsByJournal receives and prints as iSectionFreq. iSectionNameFreq and
        ' iSectionNameLength are the arrays PmcLoadDefaultFolders receives as its less and more
        ' pointers.
        Dim iSectionNameBytePosInRecord(iSectionNameCountMax) As Integer
        Dim iSectionCount As Integer
        Dim iJournalLcCountMax As Integer = 10000
        Dim sJournalLc(iJournalLcCountMax) As String
        Dim iJournalLcCharacters(iJournalLcCountMax) As Integer
        Dim iJournalLcPos(iJournalLcCountMax) As Integer
        Dim iJournalLcCount As Integer
        Dim srIn As System.IO.StreamReader = New System.IO.StreamReader(sSourceFile)
        Dim swOut As System.IO.StreamWriter = New System.IO.StreamWriter(sTargetFile)
        swOut.WriteLine("SourceFolder" & vbTab & "SourceJournal" & vbTab &
           "Articles" & vbTab & "SourceJournalOthers" & vbTab & "SectionsList")

        Dim sInLine As String = srIn.ReadLine

        ' The first line is read and dropped as the header; an empty file leaves sInLine Nothing
        ' and skips the loop.
        If Not sInLine Is Nothing Then sInLine = srIn.ReadLine

        Do While Not sInLine Is Nothing
            sLine = sInLine.Split(vbTab)
            ' Rows with fewer than six fields are skipped without counting as articles or
            ' affecting grouping.
            If UBound(sLine) < 5 Then
            Else
                sJournalFolder = sLine(iColumnJournal)
                If sJournalFolder <> sJournalPrev Then
                    ' Skipped for the very first group, when there is no previous folder to print.
                    If sJournalPrev <> "" Then
                        Call PmcPrintSectionsByJournal(sJournalPrev, sJournal, sJournalLc, iJournalLcCount,
                    sSectionName, iSectionNameBytePosInRecord, iSectionCount, iArticles, swOut)
                        ' Resetting the count and clearing the counter and pointer arrays lets the
                        ' next group rebuild its trie from index 1. sSectionName keeps its old
                        ' strings, but the printer reads entries only up to iSectionCount.
                        iSectionCount = 0
                        ReDim iSectionNameFreq(iSectionNameCountMax)
                        ReDim iSectionNameLength(iSectionNameCountMax)
                        ReDim iSectionNameBytePosInRecord(iSectionNameCountMax)
                    End If
                    ' The default headings are inserted at the start of every group, before any of
                    ' its data rows.
                    Call PmcLoadDefaultFolders(sSectionName, iSectionNameFreq, iSectionNameLength, iSectionCount)
                    If iJournalLcCount > 0 Then
                        ' Clearing only entries 1 to iJournalLcCount is enough because the name
                        ' list is read only up to its count.
                        For i = 1 To iJournalLcCount
                            iJournalLcCharacters(i) = 0
                            iJournalLcPos(i) = 0
                            sJournalLc(i) = ""
                        Next
                        iJournalLcCount = 0

                    End If



                    ' The printed journal name is the one on the group's first row; later rows'
                    ' names only feed the lowercased name list.
                    sJournal = sLine(iColumnSection)
                    sJournalPrev = sJournalFolder
                    iArticles = 0
                    iJournals = iJournals + 1
                    ' Every 100th group updates the form caption and pumps the message queue so
                    ' the window stays responsive during long runs.
                    If iJournals Mod 100 = 0 Then
                        frmSearch.Text = iJournals & " journals to: " & sJournalPrev
                        Application.DoEvents()
                    End If
                End If
                If iJournalLcCount = iJournalLcCountMax Then
                    iJournalLcCountMax = iJournalLcCountMax * 2
                    ReDim Preserve sJournalLc(iJournalLcCountMax)
                    ReDim Preserve iJournalLcCharacters(iJournalLcCountMax)
                    ReDim Preserve iJournalLcPos(iJournalLcCountMax)
                End If

                Call i_GetTriePositionForString(sLine(iColumnSection).Trim.ToLower,
                     sJournalLc, iJournalLcCharacters, iJournalLcPos, iJournalLcCount,
                     False)
                iArticles = iArticles + 1
                ' Fields 6, 8, 10 and so on are read as headings and the odd fields between them
                ' are skipped, so a row with 10 fields (UBound 9) yields headings from fields 6
                ' and 8.
                For i = iColumnFirstAuthor To UBound(sLine) Step 2
                    If iSectionCount = iSectionNameCountMax Then
                        iSectionNameCountMax = iSectionNameCountMax * 2
                        ReDim Preserve sSectionName(iSectionNameCountMax)
                        ReDim Preserve iSectionNameFreq(iSectionNameCountMax)
                        ReDim Preserve iSectionNameLength(iSectionNameCountMax)
                        ReDim Preserve iSectionNameBytePosInRecord(iSectionNameCountMax)
                    End If

                    ' Normalising first matters because PmcSectionTitleAbbreviationsConvert
                    ' compares whole lowercase strings, e.g. " Intro " becomes "intro" and then
                    ' "introduction".
                    sLine(i) = sLine(i).ToLower.Trim
                    PmcSectionTitleAbbreviationsConvert(sLine(i))
                    Call i_GetTriePositionForStringAndRecordCount(sLine(i), 1, sSectionName,
                         iSectionNameBytePosInRecord, iSectionNameFreq, iSectionNameLength,
                         iSectionCount)
                Next
            End If

            sInLine = srIn.ReadLine

        Loop
        ' The last group is printed after the loop because no folder change follows it; with no
        ' data rows nothing but the header is written.
        If iSectionCount > 0 Then
            Call PmcPrintSectionsByJournal(sJournalPrev, sJournal, sJournalLc, iJournalLcCount,
                    sSectionName, iSectionNameBytePosInRecord, iSectionCount, iArticles, swOut)
        End If

        srIn.Close()
        swOut.Close()
    End Sub
    ''' <summary>
    ''' Seeds each group's heading trie with twelve fixed headings. That is the same number as
    ''' iSectionLimit in PmcPrintSectionsByJournal, which prints its first twelve entries in stored
    ''' order before sorting the rest by count.
    ''' </summary>
    Private Sub PmcLoadDefaultFolders(ByRef sSectionName() As String, ByRef iSectionNameLessPtr() As Integer,
                                      ByRef iSectionNameMorePtr() As Integer, ByRef iSectionCount As Integer)
        'These get put into the list only if they are not already there
        Call i_GetTriePositionForString("[preamble]", sSectionName, iSectionNameLessPtr,
                                        iSectionNameMorePtr, iSectionCount, False)
        Call i_GetTriePositionForString("introduction", sSectionName, iSectionNameLessPtr,
                                        iSectionNameMorePtr, iSectionCount, False)

        ' materials|methods is the form PmcSectionTitleAbbreviationsConvert gives both spellings
        ' of materials and methods, so those headings land on this entry.
        Call i_GetTriePositionForString("materials|methods", sSectionName, iSectionNameLessPtr,
                                        iSectionNameMorePtr, iSectionCount, False)
        Call i_GetTriePositionForString("materials", sSectionName, iSectionNameLessPtr,
                                        iSectionNameMorePtr, iSectionCount, False)
        Call i_GetTriePositionForString("methods", sSectionName, iSectionNameLessPtr,
                                        iSectionNameMorePtr, iSectionCount, False)

        Call i_GetTriePositionForString("data analysis", sSectionName, iSectionNameLessPtr,
                                        iSectionNameMorePtr, iSectionCount, False)

        Call i_GetTriePositionForString("results", sSectionName, iSectionNameLessPtr,
                                        iSectionNameMorePtr, iSectionCount, False)
        Call i_GetTriePositionForString("discussion", sSectionName, iSectionNameLessPtr,
                                        iSectionNameMorePtr, iSectionCount, False)
        Call i_GetTriePositionForString("limitations", sSectionName, iSectionNameLessPtr,
                                        iSectionNameMorePtr, iSectionCount, False)
        Call i_GetTriePositionForString("conclusion", sSectionName, iSectionNameLessPtr,
                                        iSectionNameMorePtr, iSectionCount, False)
        Call i_GetTriePositionForString("[endtext]", sSectionName, iSectionNameLessPtr,
                                        iSectionNameMorePtr, iSectionCount, False)
        Call i_GetTriePositionForString("[blank]", sSectionName, iSectionNameLessPtr,
                                        iSectionNameMorePtr, iSectionCount, False)

    End Sub
    ''' <summary>
    ''' Only whole-string matches are converted, so "intro to methods" is left unchanged, and the
    ''' input must already be lowercased and trimmed.
    ''' </summary>
    Private Sub PmcSectionTitleAbbreviationsConvert(ByRef sSectionTitleLc As String)
        If sSectionTitleLc = "intro" Then sSectionTitleLc = "introduction"

        If sSectionTitleLc = "conclusions" Then sSectionTitleLc = "conclusion"

        If sSectionTitleLc = "materialsandmethods" Then sSectionTitleLc = "materials|methods"

        If sSectionTitleLc = "materials and methods" Then sSectionTitleLc = "materials|methods"
    End Sub
    ''' <summary>
    ''' Writes one output row: folder, journal, article count and the other lowercased journal
    ''' names, then heading and count pairs. Each heading therefore takes two columns under the
    ''' single SectionsList header.
    ''' </summary>
    Private Sub PmcPrintSectionsByJournal(ByRef sFolder As String, ByRef sJournal As String,
    ByRef sJournalLc() As String, ByVal iJournalLcCount As Integer,
    ByRef sSectionName() As String, ByRef iSectionFreq() As Integer, ByVal iSectionCount As Integer,
    ByVal iArticleCount As Integer, ByRef swOut As System.IO.StreamWriter)
        Dim i As Integer
        Dim iSectionLimit As Integer = 12
        ' The hexadecimal entity for an ampersand is turned back into "&" in the printed journal
        ' name.
        If sJournal.IndexOf("&#x00026;") > 0 Then sJournal = sJournal.Replace("&#x00026;", "&")
        swOut.Write(sFolder & vbTab & sJournal & vbTab & iArticleCount & vbTab)
        ' Entry 1 of the name list is not written; entries from 2 on are joined with "|", and
        ' nothing is written when only one name was stored.
        If iJournalLcCount > 1 Then swOut.Write(sJournalLc(2))
        For i = 3 To iJournalLcCount
            swOut.Write("|" & sJournalLc(i))
        Next

        ' Up to 13 headings are printed in stored order. With 14 or more, entries 1-12 keep stored
        ' order and only entries from 13 on are ordered by descending count, e.g. with 20
        ' headings, 13-20 are sorted.
        If iSectionCount <= iSectionLimit + 1 Then
            For i = 1 To iSectionCount
                swOut.Write(vbTab & sSectionName(i) & vbTab & iSectionFreq(i))
            Next
        Else
            For i = 1 To iSectionLimit
                swOut.Write(vbTab & sSectionName(i) & vbTab & iSectionFreq(i))
            Next
            ' Only slots 13 to iSectionCount of the index are filled, matching the range handed to
            ' the sort, and counts and names are then read through the index.
            Dim iSectionSorted(iSectionCount) As Integer
            For i = iSectionLimit + 1 To iSectionCount
                iSectionSorted(i) = i
            Next


            Call QuickSortNumbersDescendingViaIndex(iSectionFreq, iSectionSorted, iSectionLimit + 1, iSectionCount)
            For i = iSectionLimit + 1 To iSectionCount
                swOut.Write(vbTab & sSectionName(iSectionSorted(i)) & vbTab & iSectionFreq(iSectionSorted(i)))
            Next
        End If

        swOut.WriteLine()
    End Sub
    ''' <summary>
    ''' Returns the cleaned, lowercased title of the section whose tag starts at iSecStart, or an
    ''' empty string when the tag end or the &lt;title&gt; falls past iSecEnd. Any &lt;title&gt;
    ''' before iSecEnd is accepted, so the first one after the opening tag is taken even if it sits
    ''' inside a nested element.
    ''' </summary>
    Private Function s_PmcSectionTitle(ByRef sXML As String, ByVal iSecStart As Integer,
            ByVal iSecEnd As Integer) As String
        ' The first '>' found three characters past the tag start is taken as the end of the
        ' opening sec tag.
        Dim iTitlePos As Integer = sXML.IndexOf(">", iSecStart + 3)
        If iTitlePos < 0 Then Return "" 'should never happen
        If iTitlePos > iSecEnd Then Return ""

        Dim iNamePos As Integer = sXML.IndexOf("<title>", iTitlePos)
        If iNamePos < 0 Then Return "" 'preamble
        If iNamePos > iSecEnd Then Return ""

        Dim sBody As String = s_TextInMiddle(sXML, "<title>", "</title>", iNamePos, iSecEnd).ToLower.Trim

        ' Embedded tabs or line breaks would split the tab-separated output row, so they are
        ' cleaned whenever any is present.
        If sBody.IndexOf(vbTab) >= 0 Or sBody.IndexOf(vbCr) >= 0 Or sBody.IndexOf(vbLf) >= 0 Then
            sBody = s_CleanTextFromTabCrLf(sBody)
        End If

        Call PmcStandardiseSectionHeading(sBody)

        Return sBody


    End Function
    ''' <summary>
    ''' Writes the column headers for the citation-index output and the journal info file, then
    ''' resets the shared DOI list to one million slots with a count of 0. It must run before any
    ''' article is processed, and calling it again discards the collected DOIs.
    ''' </summary>
    Private Sub PmcCitationIndexListReferencesBySectionFromXmlFileHeaders(ByRef swOut As System.IO.StreamWriter)
        swOut.WriteLine("SourcePmcID" & vbTab & "Journal" & vbTab & "Year" & vbTab &
                        "Section" & vbTab & "RefIdList")
        swgJournalInfoList.WriteLine("DOI" & vbTab & "PmcID" & vbTab & "Source" & vbTab & "PubYear" & vbTab &
                        "RefType" & vbTab & "Title")

        igPmcDoiListMax = 1000000
        igPmcDoiListCount = 0
        ReDim sgPmcDoiList(igPmcDoiListMax)
        ReDim igPmcDoiListLessPtr(igPmcDoiListMax)
        ReDim igPmcDoiListMorePtr(igPmcDoiListMax)
    End Sub
    ''' <summary>
    ''' Same as the citation-index header routine, except that the main output has a SourceDoi
    ''' column and no Journal or Year columns, matching the rows that
    ''' PmcListReferencesBySectionFromXmlFile writes.
    ''' </summary>
    Private Sub PmcListReferencesBySectionFromXmlFileHeaders(ByRef swOut As System.IO.StreamWriter)
        swOut.WriteLine("SourcePmcID" & vbTab & "SourceDoi" & vbTab & "Section" & vbTab & "RefDoiList")
        swgJournalInfoList.WriteLine("DOI" & vbTab & "PmcID" & vbTab & "Source" & vbTab & "PubYear" & vbTab &
                        "RefType" & vbTab & "Title")
        igPmcDoiListMax = 1000000
        igPmcDoiListCount = 0
        ReDim sgPmcDoiList(igPmcDoiListMax)
        ReDim igPmcDoiListLessPtr(igPmcDoiListMax)
        ReDim igPmcDoiListMorePtr(igPmcDoiListMax)
    End Sub
    ''' <summary>
    ''' Handles one article for the citation index. Articles rejected by the type filter are dropped
    ''' before anything is written; otherwise a journal info row is written,
    ''' PmcAddReferencesToCitationIndex fills sDoi, and references are listed by section with PMC
    ''' ID, journal and year as leading columns.
    ''' </summary>
    Private Sub PmcCitationIndexReferencesBySectionFromXmlFile(ByRef sXML As String, ByRef sFile As String,
       ByRef sTypesToProcess() As String, ByVal bUseNAforMissingDocuments As Boolean,
            ByVal bReportTitleIfNoTypeTag As Boolean, ByRef ogCi As CitationIndex,
            ByRef swOut As System.IO.StreamWriter)

        ' Reference arrays start with 200 slots, and iArrayMax is passed to the extractor along
        ' with them.
        Dim iArrayMax As Integer = 200
        Dim i As Integer
        Dim sSourceDoiList(iArrayMax) As String
        Dim srList(iArrayMax) As String
        Dim sRefDoiList(iArrayMax) As String
        Dim sRefTitleList(iArrayMax) As String
        Dim sRefYearList(iArrayMax) As String
        Dim sRefJournalList(iArrayMax) As String
        Dim sRefVolumeList(iArrayMax) As String
        Dim sRefIssueList(iArrayMax) As String
        Dim sRefFirstPageList(iArrayMax) As String
        Dim sRefLastPageList(iArrayMax) As String
        Dim sRefArticleIdList(iArrayMax) As String
        Dim sRefTypeList(iArrayMax) As String
        Dim sCollabList(iArrayMax) As String
        Dim iRefCount As Integer
        Dim sSourceYear As String
        Dim sSourceJournal As String
        Dim sPmcID As String
        Dim sSourceDoi As String
        Dim sSourceType As String
        Dim sSourceTitle As String
        Call PmcExtractMetaData(sXML, sSourceJournal, sSourceTitle, sSourceYear, sPmcID, sSourceDoi,
             sSourceType)
        'if has the right doc type then call standard function
        If b_ItemInArrayOrArrayIsEmpty(sSourceType, sTypesToProcess) = False Then Exit Sub
        swgJournalInfoList.WriteLine(sSourceDoi & vbTab & sPmcID & vbTab & sSourceJournal & vbTab &
            sSourceYear & vbTab & sSourceType & vbTab & sSourceTitle)
        Call PmcExtractReferencesFromReferenceListExtended(sXML, sSourceDoiList, srList, sRefDoiList,
            sRefTitleList, sRefYearList, sRefJournalList,
        sRefVolumeList, sRefIssueList, sRefFirstPageList,
        sRefLastPageList, sRefArticleIdList, sRefTypeList, sCollabList, iRefCount, iArrayMax)
        ' sDoi is sized from the extracted count, so slots 1 to iRefCount line up with the
        ' reference arrays.
        Dim sDoi(iRefCount) As String

        'get doi strings
        Call PmcAddReferencesToCitationIndex(srList, sRefDoiList, sRefTitleList,
            sRefYearList, sRefJournalList,
        sRefVolumeList, sRefIssueList, sRefFirstPageList,
        sRefLastPageList, sRefArticleIdList, sRefTypeList, sCollabList, iRefCount, ogCi, sDoi)

        ' The index starts as 1 to iRefCount and is sorted by the strings in sSourceDoiList. The
        ' nested lister receives those strings as sRefInternalID together with this index.
        Dim iRefIndex(iRefCount) As Integer
        For i = 1 To iRefCount
            iRefIndex(i) = i
        Next
        Call QuickSortStringsViaIndex(sSourceDoiList, iRefIndex, 1, iRefCount)

        'print list using index with the doi strings
        Call PmcListReferencesBySectionNested(sXML, sPmcID & vbTab & sSourceJournal & vbTab & sSourceYear,
        sSourceDoiList, iRefIndex, sDoi, iRefCount, bUseNAforMissingDocuments, bReportTitleIfNoTypeTag, swOut)
    End Sub
    ''' <summary>
    ''' Same flow as the citation-index version with fewer reference fields. The source is saved by
    ''' DOI when it has one, articles with no references stop after that, and srList is passed to
    ''' the nested lister as sRefDoiOrID.
    ''' </summary>
    Private Sub PmcListReferencesBySectionFromXmlFile(ByRef sXML As String, ByRef sTypesToProcess() As String,
                ByVal bUseNAforMissingDoi As Boolean, ByVal bReportTitleIfNoTypeTag As Boolean,
                ByRef swOut As System.IO.StreamWriter)
        Dim iArrayMax As Integer = 200
        Dim i As Integer
        Dim sSourceDoiList(iArrayMax) As String
        Dim srList(iArrayMax) As String
        Dim sRefDoiList(iArrayMax) As String
        Dim sRefTitleList(iArrayMax) As String
        Dim sRefYearList(iArrayMax) As String
        Dim sRefJournalList(iArrayMax) As String
        Dim sRefVolumeList(iArrayMax) As String
        Dim iRefCount As Integer
        Dim sSourceYear As String
        Dim sSourceJournal As String
        Dim sPmcID As String
        Dim sSourceDoi As String
        Dim sSourceType As String
        Dim sSourceTitle As String
        Call PmcExtractMetaData(sXML, sSourceJournal, sSourceTitle, sSourceYear, sPmcID, sSourceDoi,
             sSourceType)
        'if has the right doc type then call standard function
        If b_ItemInArrayOrArrayIsEmpty(sSourceType, sTypesToProcess) Then
            If sSourceDoi <> "" Then Call PmcSaveReferenceByDoi(sSourceDoi, sPmcID, sSourceJournal, sSourceTitle,
                     sSourceYear, "Journal", False)
            Call PmcExtractReferencesFromReferenceList(sXML, sSourceDoiList, srList, sRefDoiList,
            sRefTitleList, sRefYearList, sRefJournalList,
            sRefVolumeList, iRefCount, iArrayMax)
            ' Returning here keeps the sort and the body scan from running on an empty list, while
            ' the source saved above is kept.
            If iRefCount < 1 Then Exit Sub

            Call PmcSaveReferencesByDoiToJinfoFile(srList, sRefDoiList,
                 sRefTitleList, sRefYearList, sRefJournalList,
                 sRefVolumeList, iRefCount, False)
            Dim iRefIndex(iRefCount) As Integer

            For i = 1 To iRefCount
                iRefIndex(i) = i
            Next
            Call QuickSortStringsViaIndex(sSourceDoiList, iRefIndex, 1, iRefCount)
            Call PmcListReferencesBySectionNested(sXML, sPmcID & vbTab & sSourceDoi,
        sSourceDoiList, iRefIndex, srList, iRefCount, bUseNAforMissingDoi, bReportTitleIfNoTypeTag, swOut)
        End If

    End Sub

    ''' <summary>
    ''' Scans the body one &lt;sec id="..."&gt; at a time, taking each region up to the first
    ''' &lt;/sec&gt; after it. A section holding subsections therefore ends at the first
    ''' subsection's close, and text before the next section start is not scanned.
    ''' </summary>
    Private Sub PmcListReferencesBySection_IgnoreNestingUsePreviousLabel(ByRef sPmcXML As String,
    ByRef sSourcePmcID As String, ByRef sSourceDoi As String,
    ByRef sRefInternalID() As String, ByRef iRefInternalIDIndex() As Integer,
    ByRef sRefDoi() As String, ByRef iRefCount As Integer, ByVal bPrintBlankDois As Boolean,
    ByRef swOut As System.IO.StreamWriter)

        ' No <body> or no references means no rows at all, not even the row of unmatched
        ' references.
        Dim iDocBodyPos As Integer = sPmcXML.IndexOf("<body>")
        If iDocBodyPos < 0 Then Exit Sub
        If iRefCount = 0 Then Exit Sub
        ' bRefAlreadyDone is shared by all sections and the final pass, so references marked
        ' during the scan are left out of the closing row.
        Dim bRefAlreadyDone(iRefCount) As Boolean
        Dim iSectionPos As Integer
        Dim iRefPos As Integer
        Dim i As Integer
        Dim sSection As String
        Dim sSectionLast As String
        Dim sRefString As String
        Dim sThisRefString As String
        Dim iRefEndEnd As Integer
        Dim sRefStartId As String
        Dim sRefEndId As String

        Do
            sSectionLast = sSection
            iSectionPos = sPmcXML.IndexOf("<sec id=""", iDocBodyPos + 4)
            If iSectionPos < 0 Then Exit Do
            iDocBodyPos = sPmcXML.IndexOf("</sec>", iSectionPos + 5)
            If iDocBodyPos < 0 Then Exit Do

            ' A region without a sec-type attribute inherits the previous region's label, e.g. an
            ' untyped subsection after a "methods" region is reported as methods; before any typed
            ' region the label is empty.
            sSection = s_TextInMiddle(sPmcXML, "sec-type=""", """", iSectionPos, iDocBodyPos)

            If sSection = "" Then sSection = sSectionLast

            sThisRefString = ""
            ' Only xrefs written with ref-type first and rid second, exactly as in this pattern,
            ' are found, and the loop stops at the first one past the region end.
            iRefPos = sPmcXML.IndexOf("<xref ref-type=""bibr"" rid=""", iSectionPos)
            iRefEndEnd = -1
            Do While iRefPos > 0 And iRefPos < iDocBodyPos
                sRefStartId = s_TextInMiddle(sPmcXML, " rid=""", """", iRefPos, iDocBodyPos)
                If sRefStartId <> "" Then
                    Call FindAndAddRefDoiToList(sRefStartId, sRefInternalID,
                            iRefInternalIDIndex, iRefCount, sRefDoi, bRefAlreadyDone, bPrintBlankDois,
                            sThisRefString)
                    ' iRefEndEnd is -1 for the first xref of a region, so a range can only join
                    ' two xrefs within the same region.
                    If iRefEndEnd > 0 Then
                        If iRefPos - iRefEndEnd < 13 Then
                            sRefString = sPmcXML.Substring(iRefEndEnd + 1, iRefPos - iRefEndEnd - 1)
                            ' A gap of under 13 characters between the end of the previous xref
                            ' and this one is read as a range only when it holds an en dash
                            ' entity, " to " or a 3-character " - ". For example,
                            ' "...>3</xref>&#x02013;<xref ..." leaves a 9-character gap, so the
                            ' IDs from the previous rid to this one are added as well.
                            If sRefString.IndexOf("&#x02013;") >= 0 Or sRefString.IndexOf(" to ") >= 0 Or
                                    (sRefString.Length < 4 And sRefString.IndexOf(" - ") >= 0) Then
                                Dim sRefIdList() As String
                                Call PmcListOfRefIDs(sRefEndId, sRefStartId, sRefIdList)
                                If sRefIdList Is Nothing = False Then
                                    For i = 0 To UBound(sRefIdList)
                                        Call FindAndAddRefDoiToList(sRefIdList(i),
                        sRefInternalID, iRefInternalIDIndex, iRefCount, sRefDoi,
                        bRefAlreadyDone, bPrintBlankDois, sThisRefString)
                                    Next
                                End If

                            End If
                        End If
                    End If
                    ' The previous rid is remembered only when the current one is non-empty, and
                    ' it serves as the start of any range to the next xref.
                    sRefEndId = sRefStartId
                End If
                ' Searching from 20 characters on skips the opening tag. Adding 6 puts iRefEndEnd
                ' on the '>' of </xref>, which keeps the gap text taken above exact, and without a
                ' closing tag the next '>' is used instead.
                iRefEndEnd = sPmcXML.IndexOf("</xref>", iRefPos + 20)
                If iRefEndEnd < 0 Then
                    iRefEndEnd = sPmcXML.IndexOf(">", iRefPos + 20)
                Else
                    iRefEndEnd = iRefEndEnd + 6
                End If
                If iRefEndEnd < 0 Then Exit Do
                iRefPos = sPmcXML.IndexOf("<xref ref-type=""bibr"" rid=""", iRefEndEnd)
            Loop
            ' A region with no cited references writes no row.
            If sThisRefString <> "" Then
                swOut.WriteLine(sSourcePmcID & vbTab & sSourceDoi & vbTab & sSection &
                    vbTab & sThisRefString)
            End If

        Loop
        sThisRefString = ""
        ' References never marked during the scan are joined with spaces into one final row with
        ' an empty section column.
        For i = 1 To iRefCount
            If bRefAlreadyDone(i) Then Continue For
            If sThisRefString = "" AndAlso sRefDoi(i).Length > 3 Then
                sThisRefString = sRefDoi(i)
            Else
                sThisRefString = sThisRefString & " " & sRefDoi(i)
            End If
        Next i
        If sThisRefString <> "" Then swOut.WriteLine(sSourcePmcID & vbTab & sSourceDoi &
                    vbTab & vbTab & sThisRefString)

    End Sub

    ''' <summary>
    ''' Works like the previous-label scan, with these differences.
    ''' PmcFindNextSectionStartAndEndAndGaps supplies each section's start, end and label, and any
    ''' xref with a rid is considered. A dash-only gap also marks a range, and uncited references go
    ''' in a row labelled [uncited].
    ''' </summary>
    Private Sub PmcListReferencesBySectionNested(ByRef sPmcXML As String,
    sSourceDocInfo As String,
    ByRef sRefInternalID() As String,
    ByRef iRefInternalIDIndex() As Integer, ByRef sRefDoiOrID() As String,
    ByRef iRefCount As Integer, ByVal bUseNAforMissingDoi As Boolean,
    ByVal bReportTitleIfNoTypeTag As Boolean, ByRef swOut As System.IO.StreamWriter)

        Dim iDocBodyPos As Integer = sPmcXML.IndexOf("<body>")
        If iDocBodyPos < 0 Then Exit Sub
        If iRefCount = 0 Then Exit Sub
        Dim bRefAlreadyDone(iRefCount) As Boolean
        Dim iRefPos As Integer
        Dim i As Integer
        Dim iSecStart As Integer
        Dim sSection As String
        Dim sRefString As String
        Dim sThisRefString As String
        Dim iRefEndEnd As Integer
        Dim sRefStartId As String
        Dim sRefEndId As String
        Dim sRefIdList() As String

        Do
            Call PmcFindNextSectionStartAndEndAndGaps(sPmcXML,
                iDocBodyPos + 4, bReportTitleIfNoTypeTag, iSecStart, iDocBodyPos, sSection)

            ' The loop ends only when no further section start is found; iDocBodyPos now holds the
            ' section end and is the next search start.
            If iSecStart < 0 Then Exit Do

            sThisRefString = ""
            iRefPos = sPmcXML.IndexOf("<xref ", iSecStart)
            iRefEndEnd = -1
            Do While iRefPos > 0 And iRefPos < iDocBodyPos
                'sRefStartId is being used in lots of funky ways: 1: the ID of the ref it is
                'processing at the momen in the LOOP, 2: last ID in the group in versions
                'of the program that processed ranges like Smith-Jones.
                'I decided to loop through all the rids in a group once it is saved, not once
                'it is processed, and I check if the xref element is just a former ref in a 
                'group of refs.  I use a character range ("to" or -) to make a rough guess whether it is in a former
                ' ref in a group of refs (version that
                'called references in range an reference).
                'I have made a very crude guess about which types of refs have real character ranges
                'e.g. smith-jones, jones et al. strings in parentheses wouldn't be counted
                sRefStartId = s_PmcXrefGetRefIDIfBibr(sPmcXML, iRefPos)
                If sRefStartId <> "" Then
                    Call FindAndAddRefDoiToList(sRefStartId, sRefInternalID,
                            iRefInternalIDIndex, iRefCount, sRefDoiOrID, bRefAlreadyDone, bUseNAforMissingDoi,
                            sThisRefString)
                    If iRefEndEnd > 0 Then
                        'check if there is a length between the refs so it
                        ' looks as if one could have been a one of a pair
                        ' such as Jones to Smith
                        Const iRateCheck As Integer = 13
                        ' The gap is iRefPos - iRefEndEnd. With "&#x02013;" between the tags it is
                        ' 10, which is under the limit of 13.
                        If iRefPos - iRefEndEnd < iRateCheck Then
                            'does the element siting between the 2 end refs, look like a "to" or "-"
                            sRefString = sPmcXML.Substring(iRefEndEnd + 1, iRefPos - iRefEndEnd - 1)
                            ' The fourth test accepts a gap shorter than 3 characters holding a
                            ' hyphen, e.g. "-" or " -", which the spaced " - " test would miss.
                            If sRefString.IndexOf("&#x02013;") >= 0 Or sRefString.IndexOf(" to ") >= 0 Or
                                    (sRefString.Length < 4 And sRefString.IndexOf(" - ") >= 0) Or
                                    (sRefString.Length < iRateCheck - 10 And sRefString.IndexOf("-") >= 0) Then
                                'get the ids of all the refs in the string assuming it is a former group
                                Call PmcListOfRefIDs(sRefEndId, sRefStartId, sRefIdList)
                                If sRefIdList Is Nothing = False Then
                                    For i = 0 To UBound(sRefIdList)
                                        Call FindAndAddRefDoiToList(sRefIdList(i),
                        sRefInternalID, iRefInternalIDIndex, iRefCount, sRefDoiOrID,
                        bRefAlreadyDone, bUseNAforMissingDoi, sThisRefString)
                                    Next
                                End If

                            End If
                        End If
                    End If
                    sRefEndId = sRefStartId
                End If
                ' As in the previous-label scan, iRefEndEnd lands on the closing '>', so the next
                ' gap substring starts right after it.
                iRefEndEnd = sPmcXML.IndexOf("</xref>", iRefPos + 20)
                If iRefEndEnd < 0 Then
                    iRefEndEnd = sPmcXML.IndexOf(">", iRefPos + 20)
                Else
                    iRefEndEnd = iRefEndEnd + 6
                End If
                If iRefEndEnd < 0 Then Exit Do
                iRefPos = sPmcXML.IndexOf("<xref ", iRefEndEnd)
            Loop
            If sThisRefString <> "" Then
                swOut.WriteLine(sSourceDocInfo & vbTab & sSection &
                    vbTab & sThisRefString)
            End If

        Loop
        ' For uncited references, an identifier longer than 3 characters is written as is. Shorter
        ' ones become NA when bUseNAforMissingDoi is set and are dropped otherwise, e.g. "10.1/x",
        ' "", "10.2/y" give "10.1/x NA 10.2/y".
        sThisRefString = ""
        For i = 1 To iRefCount
            If bRefAlreadyDone(i) Then Continue For
            If sThisRefString = "" Then
                If sRefDoiOrID(i).Length > 3 Then
                    sThisRefString = sRefDoiOrID(i)
                Else
                    If bUseNAforMissingDoi Then sThisRefString = "NA"
                End If
            Else
                If sRefDoiOrID(i).Length > 3 Then
                    sThisRefString = sThisRefString & " " & sRefDoiOrID(i)
                Else
                    If bUseNAforMissingDoi Then sThisRefString = sThisRefString & " NA"
                End If
            End If
        Next i
        ' Trim removes any space left at either end by the joins.
        If sThisRefString <> "" Then swOut.WriteLine(sSourceDocInfo & vbTab & "[uncited]" &
            vbTab & sThisRefString.Trim)

    End Sub
    ''' <summary>
    ''' Takes the first '&gt;' from five characters past the tag start as the end of the opening tag
    ''' and returns the value between ' rid="' and the next quote within that span. With no '&gt;'
    ''' it returns an empty string.
    ''' </summary>
    Private Function s_PmcXrefGetRefIDIfBibr(ByRef sPmcXml As String, ByVal iXrefStartPos As Integer) As String
        Dim iXrefEndPos As Integer = sPmcXml.IndexOf(">", iXrefStartPos + 5)
        If iXrefEndPos < 0 Then Return ""
        Return s_TextInMiddle(sPmcXml, " rid=""", """", iXrefStartPos, iXrefEndPos)

    End Function

End Module
