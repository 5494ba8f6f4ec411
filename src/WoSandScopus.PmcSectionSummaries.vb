' Walks a folder tree of PMC article XML files and sends each file to an extraction routine chosen
' by an integer mode, writing tab-separated rows to a target file. The public entry point writes a
' header row for the chosen mode and opens the writers every file shares: swOut, the journal-info
' writer swgJournalInfoList and the citation index ogCi. It then recurses through the folders,
' closes the writers and, in the citation-index modes, consolidates and saves the index. A
' per-article section summary records each section heading with the length of its stripped text.
' PmcSectionsByCategory reads such summaries twice: first to rank headings by overall frequency in
' a trie, then to total them per category.
Imports System.IO
Imports System.Xml
Partial Module WoSandScopus
    ''' <summary>
    ''' swOut is opened in every mode except igPmcCitationIndex, which only fills ogCi, so the close
    ''' at the end uses the same test. Both lists are pipe-separated, and an empty list still splits
    ''' into one "" element. b_ItemInArrayOrArrayIsEmpty reads that single "" as "no type filter".
    ''' </summary>
    Public Sub PmcExtractSpecifiedInfoFromAllXmlFilesInFolderAndSubfolders(ByRef sPmcFolder As String, iSpecifiedInformation As Integer, ByRef sTargetFile As String, ByRef sTargetJinfoFile As String,
                                          ByRef sSearchStringsList As String, ByRef sTypesToProcessList As String,
                                            iWhereToSearch As Integer, ByRef frmSearch As Search)
        ' It is constant, so the by-section routines that receive it always get True.
        Const bReportTitleIfNoTypeTag As Boolean = True
        Dim sTypesToProcess As String() = sTypesToProcessList.Split("|")
        Dim sSearchStrings As String() = sSearchStringsList.Split("|")
        Dim swOut As StreamWriter
        If iSpecifiedInformation <> igPmcCitationIndex Then swOut = New StreamWriter(sTargetFile)
        Try
        Select Case iSpecifiedInformation
            Case igPmcExtractEmails
                PmcExtractEmailInfoFromXmlFileHeader(swOut)
            Case igPmcListReferences
                PmcExtractReferencesFromXmlFileHeader(swOut)
            Case igPmcListReferencesBySection
                ' Only the two by-section modes open the journal-info writer, so the cleanup below
                ' checks it for Nothing before closing it.
                swgJournalInfoList = New StreamWriter(sTargetJinfoFile)
                PmcListReferencesBySectionFromXmlFileHeaders(swOut)
            Case igPmcSummariseSections
                PmcSectionsSummariseByArticleFromXmlFileHeader(swOut)
            Case igPmcTextMatch
                PmcCountFrequencyOfTextsInArticleBodiesFromXmlFileHeader(sSearchStrings, swOut)
            Case igPmcCitationIndex
                ' Each run builds a new index, so citations from an earlier run in the same
                ' process are not mixed in.
                ogCi = New CitationIndex
                ogCi.Initialise(0)
            Case igPmcCitationIndexAndIdListBySection
                ogCi = New CitationIndex
                ogCi.Initialise(0)
                swgJournalInfoList = New StreamWriter(sTargetJinfoFile)
                PmcCitationIndexListReferencesBySectionFromXmlFileHeaders(swOut)
            Case igPmcDataSharingStatementsExtract
                PmcDataSharingStatementsExtractFromXmlFileHeader(swOut)
            Case igPmcTextMatchContextSave
                ' This mode writes its header inline instead of calling a header routine.
                swOut.WriteLine("Query" & vbTab & "Context" & vbTab & "PMC" & vbTab & "Folder" & vbTab & "Journal" & vbTab &
                                "Title" & vbTab & "Year" & vbTab & "ID" & vbTab & "Doi" & vbTab & "Type")
            Case igPmcPubDates
                PmcPubDatesFromXmlFileHeader(swOut)
        End Select
        PmcExtractSpecifiedInfoFromAllXmlFilesInFolderAndSubfoldersInternal(sPmcFolder, iSpecifiedInformation,
                        sSearchStrings, sTypesToProcess, bReportTitleIfNoTypeTag, iWhereToSearch, swOut, frmSearch)
        Catch
            If swOut IsNot Nothing Then swOut.Close()
            If swgJournalInfoList IsNot Nothing Then swgJournalInfoList.Close()
            swgJournalInfoList = Nothing
            Throw
        End Try
        ' Here the same condition as the open guards the close, because swOut is Nothing in plain
        ' citation-index mode.
        If iSpecifiedInformation <> igPmcCitationIndex Then swOut.Close()
        If swgJournalInfoList IsNot Nothing Then
            ' A failure while closing the journal writer is ignored, and the field is cleared
            ' either way.
            Try
                swgJournalInfoList.Close()
            Catch ex As Exception

            End Try
            swgJournalInfoList = Nothing
        End If
        ' The index is consolidated and saved only after every file in the tree has been added.
        ' Consolidate must run before Save.
        If iSpecifiedInformation = igPmcCitationIndex OrElse iSpecifiedInformation = igPmcCitationIndexAndIdListBySection Then
            frmSearch.Text = "Consolidating citation index"
            ' DoEvents lets the form repaint its new caption before the long step blocks the UI
            ' thread.
            Application.DoEvents()
            ogCi.ConsolidateIndex()
            frmSearch.Text = "Saving citation index"
            Application.DoEvents()
            ogCi.Save(s_ChopFileNameExtension(sTargetFile) & "CitationIndex.txt")
        End If
        If iSpecifiedInformation = igPmcCitationIndexAndIdListBySection Then
            frmSearch.Text = "Making canonical and citation count indexes"
            Application.DoEvents()
            ' This step reads sTargetFile back, so it must come after swOut was closed above.
            ogCi.ConvertSpaceListOfIDsToCanonicalIDsOrCitationCounts(sTargetFile, 4,
                        s_ChopFileNameExtension(sTargetFile) & "CanonicalIDs.txt", s_ChopFileNameExtension(sTargetFile) & "CitationCounts.txt")
        End If
        ' Releases the index so its memory can be reclaimed between runs.
        If iSpecifiedInformation = igPmcCitationIndex OrElse iSpecifiedInformation = igPmcCitationIndexAndIdListBySection Then ogCi = Nothing
    End Sub
    ''' <summary>
    ''' Processes every file in a folder before descending into its subfolders, so rows come out in
    ''' depth-first, pre-order folder order.
    ''' </summary>
    Private Sub PmcExtractSpecifiedInfoFromAllXmlFilesInFolderAndSubfoldersInternal(ByRef sFolder As String, iSpecifiedInformation As Integer,
                   ByRef sSearchStrings As String(), ByRef sTypesToProcess As String(), bReportTitleIfNoTypeTag As Boolean, iWhereToSearch As Integer,
                        ByRef swOut As StreamWriter, ByRef frmSearch As Search)
        Dim sFilesXML As String() = Directory.GetFiles(sFolder, "*.nxml")
        ' Plain .xml files are used only when a folder has no .nxml files. A folder holding both
        ' kinds is processed for its .nxml files alone.
        If sFilesXML.Length = 0 Then sFilesXML = Directory.GetFiles(sFolder, "*.xml")
        ' Static counters keep their values for the life of the process. iFoldersVisited counts folders visited
        ' and iSubfoldersFound the subfolders found so far, so the caption shows "1/0" at the root and "2/3" on
        ' entering the first of three subfolders. They are not reset between runs.
        Static iFoldersVisited, iSubfoldersFound As Integer
        iFoldersVisited = iFoldersVisited + 1
        frmSearch.Text = CStr(iFoldersVisited) & "/" & iSubfoldersFound & ": " & sFolder
        Application.DoEvents()
        Dim a, iNrOfFiles As Integer
        Dim sSubfolders As String()
        ' UBound of an empty array is -1, so an empty folder skips the loop.
        iNrOfFiles = UBound(sFilesXML)
        For a = 0 To iNrOfFiles
            PmcExtractSpecifiedInfoFromXmlFile(sFilesXML(a), iSpecifiedInformation,
                        sSearchStrings, sTypesToProcess, bReportTitleIfNoTypeTag, iWhereToSearch, swOut)
        Next
        sSubfolders = Directory.GetDirectories(sFolder, "*.*")
        ' Adds the number of direct subfolders. For example, three subfolders add UBound 2 + 1 =
        ' 3.
        If UBound(sSubfolders) >= 0 Then iSubfoldersFound = iSubfoldersFound + (1 + UBound(sSubfolders))
        For a = 0 To UBound(sSubfolders)
            PmcExtractSpecifiedInfoFromAllXmlFilesInFolderAndSubfoldersInternal(sSubfolders(a), iSpecifiedInformation,
                        sSearchStrings, sTypesToProcess, bReportTitleIfNoTypeTag, iWhereToSearch, swOut, frmSearch)
        Next
    End Sub
    ''' <summary>
    ''' Reads the whole file into a string and passes it to the routine for the mode. A first search
    ''' string of "NA" switches the by-section modes to section titles only.
    ''' </summary>
    Private Sub PmcExtractSpecifiedInfoFromXmlFile(ByRef sFileName As String, iSpecifiedInformation As Integer,
                     ByRef sSearchStrings As String(), ByRef sTypesToProcess As String(),
                       bReportTitleIfNoTypeTag As Boolean, iWhereToSearch As Integer, ByRef swOut As StreamWriter)
        Dim bSectionTitlesOnly As Boolean = False
        Dim sXML As String
        ' Split always returns at least one element, so index 0 exists even when the search list
        ' is empty.
        If sSearchStrings(0) = "NA" Then bSectionTitlesOnly = True
        sXML = s_ReadFile(sFileName)
        Select Case iSpecifiedInformation
            Case igPmcExtractEmails
                PmcExtractEmailInfoFromXmlFile(sXML, swOut)
            Case igPmcListReferences
                PmcExtractReferencesFromXmlFile(sXML, sTypesToProcess, swOut)
            Case igPmcListReferencesBySection
                PmcListReferencesBySectionFromXmlFile(sXML, sTypesToProcess, bSectionTitlesOnly, bReportTitleIfNoTypeTag, swOut)
            Case igPmcSummariseSections
                PmcSectionsSummariseByArticleFromXmlFile(sXML, sFileName, sTypesToProcess, swOut)
            Case igPmcTextMatch
                PmcCountFrequencyOfTextsInArticleBodiesFromXmlFile(sXML, sFileName, sSearchStrings, sTypesToProcess, iWhereToSearch, swOut)
            Case igPmcCitationIndex
                PmcIndexReferencesFromXmlFile(sXML, sFileName, sTypesToProcess, ogCi)
            Case igPmcCitationIndexAndIdListBySection
                PmcCitationIndexReferencesBySectionFromXmlFile(sXML, sFileName, sTypesToProcess, bSectionTitlesOnly, bReportTitleIfNoTypeTag, ogCi, swOut)
            Case igPmcDataSharingStatementsExtract
                PmcDataSharingStatementsExtractFromXmlFile(sXML, sFileName, sTypesToProcess, swOut)
            Case igPmcTextMatchContextSave
                PmcSaveSearchMatchContextsInArticleBodyLcFromXmlFile(sXML, sFileName, sSearchStrings, sTypesToProcess, iWhereToSearch, swOut)
            Case igPmcPubDates
                PmcPubDatesFromXmlFile(sXML, sTypesToProcess, swOut)
        End Select
    End Sub
    ''' <summary>
    ''' Collects at most iMaxRefs references into parallel arrays filled from index 1, so element 0
    ''' stays unused. Only references typed "journal" that have a source, book or article title are
    ''' added to the citation index.
    ''' </summary>
    Private Sub PmcIndexReferencesFromXmlFile(ByRef sXML As String, ByRef sFile As String, ByRef sTypesToProcess As String(), ByRef ogCi As CitationIndex)
        Dim iMaxRefs As Integer = 200
        Dim iLast, a As Integer
        Dim sRef(iMaxRefs) As String
        Dim sTitle(iMaxRefs) As String
        Dim sDOI(iMaxRefs) As String
        Dim sBottitle(iMaxRefs) As String
        Dim sSecTitle(iMaxRefs) As String
        Dim sISSN(iMaxRefs) As String
        Dim sPubType(iMaxRefs) As String
        Dim sPubID(iMaxRefs) As String
        Dim sCitationID(iMaxRefs) As String
        Dim sLastName(iMaxRefs) As String
        Dim sFirstName(iMaxRefs) As String
        Dim sYear(iMaxRefs) As String
        Dim sIssue(iMaxRefs) As String
        Dim sArticleSourceID As String
        Dim sArticleDOI As String
        Dim sSourceJournal As String
        Dim sArticleYear As String
        Dim sArticleTitle As String
        Dim sArticleType As String
        PmcExtractMetaData(sXML, sSourceJournal, sArticleTitle, sArticleYear, sArticleSourceID, sArticleDOI, sArticleType)
        ' An empty type filter lets every article type through.
        If b_ItemInArrayOrArrayIsEmpty(sArticleType, sTypesToProcess) Then
            PmcExtractReferencesFromReferenceListExtended(sXML, sRef, sTitle, sDOI, sBottitle, sSecTitle, sISSN, sPubType, sPubID,
                                               sCitationID, sLastName, sFirstName, sYear, sIssue, iLast, iMaxRefs)
            For a = 1 To iLast
                If sPubType(a) = "journal" AndAlso (sSecTitle(a) <> "" OrElse sBottitle(a) <> "" OrElse sTitle(a) <> "") Then
                    ogCi.i_AddCitation(sPubID(a), sCitationID(a), sISSN(a), sSecTitle(a), sBottitle(a),
                                       sLastName(a), sFirstName(a), sYear(a), sIssue(a), sTitle(a), sDOI(a))
                End If
            Next
        End If
    End Sub
#Region "Processing reference sections"
    ''' <summary>
    ''' Used to count frequencies of section headers in PMC bodies
    ''' </summary>
    Private Sub PmcSectionsSummariseByArticleFromXmlFileHeader(ByRef swOut As StreamWriter)
        ' Besides the header, this resets the shared DOI list capacity and count before a run.
        swOut.WriteLine("SourcePmcID" & vbTab & "SourceDoi" & vbTab & "Title" & vbTab & "SourceFolder" & vbTab & "SourceJournal" &
                       vbTab & "PubYear" & vbTab & "SectionsList")
        igPmcDoiListMax = 1000000
        igPmcDoiListCount = 0
    End Sub
    Private Sub PmcSectionsSummariseByArticleFromXmlFile(ByRef sXML As String, ByRef sFile As String,
                                    ByRef sTypesToProcess As String(), ByRef swOut As StreamWriter)
        Dim sFolder As String
        Dim sPMC, sTitle, sDoi, sPubyear, sJournal, sArticleType As String
        ' Only the file's final folder name goes into the SourceFolder column.
        sFolder = s_FolderFinalOfFile(sFile)
        PmcExtractMetaData(sXML, sJournal, sTitle, sPubyear, sPMC, sDoi, sArticleType)
        If b_ItemInArrayOrArrayIsEmpty(sArticleType, sTypesToProcess) Then
            PmcSectionsSummarise(sXML, sFolder, sPMC, sDoi, sTitle, sJournal, sPubyear, swOut)
        End If
    End Sub
    ''' <summary>
    ''' Returns True for an empty array, or for a single "" element as produced by splitting an
    ''' empty list, so no filter means accept all. Otherwise the match is exact and case-sensitive:
    ''' {"review-article"} with "editorial" gives False.
    ''' </summary>
    Private Function b_ItemInArrayOrArrayIsEmpty(ByRef sItem As String, ByRef sArray As String()) As Boolean
        Dim a As Integer
        If UBound(sArray) < 0 Then
            Return True
        ElseIf UBound(sArray) = 0 AndAlso sArray(0) = "" Then
            Return True
        End If
        For a = 0 To UBound(sArray)
            If sItem = sArray(a) Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Summarises the sections in the PMCbody by their subject headings
    ''' </summary>
    Private Sub PmcSectionsSummarise(ByRef sPmcXML As String, ByRef sSourceFolder As String, ByRef sSourcePmcID As String, ByRef sSourceDoi As String,
                 ByRef sArticleTitle As String, ByRef sJournal As String, ByRef sPubYear As String, ByRef swOut As StreamWriter)
        ' Writes one row per article: metadata, then heading and text-length pairs for each
        ' distinct section heading in the body. Text before the first section becomes
        ' "[preamble]", and text after the last section becomes "[endtext]".
        Dim iPos, iBodyEnd, iSecStart, iEndOfTagPos, iEndOfLastTagPos As Integer
        Dim sSubHead As String
        Dim sText, sSectionList As String
        iPos = sPmcXML.IndexOf("<body>")
        ' An article without a body still gets a row, with an empty section list.
        If iPos < 0 Then
            swOut.WriteLine(sSourcePmcID & vbTab & sSourceDoi & vbTab & sArticleTitle & vbTab & sSourceFolder & vbTab & sJournal & vbTab & sPubYear & vbTab)
            Exit Sub
        End If
        ' 6 is the length of "<body>", so iEndOfTagPos is the first character of the body content.
        iEndOfTagPos = iPos + 6
        iBodyEnd = sPmcXML.IndexOf("</body", iPos)
        ' Without a closing body tag, the body is taken to run almost to the end of the document.
        If iBodyEnd < 0 Then iBodyEnd = sPmcXML.Length - 2
        iSecStart = sPmcXML.IndexOf("<sec", iPos)
        Do
            ' After this call the loop treats iSecStart as the start of the next section, iPos as
            ' its end and sSubHead as its heading. The next search begins just past the previous
            ' end.
            PmcFindNextSectionStartAndEndAndGaps(sPmcXML, iPos + 5, True, iSecStart, iPos, sSubHead)
            ' The loop stops when no further section exists or the next one lies after the body,
            ' for example in back matter.
            If iSecStart < 0 OrElse iSecStart > iBodyEnd Then Exit Do
            ' Text outside sections is counted below as "[preamble]" and "[endtext]".
            If sSubHead = "[nosection]" Then Continue Do
            ' The preamble is recorded only before any section is listed. The gap must exceed 10
            ' characters and the stripped text must also exceed 10.
            If sSectionList = "" AndAlso iSecStart - iEndOfTagPos > 10 Then
                sText = sPmcXML.Substring(iEndOfTagPos, iSecStart - iEndOfTagPos)
                sText = s_StripTagsFromHTML(sText)
                If sText.Length > 10 Then sSectionList = "[preamble]" & vbTab & sText.Length
            End If
            ' Moves past the ">" that closes the opening sec tag. If there is no ">", IndexOf
            ' gives -1, and the +1 gives 0, which the test below catches.
            iSecStart = sPmcXML.IndexOf(">", iSecStart + 4)
            iSecStart = iSecStart + 1
            ' If the tag end is missing or lies past the section end, the row is written with what
            ' was gathered so far and the article ends there.
            If iSecStart <= 0 OrElse iSecStart + 1 > iPos Then
                swOut.WriteLine(sSourcePmcID & vbTab & sSourceDoi & vbTab & sArticleTitle & vbTab & sSourceFolder & vbTab & sJournal & vbTab & sPubYear & vbTab & sSectionList)
                Exit Sub
            End If
            sText = sPmcXML.Substring(iSecStart, iPos - iSecStart)

            sText = s_StripTagsFromHTML(sText)
            ' Text is measured after tags are stripped. A heading seen again in the same article
            ' keeps its first length.
            PmCAddSectionToListIfNotPresent(sSectionList, sSubHead, sText.Length)
            iEndOfLastTagPos = iPos
        Loop
        ' Skips six characters past the last recorded section end. When no section was recorded
        ' the value becomes exactly 6, and the > 6 test then skips the end text.
        iEndOfLastTagPos = iEndOfLastTagPos + 6
        If iEndOfLastTagPos > 6 AndAlso iEndOfLastTagPos < iBodyEnd Then
            sText = sPmcXML.Substring(iEndOfLastTagPos, iBodyEnd - iEndOfLastTagPos)
            sText = s_StripTagsFromHTML(sText)
            ' End text needs more than 50 stripped characters, against more than 10 for the
            ' preamble.
            If sText.Length > 50 Then PmCAddSectionToListIfNotPresent(sSectionList, "[endtext]", sText.Length)
        End If

        swOut.WriteLine(sSourcePmcID & vbTab & sSourceDoi & vbTab & sArticleTitle & vbTab & sSourceFolder & vbTab & sJournal & vbTab & sPubYear & vbTab & sSectionList)
    End Sub
    ''' <summary>
    ''' Appends a heading and value pair unless the heading is already a whole field in the list,
    ''' and empty headings become "[blank]". For example, with list "Introduction\t120", adding
    ''' "Intro" finds a substring match. But neither tab-bounded "Intro" nor "Intro\t" at position 0
    ''' is present, so the pair is appended.
    ''' </summary>
    Private Sub PmCAddSectionToListIfNotPresent(ByRef sSectionListTabSep As String, ByRef sNewHeader As String, iNewValue As Integer)
        If sNewHeader = "" Then sNewHeader = "[blank]"
        If sSectionListTabSep = Nothing OrElse sSectionListTabSep = "" Then
            sSectionListTabSep = sNewHeader & vbTab & iNewValue
        ElseIf sSectionListTabSep.IndexOf(sNewHeader) >= 0 Then
            ' These checks separate a real field match from a substring of a longer heading or of
            ' a number.
            If sSectionListTabSep.IndexOf(vbTab & sNewHeader & vbTab) >= 0 Then Exit Sub
            If sSectionListTabSep.IndexOf(sNewHeader & vbTab) = 0 Then Exit Sub
            sSectionListTabSep = sSectionListTabSep & vbTab & sNewHeader & vbTab & iNewValue
        Else
            sSectionListTabSep = sSectionListTabSep & vbTab & sNewHeader & vbTab & iNewValue
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Sorts the summary file on the category column, then makes two passes over it. The first
    ''' ranks headings by frequency; the second writes one row per category. An existing "Sorted"
    ''' file is reused as is, so it has to be deleted when the source file changes.
    ''' </summary>
    Public Sub PmcSectionsByCategory(ByRef sSourceFile As String, iSMCategoryCol As String,
                                     iMinSectionFreq As Integer, ByRef sTargetFile As String, ByRef frmSearch As Search)
        ' This is only the starting capacity; PmcFindFrequentSections doubles the arrays when they
        ' fill.
        Dim iMaxHeaders As Integer = 20000
        Dim sMainSections(iMaxHeaders) As String
        Dim iMainSectionsFreq(iMaxHeaders) As Integer
        Dim iMainSectionsLessPtr(iMaxHeaders), iMainSectionsMorePtr(iMaxHeaders) As Integer
        Dim iMainSectionsCount, iMainSectionsIndex() As Integer
        Dim sSortedSourceFile As String = s_ChopFileNameExtension(sSourceFile) & "Sorted.txt"
        frmSearch.Text = "Sorting..."
        Application.DoEvents()
        If File.Exists(sSortedSourceFile) = False Then
            Call Sort.SortFileOnColumnsText(sSourceFile, iSMCategoryCol, True, True, sSortedSourceFile)
        End If
        frmSearch.Text = "Finding frequent sections..."
        Application.DoEvents()
        Call PmcFindFrequentSections(sSortedSourceFile, sMainSections, iMainSectionsLessPtr, iMainSectionsMorePtr, iMainSectionsFreq, iMainSectionsCount, iMaxHeaders, iMainSectionsIndex)
        frmSearch.Text = "Saving results..."
        Application.DoEvents()
        Call PmcSaveFrequentSectionsByCategory(sSortedSourceFile, iSMCategoryCol, iMinSectionFreq, sMainSections, iMainSectionsLessPtr, iMainSectionsMorePtr, iMainSectionsFreq, iMainSectionsCount,
                                        iMainSectionsIndex, sTargetFile)
    End Sub
    ''' <summary>
    ''' Second pass over the sorted file. Column 2 holds the category, column 3 an article count,
    ''' and from column 5 on come heading and frequency pairs. Rows of one category must be
    ''' adjacent, which the sort guarantees, because totals are flushed each time the category
    ''' changes.
    ''' </summary>
    Private Sub PmcSaveFrequentSectionsByCategory(ByRef sSourceFileSorted As String, iSMCategoryCol As String,
              iMinSectionFreq As Integer, ByRef sMainSections() As String,
                   ByRef iMainSectionsLessPtr() As Integer, ByRef iMainSectionsMorePtr() As Integer, ByRef iMainSectionsFreq() As Integer,
                   ByRef iMainSectionsCount As Integer, ByRef iMainSectionsIndex() As Integer,
                  ByRef sTargetFile As String)
        Dim swOut As New StreamWriter(sTargetFile)
        Dim sLine As String
        Dim a, c, iSectionsUsedCount As Integer
        Dim iTriePos, iFreq As Integer
        Dim sSplit As String()
        Dim iJournals, iArticles As Integer
        Dim iCategoryFreq As Integer()
        Dim sPreviousCategory As String
        Call PmcWriteCategorySectionHeaders(sMainSections, iMainSectionsIndex, iMainSectionsFreq, iMainSectionsCount, iMinSectionFreq, swOut, iSectionsUsedCount)
        ' Per-category counts are indexed by trie position, so they need as many slots as the
        ' first pass found headings.
        ReDim iCategoryFreq(iMainSectionsCount)
        Dim srSource As New StreamReader(sSourceFileSorted)
        sLine = srSource.ReadLine
        ' The first line is a header and is discarded.
        If sLine IsNot Nothing Then sLine = srSource.ReadLine
        Do Until sLine Is Nothing
            sSplit = sLine.Split(vbTab)
            If UBound(sSplit) >= 5 Then

                ' sPreviousCategory starts as Nothing, which VB compares as "". The first row
                ' therefore enters this branch with iArticles = 0 and writes nothing.
                If sSplit(2) <> sPreviousCategory Then
                    If iArticles > 0 Then
                        Call PmcWriteCategorySectionFrequencies(sPreviousCategory, iJournals, iArticles, iMainSectionsIndex, iMainSectionsFreq, iCategoryFreq, iMainSectionsCount, iMinSectionFreq, swOut)
                        For a = 1 To iMainSectionsCount
                            iCategoryFreq(a) = 0
                        Next
                        iArticles = 0 : iJournals = 0
                    End If
                    sPreviousCategory = sSplit(2)
                End If

                ' Each row counts as one journal. Val turns a non-numeric article count into 0.
                iJournals = iJournals + 1
                iArticles = iArticles + Val(sSplit(3))
                For c = 5 To UBound(sSplit) Step 2
                    iFreq = Val(sSplit(c + 1))
                    If iFreq > 0 Then
                        Call PmcStandardiseSectionHeading(sSplit(c))
                        ' The trie arrays from the first pass are reused here. iCategoryFreq takes
                        ' the place of the overall frequency array, and headings get the same
                        ' standardisation as before.
                        iTriePos = i_GetTriePositionForStringAndRecordCount(sSplit(c), iFreq, sMainSections, iCategoryFreq, iMainSectionsLessPtr, iMainSectionsMorePtr, iMainSectionsCount)
                    End If
                Next
            End If
            sLine = srSource.ReadLine
        Loop
        ' Writes the last category, which no later category change would flush.
        If iArticles > 0 Then
            Call PmcWriteCategorySectionFrequencies(sPreviousCategory, iJournals, iArticles, iMainSectionsIndex, iMainSectionsFreq, iCategoryFreq, iMainSectionsCount, iMinSectionFreq, swOut)
        End If
        swOut.Close()
        srSource.Close()
    End Sub
    ''' <summary>
    ''' Writes frequent headings in descending order of overall frequency, then one "Others" total
    ''' for the rest. Its columns line up with PmcWriteCategorySectionHeaders only because both use
    ''' the same index order and the same iMinSectionFreq threshold.
    ''' </summary>
    Private Sub PmcWriteCategorySectionFrequencies(ByRef sSMCat As String, iJournals As Integer, iArticles As Integer,
                       ByRef iMainSectionsIndex() As Integer, ByRef iMainSectionsFreq() As Integer, ByRef iCatSectionFreq() As Integer,
                       iMainSectionsCount As Integer, iMinSectionFreq As Integer, ByRef swOut As StreamWriter)
        Dim a, iSum As Integer
        swOut.Write(sSMCat & vbTab & iJournals & vbTab & iArticles)
        For a = 1 To iMainSectionsCount
            If iMainSectionsFreq(iMainSectionsIndex(a)) >= iMinSectionFreq Then
                swOut.Write(vbTab & iCatSectionFreq(iMainSectionsIndex(a)))
            Else
                iSum = iSum + iCatSectionFreq(iMainSectionsIndex(a))
            End If
        Next
        swOut.WriteLine(vbTab & iSum)
    End Sub
    Private Sub PmcWriteCategorySectionHeaders(ByRef sMainSections() As String, ByRef iMainSectionsIndex() As Integer, ByRef iMainSectionsFreq() As Integer,
                                               iMainSectionsCount As Integer, iMinSectionFreq As Integer, ByRef swOut As StreamWriter, ByRef iSectionsUsedCount As Integer)
        Dim a As Integer
        ' iSectionsUsedCount ends as the number of heading columns written, before "Others".
        iSectionsUsedCount = 0
        swOut.Write("Category" & vbTab & "Journals" & vbTab & "Articles")
        For a = 1 To iMainSectionsCount
            If iMainSectionsFreq(iMainSectionsIndex(a)) >= iMinSectionFreq Then
                swOut.Write(vbTab & sMainSections(iMainSectionsIndex(a)))
                iSectionsUsedCount = iSectionsUsedCount + 1
            End If
        Next
        swOut.WriteLine(vbTab & "Others")
    End Sub
    ''' <summary>
    ''' First pass: standardises each heading and adds its frequency into the trie arrays. It then
    ''' builds a 1-based index sorted by descending frequency, so iMainSectionsIndex(1) points to
    ''' the most frequent heading.
    ''' </summary>
    Private Sub PmcFindFrequentSections(ByRef sSourceFile As String, ByRef sMainSections() As String,
               ByRef iMainSectionsLessPtr() As Integer, ByRef iMainSectionsMorePtr() As Integer, ByRef iMainSectionsFreq() As Integer,
               ByRef iMainSectionsCount As Integer, ByRef iMainSectionsMax As Integer, ByRef iMainSectionsIndex() As Integer)

        Dim sLine As String, sSplit As String()
        Dim a, iFrequency As Integer
        Dim sr As New StreamReader(sSourceFile)
        sLine = sr.ReadLine
        ' Skips the header line, as the second pass does.
        If sLine IsNot Nothing Then sLine = sr.ReadLine
        Do Until sLine Is Nothing
            sSplit = sLine.Split(vbTab)
            If UBound(sSplit) > 3 Then
                For a = 5 To UBound(sSplit) Step 2
                    iFrequency = Val(sSplit(a + 1))
                    Call PmcStandardiseSectionHeading(sSplit(a))
                    ' Capacity is checked before every insert and doubled when full, for example
                    ' from 20000 to 40000. ReDim Preserve keeps the entries already stored.
                    If iMainSectionsCount = iMainSectionsMax Then
                        iMainSectionsMax = iMainSectionsMax * 2
                        ReDim Preserve sMainSections(iMainSectionsMax), iMainSectionsLessPtr(iMainSectionsMax),
                        iMainSectionsMorePtr(iMainSectionsMax), iMainSectionsFreq(iMainSectionsMax)
                    End If
                    ' Zero or non-numeric frequencies are never inserted.
                    If iFrequency > 0 Then
                        Call i_GetTriePositionForStringAndRecordCount(sSplit(a), iFrequency, sMainSections, iMainSectionsFreq, iMainSectionsLessPtr, iMainSectionsMorePtr, iMainSectionsCount)
                    End If
                Next
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()
        ' The index is rebuilt at the final count. Slot 0 stays unused, matching the 1-based
        ' loops.
        ReDim iMainSectionsIndex(iMainSectionsCount + 1)
        For a = 1 To iMainSectionsCount
            iMainSectionsIndex(a) = a
        Next
        QuickSortNumbersDescendingViaIndex(iMainSectionsFreq, iMainSectionsIndex, 1, iMainSectionsCount)
    End Sub
    ''' <summary>
    ''' Normalises a heading in place. Empty becomes "[blank]", and one or two characters are left
    ''' unchanged. Leading numbering, a trailing dot, inline italic and bold tags and four numeric
    ''' entities are removed or replaced. Some exact lowercase synonyms are then merged.
    ''' </summary>
    Private Sub PmcStandardiseSectionHeading(ByRef sSectionHeading As String)
        Dim a, b, c As Integer
        If sSectionHeading.Length < 1 Then
            sSectionHeading = "[blank]"
            Exit Sub
        ElseIf sSectionHeading.Length < 3 Then
            Exit Sub
        End If
        a = sSectionHeading.IndexOf(".")
        If a > 0 Then
            ' A dot within the first four characters is treated as numbering. For "1.2 Methods"
            ' the dot is at 1 and the space at 3, giving "Methods".
            If a < 4 Then
                b = sSectionHeading.IndexOf(" ", a)
                If b > 0 AndAlso b < sSectionHeading.Length Then
                    sSectionHeading = sSectionHeading.Substring(b + 1).Trim
                End If
            End If
            c = sSectionHeading.LastIndexOf(".")
            If c = sSectionHeading.Length - 1 Then
                ' Trim removes every leading and trailing dot, so "Methods.." becomes "Methods".
                sSectionHeading = sSectionHeading.Trim("."c).Trim
            End If
        End If
        b = sSectionHeading.IndexOf(" ")
        ' Only a space at index 1 qualifies, as in "2 Results", which becomes "Results" when the
        ' first character is a digit.
        If b > 0 AndAlso b < 2 Then
            Try
                If Char.IsDigit(sSectionHeading.Substring(0, 1)) Then
                    sSectionHeading = sSectionHeading.Substring(2).Trim
                End If
            Catch ex As Exception

            End Try
        End If
        If sSectionHeading.IndexOf("<") >= 0 Then
            If sSectionHeading.IndexOf("<italic>") >= 0 Then sSectionHeading = sSectionHeading.Replace("<italic>", "")
            If sSectionHeading.IndexOf("</italic>") >= 0 Then sSectionHeading = sSectionHeading.Replace("</italic>", "")
            If sSectionHeading.IndexOf("<bold>") >= 0 Then sSectionHeading = sSectionHeading.Replace("<bold>", "")
            If sSectionHeading.IndexOf("</bold>") >= 0 Then sSectionHeading = sSectionHeading.Replace("</bold>", "")
        End If
        If sSectionHeading.IndexOf("&#") >= 0 Then
            If sSectionHeading.IndexOf("&#x02010;") > 0 Then sSectionHeading = sSectionHeading.Replace("&#x02010;", "-")
            If sSectionHeading.IndexOf("&#x000a0;") >= 0 Then sSectionHeading = sSectionHeading.Replace("&#x000a0;", " ").Trim
            If sSectionHeading.IndexOf("&#x00026;") > 0 Then sSectionHeading = sSectionHeading.Replace("&#x00026;", "&")
            If sSectionHeading.IndexOf("&#x02019;") > 0 Then sSectionHeading = sSectionHeading.Replace("&#x02019;", "'")
        End If
        ' Bracketed markers such as "[blank]" or "[preamble]" are returned before synonym mapping.
        If sSectionHeading.IndexOf("[") >= 0 Then Exit Sub

        ' Matching is exact and case-sensitive, so "Conclusion" with a capital letter is left as
        ' it is.
        If sSectionHeading = "materials|methods" Then sSectionHeading = "materials and methods"
        If sSectionHeading = "material and methods" Then sSectionHeading = "materials and methods"
        If sSectionHeading = "methods and materials" Then sSectionHeading = "materials and methods"
        If sSectionHeading = "method" Then sSectionHeading = "methods"
        If sSectionHeading = "conclusion" Then sSectionHeading = "conclusions"
        If sSectionHeading = "author contribution" Then sSectionHeading = "author contributions"
        If sSectionHeading = "authors' contributions" Then sSectionHeading = "author contributions"
        If sSectionHeading = "authors' contribution" Then sSectionHeading = "author contributions"
        If sSectionHeading = "conflict of interest" Then sSectionHeading = "conflict of interest statement"
        If sSectionHeading = "conflict of interests" Then sSectionHeading = "conflict of interest statement"
        If sSectionHeading = "conflicts of interest" Then sSectionHeading = "conflict of interest statement"
        If sSectionHeading = "competing interest" Then sSectionHeading = "conflict of interest statement"
        If sSectionHeading = "competing interests" Then sSectionHeading = "conflict of interest statement"
    End Sub

End Module
