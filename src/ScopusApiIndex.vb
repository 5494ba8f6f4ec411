''' <summary>
''' Builds a term index from tab-separated article export files and derives journal-term and
''' field-term frequency and chi-square tables from it, then provides shared helpers that compare
''' journals with fields by tf-idf cosine similarity and merge saved indexes. Indexing runs in a
''' fixed order: Initialise sizes the arrays, folders are read recursively into terms, articles,
''' journals and a flat term-article pair list, the pair list is sorted by term so each term's first
''' and last positions can be recorded, rare terms may be pruned, and everything is saved. The
''' instance fields form one shared state in which term, article and journal ids are positions from
''' 1 returned by Trie lookups, and the pair list refers to those ids. The Shared methods cannot
''' touch that state and work from saved files or their arguments. Saved files share a base name
''' with fixed suffixes such as _terms.txt, _journals.txt and _journal_term_chisq.txt, and the
''' loaders read their counts from known header columns.
''' </summary>
Public Class ScopusApiIndex
    ''' <summary>
    ''' Highest slot index of a journal's field-code list, giving 12 slots (0 to 11) per journal in
    ''' igJournalFields; the save and load code writes and reads exactly this many field columns.
    ''' </summary>
    Dim igJournalMaxFields As Integer = 11

    ''' <summary>
    ''' Term strings by term id, searched through the two pointer arrays below by the Trie helper;
    ''' ids run from 1 to igTermCount.
    ''' </summary>
    Dim sgTerm() As String
    Dim igTermLessPtr() As Integer
    Dim igTermMorePtr() As Integer
    Dim igTermCount As Integer
    ''' <summary>
    ''' Initial capacity for the term arrays; LoadArraysOfTerms replaces it with the saved term
    ''' count.
    ''' </summary>
    Dim igTermMax As Integer = 1000000
    ''' <summary>
    ''' For each term id, the first and last positions of its rows in the term-article pair list
    ''' once that list is sorted by term; last minus first plus one is the term's article count.
    ''' </summary>
    Dim igTermFirstArticle() As Integer
    Dim igTermLastArticle() As Integer

    ''' <summary>
    ''' Set for a term id when at least two of its pairs come from articles in different journals;
    ''' filled by CheckIfTermInMultipleJournals.
    ''' </summary>
    Dim bgTermInMultipleJournals() As Boolean

    ''' <summary>
    ''' Article identifiers by article id, kept as Long and searched with the two pointer arrays
    ''' below; a new position is taken only the first time an identifier is seen, so an article
    ''' listed in several files counts once.
    ''' </summary>
    Dim igArticleScopusId() As Long
    Dim igArticleScopusIDLessPtr() As Integer
    Dim igArticleScopusIDMorePtr() As Integer
    Dim igArticleCount As Integer
    ''' <summary>
    ''' Journal id for each article id, used to turn term-article pairs into journal-term pairs and
    ''' to count journals per term.
    ''' </summary>
    Dim igArticleJournalId() As Integer
    Dim igArticleMax As Integer = 1000000

    ''' <summary>
    ''' Flat list of term-article pairs in two parallel arrays from position 1 to
    ''' igTermArticleListsCount; each article contributes at most one pair per term because
    ''' AddFileToIndex drops repeats before appending.
    ''' </summary>
    Dim igTermArticleLists_Term() As Integer
    Dim igTermArticleLists_Article() As Integer
    Dim igTermArticleListsCount As Integer
    Dim igTermArticleListsMax As Integer = 10000000

    ''' <summary>
    ''' Journal arrays are indexed by journal id; sgJournalNameLc holds the trimmed lower-case name
    ''' used as the search key, while sgJournalName keeps the first-seen spelling.
    ''' </summary>
    Dim sgJournalName() As String
    Dim sgJournalNameLc() As String
    Dim sgJournalIssn() As String
    Dim igJournalNameLcLessPtr() As Integer
    Dim igJournalNameLcMorePtr() As Integer
    Dim igJournalCount As Integer
    ''' <summary>
    ''' Number of distinct articles assigned to each journal.
    ''' </summary>
    Dim igJournalArticles() As Integer
    Dim igJournalMax As Integer = 50000
    ''' <summary>
    ''' Field codes for each journal, the first dimension being the slot 0 to igJournalMaxFields; an
    ''' unused slot holds 0 and filled slots come first, which is why scans stop at the first 0.
    ''' </summary>
    Dim igJournalFields(,) As Integer

    ''' <summary>
    ''' Keeps only terms used in more than one journal, giving them new consecutive ids in a fresh
    ''' term search structure and rewriting the pair list to those ids. It needs the pair list
    ''' sorted by term with first and last positions already recorded. Old ids are visited in
    ''' increasing order, so a new id is never larger than its old id and the first/last arrays and
    ''' the pair list can be overwritten in place without losing unread entries.
    ''' </summary>
    Public Sub ConsolidateIndexToRemoveTermsInOnlyOneJournal(ByRef frmSearch As Search)
        Dim iTempTermCount As Integer
        Dim iLastTermPtr As Integer
        Dim sTempTerm(igTermMax) As String
        Dim igTempTermLessPtr(igTermMax) As Integer
        Dim igTempTermMorePtr(igTermMax) As Integer

        Dim iTerm As Integer
        Dim iJournalFirst(igTermMax) As Integer
        Dim iJournalLast(igTermMax) As Integer
        Dim iArticlePtr As Integer
        Dim iNewArticleListsCount As Integer

        Dim iTermNew(igTermMax) As Integer
        Dim iJournalsUsingTerm(igTermMax) As Integer
        modBasicFileOperations.LookBusyAgain("Counting journals per term [slow]", frmSearch)
        ' Distinct journals per old term id; this count only works because the pair list was
        ' sorted by term beforehand.
        CountJournalsPerTermFromSortedArray(iJournalsUsingTerm, frmSearch)

        For iTerm = 1 To igTermCount
            If iJournalsUsingTerm(iTerm) > 1 Then
                ' The count before insertion is remembered; if the Trie call leaves it unchanged,
                ' the term string was already in the new structure and two old ids would share one
                ' new id, so the user is asked and answering Yes ends the whole application.
                iTempTermCount = iLastTermPtr
                Trie.i_GetTriePositionForString(sgTerm(iTerm), sTempTerm, igTempTermLessPtr, igTempTermMorePtr, iLastTermPtr, False)
                If iTempTermCount = iLastTermPtr Then
                    If MsgBox(sgTerm(iTerm) & " already exists in array sSermNew. Give up?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then End
                End If
                ' Maps old id to new id; dropped terms keep 0 here, which the pair-list pass below
                ' uses as the signal to discard their rows.
                iTermNew(iTerm) = iLastTermPtr
                ' Safe in place because the new id is at most the old id, so slot iLastTermPtr has
                ' already been read. Example: if old ids 1 and 3 survive, old 3 becomes new 2 and
                ' overwrites slot 2 after old 2 was visited.
                igTermFirstArticle(iLastTermPtr) = igTermFirstArticle(iTerm)
                igTermLastArticle(iLastTermPtr) = igTermLastArticle(iTerm)
            End If
        Next

        ' The new arrays replace the old ones by reference; their capacity stays igTermMax.
        sgTerm = sTempTerm
        igTermLessPtr = igTempTermLessPtr
        igTermMorePtr = igTempTermMorePtr
        igTermCount = iLastTermPtr

        iNewArticleListsCount = 0
        ' Compacts the pair list in place: the write position never passes the read position, and
        ' because new ids rise with old ids the list stays sorted by term. Example: rows for terms
        ' 1, 2, 3 where only 2 was dropped become rows for new terms 1 and 2 in positions 1 and 2.
        For iArticlePtr = 1 To igTermArticleListsCount
            If iTermNew(igTermArticleLists_Term(iArticlePtr)) > 0 Then
                iNewArticleListsCount = iNewArticleListsCount + 1
                igTermArticleLists_Term(iNewArticleListsCount) = iTermNew(igTermArticleLists_Term(iArticlePtr))
                igTermArticleLists_Article(iNewArticleListsCount) = igTermArticleLists_Article(iArticlePtr)
            End If
        Next
        igTermArticleListsCount = iNewArticleListsCount
    End Sub

    ''' <summary>
    ''' Reads one export file and, for each row whose abstract column exists, adds the article
    ''' identifier to the article search structure, the publication name to the journal structure,
    ''' and the file's field code to that journal's field slots; only articles seen for the first
    ''' time have their abstract and title terms appended as term-article pairs. A row for an
    ''' already indexed article still records the file's field code against its journal but adds no
    ''' pairs.
    ''' </summary>
    Public Sub AddFileToIndex(ByRef sScopusFile As String, ByVal bRemovePluralsFromAllWords As Boolean, ByVal bRemoveAcademicStopwords As Boolean, ByVal iNgramLength As Integer)
        'From a file of Scopus articles and information, extract and store titles and words from the abstract.

        Dim sTextFromFile() As String
        Dim iTermArticleListsMax As Integer = 1000
        Dim iTermArticleLists_Term(iTermArticleListsMax) As Integer
        Dim iTermArticleListsCount As Integer
        Dim iTerm As Integer
        Dim iArticleNew As Integer
        Dim iArticle As Integer
        Dim iJournal As Integer
        Dim sJournal As String
        ' The field code applied to every article of this file, obtained from the file path by the
        ' helper; Val gives 0 when that text is not numeric.
        Dim iJournalField As Integer = Val(WoSandScopus.s_ScopusFileFieldCode(sScopusFile))
        Dim jf As Integer

        Dim inf As New IO.StreamReader(sScopusFile)
        Dim sData As String = inf.ReadLine 'skip 1st line
        ' The first data row is read only if a header line existed, so an empty file ends the loop
        ' at once.
        If Not sData Is Nothing Then sData = inf.ReadLine

        Do While Not (sData Is Nothing)
            sTextFromFile = sData.Split(vbTab)

            ' Rows too short to reach the abstract column are skipped entirely, including their
            ' identifier and journal.
            If WoSandScopus.igScopusApiAbstractCol <= UBound(sTextFromFile) Then
                ' Article count before the lookup; if the Trie call raises igArticleCount the
                ' identifier was new and iArticle is its new id.
                iArticleNew = igArticleCount
                Try
                    ' All four article arrays grow together by half when full; the Integer
                    ' multiply rounds, so 1,000,000 becomes 1,500,000. An overflow or allocation
                    ' failure shows a message and ends the program.
                    If igArticleMax = igArticleCount Then
                        igArticleMax *= 1.5
                        ReDim Preserve igArticleScopusId(igArticleMax)
                        ReDim Preserve igArticleScopusIDLessPtr(igArticleMax)
                        ReDim Preserve igArticleScopusIDMorePtr(igArticleMax)
                        ReDim Preserve igArticleJournalId(igArticleMax)
                    End If
                Catch ex As Exception
                    MsgBox("Too many articles! Cannot create an article array of length: " & igArticleMax.ToString("N0") & vbCrLf & vbCrLf & ex.Message, , "Normal maximum is 2,147,483,647")
                    End
                End Try
                ' The identifier parsed from the id column is looked up or added, returning the
                ' article's position.
                iArticle = Trie.i_GetTriePositionForLong(WoSandScopus.i_ScopusRecordId(sTextFromFile(WoSandScopus.igScopusApiIdCol)), igArticleScopusId, igArticleScopusIDLessPtr, igArticleScopusIDMorePtr, igArticleCount, False)

                ' Journal arrays double when full; igJournalFields keeps its slot dimension and
                ' only the last dimension grows, which is the only one ReDim Preserve may change.
                If igJournalCount = igJournalMax Then
                    igJournalMax = igJournalMax * 2
                    ReDim Preserve sgJournalName(igJournalMax)
                    ReDim Preserve sgJournalNameLc(igJournalMax)
                    ReDim Preserve sgJournalIssn(igJournalMax)
                    ReDim Preserve igJournalNameLcLessPtr(igJournalMax)
                    ReDim Preserve igJournalNameLcMorePtr(igJournalMax)
                    ReDim Preserve igJournalArticles(igJournalMax)
                    ReDim Preserve igJournalFields(igJournalMaxFields, igJournalMax)
                End If

                ' Names are matched without case and surrounding spaces, so "Acta X " and "acta x"
                ' share one journal id.
                sJournal = sTextFromFile(WoSandScopus.igScopusApiPublicationCol).ToLower.Trim

                iJournal = Trie.i_GetTriePositionForString(sJournal, sgJournalNameLc, igJournalNameLcLessPtr, igJournalNameLcMorePtr, igJournalCount, False)

                ' The position equals the count both for a journal just added and for a repeat of
                ' the most recently added one, so the empty-string checks keep the first stored
                ' name and ISSN rather than overwriting them.
                If iJournal = igJournalCount Then 'New journal
                    If sgJournalName(iJournal) = "" Then sgJournalName(iJournal) = sTextFromFile(WoSandScopus.igScopusApiPublicationCol).Trim
                    If sgJournalIssn(iJournal) = "" Then sgJournalIssn(iJournal) = sTextFromFile(WoSandScopus.igScopusApiIssnCol).Trim
                End If
                ' Records the file's field code in the first free slot unless it is already
                ' present; when all 12 slots hold other codes, the code is not recorded for this
                ' journal.
                For jf = 0 To igJournalMaxFields
                    If igJournalFields(jf, iJournal) = iJournalField Then Exit For
                    If igJournalFields(jf, iJournal) = 0 Then 'New field for journal
                        igJournalFields(jf, iJournal) = iJournalField
                        Exit For
                    End If
                Next
                ' Only new articles are counted and tokenised; a repeat from another field file
                ' contributes just the field code above.
                If iArticleNew < igArticleCount Then 'new article
                    igArticleJournalId(iArticle) = iJournal
                    igJournalArticles(iJournal) += 1

                    WoSandScopus.RemoveStandardHeadingsFromAbstract(sTextFromFile(WoSandScopus.igScopusApiAbstractCol))
                    WoSandScopus.RemoveAbstractCopyrightStatement(sTextFromFile(WoSandScopus.igScopusApiAbstractCol))
                    sTextFromFile(WoSandScopus.igScopusApiAbstractCol) = sTextFromFile(WoSandScopus.igScopusApiAbstractCol).ToLower
                    sTextFromFile(WoSandScopus.igScopusApiTitleCol) = sTextFromFile(WoSandScopus.igScopusApiTitleCol).ToLower
                    ' Single words, or n-grams of iNgramLength, are taken from abstract then
                    ' title; both calls look up or add terms in the shared term structure and
                    ' append the term ids found to the local per-article list.
                    If iNgramLength = 1 Then
                        modBasicFileOperations.ListWordsInTextAgainstLexicon(sTextFromFile(WoSandScopus.igScopusApiAbstractCol), 0, bRemovePluralsFromAllWords, bRemoveAcademicStopwords, sgTerm, igTermLessPtr, igTermMorePtr, igTermCount, igTermMax, iTermArticleLists_Term, iTermArticleListsCount, iTermArticleListsMax)
                        modBasicFileOperations.ListWordsInTextAgainstLexicon(sTextFromFile(WoSandScopus.igScopusApiTitleCol), 0, bRemovePluralsFromAllWords, bRemoveAcademicStopwords, sgTerm, igTermLessPtr, igTermMorePtr, igTermCount, igTermMax, iTermArticleLists_Term, iTermArticleListsCount, iTermArticleListsMax)
                    Else
                        modBasicFileOperations.ListNgramsInTextAgainstLexicon(sTextFromFile(WoSandScopus.igScopusApiAbstractCol), 0, bRemovePluralsFromAllWords, bRemoveAcademicStopwords, iNgramLength, sgTerm, igTermLessPtr, igTermMorePtr, igTermCount, igTermMax, iTermArticleLists_Term, iTermArticleListsCount, iTermArticleListsMax)
                        modBasicFileOperations.ListNgramsInTextAgainstLexicon(sTextFromFile(WoSandScopus.igScopusApiTitleCol), 0, bRemovePluralsFromAllWords, bRemoveAcademicStopwords, iNgramLength, sgTerm, igTermLessPtr, igTermMorePtr, igTermCount, igTermMax, iTermArticleLists_Term, iTermArticleListsCount, iTermArticleListsMax)
                    End If
                    ' Skipped when the article produced no terms, so articles without text add no
                    ' pairs.
                    If iTermArticleListsCount > 0 Then
                        Try
                            ' The global pair list must hold this article's terms too; it grows by
                            ' half when the combined count would reach capacity, and a failure
                            ' ends the program.
                            If igTermArticleListsCount + iTermArticleListsCount >= igTermArticleListsMax Then
                                igTermArticleListsMax *= 1.5
                                ReDim Preserve igTermArticleLists_Term(igTermArticleListsMax)
                                ReDim Preserve igTermArticleLists_Article(igTermArticleListsMax)
                            End If
                        Catch ex As Exception
                            MsgBox("Too many term-article connections! Cannot create two term-article list arrays of length: " & igTermArticleListsMax.ToString("N0") & vbCrLf & vbCrLf & ex.Message, , "Normal maximum is 2,147,483,647")
                            End
                        End Try

                        'remove possible duplicate in article, for instance "New York, New York"
                        Sort.QuickSortIntegers(iTermArticleLists_Term, 1, iTermArticleListsCount)
                        ' After the article's term ids are sorted, only the first of each run of
                        ' equal ids is appended. Example: ids 7, 3, 7, 5 sort to 3, 5, 7, 7 and
                        ' give one pair each for 3, 5 and 7.
                        igTermArticleListsCount += 1
                        igTermArticleLists_Term(igTermArticleListsCount) = iTermArticleLists_Term(1)
                        igTermArticleLists_Article(igTermArticleListsCount) = iArticle
                        For iTerm = 2 To iTermArticleListsCount
                            If Not iTermArticleLists_Term(iTerm) = iTermArticleLists_Term(iTerm - 1) Then
                                igTermArticleListsCount += 1
                                igTermArticleLists_Term(igTermArticleListsCount) = iTermArticleLists_Term(iTerm)
                                igTermArticleLists_Article(igTermArticleListsCount) = iArticle
                            End If
                        Next
                    End If
                    ' Reset so the next article starts with an empty local list; the local array
                    ' keeps its size.
                    iTermArticleListsCount = 0
                End If
            End If


            sData = inf.ReadLine
        Loop
        inf.Close()
    End Sub

    ''' <summary>
    ''' Indexes every file in one folder that matches the export file-name pattern, in the order
    ''' GetFiles returns, and shows running totals in the status bar after each file; subfolders are
    ''' handled by the recursive caller.
    ''' </summary>
    Private Sub AddFolderToIndex(ByRef sFolder As String, ByVal bRemovePluralsFromAllWords As Boolean, ByVal bRemoveAcademicStopwords As Boolean, ByVal iNgrams As Integer, ByRef frmSearch As Search)
        'Add one folder of scopus files to the index.

        Dim sFiles() As String
        Dim i As Integer

        'Add the files of articels to the indexing
        sFiles = IO.Directory.GetFiles(sFolder, WoSandScopus.sgScopusApiFilenamePattern)
        ' UBound of an empty result is -1, so a folder with no matching files does nothing.
        For i = 0 To UBound(sFiles)
            modBasicFileOperations.LookBusyDoingArray(i, sFiles, frmSearch)
            AddFileToIndex(sFiles(i), bRemovePluralsFromAllWords, bRemoveAcademicStopwords, iNgrams)

            frmSearch.sbrStatusBar.Text = igTermCount.ToString("N0") & " terms, " & igArticleCount.ToString("N0") & " articles, " & igJournalCount.ToString("N0") & " journals, and " & igTermArticleListsCount.ToString("N0") & " term-article connections"
        Next
    End Sub

    ''' <summary>
    ''' Builds a complete index from a folder tree and writes all its files. The steps must stay in
    ''' this order: Initialise clears the arrays and counts, indexing fills them, the sort records
    ''' first and last positions that both pruning and journal counting need, and saving follows
    ''' pruning so the saved ids are final. A trailing .txt on the save name is dropped, so
    ''' "out.txt" and "out" both give files such as out_terms.txt.
    ''' </summary>
    Public Sub InitialiseClassWithFolderAndAllSubfolders(ByRef sFolder As String, ByVal bRemovePluralsFromAllWords As Boolean, ByVal bRemoveAcademicStopwords As Boolean, ByVal bIgnoreTermsInOneJournal As Boolean, ByVal iNgrams As Integer, ByRef sSaveFilename As String, ByRef frmSearch As Search)

        Dim sSaveFileBaseFilename As String

        modBasicFileOperations.LookBusyAgain("Initialising...", frmSearch)
        Initialise()
        modBasicFileOperations.LookBusyAgain("Reading article titles and texts from Scopus field files...", frmSearch)
        AddFolderAndAllSubfoldersToIndex(sFolder, bRemovePluralsFromAllWords, bRemoveAcademicStopwords, iNgrams, frmSearch)
        modBasicFileOperations.LookBusyAgain("Sorting term-article lists'..", frmSearch)
        SortTermArticleIdListsByTermsAndRecordFirstAndLastArticleForEachTerm()

        If bIgnoreTermsInOneJournal Then
            modBasicFileOperations.LookBusyAgain("Consolidating to remove terms in only one journal..", frmSearch)
            'this removes terms that occur in only one journal, which are microscopic terms that occur just once in the entire corpus.
            ConsolidateIndexToRemoveTermsInOnlyOneJournal(frmSearch)
        End If

        If modSiteNameExtractionAndSiteADMs.s_FileNameExtension(sSaveFilename) = "txt" Then
            sSaveFileBaseFilename = modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sSaveFilename)
        Else
            sSaveFileBaseFilename = sSaveFilename
        End If
        modBasicFileOperations.LookBusyAgain("Saving data to " & sSaveFileBaseFilename & "...", frmSearch)
        SaveData(sSaveFileBaseFilename, frmSearch)
        ' The chi-square tables are built from the in-memory pair list after SaveData and written
        ' under the same base name.
        MakeJournalAndFieldTermChisquareCalcluations(sSaveFileBaseFilename, frmSearch)
        ' The readme records the source folder, counts and options; MergeTwoIndexes later copies
        ' and appends to it.
        modBasicFileOperations.SaveTextToFile(sFolder & vbCrLf & igTermCount.ToString("N0") & " " & iNgrams & "grams, " & igArticleCount.ToString("N0") & " articles, " & igJournalCount.ToString("N0") & " journals, and " & igTermArticleListsCount.ToString("N0") & " term-article connections. RemovePluralsFromAllWords:" & bRemovePluralsFromAllWords & ", RemoveAcademicStopwords: " & bRemoveAcademicStopwords & ", bIgnoreTermsInOneJournal: " & bIgnoreTermsInOneJournal, sSaveFileBaseFilename & "_readme.txt", False)
    End Sub

    ''' <summary>
    ''' Produces four files: journal-term frequencies, the same with chi-square, field-term
    ''' frequencies spread from the journal-term counts, and the same with chi-square. The field
    ''' tables are derived from the filtered journal-term table, so they inherit its term filters.
    ''' </summary>
    Private Sub MakeJournalAndFieldTermChisquareCalcluations(ByRef sBaseFilename As String, ByRef frmSearch As Search)

        Dim iJournalsFromJournalTerms() As Integer
        Dim iTermsFromJournalTerms() As Integer
        Dim iJournalTermFreq() As Integer
        Dim iJournalTermsCount As Integer
        Dim fJournalTermChisq() As Double

        Dim iFieldsFromFieldTerms() As Integer
        Dim iTermsFromFieldTerms() As Integer
        Dim iFieldTermsCount As Integer
        Dim fFieldTermFreq() As Double
        Dim fFieldTermChisq() As Double


        modBasicFileOperations.LookBusyAgain("Making journal-term frequency table....", frmSearch)
        ' A minimum of 2 drops terms found in a single article; each frequency counts articles,
        ' since an article adds at most one pair per term.
        MakeJournalTermFrequencyTable(2, iJournalsFromJournalTerms, iTermsFromJournalTerms, iJournalTermFreq, iJournalTermsCount)
        modBasicFileOperations.LookBusyAgain("Saving journal-term frequency table to " & sBaseFilename & "....", frmSearch)
        SaveJournalTermFrequencyTable(iJournalsFromJournalTerms, iTermsFromJournalTerms, iJournalTermFreq, iJournalTermsCount, sBaseFilename & "_journal_term_freq.txt")

        'Getting chisquare scores
        modBasicFileOperations.LookBusyAgain("Calculating journal-term chisquare....", frmSearch)
        ' The Integer overload is chosen because iJournalTermFreq is Integer; journal ids index an
        ' array sized igJournalCount and term ids one sized igTermCount.
        CalculateChisquareFromTermFrequencyTable(iJournalsFromJournalTerms, iTermsFromJournalTerms, iJournalTermFreq, iJournalTermsCount, igJournalCount, igTermCount, fJournalTermChisq)

        modBasicFileOperations.LookBusyAgain("Saving journal-term chisquare table to " & sBaseFilename & "....", frmSearch)
        SaveJournalTermFrequencyTableWithChisquare(iJournalsFromJournalTerms, iTermsFromJournalTerms, iJournalTermFreq, fJournalTermChisq, iJournalTermsCount, sBaseFilename & "_journal_term_chisq.txt")

        '^those are journal-term files. Now do same for field-term files.
        modBasicFileOperations.LookBusyAgain("Making field-term frequency table....", frmSearch)
        MakeFieldTermFrequencyTable(iJournalsFromJournalTerms, iTermsFromJournalTerms, iJournalTermFreq, iJournalTermsCount, iFieldsFromFieldTerms, iTermsFromFieldTerms, fFieldTermFreq, iFieldTermsCount)
        modBasicFileOperations.LookBusyAgain("Saving field-term frequency table to " & sBaseFilename & "....", frmSearch)
        SaveFieldTermFrequencyTable(iFieldsFromFieldTerms, iTermsFromFieldTerms, fFieldTermFreq, iFieldTermsCount, sBaseFilename & "_field_term_freq.txt")

        'Getting chisquare scores
        modBasicFileOperations.LookBusyAgain("Calculating field-term chisquare....", frmSearch)
        ' The Double overload is chosen because field frequencies are fractional; field codes
        ' index a sum array sized 3616, so every code must be at most that.
        CalculateChisquareFromTermFrequencyTable(iFieldsFromFieldTerms, iTermsFromFieldTerms, fFieldTermFreq, iFieldTermsCount, 3616, igTermCount, fFieldTermChisq)

        modBasicFileOperations.LookBusyAgain("Saving field-term frequency table to " & sBaseFilename & "....", frmSearch)
        SaveFieldTermFrequencyTableWithChisquare(iFieldsFromFieldTerms, iTermsFromFieldTerms, fFieldTermFreq, fFieldTermChisq, iFieldTermsCount, sBaseFilename & "_field_term_chisq.txt", frmSearch)

    End Sub

    ''' <summary>
    ''' Loads the saved index data.
    ''' </summary>
    ''' <param name="sBaseFilename">The base name of the file that the saved data will follow with extensions _terms.txt, _journals.txt, _articles.txt, and _terms_and_articles.txt for index terms, journals, articles, and term v articles.</param>
    ''' <param name="bIncludeTermsAndArticlesFile">Check if a list of articles per term required as in "enumeration of term usage" in the Options drop-down menu.</param>
    ''' <param name="frmSearch"></param>
    Public Sub InitialiseClassWithSavedData(ByRef sBaseFilename As String, ByRef frmSearch As Search, Optional ByVal bIncludeTermsAndArticlesFile As Boolean = True)
        ' Accepts the path of any saved index file and reduces it to the base name by removing the
        ' known suffix. IndexOf > 0 means a name that begins with a suffix is left as it is.
        ' Example: "run_journal_term_chisq.txt" becomes "run".
        If sBaseFilename.IndexOf("_journal_term_freq.txt") > 0 Then
            sBaseFilename = sBaseFilename.Replace("_journal_term_freq.txt", "")
        End If
        If sBaseFilename.IndexOf("_journal_term_chisq.txt") > 0 Then
            sBaseFilename = sBaseFilename.Replace("_journal_term_chisq.txt", "")
        End If

        If sBaseFilename.IndexOf("_field_term_freq.txt") > 0 Then
            sBaseFilename = sBaseFilename.Replace("_field_term_freq.txt", "")
        End If

        If sBaseFilename.IndexOf("_field_term_chisq.txt") > 0 Then
            sBaseFilename = sBaseFilename.Replace("_field_term_chisq.txt", "")
        End If

        ' "_terms_and_articles.txt" is tested before "_articles.txt" because the latter is
        ' contained in it and would otherwise leave "_terms_and" on the name.
        If sBaseFilename.IndexOf("_terms_and_articles.txt") > 0 Then
            sBaseFilename = sBaseFilename.Replace("_terms_and_articles.txt", "")
        End If
        If sBaseFilename.IndexOf("_terms.txt") > 0 Then
            sBaseFilename = sBaseFilename.Replace("_terms.txt", "")
        End If
        If sBaseFilename.IndexOf("_journals.txt") > 0 Then
            sBaseFilename = sBaseFilename.Replace("_journals.txt", "")
        End If
        If sBaseFilename.IndexOf("_articles.txt") > 0 Then
            sBaseFilename = sBaseFilename.Replace("_articles.txt", "")
        End If
        If sBaseFilename.IndexOf("_readme.txt") > 0 Then
            sBaseFilename = sBaseFilename.Replace("_readme.txt", "")
        End If

        ' LoadData also strips a trailing .txt when none of these suffixes matched.
        LoadData(sBaseFilename, bIncludeTermsAndArticlesFile, frmSearch)
    End Sub

    ''' <summary>
    ''' Depth-first: a folder's own files are indexed before any of its subfolders, which follow in
    ''' GetDirectories order; the status bar shows totals after each folder's whole subtree.
    ''' </summary>
    Private Sub AddFolderAndAllSubfoldersToIndex(ByRef sFolder As String, ByVal bRemovePluralsFromAllWords As Boolean, ByVal bRemoveAcademicStopwords As Boolean, ByVal iNgrams As Integer, ByRef frmSearch As Search)
        'Add one folder of scopus files to the index. Recursive.

        Dim sSubfolders() As String
        Dim i As Integer

        modBasicFileOperations.LookBusyAgain("Indexing folder " & sFolder, frmSearch)
        AddFolderToIndex(sFolder, bRemovePluralsFromAllWords, bRemoveAcademicStopwords, iNgrams, frmSearch)
        sSubfolders = IO.Directory.GetDirectories(sFolder)
        For i = 0 To UBound(sSubfolders)
            AddFolderAndAllSubfoldersToIndex(sSubfolders(i), bRemovePluralsFromAllWords, bRemoveAcademicStopwords, iNgrams, frmSearch)
        Next

        frmSearch.sbrStatusBar.Text = igTermCount.ToString("N0") & " terms, " & igArticleCount.ToString("N0") & " articles, " & igJournalCount.ToString("N0") & " journals, and " & igTermArticleListsCount.ToString("N0") & " term-article connections"
    End Sub

    ''' <summary>
    ''' Allocates every index array at the current capacity and zeroes the counts, discarding any
    ''' previous index. Capacities are not reset, so an instance that grew during an earlier build
    ''' starts at the larger size; index 0 of each array is spare because ids start at 1.
    ''' </summary>
    Private Sub Initialise()

        ReDim sgTerm(igTermMax)
        ReDim igTermLessPtr(igTermMax)
        ReDim igTermMorePtr(igTermMax)
        igTermCount = 0

        ReDim igArticleScopusId(igArticleMax)
        ReDim igArticleScopusIDLessPtr(igArticleMax)
        ReDim igArticleScopusIDMorePtr(igArticleMax)
        ReDim igArticleJournalId(igArticleMax)
        igArticleCount = 0

        ReDim igTermArticleLists_Term(igTermArticleListsMax)
        ReDim igTermArticleLists_Article(igTermArticleListsMax)
        igTermArticleListsCount = 0

        ReDim sgJournalName(igJournalMax)
        ReDim sgJournalNameLc(igJournalMax)
        ReDim sgJournalIssn(igJournalMax)
        ReDim igJournalNameLcLessPtr(igJournalMax)
        ReDim igJournalNameLcMorePtr(igJournalMax)
        ReDim igJournalArticles(igJournalMax)
        ReDim igJournalFields(igJournalMaxFields, igJournalMax)
        igJournalCount = 0

    End Sub

    ''' <summary>
    ''' Sorts the pair list by term id, carrying each article along, then records where each term's
    ''' run starts and ends. The first and last pairs are handled outside the loop because the loop
    ''' compares each pair with both neighbours. Example: terms 2, 2, 5 give first(2)=1, last(2)=2,
    ''' first(5)=3 and last(5)=3.
    ''' </summary>
    Private Sub SortTermArticleIdListsByTermsAndRecordFirstAndLastArticleForEachTerm()
        Dim i As Integer

        If igTermArticleListsCount < 2 Then Exit Sub 'for IO error in a very small test dataset.
        Sort.QuickSortNumbersWithNumbers(igTermArticleLists_Term, igTermArticleLists_Article, 1, igTermArticleListsCount)

        ' Sized by the term count so every term id is a valid index; a term without pairs keeps 0
        ' in both arrays.
        ReDim igTermFirstArticle(igTermCount)
        ReDim igTermLastArticle(igTermCount)

        igTermFirstArticle(igTermArticleLists_Term(1)) = 1
        If Not igTermArticleLists_Term(1) = igTermArticleLists_Term(2) Then igTermLastArticle(igTermArticleLists_Term(1)) = 1

        For i = 2 To igTermArticleListsCount - 1
            If Not igTermArticleLists_Term(i) = igTermArticleLists_Term(i - 1) Then igTermFirstArticle(igTermArticleLists_Term(i)) = i
            If Not igTermArticleLists_Term(i) = igTermArticleLists_Term(i + 1) Then igTermLastArticle(igTermArticleLists_Term(i)) = i
        Next

        If Not igTermArticleLists_Term(igTermArticleListsCount) = igTermArticleLists_Term(igTermArticleListsCount - 1) Then igTermFirstArticle(igTermArticleLists_Term(igTermArticleListsCount)) = igTermArticleListsCount
        igTermLastArticle(igTermArticleLists_Term(igTermArticleListsCount)) = igTermArticleListsCount
    End Sub

    ''' <summary>
    ''' Counts terms whose run in the sorted pair list covers more than one position, which are the
    ''' terms found in more than one article, since each article adds at most one pair per term.
    ''' </summary>
    Private Function i_DuplicateTerms() As Integer
        Dim i As Integer

        For i = 1 To igTermCount
            If igTermFirstArticle(i) < igTermLastArticle(i) Then i_DuplicateTerms += 1
        Next
    End Function

    ''' <summary>
    ''' For each term id, counts distinct journals among its pairs. It walks the pair list, which
    ''' must be grouped by term, inserting each pair's journal id into a small integer search
    ''' structure; at each change of term the structure's count is stored as that term's total and
    ''' reset to zero to start the next set. Example: term 4 with pairs in journals 9, 9 and 12 gets
    ''' 2.
    ''' </summary>
    Private Sub CountJournalsPerTermFromSortedArray(ByRef iJournalsUsingTerm() As Integer, ByRef frmSearch As Search)
        'Must be sorted wrt terms and articles

        Dim iArticleJournals() As Integer
        Dim iJournalsUsingArticle() As Integer
        Dim iJournalsMore() As Integer
        Dim iPtrArticleJournals As Integer
        Dim iPtr As Integer

        ReDim iJournalsUsingTerm(igTermCount)
        ' Sized by the journal count, enough for the largest possible set of distinct journals for
        ' one term.
        ReDim iArticleJournals(igJournalCount)
        ReDim iJournalsUsingArticle(igJournalCount)
        ReDim iJournalsMore(igJournalCount)
        ' The first pair seeds the set before the loop, which starts at the second pair.
        Trie.i_GetTriePositionForInteger(igArticleJournalId(igTermArticleLists_Article(1)), iArticleJournals, iJournalsUsingArticle, iJournalsMore, iPtrArticleJournals, 0)

        For iPtr = 2 To igTermArticleListsCount
            If igTermArticleLists_Term(iPtr) = igTermArticleLists_Term(iPtr - 1) Then
            Else
                iJournalsUsingTerm(igTermArticleLists_Term(iPtr - 1)) = iPtrArticleJournals
                iPtrArticleJournals = 0 'New queue of journals
                ' Progress is reported only at positions that start a new term and are multiples
                ' of 100.
                If (iPtr Mod 100 = 0) Then modBasicFileOperations.LookBusyAgain("Counting journals per term", frmSearch, iPtr, igTermArticleListsCount)

            End If
            Trie.i_GetTriePositionForInteger(igArticleJournalId(igTermArticleLists_Article(iPtr)), iArticleJournals, iJournalsUsingArticle, iJournalsMore, iPtrArticleJournals, 0)
        Next
        ' The last term has no following change of term, so its count is stored after the loop.
        iJournalsUsingTerm(igTermArticleLists_Term(igTermArticleListsCount)) = iPtrArticleJournals

    End Sub

    ''' <summary>
    ''' Writes the four core index files under one base name, the same names LoadData rebuilds and
    ''' InitialiseClassWithSavedData strips back to the base.
    ''' </summary>
    Public Sub SaveData(ByRef sBaseFilename As String, ByRef frmSearch As Search)

        Dim sTermFile As String
        Dim sJournalsFile As String
        Dim sArticleFile As String
        Dim sTermsAndArticleIdsFile As String

        sTermFile = sBaseFilename & "_terms.txt"
        sJournalsFile = sBaseFilename & "_journals.txt"
        sArticleFile = sBaseFilename & "_articles.txt"
        sTermsAndArticleIdsFile = sBaseFilename & "_terms_and_articles.txt"
        SaveArrays(sTermFile, sJournalsFile, sArticleFile, sTermsAndArticleIdsFile, frmSearch)
    End Sub

    ''' <summary>
    ''' Loads terms, journals, articles (and term v articles, if bIncludeTermsAndArticlesFile is True).
    ''' </summary>
    ''' <param name="sBaseFilename"></param>
    ''' <param name="frmSearch"></param>
    ''' <param name="bIncludeTermsAndArticlesFile">Check if a list of articles per term required as in "enumeration of term usage" in the Options drop-down menu.</param>
    Private Sub LoadData(ByRef sBaseFilename As String, ByVal bIncludeTermsAndArticlesFile As Boolean, ByRef frmSearch As Search)

        Dim sFilenameBase As String
        Dim sTermFile As String
        Dim sJournalsFile As String
        Dim sArticleFile As String
        Dim sTermsAndArticleIdsFile As String

        ' A trailing .txt is removed first, so a base name given with that extension maps to the
        ' same four files SaveData wrote.
        If modSiteNameExtractionAndSiteADMs.s_FileNameExtension(sBaseFilename) = "txt" Then
            sFilenameBase = modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sBaseFilename)
        Else
            sFilenameBase = sBaseFilename
        End If

        sTermFile = sFilenameBase & "_terms.txt"
        sJournalsFile = sFilenameBase & "_journals.txt"
        sArticleFile = sFilenameBase & "_articles.txt"
        sTermsAndArticleIdsFile = sFilenameBase & "_terms_and_articles.txt"
        LoadArrays(sTermFile, sJournalsFile, sArticleFile, sTermsAndArticleIdsFile, bIncludeTermsAndArticlesFile, frmSearch)

        frmSearch.sbrStatusBar.Text = igTermCount.ToString("N0") & " terms, " & igArticleCount.ToString("N0") & " articles, " & igJournalCount.ToString("N0") & " journals, and " & igTermArticleListsCount.ToString("N0") & " term-article connections"
    End Sub


    ''' <summary>
    ''' Terms are saved first; their file needs per-term journal counts, which need the pair list
    ''' still sorted by term.
    ''' </summary>
    Private Sub SaveArrays(ByRef sTermFile As String, ByRef sJournalsFile As String, ByRef sArticleFile As String, ByRef sTermsAndArticleIdsFile As String, ByRef frmSearch As Search)

        modBasicFileOperations.LookBusyAgain("Saving terms to " & sTermFile & "....", frmSearch)
        SaveArraysOfTerms(sTermFile, frmSearch)
        modBasicFileOperations.LookBusyAgain("Saving journals to " & sJournalsFile & "....", frmSearch)
        SaveArraysOfJournals(sJournalsFile)
        modBasicFileOperations.LookBusyAgain("Saving articles to " & sArticleFile & "....", frmSearch)
        SaveArraysOfArticles(sArticleFile)
        modBasicFileOperations.LookBusyAgain("Saving term-article connections to " & sTermsAndArticleIdsFile & "....", frmSearch)
        SaveArraysOfTermsAndArticleIds(sTermsAndArticleIdsFile)

    End Sub

    ''' <summary>
    ''' When the pair list is not requested, its arrays and count keep whatever they held before the
    ''' call.
    ''' </summary>
    Private Sub LoadArrays(ByRef sTermFile As String, ByRef sJournalsFile As String, ByRef sArticleFile As String, ByRef sTermsAndArticleIdsFile As String, ByVal bIncludeTermsAndArticlesFile As Boolean, ByRef frmSearch As Search)

        modBasicFileOperations.LookBusyAgain("Loading terms from " & sTermFile & "...", frmSearch)
        LoadArraysOfTerms(sTermFile)
        modBasicFileOperations.LookBusyAgain("Loading journals from " & sJournalsFile & "...", frmSearch)
        LoadArraysOfJournals(sJournalsFile)
        modBasicFileOperations.LookBusyAgain("Loading articles from " & sArticleFile & "...", frmSearch)
        LoadArraysOfArticles(sArticleFile)
        If bIncludeTermsAndArticlesFile Then
            modBasicFileOperations.LookBusyAgain("Loading term-article connections from " & sTermsAndArticleIdsFile & "...", frmSearch)
            LoadArraysOfTermsAndArticleIds(sTermsAndArticleIdsFile)
        End If
    End Sub

    ''' <summary>
    ''' Writes one row per term id with its string, article count and distinct journal count. The
    ''' header also carries the term count in column 5, read back by LoadArraysOfTerms and
    ''' MergeTwoTermFiles, and the number of terms found in more than one article.
    ''' </summary>
    Private Sub SaveArraysOfTerms(ByRef sTermFile As String, ByRef frmSearch As Search)

        Dim i As Integer
        Dim iJournalsUsingTerm() As Integer
        Dim infTerm As IO.StreamWriter

        modBasicFileOperations.LookBusyAgain("Counting journals per term [slow]", frmSearch)
        CountJournalsPerTermFromSortedArray(iJournalsUsingTerm, frmSearch)

        infTerm = New IO.StreamWriter(sTermFile)
        infTerm.WriteLine("TermNo" & vbTab & "Term" & vbTab & "Articles" & vbTab & "Journals" & vbTab & "Terms:" & vbTab & igTermCount & vbTab & "Terms in >1 article:" & vbTab & i_DuplicateTerms)
        For i = 1 To igTermCount
            ' The article count is last minus first position plus one; a run from 40 to 44 gives
            ' 5.
            infTerm.WriteLine(i & vbTab & sgTerm(i) & vbTab & igTermLastArticle(i) - igTermFirstArticle(i) + 1 & vbTab & iJournalsUsingTerm(i))
        Next
        infTerm.Close()
    End Sub

    ''' <summary>
    ''' Shared variant that fills caller-owned arrays, sizing them from the file's line count rather
    ''' than a header value, so the header line leaves one spare slot. Column 0 of each row places
    ''' the term string at its id. A missing or empty file ends the application.
    ''' </summary>
    Private Shared Sub LoadAnotherArraysOfTerms(ByRef sTermFile As String, ByRef sTerm() As String, ByRef iTermCount As Integer)

        If Not IO.File.Exists(sTermFile) Then
            MsgBox("No file of terms " & sTermFile)
            End
        End If

        iTermCount = modBasicFileOperations.i_CountLinesInFile(sTermFile, False)
        ReDim sTerm(iTermCount)
        Application.DoEvents()

        Dim infTerm As New IO.StreamReader(sTermFile)

        Dim sData As String = infTerm.ReadLine 'ignore 1st line
        Dim sDataArray() As String

        If sData Is Nothing Then
            MsgBox("No terms in file " & sTermFile)
            infTerm.Close()
            End
        End If
        sData = infTerm.ReadLine
        Do While Not (sData Is Nothing)
            sDataArray = sData.Split(vbTab)
            If UBound(sDataArray) >= 1 Then _
                sTerm(Val(sDataArray(0))) = sDataArray(1)
            sData = infTerm.ReadLine
        Loop
        infTerm.Close()
    End Sub

    ''' <summary>
    ''' Restores only the term strings by id; the search pointer arrays, first and last positions
    ''' and journal counts are not rebuilt from this file. Capacity and count both come from header
    ''' column 5, so a header "...Terms:&lt;tab&gt;1200..." gives 1200 terms.
    ''' </summary>
    Private Sub LoadArraysOfTerms(ByRef sTermFile As String)

        If Not IO.File.Exists(sTermFile) Then
            MsgBox("No file of terms " & sTermFile)
            End
        End If
        Dim infTerm As New IO.StreamReader(sTermFile)

        Dim sData As String = infTerm.ReadLine 'read 1st line - contains numbers
        If sData Is Nothing Then
            MsgBox("No terms in file " & sTermFile)
            infTerm.Close()
            End
        End If
        Dim sAr() As String = sData.Split(vbTab)
        igTermMax = Val(sAr(5))
        ReDim sgTerm(igTermMax)
        igTermCount = igTermMax
        sData = infTerm.ReadLine
        Do While Not (sData Is Nothing)
            sAr = sData.Split(vbTab)
            ' Rows with fewer than two columns are ignored; ids must not exceed the header count,
            ' since they index the array directly.
            If UBound(sAr) >= 1 Then _
                sgTerm(Val(sAr(0))) = sAr(1)
            sData = infTerm.ReadLine
        Loop
        infTerm.Close()
    End Sub

    ''' <summary>
    ''' The header is Journal, Name, Articles, Issn, Journals, the count, then "Field 0" to "Field
    ''' 11"; each row holds id, name, article count, ISSN and all 12 slots, so field codes start at
    ''' column 4. The count in column 5 and the "Field 1" text are how the loader and
    ''' MergeCheckTwoJournalFiles recognise this layout.
    ''' </summary>
    Private Sub SaveArraysOfJournals(ByRef sJournalsFile As String)

        Dim i As Integer
        Dim j As Integer
        Dim infJournal As New System.IO.StreamWriter(sJournalsFile)

        infJournal.Write("Journal" & vbTab & "Name" & vbTab & "Articles" & vbTab & "Issn" & vbTab & "Journals" & vbTab & igJournalCount)
        For j = 0 To igJournalMaxFields
            infJournal.Write(vbTab & "Field " & j)
        Next
        infJournal.WriteLine()
        For i = 1 To igJournalCount
            infJournal.Write(i & vbTab & sgJournalName(i) & vbTab & igJournalArticles(i) & vbTab & sgJournalIssn(i))
            For j = 0 To igJournalMaxFields
                infJournal.Write(vbTab & igJournalFields(j, i))
            Next
            infJournal.WriteLine()
        Next
        infJournal.Close()
    End Sub

    ''' <summary>
    ''' Reads either layout: a header with at least six columns has the count in column 5, while a
    ''' shorter older header has it in column 1 and is followed by one more line to skip. Lower-case
    ''' names are rebuilt from the stored names; the name search pointer arrays are not reallocated.
    ''' </summary>
    Private Sub LoadArraysOfJournals(ByRef sJournalsFile As String)

        If Not IO.File.Exists(sJournalsFile) Then
            MsgBox("No file of terms " & sJournalsFile)
            End
        End If

        Dim infJournals As New IO.StreamReader(sJournalsFile)

        Dim sData As String = infJournals.ReadLine 'read 1st line - contains numbers
        If sData Is Nothing Then
            MsgBox("No info in journals file " & sJournalsFile)
            infJournals.Close()
            End
        End If
        Dim sTextFromFile() As String = sData.Split(vbTab)
        If UBound(sTextFromFile) >= 5 Then
            igJournalCount = Val(sTextFromFile(5))
        Else 'old file
            igJournalCount = Val(sTextFromFile(1))
        End If
        igJournalMax = igJournalCount
        ReDim sgJournalName(igJournalMax)
        ReDim sgJournalNameLc(igJournalMax)
        ReDim igJournalArticles(igJournalMax)
        ReDim sgJournalIssn(igJournalMax)
        ReDim igJournalFields(igJournalMaxFields, igJournalMax)
        If UBound(sTextFromFile) < 5 Then 'old file - skip another line
            sData = infJournals.ReadLine
        End If
        sData = infJournals.ReadLine
        Do While Not (sData Is Nothing)
            sTextFromFile = sData.Split(vbTab)
            If UBound(sTextFromFile) >= 1 Then
                ' Column 0 is converted directly to the journal id and selects the slot, so it
                ' must be numeric; field slots beyond the row's length stay 0.
                Dim m As Integer = sTextFromFile(0)
                sgJournalName(m) = sTextFromFile(1)
                sgJournalNameLc(m) = sgJournalName(m).ToLower.Trim
                igJournalArticles(m) = Val(sTextFromFile(2))
                sgJournalIssn(m) = sTextFromFile(3)
                Dim j As Integer
                For j = 0 To igJournalMaxFields
                    If 4 + j <= UBound(sTextFromFile) Then
                        igJournalFields(j, m) = Val(sTextFromFile(4 + j))
                    End If
                Next
            End If
            sData = infJournals.ReadLine
        Loop
        infJournals.Close()
    End Sub

    ''' <summary>
    ''' Writes id, identifier and journal id per article; header column 4 carries the count that
    ''' LoadArraysOfArticles reads.
    ''' </summary>
    Private Sub SaveArraysOfArticles(ByRef sArticleFile As String)

        Dim i As Integer
        Dim infArticle As New IO.StreamWriter(sArticleFile)
        infArticle.WriteLine("Article" & vbTab & "ArticleScopusId" & vbTab & "Journal" & vbTab & "Articles:" & vbTab & igArticleCount)
        For i = 1 To igArticleCount
            infArticle.WriteLine(i & vbTab & igArticleScopusId(i) & vbTab & igArticleJournalId(i))
        Next
        infArticle.Close()
    End Sub

    ''' <summary>
    ''' Same two-layout scheme as the journals file, keyed on header column 4; only identifiers and
    ''' journal ids are restored, and the identifier search pointers are not reallocated.
    ''' </summary>
    Private Sub LoadArraysOfArticles(ByRef sArticleFile As String)

        If Not IO.File.Exists(sArticleFile) Then
            MsgBox("No file of articles " & sArticleFile)
            End
        End If

        Dim infArticle As New IO.StreamReader(sArticleFile)

        Dim sData As String = infArticle.ReadLine 'read 1st line - contains numbers
        If sData Is Nothing Then
            MsgBox("No info in articles file " & sArticleFile)
            infArticle.Close()
            End
        End If
        Dim sTextFromFile() As String = sData.Split(vbTab)
        If UBound(sTextFromFile) >= 4 Then
            igArticleCount = Val(sTextFromFile(4))
        Else 'old file
            igArticleCount = Val(sTextFromFile(1))
        End If
        igArticleMax = igArticleCount
        ReDim igArticleScopusId(igArticleMax)
        ReDim igArticleJournalId(igArticleMax)
        If UBound(sTextFromFile) < 4 Then  'old file - ignore second line
            sData = infArticle.ReadLine
        End If
        sData = infArticle.ReadLine
        While Not sData Is Nothing
            sTextFromFile = sData.Split(vbTab)
            If UBound(sTextFromFile) >= 1 Then
                Dim i As Integer = Val(sTextFromFile(0))
                ' The identifier text is converted implicitly to Long.
                igArticleScopusId(i) = sTextFromFile(1)
                igArticleJournalId(i) = Val(sTextFromFile(2))
            End If
            sData = infArticle.ReadLine
        End While
        infArticle.Close()
    End Sub

    ''' <summary>
    ''' Rows are written in the list's current order, which after indexing is sorted by term; header
    ''' column 3 holds the pair count.
    ''' </summary>
    Private Sub SaveArraysOfTermsAndArticleIds(ByRef sTermsAndArticleIdsFile As String)

        Dim i As Integer
        Dim infTermsAndArticles As New IO.StreamWriter(sTermsAndArticleIdsFile)
        infTermsAndArticles.WriteLine("Term" & vbTab & "Article" & vbTab & "Term-article count:" & vbTab & igTermArticleListsCount)

        For i = 1 To igTermArticleListsCount
            infTermsAndArticles.WriteLine(igTermArticleLists_Term(i) & vbTab & igTermArticleLists_Article(i))
        Next
        infTermsAndArticles.Close()
    End Sub

    ''' <summary>
    ''' Sizes the list from the header count (column 3, or column 1 in older files that have a
    ''' second header line), then appends every row of at least two columns, so
    ''' igTermArticleListsCount ends as the number of usable rows.
    ''' </summary>
    Private Sub LoadArraysOfTermsAndArticleIds(ByRef sTermsAndArticleIdsFile As String)

        If Not IO.File.Exists(sTermsAndArticleIdsFile) Then
            MsgBox("No file of terms and articles " & sTermsAndArticleIdsFile)
            End
        End If

        Dim infTermsAndArticles As New IO.StreamReader(sTermsAndArticleIdsFile)

        Dim sData As String = infTermsAndArticles.ReadLine 'read 1st line - contains numbers
        If sData Is Nothing Then
            MsgBox("No info in terms and articles file " & sTermsAndArticleIdsFile)
            infTermsAndArticles.Close()
            End
        End If
        Dim sTextFromFile() As String = sData.Split(vbTab)
        If UBound(sTextFromFile) >= 3 Then
            igTermArticleListsMax = Val(sTextFromFile(3))
        Else
            igTermArticleListsMax = Val(sTextFromFile(1)) 'old files
        End If
        ReDim igTermArticleLists_Term(igTermArticleListsMax)
        ReDim igTermArticleLists_Article(igTermArticleListsMax)
        igTermArticleListsCount = 0
        If UBound(sTextFromFile) < 3 Then
            sData = infTermsAndArticles.ReadLine 'old file - ignore second line
        End If
        sData = infTermsAndArticles.ReadLine
        While Not sData Is Nothing
            sTextFromFile = sData.Split(vbTab)
            If UBound(sTextFromFile) >= 1 Then
                igTermArticleListsCount += 1
                igTermArticleLists_Term(igTermArticleListsCount) = Val(sTextFromFile(0))
                igTermArticleLists_Article(igTermArticleListsCount) = Val(sTextFromFile(1))
            End If
            sData = infTermsAndArticles.ReadLine
        End While
        infTermsAndArticles.Close()
    End Sub

    ''' <summary>
    ''' Needs the pair list grouped by term. Comparing neighbours is enough: if a term's journals
    ''' are not all equal, some adjacent pair in its run must differ. Example: journals 3, 3, 8 for
    ''' one term mark it at the third pair.
    ''' </summary>
    Private Sub CheckIfTermInMultipleJournals()

        Dim iApt As Integer
        ReDim bgTermInMultipleJournals(igTermCount)
        For iApt = 2 To igTermArticleListsCount
            If igTermArticleLists_Term(iApt) = igTermArticleLists_Term(iApt - 1) Then 'same term. . .
                If Not igArticleJournalId(igTermArticleLists_Article(iApt)) = igArticleJournalId(igTermArticleLists_Article(iApt - 1)) Then 'different journals
                    bgTermInMultipleJournals(igTermArticleLists_Term(iApt)) = True
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Turns the term-grouped pair list into journal-term counts. Pairs are copied into temporary
    ''' arrays term by term; a finished term's rows are discarded by rewinding the write pointer
    ''' when it has fewer than iMinTermFreq pairs or appears in only one journal; the survivors are
    ''' sorted by journal and collapsed into (journal, term, frequency) rows. The output arrays are
    ''' allocated here and filled from 1.
    ''' </summary>
    Private Sub MakeJournalTermFrequencyTable(ByVal iMinTermFreq As Integer, ByRef iJournal() As Integer, ByRef iTerm() As Integer, ByRef iJournalTermFreq() As Integer, ByRef iJournalTermsCount As Integer)
        Dim i As Integer
        Dim iJournalTermsTermTemp() As Integer
        Dim iJournalTermsJournalTemp() As Integer
        Dim iTermPtrTemp As Integer
        Dim iTermPtrOld As Integer
        Dim iTermFreq As Integer

        ReDim iJournalTermsTermTemp(igTermArticleListsCount)
        ReDim iJournalTermsJournalTemp(igTermArticleListsCount)

        CheckIfTermInMultipleJournals()

        iTermPtrTemp = 0
        iTermPtrOld = 0
        For i = 1 To igTermArticleListsCount - 1
            iTermPtrTemp += 1
            iJournalTermsTermTemp(iTermPtrTemp) = igTermArticleLists_Term(i)
            iJournalTermsJournalTemp(iTermPtrTemp) = igArticleJournalId(igTermArticleLists_Article(i))
            ' The check runs only when the next pair has another term, so by then all of this
            ' term's pairs are copied and iTermPtrTemp minus iTermPtrOld is its pair count.
            If Not iJournalTermsTermTemp(iTermPtrTemp) = igTermArticleLists_Term(i + 1) Then 'differ only when get to next term so must run through the whole result of that term

                If iTermPtrTemp - iTermPtrOld < iMinTermFreq OrElse Not bgTermInMultipleJournals(iJournalTermsTermTemp(iTermPtrTemp)) Then 'this term must occur iMinTermFreq times

                    ' Rewinding discards the whole run; with iTermPtrOld 10 and iTermPtrTemp 11
                    ' the term has one pair, below 2, so the pointer returns to 10.
                    iTermPtrTemp = iTermPtrOld
                Else
                    iTermPtrOld = iTermPtrTemp
                End If

            End If
        Next

        ' The final run has no following term to trigger the check inside the loop.
        If iTermPtrTemp - iTermPtrOld < iMinTermFreq Then 'this term must occur iMinTermFreq times
            iTermPtrTemp = iTermPtrOld
        End If

        ' Reordered by journal so identical journal-term pairs can be counted as runs.
        Sort.QuickSortNumbersWithNumbers(iJournalTermsJournalTemp, iJournalTermsTermTemp, 1, iTermPtrTemp)

        iJournalTermsCount = 1
        ' The first pass counts changes between adjacent pairs to size the outputs exactly; the
        ' second pass fills them.
        For i = 2 To iTermPtrTemp
            If Not (iJournalTermsJournalTemp(i) = iJournalTermsJournalTemp(i - 1) AndAlso iJournalTermsTermTemp(i) = iJournalTermsTermTemp(i - 1)) Then
                iJournalTermsCount += 1
            End If
        Next

        ReDim iJournal(iJournalTermsCount)
        ReDim iTerm(iJournalTermsCount)
        ReDim iJournalTermFreq(iJournalTermsCount)

        iTermFreq = 1
        iJournalTermsCount = 0
        ' Each change emits the previous pair with its run length. Example: (j1,t4), (j1,t4),
        ' (j2,t4) emits (j1,t4,2) in the loop and leaves (j2,t4,1) for after it.
        For i = 2 To iTermPtrTemp
            If iJournalTermsJournalTemp(i) = iJournalTermsJournalTemp(i - 1) AndAlso
                iJournalTermsTermTemp(i) = iJournalTermsTermTemp(i - 1) Then
                iTermFreq += 1
            Else
                iJournalTermsCount += 1
                iJournal(iJournalTermsCount) = iJournalTermsJournalTemp(i - 1)
                iTerm(iJournalTermsCount) = iJournalTermsTermTemp(i - 1)
                iJournalTermFreq(iJournalTermsCount) = iTermFreq
                iTermFreq = 1
            End If
        Next
        ' The final run is emitted after the loop because no later change closes it.
        iJournalTermsCount += 1
        iJournal(iJournalTermsCount) = iJournalTermsJournalTemp(iTermPtrTemp)
        iTerm(iJournalTermsCount) = iJournalTermsTermTemp(iTermPtrTemp)
        iJournalTermFreq(iJournalTermsCount) = iTermFreq

    End Sub

    ''' <summary>
    ''' Two header lines, the pair count then column names, matching what
    ''' LoadJournalTermFrequencyTable skips and what MergeTwoFilesWithTermOffset recognises by the
    ''' "Journal-term pairs" prefix.
    ''' </summary>
    Private Sub SaveJournalTermFrequencyTable(ByRef iJournal() As Integer, ByVal iTerm() As Integer, ByRef iJournalTermFreq() As Integer, ByRef iJournalTermsCount As Integer, ByRef sSaveFile As String)
        Dim i As Integer
        Dim infJournalTermFreq As New IO.StreamWriter(sSaveFile)

        infJournalTermFreq.WriteLine("Journal-term pairs:" & vbTab & iJournalTermsCount)
        infJournalTermFreq.WriteLine("Journal" & vbTab & "Term" & vbTab & "JournalTermFreq")
        For i = 1 To iJournalTermsCount
            infJournalTermFreq.WriteLine(iJournal(i) & vbTab & iTerm(i) & vbTab & iJournalTermFreq(i))
        Next
        infJournalTermFreq.Close()
    End Sub

    ''' <summary>
    ''' Writes rows in the order of an index sorted by journal ascending and chi-square descending,
    ''' so each journal's most distinctive terms come first. The term string is looked up in sgTerm,
    ''' so the term ids must be valid in the current term array; the single header line ends with
    ''' the pair count.
    ''' </summary>
    Private Sub SaveJournalTermFrequencyTableWithChisquare(ByRef iJournal() As Integer, ByVal iTerm() As Integer, ByRef iJournalTermFreq() As Integer, ByRef fJournalTermChisq() As Double, ByRef iJournalTermsCount As Integer, ByRef sSaveFile As String)
        Dim i As Integer
        Dim j As Integer
        Dim infJournalTermFreq As New IO.StreamWriter(sSaveFile)

        Dim ia() As Integer
        ReDim ia(iJournalTermsCount)
        For j = 1 To iJournalTermsCount
            ia(j) = j
        Next
        ' ia starts as 1 to n, and the output loop follows only ia, reading each row through
        ' ia(j).
        Sort.QuickSortIntegerAscendingDoubleDescendingViaIndex(iJournal, fJournalTermChisq, ia, 1, iJournalTermsCount)

        infJournalTermFreq.WriteLine("Journal" & vbTab & "TermId" & vbTab & "Term" & vbTab & "JournalTermFreq" & vbTab & "Chisq" & vbTab & "Journal-term pairs:" & vbTab & iJournalTermsCount)
        For j = 1 To iJournalTermsCount
            i = ia(j)
            infJournalTermFreq.WriteLine(iJournal(i) & vbTab & iTerm(i) & vbTab & sgTerm(iTerm(i)) & vbTab & iJournalTermFreq(i) & vbTab & Format(fJournalTermChisq(i), "0.000"))

        Next
        infJournalTermFreq.Close()
    End Sub

    ''' <summary>
    ''' Reads the file SaveJournalTermFrequencyTable writes: count from column 1 of the first line,
    ''' second line skipped, then one row per line with at least two columns; the count is
    ''' recomputed from rows actually read.
    ''' </summary>
    Private Sub LoadJournalTermFrequencyTable(ByRef sJournalTermFrequenciesFile As String, ByRef iJournal() As Integer, ByRef iTerm() As Integer, ByRef iJournalTermFreq() As Integer, ByRef iJournalTermsCount As Integer)

        If Not IO.File.Exists(sJournalTermFrequenciesFile) Then
            MsgBox("No file of journal term frequencies " & sJournalTermFrequenciesFile)
            End
        End If

        Dim infJournalTermFrequencies As New IO.StreamReader(sJournalTermFrequenciesFile)

        Dim sData As String = infJournalTermFrequencies.ReadLine 'read 1st line - contains numbers
        If sData Is Nothing Then
            MsgBox("No info in file of journal term frequencies " & sJournalTermFrequenciesFile)
            infJournalTermFrequencies.Close()
            End
        End If
        Dim sTextFromFile() As String = sData.Split(vbTab)
        iJournalTermsCount = Val(sTextFromFile(1))
        ReDim iJournal(iJournalTermsCount)
        ReDim iTerm(iJournalTermsCount)
        ReDim iJournalTermFreq(iJournalTermsCount)
        sData = infJournalTermFrequencies.ReadLine 'skip second line
        sData = infJournalTermFrequencies.ReadLine
        iJournalTermsCount = 0
        While Not sData Is Nothing
            sTextFromFile = sData.Split(vbTab)
            If UBound(sTextFromFile) >= 1 Then
                iJournalTermsCount += 1
                iJournal(iJournalTermsCount) = Val(sTextFromFile(0))
                iTerm(iJournalTermsCount) = Val(sTextFromFile(1))
                iJournalTermFreq(iJournalTermsCount) = Val(sTextFromFile(2))
            End If
            sData = infJournalTermFrequencies.ReadLine
        End While
        infJournalTermFrequencies.Close()
    End Sub

    Private Sub MakeFieldTermFrequencyTable_old(ByRef iJournal() As Integer, ByRef iJournalTerm() As Integer, ByRef iJournalTermFreq() As Integer, ByRef iJournalTermsCount As Integer, ByRef iField() As Integer, ByRef iFieldTerm() As Integer, ByRef iFieldTermFreq() As Integer, ByRef iFieldTermsCount As Integer)
        Dim i As Integer
        Dim iJournalCurrent As Integer
        Dim iFieldMaxCurrent As Integer
        Dim jf As Integer

        'changed to look at every journal Term at the field level: Term in journal Term v field Term 
        ReDim iField(iJournalTermsCount * 4)
        ReDim iFieldTerm(iJournalTermsCount * 4)
        ReDim iFieldTermFreq(iJournalTermsCount * 4)
        iFieldTermsCount = 0
        iJournalTermsCount = 0
        For i = 1 To iJournalTermsCount
            If Not iJournalCurrent = iJournal(i) Then 'new journal, calculate fieldMax for that journal
                iJournalCurrent = iJournal(i)
                iFieldMaxCurrent = igJournalMaxFields
                For jf = 1 To igJournalMaxFields
                    If igJournalFields(jf, iJournalCurrent) = 0 Then
                        iFieldMaxCurrent = jf - 1
                        Exit For
                    End If
                Next
            End If

            For jf = 0 To iFieldMaxCurrent
                iFieldTermsCount += 1
                iField(iFieldTermsCount) = igJournalFields(jf, iJournalCurrent)
                iFieldTerm(iFieldTermsCount) = iJournalTerm(i)
                iFieldTermFreq(iFieldTermsCount) = iJournalTermFreq(i)
            Next
        Next

        Sort.QuickSort2IntegersWithIntegers(iField, iFieldTerm, iFieldTermFreq, 1, iFieldTermsCount)

        For i = 2 To iFieldTermsCount
            If iField(i) = iField(i - 1) AndAlso iFieldTerm(i) = iFieldTerm(i - 1) Then
                iFieldTermFreq(i) += iFieldTermFreq(i - 1)
                iFieldTermFreq(i - 1) = 0
            End If
        Next
        TextProcessing.RemoveZeroEntriesFromArray(iFieldTermFreq, iField, iFieldTerm, iFieldTermsCount)

    End Sub

    ''' <summary>
    ''' Rebuilds the field-term frequency and chi-square files from a saved journal-term frequency
    ''' file, without needing the pair list. It still uses this instance's journal field slots, term
    ''' count and term strings, so the journals and terms files of the same index must be loaded
    ''' first.
    ''' </summary>
    Public Sub MakeFieldTermFrequencyTableAgain(ByRef sJournalTermFrequencyFile As String, ByRef sFieldTermFrequencyFile As String, ByRef sFieldTermChisquareFile As String, ByRef frmSearch As Search)
        Dim iJournal() As Integer
        Dim iJournalTerm() As Integer
        Dim iJournalTermFreq() As Integer
        Dim iJournalTermsCount As Integer
        Dim iField() As Integer
        Dim iFieldTerm() As Integer
        Dim fFieldTermFreq() As Double
        Dim fFieldTermChisq() As Double
        Dim iFieldTermsCount As Integer

        modBasicFileOperations.LookBusyAgain("Loading journal term frequency table...", frmSearch)
        LoadJournalTermFrequencyTable(sJournalTermFrequencyFile, iJournal, iJournalTerm, iJournalTermFreq, iJournalTermsCount)
        modBasicFileOperations.LookBusyAgain("Making field term frequency table...", frmSearch)
        MakeFieldTermFrequencyTable(iJournal, iJournalTerm, iJournalTermFreq, iJournalTermsCount, iField, iFieldTerm, fFieldTermFreq, iFieldTermsCount)
        modBasicFileOperations.LookBusyAgain("Saving field term frequency table...", frmSearch)
        SaveFieldTermFrequencyTable(iField, iFieldTerm, fFieldTermFreq, iFieldTermsCount, sFieldTermFrequencyFile)

        ' This pre-sizing is not needed by the chi-square routine, which reallocates its output
        ' array itself.
        ReDim fFieldTermChisq(UBound(fFieldTermFreq))
        modBasicFileOperations.LookBusyAgain("Calculating field term chisquare table...", frmSearch)
        CalculateChisquareFromTermFrequencyTable(iField, iFieldTerm, fFieldTermFreq, iFieldTermsCount, 3616, igTermCount, fFieldTermChisq)

        modBasicFileOperations.LookBusyAgain("Saving field term chisquare table...", frmSearch)
        SaveFieldTermFrequencyTableWithChisquare(iField, iFieldTerm, fFieldTermFreq, fFieldTermChisq, iFieldTermsCount, sFieldTermChisquareFile, frmSearch)

    End Sub

    ''' <summary>
    ''' Spreads each journal-term frequency evenly over the journal's fields, then sums by field and
    ''' term. The input must be grouped by journal, since the field count is recomputed only when
    ''' the journal id changes. Example: frequency 6 for a journal with three filled slots gives
    ''' three rows of 2.0, and the fractional shares are why the output is Double.
    ''' </summary>
    Private Sub MakeFieldTermFrequencyTable(ByRef iJournal() As Integer, ByRef iJournalTerm() As Integer, ByRef iJournalTermFreq() As Integer, ByRef iJournalTermsCount As Integer, ByRef iField() As Integer, ByRef iFieldTerm() As Integer, ByRef fFieldTermFreq() As Double, ByRef iFieldTermsCount As Integer)
        Dim i As Integer
        Dim iJournalCurrent As Integer
        Dim iFieldMaxCurrent As Integer
        Dim jf As Integer
        Dim iFieldTermsMax As Integer

        'changed to look at every journal Term at the field level: Term in journal Term v field Term

        ' redim first to avoid running out of memory
        MakeFieldTermFrequencyTable_redim(iJournalTermsCount, iField, iFieldTerm, fFieldTermFreq, iFieldTermsCount, iFieldTermsMax)

        For i = 1 To iJournalTermsCount
            ' iJournalCurrent starts at 0 and journal ids start at 1, so the first row always
            ' triggers this.
            If Not iJournalCurrent = iJournal(i) Then 'new journal, calculate fieldMax for that journal
                iJournalCurrent = iJournal(i)
                iFieldMaxCurrent = igJournalMaxFields
                ' The field count is the position of the first empty slot after slot 0, or all 12
                ' when none is empty; slot 0 is always counted.
                For jf = 1 To igJournalMaxFields
                    If igJournalFields(jf, iJournalCurrent) = 0 Then
                        iFieldMaxCurrent = jf - 1
                        Exit For
                    End If
                Next
            End If

            For jf = 0 To iFieldMaxCurrent
                iFieldTermsCount += 1
                ' Grows by half when the write position reaches capacity; a failure shows the
                ' limits in a message and ends the application.
                If iFieldTermsCount >= iFieldTermsMax Then
                    Try
                        iFieldTermsMax *= 1.5
                        ReDim Preserve iField(iFieldTermsMax)
                        ReDim Preserve iFieldTerm(iFieldTermsMax)
                        ReDim Preserve fFieldTermFreq(iFieldTermsMax)
                    Catch ex As Exception
                        MsgBox("Fatal error at term " & i.ToString("N0") & " out of " & iJournalTermsCount.ToString("N0") &
                               " trying to expand arrays iField(iFieldTermsMax), iFieldTerm(iFieldTermsMax), fFieldTermFreq(iFieldTermsMax) with iFieldTermsMax=" &
                               iFieldTermsMax.ToString("N0") & ", based on iJournalTermsCount=" & iJournalTermsCount.ToString("N0") & vbCrLf &
                               "Usual max integer array size is 2,146,435,071" & vbCrLf &
                               vbCrLf & "Must be running in .net 4.5 or higher to allow large objects gcAllowVeryLargeObjects system.config." &
                               vbCrLf & "Use the following in cmd.exe to detect .net versions on your system or download upgrade https://dotnet.microsoft.com/en-us/download/dotnet-framework" &
                               vbCrLf & "dir %windir%\\Microsoft.NET\\Framework /AD" &
                               vbCrLf & vbCrLf & "If not already done, try instead Scopus API|Make term frequency table again [includes Load] OR" &
                               " try in development environment (even after allowing large objects in .config)." &
                               vbCrLf & vbCrLf & ex.Message,, "MakeFieldTermFrequencyTable. NB: igTermArticleListsMax=" & igTermArticleListsMax.ToString("N0"))
                        End
                    End Try
                End If


                iField(iFieldTermsCount) = igJournalFields(jf, iJournalCurrent)
                iFieldTerm(iFieldTermsCount) = iJournalTerm(i)
                ' Dividing by the field count keeps the journal's total for the term unchanged
                ' across its fields; 5 over two fields is 2.5 each.
                fFieldTermFreq(iFieldTermsCount) = iJournalTermFreq(i) / (iFieldMaxCurrent + 1) 'assign relative due to multiplicity of fields
            Next
        Next

        ' Sorted by field then term so equal pairs are adjacent for the summing pass.
        Sort.QuickSort2IntegersWithDouble(iField, iFieldTerm, fFieldTermFreq, 1, iFieldTermsCount)

        ' Each duplicate adds the previous total into itself and zeroes the previous row, so a
        ' run's sum ends on its last row. Example: 2.0 and 1.5 for the same pair become 0 and 3.5.
        For i = 2 To iFieldTermsCount
            If iField(i) = iField(i - 1) AndAlso iFieldTerm(i) = iFieldTerm(i - 1) Then
                fFieldTermFreq(i) += fFieldTermFreq(i - 1)
                fFieldTermFreq(i - 1) = 0
            End If
        Next
        ' The zeroed rows are then dropped by the helper, which receives the count by reference.
        TextProcessing.RemoveZeroEntriesFromArray(fFieldTermFreq, iField, iFieldTerm, iFieldTermsCount)

    End Sub

    ''' <summary>
    ''' Allocates the three field-term arrays, trying capacities of 4, 3, 2, 1.5 and 1 times the
    ''' journal-term count and stopping at the first that succeeds; iFieldTermsMax reports the size
    ''' chosen, which the caller's growth check starts from.
    ''' </summary>
    Private Sub MakeFieldTermFrequencyTable_redim(ByVal iJournalTermsCount As Integer, ByRef iField() As Integer, ByRef iFieldTerm() As Integer, ByRef fFieldTermFreq() As Double, ByRef iFieldTermsCount As Integer, ByRef iFieldTermsMax As Integer)
        'avoids running out of memory by trying progressively smaller arrays

        Try
            iFieldTermsMax = iJournalTermsCount * 4
            ReDim iField(iFieldTermsMax)
            ReDim iFieldTerm(iFieldTermsMax)
            ReDim fFieldTermFreq(iFieldTermsMax)
            iFieldTermsCount = 0
            Exit Sub
        Catch ex As Exception
        End Try
        Try
            iFieldTermsMax = iJournalTermsCount * 3
            ReDim iField(iFieldTermsMax)
            ReDim iFieldTerm(iFieldTermsMax)
            ReDim fFieldTermFreq(iFieldTermsMax)
            iFieldTermsCount = 0
            Exit Sub
        Catch ex As Exception
        End Try
        Try
            iFieldTermsMax = iJournalTermsCount * 2
            ReDim iField(iFieldTermsMax)
            ReDim iFieldTerm(iFieldTermsMax)
            ReDim fFieldTermFreq(iFieldTermsMax)
            iFieldTermsCount = 0
            Exit Sub
        Catch ex As Exception
        End Try
        Try
            iFieldTermsMax = iJournalTermsCount * 1.5
            ReDim iField(iFieldTermsMax)
            ReDim iFieldTerm(iFieldTermsMax)
            ReDim fFieldTermFreq(iFieldTermsMax)
            iFieldTermsCount = 0
            Exit Sub
        Catch ex As Exception
        End Try
        Try
            iFieldTermsMax = iJournalTermsCount
            ReDim iField(iFieldTermsMax)
            ReDim iFieldTerm(iFieldTermsMax)
            ReDim fFieldTermFreq(iFieldTermsMax)
            iFieldTermsCount = 0
            Exit Sub
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The header mirrors the journal-term file: a count line whose "Field-terms count" prefix
    ''' MergeTwoFilesWithTermOffset detects, then column names. Frequencies are written with three
    ''' decimals, so small shares are rounded.
    ''' </summary>
    Public Sub SaveFieldTermFrequencyTable(ByRef iField() As Integer, ByRef iFieldTerm() As Integer, ByRef fFieldTermFreq() As Double, ByRef iFieldTermsCount As Integer, ByRef sSaveFile As String)
        Dim i As Integer
        Dim infFieldTermFreq As New IO.StreamWriter(sSaveFile)

        infFieldTermFreq.WriteLine("Field-terms count" & vbTab & iFieldTermsCount)
        infFieldTermFreq.WriteLine("Field" & vbTab & "Term" & vbTab & "Freq")
        For i = 1 To iFieldTermsCount
            infFieldTermFreq.WriteLine(iField(i) & vbTab & iFieldTerm(i) & vbTab & Format(fFieldTermFreq(i), "0.000"))
        Next
        infFieldTermFreq.Close()
    End Sub

    ''' <summary>
    ''' Same index-sorted writing as the journal version, field ascending and chi-square descending;
    ''' the resulting grouping by field is what SplitFieldChisquareFileIntoFieldFiles relies on.
    ''' </summary>
    Private Sub SaveFieldTermFrequencyTableWithChisquare(ByRef iField() As Integer, ByVal iTerm() As Integer, ByRef fFieldTermFreq() As Double, ByRef fFieldTermChisq() As Double, ByRef iFieldTermsCount As Integer, ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim i As Integer
        Dim j As Integer
        Dim infFieldTermChisq As IO.StreamWriter
        Dim ia() As Integer
        ReDim ia(iFieldTermsCount)
        For j = 1 To iFieldTermsCount
            ia(j) = j
        Next
        modBasicFileOperations.LookBusyAgain("Sorting field chisquare values", frmSearch)

        Sort.QuickSortIntegerAscendingDoubleDescendingViaIndex(iField, fFieldTermChisq, ia, 1, iFieldTermsCount)

        modBasicFileOperations.LookBusyAgain("Saving sorted field chisquare values", frmSearch)

        infFieldTermChisq = New System.IO.StreamWriter(sSaveFile)

        infFieldTermChisq.WriteLine("Field" & vbTab & "TermId" & vbTab & "Term" & vbTab & "Freq" & vbTab & "Chisq" & vbTab & "Field-terms count" & vbTab & iFieldTermsCount)
        For j = 1 To iFieldTermsCount
            i = ia(j)
            infFieldTermChisq.WriteLine(iField(i) & vbTab & iTerm(i) & vbTab & sgTerm(iTerm(i)) & vbTab & Format(fFieldTermFreq(i), "0.000") & vbTab & Format(fFieldTermChisq(i), "0.000"))
        Next
        infFieldTermChisq.Close()


    End Sub

    ''' <summary>
    ''' Reads the count from column 1 of the first line, skips the column-name line and keeps rows
    ''' with at least three columns, recounting as it goes.
    ''' </summary>
    Public Sub LoadFieldTermFrequencyTable(ByRef sFieldTermFrequencyFile As String, ByRef iField() As Integer, ByRef iFieldTerm() As Integer, ByRef fFieldTermFreq() As Double, ByRef iFieldTermsCount As Integer)

        If Not IO.File.Exists(sFieldTermFrequencyFile) Then
            MsgBox("No file of field term frequencies " & sFieldTermFrequencyFile)
            End
        End If

        Dim infFieldTermFrequencies As New IO.StreamReader(sFieldTermFrequencyFile)

        Dim sData As String = infFieldTermFrequencies.ReadLine 'read 1st line - contains numbers
        If sData Is Nothing Then
            MsgBox("No info in file of field term frequencies " & sFieldTermFrequencyFile)
            infFieldTermFrequencies.Close()
            End
        End If
        Dim sTextFromFile() As String = sData.Split(vbTab)
        iFieldTermsCount = Val(sTextFromFile(1))
        ReDim iField(iFieldTermsCount)
        ReDim iFieldTerm(iFieldTermsCount)
        ReDim fFieldTermFreq(iFieldTermsCount)
        iFieldTermsCount = 0
        sData = infFieldTermFrequencies.ReadLine 'skip second line
        sData = infFieldTermFrequencies.ReadLine
        While Not sData Is Nothing
            sTextFromFile = sData.Split(vbTab)
            If UBound(sTextFromFile) >= 2 Then
                iFieldTermsCount += 1
                iField(iFieldTermsCount) = Val(sTextFromFile(0))
                iFieldTerm(iFieldTermsCount) = Val(sTextFromFile(1))
                fFieldTermFreq(iFieldTermsCount) = Val(sTextFromFile(2))
            End If
            sData = infFieldTermFrequencies.ReadLine
        End While
        infFieldTermFrequencies.Close()
    End Sub

    ''' <summary>
    ''' For each group-term row, builds a 2x2 table from the group total, term total and grand total
    ''' and passes it to the 2x2 chi-square helper. Example: grand total 100, group total 30, term
    ''' total 10 and row frequency 4 give cells 4, 26, 6 and 64, which again sum to 100.
    ''' </summary>
    Private Sub CalculateChisquareFromTermFrequencyTable(ByRef iGroup() As Integer, ByRef iGroupTerm() As Integer, ByRef iGroupTermFreq() As Integer, ByRef iGroupTermsCount As Integer, ByRef iGroupMax As Integer, ByRef iTermMax As Integer, ByRef fGroupChisquare() As Double)
        'separates terms and group tallies, then calculates chisquare for all terms
        Dim iGroupSum(iGroupMax) As Integer
        Dim iTermSum(iTermMax) As Integer
        Dim iSum As Integer
        Dim i As Integer

        Dim nOne As Integer
        Dim nTwo As Integer
        Dim nThree As Integer

        ' The first pass accumulates totals; ids index arrays sized by iGroupMax and iTermMax, so
        ' every id must lie within them.
        For i = 1 To iGroupTermsCount
            iGroupSum(iGroup(i)) += iGroupTermFreq(i)
            iTermSum(iGroupTerm(i)) += iGroupTermFreq(i)
            iSum += iGroupTermFreq(i)
        Next

        ReDim fGroupChisquare(iGroupTermsCount)
        For i = 1 To iGroupTermsCount
            nOne = iGroupSum(iGroup(i)) - iGroupTermFreq(i) 'sum in that group without the term
            nTwo = iTermSum(iGroupTerm(i)) - iGroupTermFreq(i) 'sum with that term outside the group
            nThree = iSum - iGroupSum(iGroup(i)) - iTermSum(iGroupTerm(i)) + iGroupTermFreq(i) 'sum not in that group nor with that term
            fGroupChisquare(i) = twitter.f_ChiSq2By2(iGroupTermFreq(i), nOne, nTwo, nThree)
        Next

    End Sub

    ''' <summary>
    ''' Double version of the same calculation: rows with frequency below 1 keep chi-square 0, and
    ''' the four cells are rounded with CInt, which rounds halves to even, so 2.5 becomes 2 and 3.5
    ''' becomes 4.
    ''' </summary>
    Private Sub CalculateChisquareFromTermFrequencyTable(ByRef iGroup() As Integer, ByRef iGroupTerm() As Integer, ByRef fGroupTermFreq() As Double, ByRef iGroupTermsCount As Integer, ByRef iGroupMax As Integer, ByRef iTermMax As Integer, ByRef fGroupChisquare() As Double)
        'separates terms and group tallies, then calculates chisquare for all terms
        Dim fGroupSum(iGroupMax) As Double
        Dim fTermSum(iTermMax) As Double
        Dim fSum As Double
        Dim i As Integer

        For i = 1 To iGroupTermsCount
            fGroupSum(iGroup(i)) += fGroupTermFreq(i)
            fTermSum(iGroupTerm(i)) += fGroupTermFreq(i)
            fSum += fGroupTermFreq(i)
        Next

        ReDim fGroupChisquare(iGroupTermsCount)
        For i = 1 To iGroupTermsCount
            If fGroupTermFreq(i) >= 1 Then
                fGroupChisquare(i) = twitter.f_ChiSq2By2(CInt(fGroupTermFreq(i)), CInt(fGroupSum(iGroup(i)) - fGroupTermFreq(i)), CInt(fTermSum(iGroupTerm(i)) - fGroupTermFreq(i)), CInt(fSum - fGroupSum(iGroup(i)) - fTermSum(iGroupTerm(i)) + fGroupTermFreq(i)))
            End If
        Next

    End Sub

    ''' <summary>
    ''' Splits a field-term chi-square file, grouped by field, into one file per field named with
    ''' the code and category name, each starting with the header minus its field column. The code
    ''' is the first four characters of each row and Substring(5) drops it with its tab, so codes
    ''' must be four digits; rows of four characters or fewer are skipped.
    ''' </summary>
    Public Shared Sub SplitFieldChisquareFileIntoFieldFiles(ByRef sFieldChisquareFile As String, ByRef frmSearch As Search)
        'does not work if more than one field per article

        Dim sCurrentField As String
        Dim sHeader As String
        Dim sData As String
        Dim infData As New IO.StreamReader(sFieldChisquareFile)
        Dim outData As IO.StreamWriter
        Dim iLine As Integer

        sHeader = infData.ReadLine
        ' A first line without "TermId" is taken as an extra count line before the header.
        If sHeader.IndexOf("TermId") < 0 Then
            sHeader = infData.ReadLine
        End If
        If Not sHeader Is Nothing Then
            sData = infData.ReadLine
            ' Removes "Field" and its tab, six characters, so the header lines up with rows
            ' written without their field code.
            sHeader = sHeader.Substring(6) 'remove extra column 1 in header line
        End If
        Do While Not sData Is Nothing
            If sData.Length > 4 Then 'skip last line
                Dim sField As String = sData.Substring(0, 4)
                ' Each change of code closes the previous file and opens the next, so each field's
                ' rows must be contiguous in the input.
                If Not sField = sCurrentField Then 'start a new file
                    iLine += 1
                    If Not outData Is Nothing Then
                        outData.Close()
                        modBasicFileOperations.LookBusyAgain(sField, frmSearch, iLine, 333)
                    End If
                    outData = New IO.StreamWriter(modSiteNameExtractionAndSiteADMs.s_FilenameNewEnding(sFieldChisquareFile, sField & " " & WoSandScopus.s_ScopusCategoryName(Val(sField)) & ".txt"))
                    outData.WriteLine(sHeader)
                    sCurrentField = sField
                End If
                outData.WriteLine(sData.Substring(5))
            End If
            sData = infData.ReadLine
        Loop
        infData.Close()
        outData.Close()

    End Sub

    ''' <summary>
    ''' Writes one file per journal listed under iFieldCode, taken from a journal-term chi-square
    ''' file grouped by journal. The journals file with the same base name supplies which journals
    ''' belong to the field and their names and ISSNs; rows of other journals are passed over.
    ''' </summary>
    Public Shared Sub SplitJournalChisquareFileIntoJournalFiles(ByRef sJournalChisquareFile As String, ByVal iFieldCode As Integer, ByRef frmSearch As Search)
        Dim iJournal() As Integer
        Dim iJournalLessPtr() As Integer
        Dim iJournalMorePtr() As Integer
        Dim iJournalCount As Integer
        Dim sJournalName() As String
        Dim sJournalIssn() As String
        Dim iPtr As Integer
        Dim sJournalNameAndFieldsFile As String = sJournalChisquareFile.Replace("_journal_term_chisq.txt", "_journals.txt")


        JournalsInField(iFieldCode, sJournalNameAndFieldsFile, iJournal, iJournalLessPtr, iJournalMorePtr, sJournalName, sJournalIssn, iJournalCount)

        Dim inf As IO.StreamReader

        Dim outf As IO.StreamWriter
        Dim sData As String
        Dim sJournal As String
        Dim iJournal1 As Integer
        Dim iJournal2 As Integer
        Dim bJournalFieldMatch As Boolean
        modBasicFileOperations.LookBusyAgain("Saving matched journals...", frmSearch)

        inf = New IO.StreamReader(sJournalChisquareFile)
        sData = inf.ReadLine
        If sData.IndexOf("TermId") < 0 Then
            sData = inf.ReadLine
        End If
        ' The leading "Journal" column name is dropped; the rest becomes each output file's
        ' header, followed by journal id, name and ISSN.
        sData = TextProcessing.s_TextAfterFirstString(sData, vbTab)
        If Not sData Is Nothing Then
            sJournal = inf.ReadLine
        End If
        Do While Not sJournal Is Nothing
            iJournal1 = Val(TextProcessing.s_ChopBeforeFirstString(sJournal, vbTab))
            ' The lookup runs only when the journal id changes, and its outcome is kept in
            ' bJournalFieldMatch for the rest of that journal's rows.
            If Not iJournal1 = iJournal2 Then
                'is a new Journal
                iPtr = Trie.i_GetTriePositionForInteger(iJournal1, iJournal, iJournalLessPtr, iJournalMorePtr, iJournalCount, -1)
                ' A positive position means the journal is listed under the field.
                If iPtr > 0 Then
                    bJournalFieldMatch = True
                    If Not outf Is Nothing Then
                        outf.Close()
                        Application.DoEvents()
                    End If
                    ' Output names combine the field code with a file-name-safe form of the
                    ' journal name.
                    outf = New IO.StreamWriter(modSiteNameExtractionAndSiteADMs.s_FilenameNewEnding(sJournalChisquareFile, iFieldCode & " " & zPARSEURL.s_CleanTextToGoInFilename(sJournalName(iPtr)) & ".txt"))
                    outf.WriteLine(sData & vbTab & iJournal1 & vbTab & sJournalName(iPtr) & vbTab & sJournalIssn(iPtr))
                Else
                    bJournalFieldMatch = False
                End If
                iJournal2 = iJournal1
            End If
            If bJournalFieldMatch Then
                ' Rows are written without their journal column.
                outf.WriteLine(TextProcessing.s_TextAfterFirstString(sJournal, vbTab))
            End If
            sJournal = inf.ReadLine
        Loop

        inf.Close()
        If Not outf Is Nothing Then outf.Close()

    End Sub

    ''' <summary>
    ''' Collects journals whose columns from 4 onward of a journals file contain exactly the given
    ''' code as text, storing id, name (column 1) and ISSN (column 3) at the position the integer
    ''' search structure returns. Arrays start with 501 slots and double when full; each journal is
    ''' stored at most once per row because the scan stops at the first match.
    ''' </summary>
    Private Shared Sub JournalsInField(ByVal iFieldCode As Integer, ByRef sJournalNameFile As String, ByRef iJournal() As Integer, ByRef iJournalLessPtr() As Integer, ByRef iJournalMorePtr() As Integer, ByRef sJournalName() As String, ByRef sJournalIssn() As String, ByRef iJournalCount As Integer)

        Dim sJournalData() As String
        Dim infJournals As IO.StreamReader
        Dim iJournalFound As Integer
        Dim iPtr As Integer
        Dim i As Integer

        Dim iJournalMaxTemp As Integer = 500
        ReDim iJournal(iJournalMaxTemp)
        ReDim iJournalLessPtr(iJournalMaxTemp)
        ReDim iJournalMorePtr(iJournalMaxTemp)
        ReDim sJournalName(iJournalMaxTemp)
        ReDim sJournalIssn(iJournalMaxTemp)

        infJournals = New IO.StreamReader(sJournalNameFile)

        Dim sData As String = infJournals.ReadLine
        Dim sFieldGiven As String = iFieldCode.ToString
        ' The header line is dropped.
        If Not sData Is Nothing Then 'remove possible title line
            sData = infJournals.ReadLine
        End If
        Do While Not sData Is Nothing
            sJournalData = sData.Split(vbTab)
            If UBound(sJournalData) >= 4 Then
                For i = 4 To UBound(sJournalData)
                    If sFieldGiven = sJournalData(i) Then
                        If iJournalCount = iJournalMaxTemp Then
                            iJournalMaxTemp *= 2
                            ReDim Preserve iJournal(iJournalMaxTemp)
                            ReDim Preserve iJournalLessPtr(iJournalMaxTemp)
                            ReDim Preserve iJournalMorePtr(iJournalMaxTemp)
                            ReDim Preserve sJournalName(iJournalMaxTemp)
                            ReDim Preserve sJournalIssn(iJournalMaxTemp)
                        End If
                        'add it to the array
                        iJournalFound = Val(sJournalData(0))
                        iPtr = Trie.i_GetTriePositionForInteger(iJournalFound, iJournal, iJournalLessPtr, iJournalMorePtr, iJournalCount, 0)
                        sJournalName(iPtr) = sJournalData(1)
                        sJournalIssn(iPtr) = sJournalData(3)
                        Exit For
                    End If
                Next
            End If
            sData = infJournals.ReadLine
        Loop
        infJournals.Close()
    End Sub

    ''' <summary>
    ''' Reads a journals file into arrays indexed by journal id from column 0, sized from the line
    ''' count. For each row with at least 16 columns it stores the name, article count and the field
    ''' codes from columns 4 to 15, stopping at the first cell shorter than two characters.
    ''' iJournalCount ends as the id of the last row read.
    ''' </summary>
    Public Shared Sub ReadJournalNamesAndFields(ByRef sJournalNameAndFieldList As String, ByRef sJournalName() As String, ByRef iJournalCount As Integer, ByRef iJournalArticles() As Integer, ByRef iFieldMax As Integer, ByRef iJournalFieldLast() As Integer, ByRef sJournalFieldNumber(,) As String)

        Dim inf As IO.StreamReader
        Dim sData As String

        iJournalCount = modBasicFileOperations.i_CountLinesInFile(sJournalNameAndFieldList, False) + 1 'for title line

        iFieldMax = 11

        ReDim sJournalName(iJournalCount)
        ReDim iJournalArticles(iJournalCount)
        ReDim iJournalFieldLast(iJournalCount)
        ReDim sJournalFieldNumber(iJournalCount, iFieldMax)

        Dim sAr() As String
        Dim jf As Integer

        iJournalCount = 0
        inf = New IO.StreamReader(sJournalNameAndFieldList)
        sData = inf.ReadLine

        If Not sData Is Nothing Then
            sData = inf.ReadLine 'rubbish first line
        End If
        If Not sData Is Nothing Then
            If sData.IndexOf("NameLc") > 0 Then
                sData = inf.ReadLine 'slightly less rubbish first line
            End If
        End If

        Do While Not sData Is Nothing
            sAr = sData.Split(vbTab)
            If UBound(sAr) >= 15 Then
                iJournalCount = Val(sAr(0))
                sJournalName(iJournalCount) = sAr(1)
                iJournalArticles(iJournalCount) = Val(sAr(2))
                iJournalFieldLast(iJournalCount) = 11
                jf = 4
                Do
                    If sAr(jf).Length < 2 Then
                        ' iJournalFieldLast is the index of the last stored code: codes in columns
                        ' 4 and 5 with "0" in column 6 give 1, and all twelve present leave 11.
                        iJournalFieldLast(iJournalCount) = jf - 5
                        Exit Do
                    Else
                        sJournalFieldNumber(iJournalCount, jf - 4) = sAr(jf)
                    End If
                    jf += 1
                Loop While jf <= 15
            End If
            sData = inf.ReadLine
        Loop
        inf.Close()

    End Sub

    ''' <summary>
    ''' Calculates cosine similarities between journals and fields, and report and save those for the labelled journals.
    ''' </summary>
    ''' <param name="sTermFile"></param>
    ''' <param name="sFieldsFolder"></param>
    ''' <param name="sJournalTermIdFile"></param>
    ''' <param name="sJournalNameAndFieldList"></param>
    ''' <param name="bRemoveJournalsFromRelevantFields"></param>
    ''' <param name="sListOfFieldCodes">With vertical bar separators.</param>
    ''' <param name="sListOfJournals">With vertical bar separators.</param>
    ''' <param name="sSaveFile"></param>
    ''' <param name="frmSearch"></param>
    Public Shared Sub ReportCosineSimilarityCalculationsBetweenJournalsAndFields(ByRef sTermFile As String, ByRef sFieldsFolder As String, ByRef sJournalTermIdFile As String, ByRef sJournalNameAndFieldList As String, ByVal bRemoveJournalsFromRelevantFields As Boolean, ByRef sListOfFieldCodes As String, ByRef sListOfJournals As String, ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim sJournals() As String = sListOfJournals.Split("|")
        Dim sFieldCodes() As String = sListOfFieldCodes.Split("|")
        Dim iField As Integer
        ' Each field code gets its own call, with the code appended to the save file name; the
        ' callee's Static caches mean field files, journal list and terms are read on the first
        ' call only.
        For iField = 0 To UBound(sFieldCodes)
            ReportCosineSimilarityCalculationsBetweenJournalAndField(sTermFile, sFieldsFolder, sJournalTermIdFile, sJournalNameAndFieldList, bRemoveJournalsFromRelevantFields, sJournals, sFieldCodes(iField), modSiteNameExtractionAndSiteADMs.s_FilenameNewEnding(sSaveFile, sFieldCodes(iField) & ".txt"), frmSearch)
        Next
    End Sub

    ''' <summary>
    ''' Calculates cosine similarities between journals and fields, and report and save those for the labelled journals.
    ''' </summary>
    ''' <param name="sTermFile"></param>
    ''' <param name="sFieldsFolder"></param>
    ''' <param name="sJournalTermIdFile"></param>
    ''' <param name="sJournalNameAndFieldList"></param>
    ''' <param name="sJournals">Each journal given as a string.</param>
    ''' <param name="sFieldCode"></param>
    ''' <param name="sSaveFile"></param>
    ''' <param name="frmSearch"></param>
    Public Shared Sub ReportCosineSimilarityCalculationsBetweenJournalAndField(ByRef sTermFile As String, ByRef sFieldsFolder As String, ByRef sJournalTermIdFile As String, ByRef sJournalNameAndFieldList As String, ByVal bRemoveJournalsFromRelevantFields As Boolean, ByRef sJournals() As String, ByRef sFieldCode As String, ByRef sSaveFile As String, ByRef frmSearch As Search)
        'slow due to reading files in

        Static sFieldFiles() As String

        ' Static locals keep their values between calls, so the field file list, journal list,
        ' terms and tf-idf vectors are read on the first call only, and later calls reuse them
        ' even when other folders or files are passed.
        If sFieldFiles Is Nothing Then sFieldFiles = IO.Directory.GetFiles(sFieldsFolder, "*.txt")
        ' Fewer than two field files end the call.
        If UBound(sFieldFiles) < 1 Then Exit Sub

        modBasicFileOperations.LookBusyAgain(sFieldFiles(0), frmSearch)
        frmSearch.sbrStatusBar.Text = "Reading journals"
        Application.DoEvents()
        Static iJournalCount As Integer
        Static sJournalName() As String
        Static iJournalAr() As Integer
        Static iJournalArLast() As Integer
        Static sJournalField(,) As String
        Static iFieldMax As Integer
        ' iJournalCount 0 marks that the journal list has not been read yet.
        If iJournalCount = 0 Then ReadJournalNamesAndFields(sJournalNameAndFieldList, sJournalName, iJournalCount, iJournalAr, iFieldMax, iJournalArLast, sJournalField)

        Static iTermIdMax As Integer
        Static sTerms() As String
        Dim iField As Integer

        If iTermIdMax = 0 Then
            modBasicFileOperations.LookBusyAgain("Reading terms...", frmSearch)
            LoadAnotherArraysOfTerms(sTermFile, sTerms, iTermIdMax)
        End If

        Dim iPtr As Integer
        Dim iJournal As Integer
        Dim iJournalCurrent As Integer
        Dim iJournalTermCount As Integer
        Dim sData As String
        Dim sAr() As String

        Dim iJournalList(UBound(sJournals)) As Integer
        Dim iJournalSearch As Integer

        ' Each requested journal is an id or a name: Val gives 0 for text not starting with
        ' digits, and entries longer than five characters are also treated as names, which must
        ' equal a stored name exactly. Example: "12" is id 12, while a full title is looked up by
        ' name. An unknown name ends the call with a message.
        For iJournalSearch = 0 To UBound(sJournals)
            Try
                iJournalList(iJournalSearch) = Val(sJournals(iJournalSearch))
            Catch ex As Exception
            End Try
            If sJournals(iJournalSearch).Length > 5 OrElse iJournalList(iJournalSearch) = 0 Then 'whole name or journal name beginning provided
                For iJournal = 1 To iJournalCount
                    If sJournalName(iJournal) = sJournals(iJournalSearch) Then Exit For
                Next
                If iJournal > iJournalCount Then
                    MsgBox("Journal " & sJournals(iJournalSearch) & " Not found in journal list" & sJournalNameAndFieldList)
                    Exit Sub
                Else
                    iJournalList(iJournalSearch) = iJournal
                End If
            End If
        Next

        ' The first field file whose path contains the code is used; code 1105 matches a file
        ' whose path contains 1105.
        For iField = 0 To UBound(sFieldFiles)
            If Not sFieldFiles(iField).IndexOf(sFieldCode) < 0 Then Exit For
        Next
        If iField > UBound(sFieldFiles) Then
            MsgBox("Can't find a field file for " & sFieldCode)
            Exit Sub
        End If

        Static iTermIdMaxInFields As Integer
        ' Term-id capacity is one more than the largest id in column 0 across the field files, so
        ' ids index the arrays directly.
        If iTermIdMaxInFields = 0 Then iTermIdMaxInFields = modBasicFileOperations.i_MaxColInfiles(sFieldFiles, 0, Nothing) + 1

        ' Static array declarations take their size on the first call only.
        Static vecTerms(UBound(sFieldFiles)) As Vector
        Static IdfForEachTermInAnyField(iTermIdMaxInFields) As Double
        Static fgJournalIdfLength(UBound(sFieldFiles)) As Double
        Static fN As Double

        Dim iJournalPos() As Integer 'position of term in field journal
        Dim fId() As Double 'idf-weighted frequency of term in field journal

        modBasicFileOperations.LookBusyAgain("Reading fields...", frmSearch)
        ' The reader sets fN to the number of field files, so 0 means the vectors have not been
        ' built yet.
        If fN = 0 Then
            ReadFieldFilesIntoTfIDf(sFieldFiles, iTermIdMaxInFields, False, vecTerms, IdfForEachTermInAnyField, fN, frmSearch)
        End If
        ReDim iJournalPos(iTermIdMaxInFields)
        ReDim fId(iTermIdMaxInFields)


        'do just for the particular field
        frmSearch.sbrStatusBar.Text = "Calculating cosines"
        Application.DoEvents()


        modBasicFileOperations.LookBusyAgain("Looking for matching journals...", frmSearch)
        Dim infJournalTerms As New IO.StreamReader(sJournalTermIdFile)
        Dim thiscosine() As Double
        sData = infJournalTerms.ReadLine
        If Not sData Is Nothing Then
            sData = infJournalTerms.ReadLine 'skip junk in first line
        End If
        If Not sData Is Nothing Then
            If sData.Contains("Journal") Then
                sData = infJournalTerms.ReadLine 'skip terms in 2nd line
            End If
        End If
        ' The journal-term file is read row by row with column 0 the journal id, column 1 the term
        ' id and column 2 the value; rows must be grouped by journal because a journal's terms are
        ' processed when the id changes.
        Do While Not sData Is Nothing
            sAr = sData.Split(vbTab)
            If UBound(sAr) >= 2 Then
                'save next journal to results file
                iJournal = Val(sAr(0))
                If Not iJournal = iJournalCurrent Then
                    If iJournalTermCount > 0 Then
                        For iPtr = 0 To UBound(sJournals)
                            ' Only requested journals are scored; setting the list entry to 0
                            ' afterwards ensures each is saved once.
                            If iJournalCurrent = iJournalList(iPtr) Then
                                'Calculate the cosine similarity
                                vecTerms(iField).ScalarProductSparseReportProductTerms(iJournalPos, fId, 1, iJournalTermCount, thiscosine)

                                SaveTermWeights(sTerms, iJournalPos, fId, 1, iJournalTermCount, thiscosine, sJournalName(iJournalList(iPtr)), iJournalList(iPtr), sFieldCode, modSiteNameExtractionAndSiteADMs.s_FilenameNewEnding(sSaveFile, "_" & iJournalList(iPtr) & ".txt"))
                                iJournalList(iPtr) = 0
                                Exit For
                            End If
                        Next

                        iJournalTermCount = 0 'ready for 2nd journal
                    End If
                    iJournalCurrent = iJournal
                    modBasicFileOperations.LookBusyAgain("Looking for matching journal terms", frmSearch, iJournalCurrent, iJournalCount)
                End If
                ' Terms with idf 0, found in every field file or in none, are dropped by undoing
                ' the increment, so they add nothing to the products.
                iJournalTermCount += 1
                iJournalPos(iJournalTermCount) = Val(sAr(1))
                If IdfForEachTermInAnyField(iJournalPos(iJournalTermCount)) > 0 Then
                    fId(iJournalTermCount) = Val(sAr(2)) * IdfForEachTermInAnyField(iJournalPos(iJournalTermCount)) 'Field term frequency in article X idf
                Else
                    iJournalTermCount -= 1
                End If
            End If
            sData = infJournalTerms.ReadLine
        Loop

        ' The last journal has no following id change, so it is checked after the loop.
        For iPtr = 0 To UBound(sJournals)
            If iJournalCurrent = iJournalList(iPtr) Then
                'Calculate the cosine similarity
                vecTerms(iField).ScalarProductSparseReportProductTerms(iJournalPos, fId, 1, iJournalTermCount, thiscosine)
                SaveTermWeights(sTerms, iJournalPos, fId, 1, iJournalTermCount, thiscosine, sJournalName(iJournalList(iPtr)), iJournalList(iPtr), sFieldCode, modSiteNameExtractionAndSiteADMs.s_FilenameNewEnding(sSaveFile, "_" & iJournalList(iPtr) & ".txt"))
                iJournalList(iPtr) = 0
                Exit For
            End If
        Next

        infJournalTerms.Close()

        frmSearch.sbrStatusBar.Text = "Ready"
    End Sub

    ''' <summary>
    ''' Save saveFile, ordered in decreasing order of tfidf
    ''' </summary>
    ''' <param name="sTerm"></param>
    ''' <param name="iJournalTermPos"></param>
    ''' <param name="fJournalTermValueIdf"></param>
    ''' <param name="iJournalTermFirst"></param>
    ''' <param name="iJournalTermCount"></param>
    ''' <param name="fJournalFieldTermValueIdfProduct"></param>
    ''' <param name="sJournalName"></param>
    ''' <param name="iJournalId"></param>
    ''' <param name="sFieldCode"></param>
    ''' <remarks> Input SaveFile must not contain "temp".</remarks>
    Private Shared Sub SaveTermWeights(ByRef sTerm() As String, ByRef iJournalTermPos() As Integer, ByRef fJournalTermValueIdf() As Double, ByVal iJournalTermFirst As Integer, ByVal iJournalTermCount As Integer, ByRef fJournalFieldTermValueIdfProduct() As Double, ByRef sJournalName As String, ByVal iJournalId As Integer, ByRef sFieldCode As String, ByRef sSaveFile As String)
        ' Writes one row per term of the journal with its idf-weighted value and its product with
        ' the field vector, then sorts the file on the product column into the save name plus
        ' "temp" and moves that over the original. An existing file is kept when the user answers
        ' No.
        Dim outf As IO.StreamWriter
        Dim i As Integer
        Dim iTerm As Integer

        If IO.File.Exists(sSaveFile) Then
            If Not (MsgBox("Chisquare file exists - overwrite? [no to skip this one]", MsgBoxStyle.YesNo) = MsgBoxResult.Yes) Then Exit Sub
        End If

        outf = New IO.StreamWriter(sSaveFile)
        outf.WriteLine("Term" & vbTab & "Journal Term Idf" & vbTab & "Journal Field Term Idf Product" & vbTab & sJournalName & vbTab & "Journal ID: " & iJournalId & vbTab & "Field code: " & sFieldCode)

        For i = iJournalTermFirst To iJournalTermCount
            iTerm = iJournalTermPos(i)
            outf.WriteLine(sTerm(iTerm) & vbTab & Format(fJournalTermValueIdf(i), "0.000000") & vbTab & Format(fJournalFieldTermValueIdfProduct(i), "0.000000"))
        Next
        outf.Close()
        Application.DoEvents()
        Stats.SortFileOnColumnDouble(sSaveFile, 2, True, False, sSaveFile & "temp")
        Application.DoEvents()
        IO.File.Delete(sSaveFile)
        Application.DoEvents()
        IO.File.Move(sSaveFile & "temp", sSaveFile)
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Writes one row per journal: id, name, article count, its field codes, then the cosine
    ''' similarity of its idf-weighted term vector with each field file's vector in GetFiles order.
    ''' Journal rows come from a journal-term file grouped by journal, and terms with idf 0 are
    ''' dropped. The header starts with the field files' folder and uses each field file's name as a
    ''' column heading, which CompareSelectedJournalFieldsWithFieldTextSimilarityFile later parses.
    ''' </summary>
    Public Shared Sub CalculateSimilarityBetweenJournalsAndFields(ByRef sFieldsFolder As String, ByRef sJournalTermIdFile As String, ByRef sJournalNameAndFieldList As String, ByVal bRemoveJournalsFromRelevantFields As Boolean, ByRef sSaveFile As String, ByRef frmSearch As Search)

        'slow due to reading files in

        Dim sFieldFiles() As String

        sFieldFiles = IO.Directory.GetFiles(sFieldsFolder, "*.txt")
        If UBound(sFieldFiles) < 1 Then Exit Sub

        modBasicFileOperations.LookBusyAgain("Finding number of terms [slow]...", frmSearch)

        ' One more than the largest id, so every id in the field files is a valid index.
        Dim iTermIdMax As Integer = modBasicFileOperations.i_MaxColInfiles(sFieldFiles, 0, Nothing) + 1
        Dim vecTerms(UBound(sFieldFiles)) As Vector
        Dim IdfForEachTermInAnyField(iTermIdMax) As Double
        Dim fgJournalIdfLength(UBound(sFieldFiles)) As Double
        Dim fN As Double
        Dim sJournal() As String
        Dim iJournalCount As Integer
        Dim iJournalAr() As Integer
        Dim iJournalArLast() As Integer
        Dim iFieldMax As Integer
        Dim sJournalField(,) As String

        frmSearch.sbrStatusBar.Text = "Reading fields"

        ReadFieldFilesIntoTfIDf(sFieldFiles, iTermIdMax, False, vecTerms, IdfForEachTermInAnyField, fN, frmSearch)

        frmSearch.sbrStatusBar.Text = "Reading journals"
        Application.DoEvents()
        ReadJournalNamesAndFields(sJournalNameAndFieldList, sJournal, iJournalCount, iJournalAr, iFieldMax, iJournalArLast, sJournalField)

        Dim iPtr As Integer
        Dim iJournal As Integer
        Dim iCurrentJournal As Integer
        Dim iField As Integer
        Dim iJournalTermPos(iTermIdMax) As Integer
        Dim iJournalTermCount As Integer
        Dim fJournalTermValueIdf(iTermIdMax) As Double
        Dim sData As String
        Dim sAr() As String

        frmSearch.sbrStatusBar.Text = "Calculating cosines"
        Application.DoEvents()
        Dim infJournalTerms As New IO.StreamReader(sJournalTermIdFile)
        Dim outf As New IO.StreamWriter(sSaveFile)
        modBasicFileOperations.LookBusyAgain("Processing journals...", frmSearch)


        outf.Write(modSiteNameExtractionAndSiteADMs.s_FolderOfFile(sFieldFiles(0)) & vbTab & "Journal" & vbTab & "Articles")
        For iPtr = 0 To iFieldMax
            outf.Write(vbTab & "Field " & iPtr)
        Next
        For iField = 0 To UBound(sFieldFiles)
            outf.Write(vbTab & modBasicFileOperations.s_FileNameOfFileWithoutExtension(sFieldFiles(iField)))
        Next
        outf.WriteLine()


        sData = infJournalTerms.ReadLine
        If Not sData Is Nothing Then
            sData = infJournalTerms.ReadLine 'skip junk in first line
        End If
        If Not sData Is Nothing Then
            If sData.Contains("Journal") Then
                sData = infJournalTerms.ReadLine 'skip terms in 2nd line
            End If
        End If
        Do While Not sData Is Nothing
            sAr = sData.Split(vbTab)
            If UBound(sAr) >= 2 Then
                'save next journal to results file
                iJournal = Val(sAr(0))
                If Not iJournal = iCurrentJournal Then
                    ' A journal's row is written when the next journal id appears; a count of 0
                    ' means no journal yet or no usable terms, so nothing is written.
                    If iJournalTermCount > 0 Then
                        outf.Write(iCurrentJournal & vbTab & sJournal(iCurrentJournal) & vbTab & iJournalAr(iCurrentJournal))
                        For iPtr = 0 To iFieldMax
                            outf.Write(vbTab & sJournalField(iCurrentJournal, iPtr))
                        Next
                        For iField = 0 To UBound(sFieldFiles)
                            WriteCosineSimilarity(iCurrentJournal, iField, iJournalTermPos, fJournalTermValueIdf, iJournalTermCount, bRemoveJournalsFromRelevantFields, sJournalField, vecTerms, iJournalArLast, outf)
                        Next
                        outf.WriteLine()
                        iJournalTermCount = 0 'ready for 2nd journal
                    End If
                    iCurrentJournal = iJournal
                    modBasicFileOperations.LookBusyAgain(" journals processed", frmSearch, iCurrentJournal, iJournalCount)
                End If
                iJournalTermCount += 1
                iJournalTermPos(iJournalTermCount) = Val(sAr(1))
                If IdfForEachTermInAnyField(iJournalTermPos(iJournalTermCount)) > 0 Then
                    fJournalTermValueIdf(iJournalTermCount) = Val(sAr(2)) * IdfForEachTermInAnyField(iJournalTermPos(iJournalTermCount)) 'Field term frequency in article X idf
                Else
                    iJournalTermCount -= 1
                End If
            End If
            sData = infJournalTerms.ReadLine
        Loop

        ' Writes the final journal, which no following id closes.
        If iJournalTermCount > 0 Then
            outf.Write(iCurrentJournal & vbTab & sJournal(iCurrentJournal) & vbTab & iJournalAr(iCurrentJournal))
            For iPtr = 0 To iFieldMax
                outf.Write(vbTab & sJournalField(iCurrentJournal, iPtr))
            Next
            For iField = 0 To UBound(sFieldFiles)
                WriteCosineSimilarity(iCurrentJournal, iField, iJournalTermPos, fJournalTermValueIdf, iJournalTermCount, bRemoveJournalsFromRelevantFields, sJournalField, vecTerms, iJournalArLast, outf)
            Next
            outf.WriteLine()
        End If
        outf.Close()
        infJournalTerms.Close()

        frmSearch.sbrStatusBar.Text = "Ready"
    End Sub

    ''' <summary>
    ''' Writes one cosine value for a journal against one field vector. When
    ''' bRemoveJournalsFromRelevantFields is set and the field vector's name starts with one of the
    ''' journal's field codes, the subtracting variant is used with weight 1 over the journal's
    ''' field count, e.g. 0.5 for a journal in two fields, the same share
    ''' MakeFieldTermFrequencyTable divides by; otherwise the plain sparse cosine is written.
    ''' </summary>
    Private Shared Sub WriteCosineSimilarity(ByVal iCurrentJournal As Integer, ByVal iField As Integer, ByRef iJournalTermPos() As Integer, ByRef fJournalTermValueIdf() As Double, ByVal iJournalTermCount As Integer, ByVal bRemoveJournalsFromRelevantFields As Boolean, ByRef sJournalFieldNumber As String(,), ByRef vecTermsIdf() As Vector, ByRef iJournalFieldLast() As Integer, ByRef swOut As IO.StreamWriter)

        Dim iField2 As Integer

        If bRemoveJournalsFromRelevantFields Then
            For iField2 = 0 To iJournalFieldLast(iCurrentJournal)
                ' A journal's field list ends at the first code shorter than two characters.
                If sJournalFieldNumber(iCurrentJournal, iField2).Length < 2 Then Exit For
                If vecTermsIdf(iField).Name.IndexOf(sJournalFieldNumber(iCurrentJournal, iField2)) = 0 Then
                    swOut.Write(vbTab & Format(vecTermsIdf(iField).f_CosineSimilaritySparseWithSubtract(iJournalTermPos, fJournalTermValueIdf, 1, iJournalTermCount, 1 / (iJournalFieldLast(iCurrentJournal) + 1)), "0.000000"))
                    ' Exit Sub stops the plain value being written as well, so each field still
                    ' gets exactly one column.
                    Exit Sub
                End If
            Next
        End If
        swOut.Write(vbTab & Format(vecTermsIdf(iField).f_CosineSimilaritySparse(iJournalTermPos, fJournalTermValueIdf, 1, iJournalTermCount), "0.000000"))
    End Sub

    ''' <summary>
    ''' Builds one vector per field file from column 0 term ids and column 2 values, optionally
    ''' scales each by its largest value, then turns fIdf from document counts into inverse document
    ''' frequencies and multiplies every vector by them before computing lengths. Example: with 10
    ''' files and a term in 2 of them, idf is ln(10/2), about 1.609.
    ''' </summary>
    Private Shared Sub ReadFieldFilesIntoTfIDf(ByRef sFieldFiles() As String, ByVal iTermIDMax As Integer, ByVal bDoTf As Boolean, ByRef vecTerms() As Vector, ByRef fIdf() As Double, ByRef fN As Double, ByRef frmSearch As Search)
        Dim sMax() As Double
        ReDim sMax(UBound(sFieldFiles))
        fN = UBound(sFieldFiles) + 1
        Dim i As Integer
        Dim t As Integer

        For i = 0 To UBound(sFieldFiles)
            vecTerms(i) = New Vector(-1)
            vecTerms(i).Initialise(iTermIDMax)
            ReadTermFrequencyVector(sFieldFiles(i), vecTerms(i).fgVector)
            modBasicFileOperations.LookBusyDoingArray(i, sFieldFiles, frmSearch)
            vecTerms(i).SetName(modBasicFileOperations.s_FileNameOfFileWithoutExtension(sFieldFiles(i)), "_chisq")
            If bDoTf Then
                For t = 0 To iTermIDMax
                    If vecTerms(i).fgVector(t) > 0 Then
                        If vecTerms(i).fgVector(t) >= sMax(i) Then
                            sMax(i) = vecTerms(i).fgVector(t)
                        End If
                        fIdf(t) += 1
                    End If
                Next
                If sMax(i) > 0 Then
                    vecTerms(i).MultiplyByScalar(1 / sMax(i))
                End If
            Else
                For t = 0 To iTermIDMax
                    If vecTerms(i).fgVector(t) > 0 Then
                        fIdf(t) += 1
                    End If
                Next

            End If
        Next

        modBasicFileOperations.LookBusyAgain("Calculating IDF For every term", frmSearch)
        For t = 0 To iTermIDMax
            ' Terms in every file or in none get idf 0, and the next loop zeroes them in all
            ' vectors; the callers test idf > 0 to skip such terms.
            If fIdf(t) = fN OrElse fIdf(t) = 0 Then
                fIdf(t) = 0
            Else

                fIdf(t) = System.Math.Log(fN / fIdf(t))
            End If
        Next

        modBasicFileOperations.LookBusyAgain("Multiplying all vector terms by the appropriate IDF", frmSearch)
        For i = 0 To UBound(sFieldFiles)

            For t = 0 To iTermIDMax
                If fIdf(t) = 0 Then
                    vecTerms(i).fgVector(t) = 0
                Else
                    vecTerms(i).fgVector(t) *= fIdf(t)
                End If
            Next
            vecTerms(i).CalculateLength()
        Next

    End Sub

    ''' <summary>
    ''' Computes pairwise cosine similarity between all field files and saves the matrix with file
    ''' names as headings. Each vector is scaled by its largest value and weighted by ln of the file
    ''' count over the number of files containing the term, with terms in all files or none zeroed.
    ''' The diagonal stays 0 and each pair is computed once and mirrored.
    ''' </summary>
    Public Shared Sub CalculateSimilarityBetweenFields(ByRef sFolder As String, ByRef sSaveFile As String, ByRef frmSearch As Search)
        'slow due to reading files in

        Dim sFieldFiles() As String

        sFieldFiles = IO.Directory.GetFiles(sFolder, "*.txt")
        If UBound(sFieldFiles) < 1 Then Exit Sub

        modBasicFileOperations.LookBusyAgain("Finding number Of terms...", frmSearch)

        Dim iTermIdMax As Integer = modBasicFileOperations.i_MaxColInfiles(sFieldFiles, 0, frmSearch) + 1
        Dim vecTerms(UBound(sFieldFiles)) As Vector
        Dim sFieldName(UBound(sFieldFiles)) As String
        Dim IdfForEachTermInAnyField(iTermIdMax) As Double
        Dim FieldSmaxFreq(UBound(sFieldFiles)) As Double
        Dim fN As Double

        fN = UBound(sFieldFiles) + 1

        Dim i As Integer
        Dim j As Integer
        Dim t As Integer
        For i = 0 To UBound(sFieldFiles)
            vecTerms(i) = New Vector(-1)
            vecTerms(i).Initialise(iTermIdMax)
            ReadTermFrequencyVector(sFieldFiles(i), vecTerms(i).fgVector)
            modBasicFileOperations.LookBusyDoingArray(i, sFieldFiles, frmSearch)
            sFieldName(i) = modBasicFileOperations.s_FileNameOfFileWithoutExtension(sFieldFiles(i))
            For t = 0 To iTermIdMax
                If vecTerms(i).fgVector(t) > 0 Then
                    If vecTerms(i).fgVector(t) >= FieldSmaxFreq(i) Then
                        FieldSmaxFreq(i) = vecTerms(i).fgVector(t)
                    End If
                    IdfForEachTermInAnyField(t) += 1
                End If
            Next
        Next


        ' A file with no positive value is left unchanged.
        For i = 0 To UBound(sFieldFiles)
            modBasicFileOperations.LookBusyDoingArray(i, sFieldFiles, frmSearch)
            If FieldSmaxFreq(i) > 0 Then
                For t = 0 To iTermIdMax
                    If IdfForEachTermInAnyField(t) = fN OrElse IdfForEachTermInAnyField(t) = 0 Then
                        vecTerms(i).fgVector(t) = 0
                    Else
                        vecTerms(i).fgVector(t) = vecTerms(i).fgVector(t) / FieldSmaxFreq(i) * System.Math.Log(fN / IdfForEachTermInAnyField(t))
                    End If
                Next
            End If

        Next

        modBasicFileOperations.LookBusyAgain("Calculating vector lengths", frmSearch)
        Dim fgLength(UBound(sFieldFiles)) As Double
        For i = 0 To UBound(sFieldFiles)
            ' Lengths and cosines run from id 1, so a term id 0 does not count.
            fgLength(i) = Matrices.f_VectorLength(vecTerms(i).fgVector, 1, iTermIdMax)
            modBasicFileOperations.LookBusyDoingArray(i, sFieldFiles, frmSearch)
        Next

        Dim fCosine(,) As Double

        modBasicFileOperations.LookBusyAgain("Calculating similarities...", frmSearch)
        frmSearch.sbrStatusBar.Text = "Calculating similarities"

        ReDim fCosine(UBound(sFieldFiles), UBound(sFieldFiles))
        For i = 0 To UBound(sFieldFiles)
            For j = i + 1 To UBound(sFieldFiles)
                fCosine(i, j) = Matrices.f_CosineSimilarity(vecTerms(i).fgVector, vecTerms(j).fgVector, 1, iTermIdMax, fgLength(i), fgLength(j))
                fCosine(j, i) = fCosine(i, j)
                Application.DoEvents()
            Next
            modBasicFileOperations.LookBusyDoingArray(i, sFieldFiles, frmSearch)
        Next

        modBasicFileOperations.LookBusyAgain("Saving To " & sSaveFile, frmSearch)
        modBasicFileOperations.SaveArrayToFileWithHeadings(sFieldName, fCosine, 0, UBound(sFieldFiles), 6, sSaveFile)

    End Sub

    ''' <summary>
    ''' Fills fFreq by id from column 0 with the value in column 2, skipping the first line; rows
    ''' whose id is outside fFreq or that lack a third column are passed over by the empty Catch,
    ''' and a later row for the same id overwrites an earlier one.
    ''' </summary>
    Public Shared Sub ReadTermFrequencyVector(ByRef sFile As String, ByRef fFreq() As Double)

        Dim sData() As String
        Dim infField As New IO.StreamReader(sFile)
        Dim sLine As String = infField.ReadLine

        If Not sLine Is Nothing Then sLine = infField.ReadLine 'first term in 2nd line
        Do While Not (sLine Is Nothing)

            sData = sLine.Split(vbTab)
            If UBound(sData) >= 1 Then
                Try
                    fFreq(Val(sData(0))) = Val(sData(2))
                Catch ex As Exception
                End Try
            End If
            sLine = infField.ReadLine
        Loop
        infField.Close()

    End Sub

    ''' <summary>
    ''' Parses a row of the compared-similarity file: columns 3 to 14 are the journal's field codes
    ''' and 15 to 26 their scaled cosines, columns 27 to 31 the five best-matching field headings
    ''' with the code in their first four characters, and 32 to 36 their cosines. iLastClass is the
    ''' index of the last nonzero code; codes in columns 3 and 4 with 0 in column 5 give 1.
    ''' </summary>
    Private Shared Sub ExtractJournalLineInfo(ByRef sData() As String, ByRef iClasses() As Integer, ByRef fClassesCos() As Double, ByRef iLastClass As Integer, ByRef iTop5Class() As Integer, ByRef fTop5ClassCos() As Double)
        Dim i As Integer
        iLastClass = 11
        For i = 3 To 14
            iClasses(i - 3) = Val(sData(i))
            If iClasses(i - 3) = 0 Then
                iLastClass = i - 4
                Exit For
            End If
            fClassesCos(i - 3) = Val(sData(i + 12))
        Next
        For i = 27 To 31
            iTop5Class(i - 27) = Val(sData(i).Substring(0, 4))
            fTop5ClassCos(i - 27) = Val(sData(i + 5))
        Next

    End Sub

    ''' <summary>
    ''' Tallies one journal into per-field counters. Columns 0 to 3 serve journals with one listed
    ''' field and 4 to 7 those with several: the first of each four when the listed field is the
    ''' best match and the second-best cosine is below fSecondFieldThreshold times the best, the
    ''' second when it is the best match otherwise, the third when it ranks second to fifth, the
    ''' fourth when it is outside the top five. Columns 8 and 9 count unlisted best matches split
    ''' the same way, and 10 unlisted fields ranked second to fifth.
    ''' </summary>
    Private Shared Sub CategoriseFieldsByClassAndTfidf(ByRef iClasses() As Integer, ByRef fClassesCos() As Double, ByRef iLastClass As Integer, ByRef iTop5Class() As Integer, ByRef fTop5ClassCos() As Double, ByRef fSecondFieldThreshold As Double, ByRef iCategories(,) As Integer, ByRef iCategoryCount() As Integer)
        Dim i As Integer
        Dim j As Integer
        Dim bTopTwoNearlySame As Boolean
        ' With threshold 0.75 and a best cosine of 0.8, a second-best of 0.5, below 0.6, sets the
        ' flag.
        If fTop5ClassCos(1) < fSecondFieldThreshold * fTop5ClassCos(0) Then bTopTwoNearlySame = True
        Dim bInList As Boolean
        If iLastClass = 0 Then
            iCategoryCount(iClasses(0)) += 1
            If iClasses(0) = iTop5Class(0) Then 'best field match
                If bTopTwoNearlySame Then
                    iCategories(iClasses(0), 0) += 1
                Else
                    iCategories(iClasses(0), 1) += 1
                End If
            ElseIf (iClasses(0) = iTop5Class(1) OrElse iClasses(0) = iTop5Class(2) OrElse iClasses(0) = iTop5Class(3)) OrElse iClasses(0) = iTop5Class(4) Then
                iCategories(iClasses(0), 2) += 1
            Else
                iCategories(iClasses(0), 3) += 1
            End If
        Else
            For i = 0 To iLastClass 'multifield
                iCategoryCount(iClasses(i)) += 1
                If iClasses(i) = iTop5Class(0) Then 'best field match
                    If bTopTwoNearlySame Then
                        iCategories(iClasses(i), 4) += 1
                    Else
                        iCategories(iClasses(i), 5) += 1
                    End If
                ElseIf (iClasses(i) = iTop5Class(1) OrElse iClasses(i) = iTop5Class(2) OrElse iClasses(i) = iTop5Class(3)) OrElse iClasses(i) = iTop5Class(4) Then
                    iCategories(iClasses(i), 6) += 1
                Else
                    iCategories(iClasses(i), 7) += 1
                End If
            Next
        End If
        ' iCategoryCount rises once per listed field and once per top-five field that is not
        ' listed.
        For j = 0 To 4
            bInList = False
            For i = 0 To iLastClass
                If iTop5Class(j) = iClasses(i) Then
                    bInList = True
                    Exit For
                End If
            Next
            If Not bInList Then
                iCategoryCount(iTop5Class(j)) += 1
                If j = 0 Then
                    If bTopTwoNearlySame Then
                        iCategories(iTop5Class(0), 8) += 1
                    Else
                        iCategories(iTop5Class(0), 9) += 1
                    End If
                Else
                    iCategories(iTop5Class(j), 10) += 1
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Reads the compared-similarity file, skipping two header lines and rows with fewer than 37
    ''' columns or fewer articles (column 2) than iMinArticlesToUseJournal, tallies each journal
    ''' with threshold 0.75, and writes one row per field code from 1000 to 4000 that received any
    ''' count. Counters are indexed directly by field code, so codes must lie within 0 to 4000.
    ''' </summary>
    Public Shared Sub CategoriseJournalsInEachField(ByRef sJournalFieldSimilaritySaveFile As String, ByVal iMinArticlesToUseJournal As Integer, ByRef sClassesSaveFile As String)
        Dim sTextFromFile() As String
        Dim infResult As IO.StreamReader
        Dim sData As String
        Dim j As Integer
        Dim i As Integer
        Dim iCategory(4000, 10) As Integer
        Dim iCategoryCount(4000) As Integer
        Dim iClasses(11) As Integer
        Dim fClassesCos(11) As Double
        Dim iLastClass As Integer
        Dim iTop5Class(4) As Integer
        Dim fTop5ClassCos(4) As Double
        Dim fThreshold As Double 'for similarity between 1st and 2nd matching fields

        infResult = New IO.StreamReader(sJournalFieldSimilaritySaveFile)
        sData = infResult.ReadLine 'ignore 1st line
        If Not sData Is Nothing Then
            sData = infResult.ReadLine 'header, ignore
        End If
        Do While Not sData Is Nothing
            sTextFromFile = sData.Split(vbTab)
            If UBound(sTextFromFile) >= 36 AndAlso Val(sTextFromFile(2)) >= iMinArticlesToUseJournal Then
                ExtractJournalLineInfo(sTextFromFile, iClasses, fClassesCos, iLastClass, iTop5Class, fTop5ClassCos)
                fThreshold = 0.75
                CategoriseFieldsByClassAndTfidf(iClasses, fClassesCos, iLastClass, iTop5Class, fTop5ClassCos, fThreshold, iCategory, iCategoryCount)
            End If
            sData = infResult.ReadLine
        Loop
        infResult.Close()
        Dim outf As New IO.StreamWriter(sClassesSaveFile)
        ' The column labels pair the listing type with the match type, in the order of counter
        ' columns 0 to 10.
        outf.WriteLine("Field" & vbTab & "Name" & vbTab & "JournalsListingScopusCatMeetingThreshold" _
                       & vbTab & "1, 1" & vbTab & "1, 2" & vbTab & "1, 3" & vbTab & "1, 4" _
                       & vbTab & "2, 1" & vbTab & "2, 2" & vbTab & "2, 3" & vbTab & "2, 4" _
                       & vbTab & "3, 1" & vbTab & "3, 2" & vbTab & "3, 3" _
                       & vbTab & "1St number refers To Scopus category 1-sole, 2 - joint, 3 - Not in scopus cat" _
                       & vbTab & "2nd number refers to TF-IDF match 1-Top match And others <0.75 as good match , 2 - Top match but 2nd >=0.75 As good match, 3 -in top 5 matches , 4 - Not in top 5 matches")

        For i = 1000 To 4000 'Scopus field number range
            If iCategoryCount(i) > 0 Then
                outf.Write(i & vbTab & WoSandScopus.s_ScopusCategoryName(i) & vbTab & iCategoryCount(i))
                For j = 0 To 10
                    outf.Write(vbTab & iCategory(i, j))
                Next
                outf.WriteLine()
            End If
        Next
        outf.Close()
    End Sub

    ''' <summary>
    ''' Rewrites the journal-field cosine file so each row carries its listed fields' cosines scaled
    ''' by its best cosine, plus its five best fields and their scaled cosines. Header columns from
    ''' 15 are field file names; any prefix before "1000" in the first of them is removed from the
    ''' whole header, and the first four characters of each heading are then taken as a field code.
    ''' Those codes are searched by binary search, so the field columns must be in ascending code
    ''' order.
    ''' </summary>
    Public Shared Sub CompareSelectedJournalFieldsWithFieldTextSimilarityFile(ByRef sCosinesFile As String, ByRef sJournalFieldSimilaritySaveFile As String, ByRef frmSearch As Search)
        Dim sData As String
        Dim sDataHeading As String
        Dim sTextFromFile() As String
        Dim sTextFromFileHeading() As String
        Dim infCosines As IO.StreamReader
        Dim outf As IO.StreamWriter
        Dim sOmitString As String
        Dim iFieldNumbersLast As Integer
        Dim i As Integer

        infCosines = New IO.StreamReader(sCosinesFile)
        outf = New IO.StreamWriter(sJournalFieldSimilaritySaveFile)

        sDataHeading = infCosines.ReadLine
        sData = infCosines.ReadLine
        sTextFromFileHeading = sDataHeading.Split(vbTab)
        ' Example: a first heading "idx_1000 General" gives icross 4 and removes "idx_" everywhere
        ' in the header.
        Dim icross As Integer = sTextFromFileHeading(15).IndexOf("1000")
        If icross > 0 Then
            sOmitString = sTextFromFileHeading(15).Substring(0, icross)
            sDataHeading = sDataHeading.Replace(sOmitString, "")
            sTextFromFileHeading = sDataHeading.Split(vbTab)
        End If
        Dim iFieldNumbers(360) As Integer
        For i = 15 To UBound(sTextFromFileHeading)
            iFieldNumbers(i - 15) = Val(sTextFromFileHeading(i).Substring(0, 4))
        Next
        iFieldNumbersLast = UBound(sTextFromFileHeading) - 15

        outf.Write(sTextFromFileHeading(0))
        TextProcessing.WriteArraySectionToTabSeparatedFile(sTextFromFileHeading, 1, 14, outf)
        ' Columns 3 to 14 are written again to label the twelve scaled cosines that follow the
        ' original columns.
        TextProcessing.WriteArraySectionToTabSeparatedFile(sTextFromFileHeading, 3, 14, outf)
        outf.WriteLine(vbTab & "Rank1" & vbTab & "Rank2" & vbTab & "Rank3" & vbTab & "Rank4" & vbTab & "Rank5" & vbTab & "Rank1cos" & vbTab & "Rank2cos" & vbTab & "Rank3cos" & vbTab & "Rank4cos" & vbTab & "Rank5cos")

        Do While Not sData Is Nothing
            sTextFromFile = sData.Split(vbTab)
            ' Rows with fewer than 334 columns are skipped.
            If UBound(sTextFromFile) >= 333 Then 'just not empty
                CompareJournalFieldsWithFieldTextSimilarityFile(sTextFromFile, sTextFromFileHeading, iFieldNumbers, iFieldNumbersLast, outf)
            End If
            sData = infCosines.ReadLine
        Loop
        outf.Close()
        infCosines.Close()
    End Sub

    ''' <summary>
    ''' Sorts an index of the field cosines from column 15 in descending order, leaving the cosines
    ''' in place, so iFieldIndex(0) points at the best field. Each listed code in columns 3 to 14 is
    ''' found among the field numbers and its cosine taken, with code 0 giving 0. All written
    ''' cosines are divided by the best, so the best field shows 1.000 and 0.2 against a best of 0.4
    ''' shows 0.500.
    ''' </summary>
    Public Shared Sub CompareJournalFieldsWithFieldTextSimilarityFile(ByRef sData() As String, ByRef sHeaderData() As String, ByRef iFieldNumbers() As Integer, ByVal iFieldNumbersLast As Integer, ByRef swOut As IO.StreamWriter)
        Dim fCos(340) As Double
        Dim iFieldIndex(340) As Integer 'index of series of fields ending in each one found 
        Dim fCosOut(12) As Double 'categories cosines values
        Dim fCosMax As Double
        Dim iField As Integer
        Dim iPtr As Integer
        Dim iPtrSearch As Integer
        Dim iFieldNumber As Integer

        'Find maximum cosine
        For iField = 0 To UBound(sData) - 15
            fCos(iField) = Val(sData(iField + 15))
            iFieldIndex(iField) = iField
        Next
        Sort.QuickSortDoubleViaIndexDescending(fCos, iFieldIndex, 0, UBound(sData) - 15)
        fCosMax = fCos(iFieldIndex(0))

        'Convert output cosines to Asjc ordered output array
        For iPtr = 0 To 11
            iFieldNumber = (Val(sData(iPtr + 3)))
            If iFieldNumber = 0 Then
                iPtrSearch = -1
                fCosOut(iPtr) = 0
            Else
                ' The found position also indexes fCos, because iFieldNumbers and fCos follow the
                ' same column order.
                iPtrSearch = modFind.i_FindNumberPositionInSortedArray(iFieldNumber, iFieldNumbers, 0, iFieldNumbersLast)
                If iPtrSearch < 0 Then
                    MsgBox("Can't find field " & iFieldNumber & " in array of field numbers")
                    ' An unknown code shows a message and stops the lookup, leaving later codes at
                    ' 0.
                    Exit For
                Else
                    fCosOut(iPtr) = fCos(iPtrSearch)
                End If
            End If
        Next


        'Print out the result

        swOut.Write(sData(0))
        TextProcessing.WriteArraySectionToTabSeparatedFile(sData, 1, 14, swOut)
        For iPtr = 0 To 11
            swOut.Write(vbTab & Format(fCosOut(iPtr) / fCosMax, "0.000"))
        Next

        For iPtr = 0 To 4
            swOut.Write(vbTab & sHeaderData(iFieldIndex(iPtr) + 15))
        Next

        For iPtr = 0 To 4
            swOut.Write(vbTab & Format(fCos(iFieldIndex(iPtr)) / fCosMax, "0.000"))
        Next

        swOut.WriteLine()

    End Sub


    ''' <summary>
    ''' Merges every index in the folder, found through their _journal_term_chisq.txt files, into
    ''' one: the first two into Temp_1, each further index with the previous temporary result, and
    ''' the last into the final name; only the final merge sorts the chi-square files. Example with
    ''' A, B, C, D: A+B to Temp_1, Temp_1+C to Temp_2, Temp_2+D to the final base name. Fewer than
    ''' two indexes do nothing, and intermediate files stay on disk.
    ''' </summary>
    Public Shared Sub MergeIndexes(ByRef sFolder As String, ByRef sSaveIndex As String, ByRef frmSearch As Search)
        Dim i As Integer
        Dim sFiles() As String

        sFiles = IO.Directory.GetFiles(sFolder, "*_journal_term_chisq.txt")
        If UBound(sFiles) < 1 Then Exit Sub
        If sSaveIndex Is Nothing OrElse sSaveIndex = "" Then sSaveIndex = sFolder & "\merged"

        For i = 0 To UBound(sFiles)
            sFiles(i) = sFiles(i).Replace("_journal_term_chisq.txt", "")
        Next

        modBasicFileOperations.LookBusyAgain("Merging " & sFiles(0) & " and " & sFiles(1), frmSearch, 0, UBound(sFiles))
        If UBound(sFiles) = 1 Then
            MergeTwoIndexes(sFiles(0), sFiles(1), True, sSaveIndex)
        Else
            MergeTwoIndexes(sFiles(0), sFiles(1), False, sSaveIndex & "Temp_1")
            For i = 2 To UBound(sFiles) - 1
                modBasicFileOperations.LookBusyAgain("Merging with " & sFiles(i), frmSearch, i - 1, UBound(sFiles))
                MergeTwoIndexes(sSaveIndex & "Temp_" & (i - 1), sFiles(i), False, sSaveIndex & "Temp_" & i)
            Next
            modBasicFileOperations.LookBusyAgain("Merging to finish with " & sFiles(UBound(sFiles)), frmSearch, UBound(sFiles) - 1, UBound(sFiles))
            MergeTwoIndexes(sSaveIndex & "Temp_" & (UBound(sFiles) - 1), sFiles(UBound(sFiles)), True, sSaveIndex)
        End If

    End Sub

    ''' <summary>
    ''' Combines two indexes built over the same articles and journals: their article and journal
    ''' files must match line for line and are copied from index 1, while index 2's term ids are
    ''' shifted past index 1's so term lists can be concatenated. The shift is applied to the term
    ''' column of every frequency and chi-square file, and with bSortFilesIfNecessary the chi-square
    ''' files are re-sorted on column 4 within each group.
    ''' </summary>
    Private Shared Sub MergeTwoIndexes(ByRef sIndex1BaseFilename As String, ByRef sIndex2BaseFilename As String, ByVal bSortFilesIfNecessary As Boolean, ByRef sMergedIndexBaseFilename As String)
        Dim sIndex1TermFilename As String
        Dim sIndex2TermFilename As String
        Dim sMergedIndexTermFilename As String
        Dim sIndex1ArticleFilename As String
        Dim sIndex2ArticleFilename As String
        Dim sMergedIndexArticleFilename As String
        Dim sIndex1JournalFilename As String
        Dim sIndex2JournalFilename As String
        Dim sMergedIndexJournalFilename As String
        Dim sIndex1JournalTermFrequenciesFile As String
        Dim sIndex2JournalTermFrequenciesFile As String
        Dim sMergedIndexJournalTermFrequenciesFile As String
        Dim sIndex1JournalTermChisquareFile As String
        Dim sIndex2JournalTermChisquareFile As String
        Dim sMergedIndexJournalTermChisquareFile As String
        Dim sIndex1FieldTermFrequenciesFile As String
        Dim sIndex2FieldTermFrequenciesFile As String
        Dim sMergedIndexFieldTermFrequenciesFile As String
        Dim sIndex1FieldTermChisquareFile As String
        Dim sIndex2FieldTermChisquareFile As String
        Dim sMergedIndexFieldTermChisquareFile As String

        Dim iIndex2TermOffset As Integer
        Dim iColToSortIfAny As Integer = -1

        If bSortFilesIfNecessary Then
            iColToSortIfAny = 4
        End If


        ' File.Copy throws when the destination readme already exists; the second readme is
        ' appended after the copy of the first.
        If IO.File.Exists(sIndex1BaseFilename & "_readme.txt") Then
            IO.File.Copy(sIndex1BaseFilename & "_readme.txt", sMergedIndexBaseFilename & "_readme.txt")
            IO.File.AppendAllText(sMergedIndexBaseFilename & "_readme.txt", IO.File.ReadAllText(sIndex2BaseFilename & "_readme.txt") & vbCrLf)
        End If


        'merge terms
        sIndex1TermFilename = sIndex1BaseFilename & "_terms.txt"
        sIndex2TermFilename = sIndex2BaseFilename & "_terms.txt"
        sMergedIndexTermFilename = sMergedIndexBaseFilename & "_terms.txt"

        ' Must run before the other merges, because it produces the offset they all apply.
        MergeTwoTermFiles(sIndex1TermFilename, sIndex2TermFilename, sMergedIndexTermFilename, iIndex2TermOffset)

        'merge articles
        sIndex1ArticleFilename = sIndex1BaseFilename & "_articles.txt"
        sIndex2ArticleFilename = sIndex2BaseFilename & "_articles.txt"
        sMergedIndexArticleFilename = sMergedIndexBaseFilename & "_articles.txt"
        MergeCheckTwoArticleFiles(sIndex1ArticleFilename, sIndex2ArticleFilename, sMergedIndexArticleFilename)

        'merge journals
        sIndex1JournalFilename = sIndex1BaseFilename & "_journals.txt"
        sIndex2JournalFilename = sIndex2BaseFilename & "_journals.txt"
        sMergedIndexJournalFilename = sMergedIndexBaseFilename & "_journals.txt"
        MergeCheckTwoJournalFiles(sIndex1JournalFilename, sIndex2JournalFilename, sMergedIndexJournalFilename)

        'merge journal-term frequencies
        sIndex1JournalTermFrequenciesFile = sIndex1BaseFilename & "_journal_term_freq.txt"
        sIndex2JournalTermFrequenciesFile = sIndex2BaseFilename & "_journal_term_freq.txt"
        sMergedIndexJournalTermFrequenciesFile = sMergedIndexBaseFilename & "_journal_term_freq.unsorted"
        ' Merged first into ".unsorted", then sorted by journal and term into the .txt file. The
        ' .unsorted file is not deleted. The column-name line reads as journal 0 and term 0, so it
        ' stays next to the count line kept as the header.
        MergeTwoFilesWithTermOffset(sIndex1JournalTermFrequenciesFile, sIndex2JournalTermFrequenciesFile, 1, iIndex2TermOffset, -1, sMergedIndexJournalTermFrequenciesFile)
        Sort.SortFileOnColumns2Integers(sMergedIndexBaseFilename & "_journal_term_freq.unsorted", 1, 2, True, True, sMergedIndexBaseFilename & "_journal_term_freq.txt")

        'merge journal-term chisquares
        sIndex1JournalTermChisquareFile = sIndex1BaseFilename & "_journal_term_chisq.txt"
        sIndex2JournalTermChisquareFile = sIndex2BaseFilename & "_journal_term_chisq.txt"
        sMergedIndexJournalTermChisquareFile = sMergedIndexBaseFilename & "_journal_term_chisq.txt"
        MergeTwoFilesWithTermOffset(sIndex1JournalTermChisquareFile, sIndex2JournalTermChisquareFile, 1, iIndex2TermOffset, iColToSortIfAny, sMergedIndexJournalTermChisquareFile)

        'merge field-term frequencies
        sIndex1FieldTermFrequenciesFile = sIndex1BaseFilename & "_field_term_freq.txt"
        sIndex2FieldTermFrequenciesFile = sIndex2BaseFilename & "_field_term_freq.txt"
        sMergedIndexFieldTermFrequenciesFile = sMergedIndexBaseFilename & "_field_term_freq.txt"
        'NB this one is NOT sorted BY the term chisquare

        MergeTwoFilesWithTermOffset(sIndex1FieldTermFrequenciesFile, sIndex2FieldTermFrequenciesFile, 1, iIndex2TermOffset, -1, sMergedIndexFieldTermFrequenciesFile)

        'merge field-term chisquares
        sIndex1FieldTermChisquareFile = sIndex1BaseFilename & "_field_term_chisq.txt"
        sIndex2FieldTermChisquareFile = sIndex2BaseFilename & "_field_term_chisq.txt"
        sMergedIndexFieldTermChisquareFile = sMergedIndexBaseFilename & "_field_term_chisq.txt"
        MergeTwoFilesWithTermOffset(sIndex1FieldTermChisquareFile, sIndex2FieldTermChisquareFile, 1, iIndex2TermOffset, iColToSortIfAny, sMergedIndexFieldTermChisquareFile)

    End Sub

    ''' <summary>
    ''' Copies index 1's file, then appends index 2's rows with iIndex2TermOffset added to column
    ''' iTermCol. Example: offset 500 turns the row 3, 12, 0.5 into 3, 512, 0.5. With
    ''' iColToSortIfAny of 0 or more, the result is sorted by column 0 ascending and that column
    ''' descending through a temporary file that is deleted afterwards.
    ''' </summary>
    Private Shared Sub MergeTwoFilesWithTermOffset(ByRef sIndex1Filename As String, ByRef sIndex2Filename As String, ByVal iTermCol As Integer, ByVal iIndex2TermOffset As Integer, ByVal iColToSortIfAny As Integer, ByRef sMergedIndexFilename As String)
        'sorts index2 file and offsets terms
        Dim inf As IO.StreamReader
        Dim outf As IO.StreamWriter
        Dim sData As String
        Dim sAr() As String
        Dim sTempFile As String

        inf = New IO.StreamReader(sIndex1Filename)
        outf = New IO.StreamWriter(sMergedIndexFilename)
        sData = inf.ReadLine 'make sure not title line for larger files?
        ' A count line is kept with the count of both files, since the loaders size their arrays
        ' by it, and index 1's column-name line follows it. Blank lines are dropped.
        If Not sData Is Nothing AndAlso (sData.IndexOf("Field-terms count") = 0 OrElse sData.IndexOf("Journal-term pairs") = 0) Then
            sAr = sData.Split(vbTab)
            sAr(1) = Val(sAr(1)) + Val(modBasicFileOperations.s_FirstLineOfFileAsArray(sIndex2Filename, vbTab)(1))
            TextProcessing.WriteArrayToTabSeparatedFile(sAr, outf)
            sData = inf.ReadLine
        End If
        Do While Not sData Is Nothing
            If Not sData = "" Then outf.WriteLine(sData)
            sData = inf.ReadLine
        Loop
        inf.Close()
        Application.DoEvents()

        inf = New IO.StreamReader(sIndex2Filename)
        sData = inf.ReadLine 'make sure does not have title line for larger files?
        ' Index 2 always loses its first line, plus the column-name line when the first is a
        ' count line.
        If Not sData Is Nothing AndAlso sData.IndexOf("Field-terms count") = 0 Then sData = inf.ReadLine
        If Not sData Is Nothing AndAlso sData.IndexOf("Journal-term pairs") = 0 Then sData = inf.ReadLine
        If Not sData Is Nothing Then sData = inf.ReadLine
        Do While Not sData Is Nothing
            sAr = sData.Split(vbTab)
            If UBound(sAr) < iTermCol Then
            Else
                sAr(iTermCol) = iIndex2TermOffset + Val(sAr(iTermCol))
                TextProcessing.WriteArrayToTabSeparatedFile(sAr, outf)
            End If
            sData = inf.ReadLine
        Loop
        inf.Close()
        outf.Close()
        Application.DoEvents()
        If iColToSortIfAny < 0 Then Exit Sub 'nothing else to do

        sTempFile = sMergedIndexFilename & "_temp"
        IO.File.Move(sMergedIndexFilename, sTempFile)
        Sort.SortFileIntegerAscendingDoubleDescending(sTempFile, 0, iColToSortIfAny, sMergedIndexFilename)
        Application.DoEvents()

        IO.File.Delete(sTempFile)
    End Sub

    ''' <summary>
    ''' Verifies that two journals files are identical after their headers and copies the first; any
    ''' differing line ends the application. A header without "Field 1" marks the older layout,
    ''' which has one more line to skip, and only as many lines as the first file holds are
    ''' compared.
    ''' </summary>
    Private Shared Sub MergeCheckTwoJournalFiles(ByRef sIndex1JournalFilename As String, ByRef sIndex2JournalFilename As String, ByRef sMergedIndexJournalFilename As String)
        'checks that both files have same journals and in the same order
        Dim inf1 As IO.StreamReader
        Dim inf2 As IO.StreamReader
        Dim sData1 As String
        Dim sData2 As String

        inf1 = New IO.StreamReader(sIndex1JournalFilename)
        inf2 = New IO.StreamReader(sIndex2JournalFilename)
        sData1 = inf1.ReadLine
        sData2 = inf2.ReadLine

        If sData1.IndexOf("Field 1") < 0 Then inf1.ReadLine()
        If sData2.IndexOf("Field 1") < 0 Then inf2.ReadLine()
        sData1 = inf1.ReadLine
        sData2 = inf2.ReadLine

        Do While Not sData1 Is Nothing
            If Not sData1 = sData2 Then
                MsgBox("Fatal error! Line mismatch in " & sIndex1JournalFilename & " and " & sIndex2JournalFilename & vbCrLf & "The following should be equal:" & vbCrLf & sData1 & vbCrLf & sData2)
                End
            End If
            sData1 = inf1.ReadLine
            sData2 = inf2.ReadLine
        Loop
        inf1.Close()
        inf2.Close()
        Application.DoEvents()

        IO.File.Copy(sIndex1JournalFilename, sMergedIndexJournalFilename)
    End Sub

    ''' <summary>
    ''' Same check for article files; a header not starting with "Article" and a tab marks the older
    ''' layout with an extra line. Lines compare as whole text, so both indexes must give each
    ''' article the same id, identifier and journal.
    ''' </summary>
    Private Shared Sub MergeCheckTwoArticleFiles(ByRef sIndex1ArticleFilename As String, ByRef sIndex2ArticleFilename As String, ByRef sMergedIndexArticleFilename As String)
        'checks that both files have same articles and in the same order
        Dim inf1 As IO.StreamReader
        Dim inf2 As IO.StreamReader
        Dim sData1 As String
        Dim sData2 As String

        inf1 = New IO.StreamReader(sIndex1ArticleFilename)
        inf2 = New IO.StreamReader(sIndex2ArticleFilename)
        sData1 = inf1.ReadLine
        sData2 = inf2.ReadLine

        If sData1.IndexOf("Article" & vbTab) <> 0 Then sData1 = inf1.ReadLine
        If sData2.IndexOf("Article" & vbTab) <> 0 Then sData2 = inf2.ReadLine
        sData1 = inf1.ReadLine
        sData2 = inf2.ReadLine

        Do While Not sData1 Is Nothing
            If Not sData1 = sData2 Then
                MsgBox("Fatal error! Line mismatch in " & sIndex1ArticleFilename & " and " & sIndex2ArticleFilename & vbCrLf & "The following should be equal:" & vbCrLf & sData1 & vbCrLf & sData2, , "MergeCheckTwoArticleFiles")
                End
            End If
            sData1 = inf1.ReadLine
            sData2 = inf2.ReadLine
        Loop
        inf1.Close()
        inf2.Close()
        Application.DoEvents()

        IO.File.Copy(sIndex1ArticleFilename, sMergedIndexArticleFilename)

    End Sub

    ''' <summary>
    ''' Copies index 1 with its header, the term count made that of both, then appends index 2
    ''' without its header, with ids shifted. iIndex2TermOffset is returned to the caller.
    ''' </summary>
    Private Shared Sub MergeTwoTermFiles(ByRef sIndex1TermFilename As String, ByRef sIndex2TermFilename As String, ByRef sMergedIndexTermFilename As String, ByRef iIndex2TermOffset As Integer)
        'renumbers the terms of the second file after those of the first
        Dim inf As IO.StreamReader
        Dim outf As IO.StreamWriter
        Dim sData As String
        Dim sAr() As String
        Dim iTermIdMax As Integer


        inf = New IO.StreamReader(sIndex1TermFilename)
        outf = New IO.StreamWriter(sMergedIndexTermFilename)
        sData = inf.ReadLine
        If Not sData Is Nothing Then
            ' The term count in column 5 becomes that of both indexes, since index 2's ids follow
            ' index 1's and the loader sizes its term array by it.
            sAr = sData.Split(vbTab)
            sAr(5) = Val(sAr(5)) + Val(modBasicFileOperations.s_FirstLineOfFileAsArray(sIndex2TermFilename, vbTab)(5))
            TextProcessing.WriteArrayToTabSeparatedFile(sAr, outf)
            sData = inf.ReadLine
        End If
        Do While Not sData Is Nothing
            sAr = sData.Split(vbTab)
            If UBound(sAr) < 1 Then
            Else
                ' The offset is the largest id in index 1, so index 2's id k becomes that maximum
                ' plus k; a maximum of 800 turns id 5 into 805. Rows with fewer than two columns
                ' are dropped.
                iTermIdMax = System.Math.Max(iTermIdMax, Val(sAr(0)))
                outf.WriteLine(sData)
            End If
            sData = inf.ReadLine
        Loop
        inf.Close()
        Application.DoEvents()
        iIndex2TermOffset = iTermIdMax

        inf = New IO.StreamReader(sIndex2TermFilename)
        ' Index 2's header line is skipped, its count already being added into the merged header.
        sData = inf.ReadLine
        If Not sData Is Nothing Then
            sData = inf.ReadLine
        End If
        Do While Not sData Is Nothing
            sAr = sData.Split(vbTab)
            If UBound(sAr) < 1 Then
            Else
                sAr(0) = iIndex2TermOffset + Val(sAr(0))
                TextProcessing.WriteArrayToTabSeparatedFile(sAr, outf)
            End If
            sData = inf.ReadLine
        Loop
        inf.Close()
        outf.Close()
    End Sub
End Class
