Imports PelneRel.ResultsFilesProcessing
Imports PelneRel.modWordProcessing
Imports PelneRel.TextProcessing
Imports PelneRel.modSiteNameExtractionAndSiteADMs
Imports PelneRel.CitationIndex
Imports PelneRel.modBasicFileOperations
Imports PelneRel.Trie
Imports System.IO
Imports System.Text

Partial Module WoSandScopus


Public Sub PmcCitationIndexConvertDocumentsToYears(ByRef sCitationIndexFile As String, ByRef sReferencesBySectionFile As String, bRepeatForAllFilesInFolder As Boolean, _
 ByRef sSaveFile As String, ByRef frmSearch As Search)
'Load the citation index
'Convert all documents to years
'Optionally repeat the conversion for all files in the folder

  Dim c_CitationIndex As New CitationIndex
  Dim sFiles() As String
  Dim i As Int32

  frmSearch.Text = "Loading citation index from " & sCitationIndexFile
  Application.DoEvents()
  ' A failed load stops before any file is converted or written.
  If c_CitationIndex.b_Load(sCitationIndexFile) = False Then MsgBox("Unable to load citation index" & vbCrLf & sCitationIndexFile) : Exit Sub

  If bRepeatForAllFilesInFolder = True Then
    sFiles = Directory.GetFiles(s_FolderOfFile(sReferencesBySectionFile), "*.txt")
    For i = 0 To UBound(sFiles)
      frmSearch.Text = "Converting " & i + 1 & "/" & UBound(sFiles) + 1 & ": " & sFiles(i)
      Application.DoEvents()
      ' GetFiles returns a fixed array, so Years files written during this loop are not picked up
      ' again in the same run; each output sits beside its input as name-without-extension plus
      ' "Years.txt".
      c_CitationIndex.ConvertSpaceListOfIDsToYears(sFiles(i), 4, s_ChopFileNameExtension(sFiles(i)) & "Years.txt")
    Next
  Else
    frmSearch.Text = "Converting " & sReferencesBySectionFile
    Application.DoEvents()
    c_CitationIndex.ConvertSpaceListOfIDsToYears(sReferencesBySectionFile, 4, sSaveFile)
  End If
  c_CitationIndex = Nothing
End Sub


Sub ReadNameSubjectPairsSplitFileBySubject(ByRef sNameIDListFile As String, ByRef sTabSepFile As String)
'Read an ID/subject list file
'Split the names in the tab separated file into one file for each subject

  Dim iIDMax As Int32 = 10000
  Dim iIDCount As Int32
  Dim iIDLessPtr(iIDMax) As Int32
  Dim iIDMorePtr(iIDMax) As Int32

  Dim sIDLC(iIDMax) As String 'lower-case
  Dim sIDMixedCase(iIDMax) As String 'unaltered value

  Dim iSubjectMax As Int32 = 1000
  Dim iSubjectCount As Int32
  Dim sSubject(iSubjectMax) As String
  Dim iSubjectLessPtr(iSubjectMax) As Int32
  Dim iSubjectMorePtr(iSubjectMax) As Int32
  Dim iIDSubjectPtr(iIDMax) As Int32 'sSubject pointer
  ReadNameSubjectPairsSplitFileBySubject(sNameIDListFile, sIDLC, sIDMixedCase, iIDSubjectPtr, iIDLessPtr, iIDMorePtr, iIDCount, iIDMax, _
    sSubject, iSubjectLessPtr, iSubjectMorePtr, iSubjectCount, iSubjectMax)
  ' Only Yes continues; No and Cancel both leave before any output file is created.
  If MsgBox("Making a different file for each of the " & iSubjectCount & " subjects. OK?", MsgBoxStyle.YesNoCancel) <> vbYes Then Exit Sub
  Dim sr As StreamReader = New StreamReader(sTabSepFile)
  Dim vLine() As String
  ' Index 0 holds the "- none" file for names not found in the ID list; subjects occupy 1 to
  ' iSubjectCount, matching the positions the subject trie returned.
  Dim swOut(iSubjectCount) As StreamWriter
  Dim i, j As Int32
  Dim iFirstWriteDone(iSubjectCount) As Int32
  'Open new files
  swOut(0) = New StreamWriter(s_ChopFileNameExtension(sTabSepFile) & "- none.txt", False, Encoding.UTF8)
  For j = 1 To iSubjectCount
    swOut(j) = New StreamWriter(s_ChopFileNameExtension(sTabSepFile) & "-" & sSubject(j) & ".txt", False, Encoding.UTF8)
  Next
  Dim sLine As String = sr.ReadLine
  Dim sNameLC As String
  Dim bIgnoreCase As Boolean
  Dim p As Int32
  Do Until sLine Is Nothing
    If sLine <> "" Then
      'reset the flag that we just wrote something to the sSubject file
      For i = 0 To iSubjectCount
        iFirstWriteDone(i) = 0
      Next
      vLine = sLine.Split(vbTab)
      For i = 0 To UBound(vLine)
        vLine(i) = vLine(i).Trim
        If vLine(i) <> "" Then
          sNameLC = vLine(i).ToLower
          bIgnoreCase = True
          ' Called with True here, and a result of 0 is treated as no match, which sends the
          ' trimmed original text to the "- none" file.
          p = i_GetTriePositionForString(sNameLC, sIDLC, iIDLessPtr, iIDMorePtr, iIDCount, bIgnoreCase)
          'Write the name to the sSubject file
          If p > 0 Then
            j = iIDSubjectPtr(p)
            If iFirstWriteDone(j) > 0 Then
              swOut(j).Write(vbTab & sIDMixedCase(p))
            Else
              swOut(j).Write(sIDMixedCase(p))
            End If
            iFirstWriteDone(j) += 1
          Else
            If iFirstWriteDone(0) > 0 Then
              swOut(0).Write(vbTab & vLine(i))
            Else
              swOut(0).Write(vLine(i))
            End If
            iFirstWriteDone(0) += 1
          End If
        End If
      Next
      'End of lines for all open files
      For j = 0 To iSubjectCount
        ' Only files that received a name from this input line get a line break, so each subject
        ' file has its own line count and its lines do not align with the input lines.
        If iFirstWriteDone(j) > 0 Then iFirstWriteDone(j) = 0 : swOut(j).WriteLine()
      Next
    End If
    sLine = sr.ReadLine
  Loop
  For j = 0 To iSubjectCount
    swOut(j).Close()
    Application.DoEvents()
  Next
  sr.Close()
  Application.DoEvents()

  Dim sLabelAddingFile, sColumnToAddFile, sOutFile As String
  ' Runs for subject files only; the "- none" file gets no " tabbed" version.
  For j = 1 To iSubjectCount
    sLabelAddingFile = s_ChopFileNameExtension(sTabSepFile) & "-" & sSubject(j) & ".txt"
    sColumnToAddFile = vbTab
    sOutFile = s_ChopFileNameExtension(sTabSepFile) & "-" & sSubject(j) & " tabbed.txt"
    RemoveLinesWithoutMatchingText(sLabelAddingFile, sColumnToAddFile, sOutFile)
  Next
End Sub
Sub ReadNameSubjectPairsSplitFileBySubject(ByRef sNameIDListFile As String, ByRef sIDLC() As String, _
  ByRef sIDMixedCase() As String, ByRef iIDSubject() As Int32, ByRef iIDLessPtr() As Int32, ByRef iIDMorePtr() As Int32, ByRef iIDCount As Int32, ByRef iIDMax As Int32, _
  ByRef sSubject() As String, ByRef iSubjectLessPtr() As Int32, ByRef iSubjectMorePtr() As Int32, ByRef iSubjectCount As Int32, ByRef iSubjectMax As Int32)

  'Read an ID/subject list file (one ID tab one subject label)

  Dim sr As StreamReader = New StreamReader(sNameIDListFile)
  Dim sLine As String = sr.ReadLine
  Dim vLine() As String
  Dim p As Int32
  Do Until sLine Is Nothing
    vLine = sLine.Split(vbTab)
    ' Lines without a tab have no subject and are skipped.
    If UBound(vLine) < 1 Then GoTo NextLineNld
    If vLine(0) <> "" Then
      vLine(0) = vLine(0).Trim
      ' Grow before inserting so the new trie node always has a slot; the arrays are ByRef, so the
      ' caller sees the larger arrays and the new maximum.
      If iIDCount = iIDMax Then
        iIDMax = iIDMax * 2
        ReDim Preserve sIDLC(iIDMax)
        ReDim Preserve sIDMixedCase(iIDMax)
        ReDim Preserve iIDSubject(iIDMax)
        ReDim Preserve iIDLessPtr(iIDMax)
        ReDim Preserve iIDMorePtr(iIDMax)
      End If
      p = i_GetTriePositionForString(vLine(0).ToLower, sIDLC, iIDLessPtr, iIDMorePtr, iIDCount, False)
      ' If the trie returns an existing position for a repeated ID, the later line's spelling and
      ' subject replace the earlier ones.
      sIDMixedCase(p) = vLine(0)
      If iSubjectCount = iSubjectMax Then
        iSubjectMax = iSubjectMax * 2
        ReDim Preserve sSubject(iSubjectMax)
        ReDim Preserve iSubjectLessPtr(iSubjectMax)
        ReDim Preserve iSubjectMorePtr(iSubjectMax)
      End If
      ' Subjects are stored trimmed and lower-case, and this form becomes part of each output file
      ' name.
      iIDSubject(p) = i_GetTriePositionForString(vLine(1).Trim.ToLower, sSubject, iSubjectLessPtr, iSubjectMorePtr, iSubjectCount, False)
    End If
NextLineNld:
    sLine = sr.ReadLine
  Loop
  sr.Close()
End Sub


Public Sub ReadRGCountries(ByRef sInputFile As String, ByRef iCountries As Int32, ByRef iMaxCountries As Int32, ByRef sCountryList() As String, ByRef iCountryListLessPtr() As Int32, ByRef iCountryListMorePtr() As Int32)
' Input:
' Empty or filled countries list
' Output:
'Get a list of unique country names from the file of RG country names

  Dim vLine() As String
  Dim sr As StreamReader = New StreamReader(sInputFile)
  Dim sLine As String = sr.ReadLine
  Dim p As Int32
  ' The first line is a header; an empty file leaves the loop without reading anything.
  If sLine IsNot Nothing Then 'Skip the header
    sLine = sr.ReadLine
  End If
  Do Until sLine Is Nothing
    If sLine <> "" Then
      vLine = sLine.Split(vbTab)
      ' Lines with fewer than 17 fields are skipped.
      If UBound(vLine) < 16 Then GoTo NextLine
      'Increase size of arrays if needed
      If iCountries >= iMaxCountries - 7 Then
        iMaxCountries = iMaxCountries * 2
        ReDim Preserve sCountryList(iMaxCountries)
        ReDim Preserve iCountryListLessPtr(iMaxCountries)
        ReDim Preserve iCountryListMorePtr(iMaxCountries)
      End If

      'add the 7 possible countries
      If vLine(2) <> "" Then
        p = i_GetTriePositionForString(vLine(2), sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountries, False)
        If vLine(4) <> "" Then p = i_GetTriePositionForString(vLine(4), sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountries, False)
        If vLine(6) <> "" Then p = i_GetTriePositionForString(vLine(6), sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountries, False)
        If vLine(8) <> "" Then p = i_GetTriePositionForString(vLine(8), sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountries, False)
        If vLine(11) <> "" Then p = i_GetTriePositionForString(vLine(11), sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountries, False)
        If vLine(13) <> "" Then p = i_GetTriePositionForString(vLine(13), sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountries, False)
        If vLine(15) <> "" Then p = i_GetTriePositionForString(vLine(15), sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountries, False)
      End If
    End If
NextLine:
    sLine = sr.ReadLine
  Loop
  sr.Close()
End Sub

Public Sub AddAuthorsToQuery(ByRef sQuery As String, _
      ByRef sAuthorList As String, iMaxAuthors As Int32, bIncludeAuthorInitials As Boolean, bAuthorsArePipeSeparated As Boolean, bIsPoP As Boolean)
'Add the authors in the author list to the query

  Dim vAuthor() As String
  Dim vShortAuthor(-1) As String
  Dim i, j As Int32

  ' Quotes are stripped so that the only quotes in the query are the ones added below.
  If sAuthorList.IndexOf(Chr(34)) >= 0 Then sAuthorList = sAuthorList.Replace(Chr(34), "")
  If bIsPoP = True Then
    sAuthorList = s_PoPListAuthorLastNames(sAuthorList, iMaxAuthors)
    If sAuthorList <> "" Then sQuery &= " " & sAuthorList & " "
    Exit Sub
  End If

  'Standardise the shape of sAuthorList
  If bAuthorsArePipeSeparated = True Then
    sAuthorList = sAuthorList.Replace(",", " ")
    sAuthorList = sAuthorList.Replace("|", ", ")
  Else
    If sAuthorList.IndexOf("; ") >= 0 Then
      'Authors read from WoS summary export file have been separated by "; "
      'Remove all commas, change only ; followed by space into a comma
      sAuthorList = sAuthorList.Replace(",", "")
      sAuthorList = sAuthorList.Replace("; ", ", ")
    Else
      'Authors read from WoS full export file are one comma separated list in lastname, Initials form with no spaces
      'but some names have spaces after the last name and initials.
      If sAuthorList.IndexOf(".") <= 0 AndAlso i_CountMatchingCharsInString(sAuthorList, ",") = 1 Then sAuthorList = sAuthorList.Replace(",", "")
    End If
  End If

  vAuthor = sAuthorList.Split(",")
  Dim iValidAuthorCount As Int32 = 0
  ' One or two items after the split: only the first author is added, e.g. "Smith, Jones" adds
  ' Smith alone.
  If UBound(vAuthor) < 2 Then
    'one or two authors: add the first author
    sQuery &= s_AddQuotesIfTextHasSpace(s_AddSpaceAtFirstLCaseCapitalSequence(s_ExtractAuthorLastName(vAuthor(0), bIncludeAuthorInitials)).Trim) & " "
    GoTo AuthorsAdded
  End If
  ' The loop stops once iMaxAuthors names are added, so the index never goes past iMaxAuthors.
  ReDim vShortAuthor(iMaxAuthors + 1)
  For i = 0 To UBound(vAuthor)
    vShortAuthor(iValidAuthorCount) = s_AddSpaceAtFirstLCaseCapitalSequence(s_ExtractAuthorLastName(vAuthor(i).Trim, bIncludeAuthorInitials))
    vShortAuthor(iValidAuthorCount) = s_AddQuotesIfTextHasSpace(vShortAuthor(iValidAuthorCount).Trim)
    'Check for new duplicate author
    For j = 0 To iValidAuthorCount - 1
      ' Duplicates, and names that came back empty, are not added, and their slot is reused by the
      ' next author.
      If vShortAuthor(j) = vShortAuthor(iValidAuthorCount) Then vShortAuthor(iValidAuthorCount) = ""
    Next
    If vShortAuthor(iValidAuthorCount) <> "" Then
      sQuery &= vShortAuthor(iValidAuthorCount) & " "
      iValidAuthorCount += 1
      If iValidAuthorCount = iMaxAuthors Then Exit For
    End If
  Next

AuthorsAdded:
End Sub
Public Function s_ExtractAuthorLastName(sAuthorNameAndInitials As String, bIncludeAuthorInitials As Boolean) As String

  ' A single token containing a full stop is taken as initials only and yields "", so the caller
  ' skips it.
  If sAuthorNameAndInitials.IndexOf(" ") < 0 AndAlso sAuthorNameAndInitials.IndexOf(".") >= 0 Then Return ""
  sAuthorNameAndInitials = sAuthorNameAndInitials.Trim
  If bIncludeAuthorInitials = True Then Return Chr(34) & sAuthorNameAndInitials & Chr(34)
  Dim iFirstSpace As Int32 = sAuthorNameAndInitials.IndexOf(" ")
  If iFirstSpace <= 0 Then Return sAuthorNameAndInitials

  'see if author last name starts with a multiword prefix
  Dim sLCAuth As String = sAuthorNameAndInitials.ToLower
  'Find the first space after the prefix
  Dim iStartOfLastSpace As Int32 = 0
  ' Longer prefixes are tested before shorter ones with the same start, so "van der" is not taken
  ' as "van"; e.g. "van der Berg J" searches from position 8 and returns "van der Berg".
  If sLCAuth.IndexOf("van der ") = 0 Then
    iStartOfLastSpace = 8
  ElseIf sLCAuth.IndexOf("van den ") = 0 Then
    iStartOfLastSpace = 8
  ElseIf sLCAuth.IndexOf("van de ") = 0 Then
    iStartOfLastSpace = 7
  ElseIf sLCAuth.IndexOf("van ") = 0 Then
    iStartOfLastSpace = 4

  ElseIf sLCAuth.IndexOf("de los ") = 0 Then
    iStartOfLastSpace = 7
  ElseIf sLCAuth.IndexOf("de las ") = 0 Then
    iStartOfLastSpace = 7
  ElseIf sLCAuth.IndexOf("de la ") = 0 Then
    iStartOfLastSpace = 6
  ElseIf sLCAuth.IndexOf("de le ") = 0 Then
    iStartOfLastSpace = 6
  ElseIf sLCAuth.IndexOf("de ") = 0 Then
    iStartOfLastSpace = 3
  ElseIf sLCAuth.IndexOf("el ") = 0 Then
    iStartOfLastSpace = 3
  End If

  If iStartOfLastSpace = 0 Then
    'Not a recognised starting fragment, just use the first word
    Return sAuthorNameAndInitials.Substring(0, iFirstSpace)
  Else
    'Get the position of the first space after the prefix
    iFirstSpace = sAuthorNameAndInitials.IndexOf(" ", iStartOfLastSpace)
    ' A prefix followed by one word and no further space returns the whole name.
    If iFirstSpace <= 0 Then
      Return sAuthorNameAndInitials
    End If
    Return sAuthorNameAndInitials.Substring(0, iFirstSpace)
  End If
End Function


Public Sub SummariseAltmetricVsCitations(ByRef sInFile As String, iJournalCol As Int32, iAltmetricCol As Int32, iCitationCol As Int32, bContainsHeader As Boolean, ByRef sOutFile As String)
  'Summarise the Altmetric vs Citation relationship for the articles in each journal

  iJournalCol -= 1 : iAltmetricCol -= 1 : iCitationCol -= 1
  Dim sLine As String
  Dim vLine() As String
  Dim sThisJournal As String = Nothing
  ' Slots 1 to 100000 hold one journal's articles, so a journal with more nonzero-altmetric
  ' articles than that overflows the arrays.
  Dim iAltmetric(100000) As Int32
  Dim iCitations(100000) As Int32
  Dim iArticles As Int32
  ' i ends as the highest column index needed; shorter lines are skipped at the check below.
  Dim i As Int32 = iJournalCol
  If iAltmetricCol > i Then i = iAltmetricCol
  If iCitationCol > i Then i = iCitationCol
  Dim sr As New StreamReader(sInFile)
  Dim swOut As New StreamWriter(sOutFile)
  swOut.WriteLine("Journal" & vbTab & "Articles" & vbTab & "#AltDiff<>0" & vbTab & "AltDiffSameCitSign" & vbTab & "AltDiffDiffCitSign" & vbTab & "CitationsDiff=0")
  sLine = sr.ReadLine
  If sLine IsNot Nothing AndAlso bContainsHeader = True Then sLine = sr.ReadLine
  Do Until sLine Is Nothing
    If sLine <> "" Then
      vLine = sLine.Split(vbTab)
      If UBound(vLine) < i Then GoTo NextLnSAVC
      'If we are on a different journal then process the one we have just finished on
      If vLine(iJournalCol) <> sThisJournal Then
        If iArticles > 0 Then PrintAltmetricVsCitationsForOneJournal(sThisJournal, iAltmetric, iCitations, iArticles, swOut)
        iArticles = 0
        sThisJournal = vLine(iJournalCol)
      End If
      iArticles += 1
      iAltmetric(iArticles) = CInt(Val(vLine(iAltmetricCol)))
      iCitations(iArticles) = CInt(Val(vLine(iCitationCol)))
      ' Articles with zero, or non-numeric, altmetric values are discarded by letting the next
      ' article reuse the slot.
      If iAltmetric(iArticles) = 0 Then iArticles -= 1
    End If
NextLnSAVC:
    sLine = sr.ReadLine
  Loop
  sr.Close()
  If iArticles > 0 Then PrintAltmetricVsCitationsForOneJournal(sThisJournal, iAltmetric, iCitations, iArticles, swOut)
  swOut.Close()

End Sub
Public Sub PrintAltmetricVsCitationsForOneJournal(ByRef sJournal As String, ByRef iAltmetric() As Int32, ByRef iCitations() As Int32, iArticleCount As Int32, ByRef swOut As StreamWriter)

  Dim iAltDiffNonZeroCount, iAltAndCitDiffSameSign, iAltAndCitDiffDiffSign, iCitDiffZeroCount As Int32

  ' Second differences need both neighbours, so the first and last articles only serve as
  ' neighbours, and fewer than 3 articles give all-zero counts. E.g. altmetrics 1,4,2 give n =
  ' 8-1-2 = 5 and citations 3,5,9 give m = 10-3-9 = -2, an opposite-sign case.
  For i As Int32 = 2 To iArticleCount - 1
    Dim n As Int32 = 2 * iAltmetric(i) - iAltmetric(i - 1) - iAltmetric(i + 1)
    Dim m As Int32 = 2 * iCitations(i) - iCitations(i - 1) - iCitations(i + 1)
    If n = 0 Then
      'Drop this case
    Else
      ' CitationsDiff=0 is counted only among the cases where the altmetric difference is nonzero.
      iAltDiffNonZeroCount += 1
      If m = 0 Then iCitDiffZeroCount += 1 : GoTo SkipNext
      If n * m > 0 Then iAltAndCitDiffSameSign += 1 : GoTo SkipNext
      iAltAndCitDiffDiffSign += 1
SkipNext:
    End If
  Next
  swOut.WriteLine(sJournal & vbTab & iArticleCount & vbTab & iAltDiffNonZeroCount & vbTab & iAltAndCitDiffSameSign & vbTab & iAltAndCitDiffDiffSign & vbTab & iCitDiffZeroCount)
End Sub

Public Sub RemoveJournalsWithTooManyUncitedArticlesAndMakeNewScopusApiFileset( _
  ByRef sScopusArchiveRootFolder As String, iMinJournalArticlesToExclude As Int32, _
  fProportionZerosToExclude As Double, ByRef sNewScopusArchiveRootFolder As String, ByRef frmSearch As Search)

  'purpose: Not use Scopus files from journals with more than a proportion of zeros, but otherwise replicate the Scopus folders (source, date range, subfolder)
  'methodology
  'loop through the Scopus downloads
  'count uncited articles in files
  'mark journals with at least iMinJournalArticlesToExclude in the files so far and a proportion of fProportionZerosToExclude or more uncited as to be deleted
  'copy remaining files

  'loop through the Scopus downloads
  Dim iFromYear As Int32 = 1996 'Inclusive year
  Dim iToYear As Int32 = 2018 'Inclusive year
  Dim iProcessingYear, iProcessingFile As Int32
  Dim sFiles(), sFolders() As String
  Dim sProcessingYearSubfolder, sFileSourceFolderFinal, sNewFolder As String

  Dim iJournalMax As Int32 = 100000
  Dim sJournalName(iJournalMax) As String
  Dim iJournalNameLessPtr(iJournalMax) As Int32
  Dim iJournalNameMorePtr(iJournalMax) As Int32
  Dim iJournalArticleCount(iJournalMax) As Int32
  Dim iJournalUncitedCount(iJournalMax) As Int32
  Dim iJournalNameCount As Int32
  Dim bUseJournal(iJournalMax) As Boolean

  If Not Directory.Exists(sNewScopusArchiveRootFolder) Then Directory.CreateDirectory(sNewScopusArchiveRootFolder)
  For iProcessingYear = iFromYear To iToYear
    ' Years before 2015 are read from "<year> in 2018" folders and later years from "<year> in
    ' 2020" folders.
    If iProcessingYear < 2015 Then
      sProcessingYearSubfolder = "\" & iProcessingYear & " in 2018"
      sFolders = Directory.GetDirectories(sScopusArchiveRootFolder & sProcessingYearSubfolder, "*.*")
    Else
      sProcessingYearSubfolder = "\" & iProcessingYear & " in 2020"
      sFolders = Directory.GetDirectories(sScopusArchiveRootFolder & sProcessingYearSubfolder, "*.*")
    End If
    If Not Directory.Exists(sNewScopusArchiveRootFolder & sProcessingYearSubfolder) Then Directory.CreateDirectory(sNewScopusArchiveRootFolder & sProcessingYearSubfolder)

    ' Only the first subdirectory returned for each year is processed.
    sFiles = Directory.GetFiles(sFolders(0), "*.txt")
    frmSearch.Text = "Matching files with ScopusAPI complete data from: " & iProcessingYear
    Application.DoEvents()
    sFileSourceFolderFinal = "\" & s_FolderFinalOfDirectory(sFolders(0))

    'Make the new folder for this source, date range, subfolder of Scopus
    If Not Directory.Exists(sNewScopusArchiveRootFolder & sProcessingYearSubfolder & sFileSourceFolderFinal) Then Directory.CreateDirectory(sNewScopusArchiveRootFolder & sProcessingYearSubfolder & sFileSourceFolderFinal)
    For iProcessingFile = 0 To UBound(sFiles)
      ' The target file keeps the source file's name under the matching new folder.
      sNewFolder = sNewScopusArchiveRootFolder & sProcessingYearSubfolder & sFileSourceFolderFinal & "\" & s_FileNameOfFile(sFiles(iProcessingFile))
      frmSearch.Text = "Processing : " & iProcessingYear & " file " & iProcessingFile + 1
      Application.DoEvents()

      ' The journal trie is rebuilt from each file, so marking and copying must follow the count
      ' for the same file, since they use its positions and copying looks up names the count
      ' already inserted.
      CountFrequencyAndUncitedArticlesForEachJournal(sFiles(iProcessingFile), sJournalName, iJournalNameLessPtr, iJournalNameMorePtr, iJournalArticleCount, iJournalUncitedCount, iJournalNameCount, iJournalMax)
      MarkJournalsWithTooManyUncitedArticles(fProportionZerosToExclude, iMinJournalArticlesToExclude, sJournalName, iJournalArticleCount, iJournalUncitedCount, bUseJournal, iJournalNameCount)
      CopyArticlesInJournalsToKeep(sFiles(iProcessingFile), sJournalName, iJournalNameLessPtr, iJournalNameMorePtr, bUseJournal, iJournalNameCount, sNewFolder)
    Next

    'Merge the new files in this new subfolder & make a new report
    Dim sAllData As String = sNewScopusArchiveRootFolder & sProcessingYearSubfolder & "\AllData " & iProcessingYear & ".txt"
    Dim sReport As String = sNewScopusArchiveRootFolder & sProcessingYearSubfolder & "\Report " & iProcessingYear & ".txt"
    CalculategMNCSForColumnInDataFilesInFolderFilesSeparately(sNewScopusArchiveRootFolder & sProcessingYearSubfolder & sFileSourceFolderFinal, "*.txt", 14, sAllData, sReport, frmSearch)
  Next

End Sub

Public Sub CountFrequencyAndUncitedArticlesForEachJournal(ByRef sScopusFile As String, _
      ByRef sJournalName() As String, ByRef iJournalNameLessPtr() As Int32, ByRef iJournalNameMorePtr() As Int32, ByRef iJournalArticleCount() As Int32, ByRef iJournalUncitedCount() As Int32, _
      ByRef iJournalNameCount As Int32, ByRef iJournalMax As Int32)
  'Purpose: count articles published in each journal and the number of uncited ones in them
  'Update one set of journal data arrays with the data for one Scopus data file

  'Reset the journal name trie
  If iJournalNameCount > 0 Then Array.Clear(iJournalArticleCount, 0, iJournalNameCount + 1) : Array.Clear(iJournalUncitedCount, 0, iJournalNameCount + 1) : SetTrieToZero(iJournalNameLessPtr, iJournalNameMorePtr, iJournalNameCount) : iJournalNameCount = 0
  Dim vLine() As String
  Dim p, iJournalNameCol, iUncitedCountCol As Int32
  iJournalNameCol = igScopusApiPublicationCol
  iUncitedCountCol = igScopusApiCitedByCol
  Dim sr As New StreamReader(sScopusFile)
  Dim sLine As String = sr.ReadLine
  If sLine IsNot Nothing Then 'skip the header
    sLine = sr.ReadLine
  End If
  Do Until sLine Is Nothing
    vLine = sLine.Split(vbTab)
    ' Lines with fewer than 14 fields are skipped for both counts.
    If UBound(vLine) < iUncitedCountCol Then GoTo NextLine
    'Increment the article count for the journal to which the article is assigned
    If iJournalNameCount = iJournalMax Then
      iJournalMax *= 2
      ReDim Preserve sJournalName(iJournalMax)
      ReDim Preserve iJournalNameLessPtr(iJournalMax)
      ReDim Preserve iJournalNameMorePtr(iJournalMax)
      ReDim Preserve iJournalArticleCount(iJournalMax)
      ReDim Preserve iJournalUncitedCount(iJournalMax)
    End If
    p = i_GetTriePositionForString(vLine(iJournalNameCol), sJournalName, iJournalNameLessPtr, iJournalNameMorePtr, iJournalNameCount, False)
    iJournalArticleCount(p) += 1
    'Increment the uncited article count if necessary
    If vLine(iUncitedCountCol) = "0" Then iJournalUncitedCount(p) += 1
NextLine:
    sLine = sr.ReadLine
  Loop
  sr.Close()

End Sub

Public Sub MarkJournalsWithTooManyUncitedArticles(fProportionZerosToExclude As Double, iMinArticlesInJournalToEvaluate As Int32, _
        ByRef sJournalName() As String, ByRef iJournalArticleCount() As Int32, ByRef iJournalUncitedCount() As Int32, _
        ByRef bUseJournal() As Boolean, ByRef iJournalNameCount As Int32)
  'Mark the journals that have too many uncited articles

  'Ensure enough space in the result array
  If UBound(bUseJournal) < UBound(sJournalName) Then ReDim bUseJournal(UBound(sJournalName) + 1)
  'Check each journal
  For i As Int32 = 1 To iJournalNameCount
    'Exclude if this journal has at least the minimum number of articles and the proportion of uncited ones is >= the threshold
    If iJournalArticleCount(i) >= iMinArticlesInJournalToEvaluate AndAlso (iJournalUncitedCount(i) / iJournalArticleCount(i)) >= fProportionZerosToExclude Then bUseJournal(i) = False : GoTo SkipMark
    'Otherwise mark for keeping
    bUseJournal(i) = True
SkipMark:
  Next

End Sub

Public Sub CopyArticlesInJournalsToKeep(ByRef sScopusFile As String, ByRef sJournalName() As String, _
        ByRef iJournalNameLessPtr() As Int32, ByRef iJournalNameMorePtr() As Int32, ByRef bJournalKeep() As Boolean, _
        ByRef iJournalNameCount As Int32, ByRef sTargetFile As String)
  'Read the tab separated file from ScopusAPI and write the articles in the journals to keep
  Dim iJournalNameCol As Int32 = igScopusApiPublicationCol
  Dim sr As New StreamReader(sScopusFile)
  ' The header is always copied, so a file whose journals are all excluded still holds its header
  ' line.
  Dim swOutFile As New StreamWriter(sTargetFile)
  Dim sLine As String = sr.ReadLine
  If sLine IsNot Nothing Then 'Write the column headings then read the first line
    swOutFile.WriteLine(sLine)
    sLine = sr.ReadLine
  End If
  Dim vLine() As String
  Dim p As Int32
  Do Until sLine Is Nothing
    vLine = sLine.Split(vbTab)
    If UBound(vLine) < iJournalNameCol Then GoTo NextLine
    p = i_GetTriePositionForString(vLine(iJournalNameCol), sJournalName, iJournalNameLessPtr, iJournalNameMorePtr, iJournalNameCount, False)
    If bJournalKeep(p) Then swOutFile.WriteLine(sLine)

NextLine:
    sLine = sr.ReadLine
  Loop
  sr.Close()
  swOutFile.Close()
End Sub

End Module
