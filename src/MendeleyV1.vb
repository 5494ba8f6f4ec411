' Searches the Mendeley catalog for each line of a tab-separated input file and writes the records
' it finds to several tab-separated reports. SearchForPublications reads the lines and builds
' either a fulltext query or title and author parameters for each. It calls SearchCatalog, which
' pages through search results, follows DOI, ISBN or PubMed metadata lookups to catalog records,
' and hands the combined JSON to i_ExtractArticlesFromJsonList. That routine appends
' MendeleyArticle rows and their search keys to two parallel arrays. Every HTTP call goes through
' s_DownloadMendeleyResultsPage, which first makes sure the shared OAuth2 access token is present
' and unexpired. Once all lines are done, four Save routines build column lists of reader
' statuses, disciplines, subdisciplines and countries, and each writes one report, ranging from
' all rows to only the best-matching ones.
Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' An instance belongs to one Search form and keeps the OAuth2 tokens for its lifetime, so all
''' searches made through it share one login.
''' </summary>
Public Class MendeleyV1

    'CLIENT information
    Private ReadOnly sgOAuth2ClientID2 As String = "YOUR_CLIENT_ID"
    Private ReadOnly sgOAuth2ConsumerSecret2 As String = "YOUR_CLIENT_SECRET"
    Private ReadOnly sgRedirectURI2 As String = "http://auth.example/searcher/mendeley.htm"
    'Tokens: 
    Public access_token, token_type, expires_in, refresh_token As String
    ''' <summary>
    ''' Moment after which the access token counts as expired; set one second before the reported
    ''' lifetime ends and compared with Now before every download.
    ''' </summary>
    Public dgTokenExpires As Date
    'Other things
    Private frmgSearchForm As Search
    ''' <summary>
    ''' Endpoint roots: catalog search takes query parameters, metadata takes doi, isbn or pmid, and
    ''' the catalog root is followed by a record id and a view.
    ''' </summary>
    Private ReadOnly sgMendeleySearchCatalogURLStart As String = "https://api.mendeley.com/search/catalog?"
    Private ReadOnly sgMendeleyMetadataURLStart As String = "https://api.mendeley.com/metadata?"
    Private ReadOnly sgMendeleyCatalogURLStart As String = "https://api.mendeley.com/catalog/"
    ''' <summary>
    ''' Set to an hour ahead on the first download call, while it still holds the default date.
    ''' </summary>
    Private dgEndOfRequestHour As New Date()

    ''' <summary>
    ''' Writes every collected row, placeholders included, to sTargetFilename. The four column lists
    ''' are rebuilt from the whole article array first, so each row carries the same status,
    ''' discipline, subdiscipline and country columns as the header, even when the article itself
    ''' reports none of them.
    ''' </summary>
    Private Sub SaveAllArticles(ByRef articleList() As MendeleyArticle, ByRef sSearchList() As String, ByRef iArticleListCount As Integer, ByRef sHeaderLineStart As String, ByRef sTargetFilename As String)

        Dim sCountryList(), sDisciplineList(), sSubdisciplineList(), sStatusList() As String
        Dim iCountryListLessPtr(), iCountryListMorePtr() As Integer
        Dim iCountryListCount As Integer
        Dim iDisciplineListLessPtr(), iDisciplineListMorePtr() As Integer
        Dim iDisciplineListCount As Integer
        Dim iSubdisciplineListLessPtr(), iSubdisciplineListMorePtr() As Integer
        Dim iSubdisciplineListCount As Integer
        Dim iStatusListLessPtr(), iStatusListMorePtr() As Integer
        Dim iStatusListCount As Integer

        ' Each Make call fills a name list plus the Less/More pointer arrays that
        ' i_GetTriePositionForString works with; SaveArticle later looks names up in these same
        ' arrays, so the identical set must be passed for the header and for every row.
        MakeCountryListUSAfirst(articleList, iArticleListCount, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount)
        MakeDisciplineListComputingFirst(articleList, iArticleListCount, sDisciplineList, iDisciplineListLessPtr, iDisciplineListMorePtr, iDisciplineListCount)
        MakeSubdisciplineListComputingMiscFirst(articleList, iArticleListCount, sSubdisciplineList, iSubdisciplineListLessPtr, iSubdisciplineListMorePtr, iSubdisciplineListCount)
        MakeStatusListPhDFirst(articleList, iArticleListCount, sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount)

        ' Opened with append set, so writing twice to the same file adds a second header and set
        ' of rows after the first instead of replacing it.
        Dim swOut As New System.IO.StreamWriter(sTargetFilename, True, System.Text.Encoding.UTF8) 'UTF8 keeps special characters (accents etc.)
        SaveHeader(sStatusList, iStatusListCount, sDisciplineList, iDisciplineListCount, sSubdisciplineList, iSubdisciplineListCount, sCountryList, iCountryListCount, sHeaderLineStart, swOut)

        ' Rows are filled from index 1 upward by the extraction step, which raises the count
        ' before storing each one.
        For i As Integer = 1 To iArticleListCount '*** articleList(0) contains the query criteria
            SaveArticle(articleList(i), sSearchList(i), sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, sDisciplineList, iDisciplineListLessPtr, iDisciplineListMorePtr, iDisciplineListCount, sSubdisciplineList, iSubdisciplineListLessPtr, iSubdisciplineListMorePtr, iSubdisciplineListCount, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, swOut)
        Next i

        swOut.Close()

    End Sub

    ''' <summary>
    ''' Writes each row whose match probability reaches fMinProbToSave, and for a search with no
    ''' such row writes one no-match row instead, so every search still appears. It relies on the
    ''' rows for one search being adjacent, which holds because each input line's results are
    ''' appended in one go. Example with threshold 0.85 and rows A 0.9, A 0.2, B 0.5: row 1 is
    ''' written, row 2 is skipped because A already has output, and row 3, the last B row, becomes a
    ''' no-match line for B.
    ''' </summary>
    Private Sub SaveCorrectMatchingArticles(ByRef articleList() As MendeleyArticle, ByRef sSearchList() As String, ByRef iArticleListCount As Integer, _
                               ByRef sHeaderLineStart As String, ByRef fMinProbToSave As Double, ByRef sTargetFilename As String)

        Dim sCountryList(), sDisciplineList(), sSubdisciplineList(), sStatusList() As String
        Dim iCountryListLessPtr(), iCountryListMorePtr() As Integer
        Dim iCountryListCount As Integer
        Dim iDisciplineListLessPtr(), iDisciplineListMorePtr() As Integer
        Dim iDisciplineListCount As Integer
        Dim iSubdisciplineListLessPtr(), iSubdisciplineListMorePtr() As Integer
        Dim iSubdisciplineListCount As Integer
        Dim iStatusListLessPtr(), iStatusListMorePtr() As Integer
        Dim iStatusListCount As Integer

        ' With no rows nothing is written at all, not even a header, because the writer is never
        ' opened.
        If iArticleListCount = 0 Then Exit Sub

        ' Placeholder for searches without an acceptable match; a reader count of -1 marks it in
        ' the Readers column, apart from a real article that has zero readers.
        Dim noMatch As New MendeleyArticle(Nothing)
        noMatch.igReaderCount = -1

        MakeCountryListUSAfirst(articleList, iArticleListCount, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount)
        MakeDisciplineListComputingFirst(articleList, iArticleListCount, sDisciplineList, iDisciplineListLessPtr, iDisciplineListMorePtr, iDisciplineListCount)
        MakeSubdisciplineListComputingMiscFirst(articleList, iArticleListCount, sSubdisciplineList, iSubdisciplineListLessPtr, iSubdisciplineListMorePtr, iSubdisciplineListCount)
        MakeStatusListPhDFirst(articleList, iArticleListCount, sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount)

        Dim swOut As New System.IO.StreamWriter(sTargetFilename, True, System.Text.Encoding.UTF8) 'UTF8 keeps special characters (accents etc.)
        SaveHeader(sStatusList, iStatusListCount, sDisciplineList, iDisciplineListCount, sSubdisciplineList, iSubdisciplineListCount, sCountryList, iCountryListCount, sHeaderLineStart, swOut)

        Dim iKeepGoing As Integer
        Dim sPreviousSearch As String = ""
        For iKeepGoing = 1 To iArticleListCount '*** articleList(0) contains the query criteria
            ' Rows at or above the threshold are always written, even several for one search;
            ' sPreviousSearch records that this search now has output.
            If articleList(iKeepGoing).fgCorrectSearchMatchProbability >= fMinProbToSave Then
                SaveArticle(articleList(iKeepGoing), sSearchList(iKeepGoing), sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, sDisciplineList, iDisciplineListLessPtr, iDisciplineListMorePtr, iDisciplineListCount, sSubdisciplineList, iSubdisciplineListLessPtr, iSubdisciplineListMorePtr, iSubdisciplineListCount, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, swOut)
                sPreviousSearch = sSearchList(iKeepGoing)
            Else
                ' A failing row produces a no-match line only if nothing was written yet for its
                ' search and it is the last row of that search, meaning the final row overall or
                ' one followed by a different search. Testing for the final row first, through
                ' OrElse, stops the look-ahead at sSearchList(iKeepGoing + 1) from running past
                ' the last row.
                If sPreviousSearch <> sSearchList(iKeepGoing) AndAlso (iKeepGoing = iArticleListCount OrElse sSearchList(iKeepGoing + 1) <> sSearchList(iKeepGoing)) Then
                    SaveArticle(noMatch, sSearchList(iKeepGoing), sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, sDisciplineList, iDisciplineListLessPtr, iDisciplineListMorePtr, iDisciplineListCount, sSubdisciplineList, iSubdisciplineListLessPtr, iSubdisciplineListMorePtr, iSubdisciplineListCount, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, swOut)
                    sPreviousSearch = sSearchList(iKeepGoing)
                End If
            End If
        Next iKeepGoing

        ' Closing check for the final search: writes a no-match line if the loop left that search
        ' without any output.
        If sPreviousSearch <> sSearchList(iArticleListCount) Then SaveArticle(noMatch, sSearchList(iArticleListCount), sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, sDisciplineList, iDisciplineListLessPtr, iDisciplineListMorePtr, iDisciplineListCount, sSubdisciplineList, iSubdisciplineListLessPtr, iSubdisciplineListMorePtr, iSubdisciplineListCount, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, swOut)

        swOut.Close()

    End Sub


    ''' <summary>
    ''' Writes exactly one row per search: a no-match line, the single qualifying article, or
    ''' several qualifying articles combined with MendeleyArticle.Add. Searches are found as runs of
    ''' equal adjacent sSearchList values, so two identical adjacent input lines merge into one run.
    ''' Each run is handled when the next search begins, and the last run after the loop, so the
    ''' selection code appears twice and both copies must change together.
    ''' </summary>
    Private Sub SaveSumOfCorrectMatchingArticles(ByRef articleList() As MendeleyArticle, ByRef sSearchList() As String, ByRef iArticleListCount As Integer, _
                               ByRef sHeaderLineStart As String, ByRef fMinProbToSave As Double, ByRef sTargetFilename As String)

        Dim sCountryList(), sDisciplineList(), sSubdisciplineList(), sStatusList() As String
        Dim iCountryListLessPtr(), iCountryListMorePtr() As Integer
        Dim iCountryListCount As Integer
        Dim iDisciplineListLessPtr(), iDisciplineListMorePtr() As Integer
        Dim iDisciplineListCount As Integer
        Dim iSubdisciplineListLessPtr(), iSubdisciplineListMorePtr() As Integer
        Dim iSubdisciplineListCount As Integer
        Dim iStatusListLessPtr(), iStatusListMorePtr() As Integer
        Dim iStatusListCount As Integer
        Dim iCorrectMatches As Integer
        ' Holds the indexes of the current run's qualifying rows from position 1; sized to the row
        ' count so even a run covering every row fits.
        Dim iCorrectMatchPointer(iArticleListCount) As Integer
        Dim iKeepGoing, b As Integer

        Dim noMatch As New MendeleyArticle(Nothing)
        noMatch.igReaderCount = -1

        ' Tested before the Nothing check, so an empty result with no array returns quietly
        ' without a message.
        If iArticleListCount = 0 Then Exit Sub

        If articleList Is Nothing Then
            MsgBox("System error, no queries or no results! articleList Is Nothing!")
            Exit Sub
        End If

        MakeCountryListUSAfirst(articleList, iArticleListCount, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount)
        MakeDisciplineListComputingFirst(articleList, iArticleListCount, sDisciplineList, iDisciplineListLessPtr, iDisciplineListMorePtr, iDisciplineListCount)
        MakeSubdisciplineListComputingMiscFirst(articleList, iArticleListCount, sSubdisciplineList, iSubdisciplineListLessPtr, iSubdisciplineListMorePtr, iSubdisciplineListCount)
        MakeStatusListPhDFirst(articleList, iArticleListCount, sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount)

        Dim swOut As New System.IO.StreamWriter(sTargetFilename, True, System.Text.Encoding.UTF8) 'UTF8 keeps special characters (accents etc.)
        SaveHeader(sStatusList, iStatusListCount, sDisciplineList, iDisciplineListCount, sSubdisciplineList, iSubdisciplineListCount, sCountryList, iCountryListCount, sHeaderLineStart, swOut)

        Dim iSetStart As Integer = 1
        Dim iSetEnd As Integer = 0
        ' Starts at 2 because the first run begins at row 1; a run ends on the row before the
        ' first row whose search differs from the run's first row.
        For iKeepGoing = 2 To iArticleListCount '*** articleList(0) contains the query criteria
            If sSearchList(iSetStart) <> sSearchList(iKeepGoing) Then

                iSetEnd = iKeepGoing - 1

                'find correct matches
                iCorrectMatches = 0
                For b = iSetStart To iSetEnd
                    If articleList(b).fgCorrectSearchMatchProbability >= fMinProbToSave Then
                        iCorrectMatches += 1
                        ' Pointer slots are reused from run to run; only entries 1 to
                        ' iCorrectMatches belong to the current run.
                        iCorrectMatchPointer(iCorrectMatches) = b
                    End If
                Next b

                'save correct matches
                Select Case iCorrectMatches
                    Case 0
                        SaveArticle(noMatch, sSearchList(iSetStart), sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, sDisciplineList, iDisciplineListLessPtr, iDisciplineListMorePtr, iDisciplineListCount, sSubdisciplineList, iSubdisciplineListLessPtr, iSubdisciplineListMorePtr, iSubdisciplineListCount, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, swOut)
                    Case 1
                        SaveArticle(articleList(iCorrectMatchPointer(1)), sSearchList(iCorrectMatchPointer(1)), sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, sDisciplineList, iDisciplineListLessPtr, iDisciplineListMorePtr, iDisciplineListCount, sSubdisciplineList, iSubdisciplineListLessPtr, iSubdisciplineListMorePtr, iSubdisciplineListCount, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, swOut)
                    Case Else
                        ' The combined row is built by the MendeleyArticle constructor from the
                        ' first qualifying article, then Add is called with each of the others,
                        ' and the search text written is that of the first. Example: a run with
                        ' probabilities 0.9, 0.95 and 0.4 at threshold 0.85 has two qualifying
                        ' rows, so the first is combined with the second and the third is left
                        ' out.
                        Dim articleSum As New MendeleyArticle(articleList(iCorrectMatchPointer(1)))
                        For b = 2 To iCorrectMatches
                            articleSum.Add(articleList(iCorrectMatchPointer(b)))
                        Next b
                        SaveArticle(articleSum, sSearchList(iCorrectMatchPointer(1)), sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, sDisciplineList, iDisciplineListLessPtr, iDisciplineListMorePtr, iDisciplineListCount, sSubdisciplineList, iSubdisciplineListLessPtr, iSubdisciplineListMorePtr, iSubdisciplineListCount, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, swOut)
                End Select

                ' The current row opens the next run.
                iSetStart = iKeepGoing
            End If
        Next iKeepGoing

        'the last line of results
        iSetEnd = iArticleListCount
        ' Same selection as inside the loop, applied to the run that ends at the last row;
        ' iArticleListCount is at least 1 here, so one more row is always written.
        iCorrectMatches = 0
        For b = iSetStart To iSetEnd
            If articleList(b).fgCorrectSearchMatchProbability >= fMinProbToSave Then
                iCorrectMatches += 1
                iCorrectMatchPointer(iCorrectMatches) = b
            End If
        Next b
        Select Case iCorrectMatches
            Case 0
                SaveArticle(noMatch, sSearchList(iSetStart), sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, sDisciplineList, iDisciplineListLessPtr, iDisciplineListMorePtr, iDisciplineListCount, sSubdisciplineList, iSubdisciplineListLessPtr, iSubdisciplineListMorePtr, iSubdisciplineListCount, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, swOut)
            Case 1
                SaveArticle(articleList(iCorrectMatchPointer(1)), sSearchList(iCorrectMatchPointer(1)), sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, sDisciplineList, iDisciplineListLessPtr, iDisciplineListMorePtr, iDisciplineListCount, sSubdisciplineList, iSubdisciplineListLessPtr, iSubdisciplineListMorePtr, iSubdisciplineListCount, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, swOut)
            Case Else
                Dim articleSum As New MendeleyArticle(articleList(iCorrectMatchPointer(1)))
                For b = 2 To iCorrectMatches
                    articleSum.Add(articleList(iCorrectMatchPointer(b)))
                Next b
                SaveArticle(articleSum, sSearchList(iCorrectMatchPointer(1)), sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, sDisciplineList, iDisciplineListLessPtr, iDisciplineListMorePtr, iDisciplineListCount, sSubdisciplineList, iSubdisciplineListLessPtr, iSubdisciplineListMorePtr, iSubdisciplineListCount, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, swOut)
        End Select

        swOut.Close()

    End Sub


    ''' <summary>
    ''' Writes one row per run of equal search strings: the qualifying article with the most
    ''' readers, or a no-match line when no row reaches fMinProbToSave. Runs are split as in
    ''' SaveSumOfCorrectMatchingArticles, with the final run handled after the loop.
    ''' </summary>
    Private Sub SaveMostPopularCorrectMatchingArticle(ByRef articleList() As MendeleyArticle, ByRef sSearchList() As String, ByRef iArticleListCount As Integer, ByRef sHeaderLineStart As String, ByRef fMinProbToSave As Double, ByRef sTargetFilename As String)

        Dim sCountryList(), sDisciplineList(), sSubdisciplineList(), sStatusList() As String
        Dim iCountryListLessPtr(), iCountryListMorePtr() As Integer
        Dim iCountryListCount As Integer
        Dim iDisciplineListLessPtr(), iDisciplineListMorePtr() As Integer
        Dim iDisciplineListCount As Integer
        Dim iSubdisciplineListLessPtr(), iSubdisciplineListMorePtr() As Integer
        Dim iSubdisciplineListCount As Integer
        Dim iStatusListLessPtr(), iStatusListMorePtr() As Integer
        Dim iStatusListCount As Integer
        Dim p, iSetStart, iSetEnd As Integer
        Dim iKeepGoing As Integer

        Dim noMatch As New MendeleyArticle(Nothing)
        noMatch.igReaderCount = -1

        ' A count below one means nothing to write; a negative count is handled the same way as
        ' zero.
        If iArticleListCount < 1 Then Exit Sub

        MakeCountryListUSAfirst(articleList, iArticleListCount, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount)
        MakeDisciplineListComputingFirst(articleList, iArticleListCount, sDisciplineList, iDisciplineListLessPtr, iDisciplineListMorePtr, iDisciplineListCount)
        MakeSubdisciplineListComputingMiscFirst(articleList, iArticleListCount, sSubdisciplineList, iSubdisciplineListLessPtr, iSubdisciplineListMorePtr, iSubdisciplineListCount)
        MakeStatusListPhDFirst(articleList, iArticleListCount, sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount)

        Dim swOut As New System.IO.StreamWriter(sTargetFilename, True, System.Text.Encoding.UTF8) 'UTF8 = true to keep special characters (e.g. accented letters)
        SaveHeader(sStatusList, iStatusListCount, sDisciplineList, iDisciplineListCount, sSubdisciplineList, iSubdisciplineListCount, sCountryList, iCountryListCount, sHeaderLineStart, swOut)

        iSetStart = 1
        iSetEnd = 0
        For iKeepGoing = 2 To iArticleListCount '*** articleList(0) contains the query criteria
            If sSearchList(iSetStart) <> sSearchList(iKeepGoing) Then

                'find the last of this set, then 
                iSetEnd = iKeepGoing - 1

                'find correct match
                p = i_FindArticleWithMostReaders(articleList, iSetStart, iSetEnd, fMinProbToSave)

                'and save it
                If p > 0 Then
                    ' Found rows have index 1 or higher, so a positive p marks a match and the -1
                    ' sentinel falls through to the no-match branch.
                    SaveArticle(articleList(p), sSearchList(p), sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, sDisciplineList, iDisciplineListLessPtr, iDisciplineListMorePtr, iDisciplineListCount, sSubdisciplineList, iSubdisciplineListLessPtr, iSubdisciplineListMorePtr, iSubdisciplineListCount, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, swOut)
                Else
                    SaveArticle(noMatch, sSearchList(iSetStart), sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, sDisciplineList, iDisciplineListLessPtr, iDisciplineListMorePtr, iDisciplineListCount, sSubdisciplineList, iSubdisciplineListLessPtr, iSubdisciplineListMorePtr, iSubdisciplineListCount, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, swOut)
                End If

                ' The differing row opens the next run.
                iSetStart = iKeepGoing
            End If
        Next iKeepGoing

        ' Final run, from the last change of search to the last row, handled in the same way as
        ' the runs inside the loop.
        iSetEnd = iArticleListCount
        p = i_FindArticleWithMostReaders(articleList, iSetStart, iSetEnd, fMinProbToSave)
        If p > 0 Then
            SaveArticle(articleList(p), sSearchList(p), sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, sDisciplineList, iDisciplineListLessPtr, iDisciplineListMorePtr, iDisciplineListCount, sSubdisciplineList, iSubdisciplineListLessPtr, iSubdisciplineListMorePtr, iSubdisciplineListCount, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, swOut)
        Else
            SaveArticle(noMatch, sSearchList(iSetStart), sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, sDisciplineList, iDisciplineListLessPtr, iDisciplineListMorePtr, iDisciplineListCount, sSubdisciplineList, iSubdisciplineListLessPtr, iSubdisciplineListMorePtr, iSubdisciplineListCount, sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, swOut)
        End If

        swOut.Close()

    End Sub

    ''' <summary>
    ''' Scans rows iSetStart to iSetEnd and returns the index of the qualifying row with the highest
    ''' igReaderCount, or -1 when none qualifies. The comparison is strict, so among equal counts
    ''' the earliest row wins: readers 5, 12 and 12, all above the threshold, give the index of the
    ''' second row.
    ''' </summary>
    Private Function i_FindArticleWithMostReaders(ByRef articleList() As MendeleyArticle, ByVal iSetStart As Integer, ByVal iSetEnd As Integer, ByRef fMinProbToSave As Double) As Integer

        Dim b, readerMaxPtr As Integer

        readerMaxPtr = -1 'no match
        For b = iSetStart To iSetEnd
            If articleList(b).fgCorrectSearchMatchProbability >= fMinProbToSave Then
                ' The first qualifying row is taken without comparison through OrElse, so
                ' readerMaxPtr is never used as an index while it is still -1.
                If readerMaxPtr < 0 OrElse articleList(b).igReaderCount > articleList(readerMaxPtr).igReaderCount Then
                    readerMaxPtr = b
                End If
            End If
        Next b

        Return readerMaxPtr

    End Function

    ''' <summary>
    ''' Writes the single header line: the caller's input header, the fixed article columns, then
    ''' one column for each entry of each dynamic list. The dynamic columns come in the same order
    ''' in which SaveArticle writes the counts. The fixed part must stay in step with the field
    ''' order in SaveArticle.
    ''' </summary>
    Private Sub SaveHeader(ByRef sStatusList() As String, ByVal iStatusListCount As Integer, _
                            ByRef sDisciplineList() As String, ByVal iDisciplineListCount As Integer, _
                            ByRef sSubdisciplineList() As String, ByVal iSubdisciplineListCount As Integer, _
                            ByRef sCountryList() As String, ByVal iCountryListCount As Integer, _
                            ByRef sHeaderLineStart As String, ByRef swOut As System.IO.StreamWriter)

        Dim i As Integer
        Dim s As String
        ' sHeaderLineStart covers the columns of the input line and Search covers the query text,
        ' because each row's search key is the input line, a tab, and then the query.
        swOut.Write(sHeaderLineStart & vbTab _
                & "Search" & vbTab _
                & "MatchProb" & vbTab _
                & "Mendeley_ID" & vbTab _
                & "Title" & vbTab _
                & "Source" & vbTab _
                & "Year" & vbTab _
                & "MendeleyURL" & vbTab _
                & "Volume" & vbTab _
                & "Issue" & vbTab _
                & "Chapter" & vbTab _
                & "Pages" & vbTab _
                & "Keywords" & vbTab _
                & "DOI" & vbTab _
                & "ISSN" & vbTab _
                & "ISBN" & vbTab _
                & "Scopus" & vbTab _
                & "Authors" & vbTab _
                & "Readers" & vbTab _
                & "Groups" & vbTab _
                & "Type" & vbTab _
                & "Publisher" & vbTab _
                & "Month")
        ' Lists are read from index 1 to their count, matching the loops in SaveArticle; names are
        ' squeezed into single tokens by dropping spaces, brackets and full stops.
        For i = 1 To iStatusListCount
            'no full stops, brackets or spaces
            s = sStatusList(i)
            swOut.Write(vbTab & sStatusList(i).Replace(" ", "").Replace("(", "").Replace(")", "").Replace(".", ""))
        Next i
        For i = 1 To iDisciplineListCount
            'no full stops, brackets or spaces
            swOut.Write(vbTab & sDisciplineList(i).Replace(" ", "").Replace("(", "").Replace(")", "").Replace(".", ""))
        Next i
        For i = 1 To iSubdisciplineListCount
            'no full stops, brackets or spaces
            swOut.Write(vbTab & sSubdisciplineList(i).Replace(" ", "").Replace("(", "").Replace(")", "").Replace(".", "").Replace(" / ", "Or"))
        Next i
        For i = 1 To iCountryListCount
            'no full stops, brackets or spaces
            swOut.Write(vbTab & sCountryList(i).Replace(" ", "").Replace("(", "").Replace(")", "").Replace(".", ""))
        Next i
        ' Ends the header line; every later row must add exactly as many tab-separated fields.
        swOut.WriteLine()

    End Sub

    ''' <summary>
    ''' Writes one row: the search key, the match probability to three decimals, the fixed
    ''' bibliographic fields in header order, and then four blocks of reader counts. Each block uses
    ''' a zeroed array, filled by looking up each of the article's category names in the shared
    ''' list. Categories that the article lacks are therefore written as 0, and the columns line up
    ''' with the header.
    ''' </summary>
    Private Sub SaveArticle(ByRef article As MendeleyArticle, ByRef sSearch As String, ByRef sStatusList() As String, ByRef iStatusListLessPtr() As Integer, ByRef iStatusListMorePtr() As Integer, ByVal iStatusListCount As Integer, _
                            ByRef sDisciplineList() As String, ByRef iDisciplineListLessPtr() As Integer, ByRef iDisciplineListMorePtr() As Integer, ByVal iDisciplineListCount As Integer, _
                            ByRef sSubdisciplineList() As String, ByRef iSubdisciplineListLessPtr() As Integer, ByRef iSubdisciplineListMorePtr() As Integer, ByVal iSubdisciplineListCount As Integer, _
                            ByRef sCountryList() As String, ByRef iCountryListLessPtr() As Integer, ByRef iCountryListMorePtr() As Integer, ByVal iCountryListCount As Integer, _
                            ByRef swOut As System.IO.StreamWriter)

        Dim i As Integer
        ' Arrays are created anew for each row, so counts never carry over from the previous
        ' article; VB starts them at zero.
        Dim iCountryList(iCountryListCount + 1) As Integer
        Dim iDisciplineList(iDisciplineListCount + 1) As Integer
        Dim iSubdisciplineList(iSubdisciplineListCount + 1) As Integer
        Dim iStatusList(iStatusListCount + 1) As Integer

        ' For the no-match placeholder the fields come from its default state, with Readers
        ' showing -1.
        swOut.Write(sSearch _
                & vbTab & Format$(article.fgCorrectSearchMatchProbability, "0.000") _
                & vbTab & article.sgID _
                & vbTab & article.sgTitle _
                & vbTab & article.sgSource _
                & vbTab & article.igYear _
                & vbTab & article.sgLink _
                & vbTab & article.sgVolume _
                & vbTab & article.sgIssue _
                & vbTab & article.sgChapter _
                & vbTab & article.sgPages _
                & vbTab & article.sgKeywords _
                & vbTab & article.sgDoi _
                & vbTab & article.sgIssn _
                & vbTab & article.sgIsbn _
                & vbTab & article.sgScopus _
                & vbTab & article.sgAuthors _
                & vbTab & article.igReaderCount _
                & vbTab & article.igGroupCount _
                & vbTab & article.sgType _
                & vbTab & article.sgPublisher _
                & vbTab & article.sgMonth)


        For i = 1 To article.igReaderCountByAcademicStatusCount
            ' The position returned for each status name selects the column to fill; because the
            ' lists were built from every article beforehand, each name that an article reports
            ' was already entered.
            iStatusList(i_GetTriePositionForString(article.sgReaderCountByAcademicStatus(i), sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, False)) = article.igReaderCountByAcademicStatus(i)
        Next i
        ' Writes every status column, including seeded ones that no article mentions, so the row
        ' width depends only on the lists.
        For i = 1 To iStatusListCount
            swOut.Write(vbTab & iStatusList(i))
        Next i

        ' Same lookup and write for disciplines, then subdisciplines and countries, following the
        ' header's order of status, discipline, subdiscipline, country.
        For i = 1 To article.igReaderCountByDisciplineCount
            iDisciplineList(i_GetTriePositionForString(article.sgReaderCountByDiscipline(i), sDisciplineList, iDisciplineListLessPtr, iDisciplineListMorePtr, iDisciplineListCount, False)) = article.igReaderCountByDiscipline(i)
        Next i
        For i = 1 To iDisciplineListCount
            swOut.Write(vbTab & iDisciplineList(i))
        Next i

        For i = 1 To article.igReaderCountBySubDisciplineCount
            iSubdisciplineList(i_GetTriePositionForString(article.sgReaderCountBySubDiscipline(i), sSubdisciplineList, iSubdisciplineListLessPtr, iSubdisciplineListMorePtr, iSubdisciplineListCount, False)) = article.igReaderCountBySubDiscipline(i)
        Next i
        For i = 1 To iSubdisciplineListCount
            swOut.Write(vbTab & iSubdisciplineList(i))
        Next i

        For i = 1 To article.igReaderCountByCountryCount
            iCountryList(i_GetTriePositionForString(article.sgReaderCountByCountry(i), sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, False)) = article.igReaderCountByCountry(i)
        Next i
        For i = 1 To iCountryListCount
            swOut.Write(vbTab & iCountryList(i))
        Next i

        swOut.WriteLine()

    End Sub

    ''' <summary>
    ''' Builds the country column list for the whole result set. The output arrays are reallocated,
    ''' and United States is entered before anything from the articles, so it is present even when
    ''' no article lists it. Then each country name reported by rows 1 to iArticleListCount is
    ''' entered. The count is passed by reference and updated by each i_GetTriePositionForString
    ''' call.
    ''' </summary>
    Private Sub MakeCountryListUSAfirst(ByRef ArticleList() As MendeleyArticle, ByRef iArticleListCount As Integer, ByRef sCountryList() As String, ByRef iCountryListLessPtr() As Integer, ByRef iCountryListMorePtr() As Integer, ByRef iCountryListCount As Integer)
        'make a list of countries, one by one, adding them as we go
        Dim iArticlePtr, iCountryPtr, iCountryListMaxArraySize As Integer

        iCountryListMaxArraySize = 100
        ReDim sCountryList(iCountryListMaxArraySize)
        ReDim iCountryListLessPtr(iCountryListMaxArraySize)
        ReDim iCountryListMorePtr(iCountryListMaxArraySize)
        iCountryListCount = 0

        i_GetTriePositionForString("United States", sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, False)

        For iArticlePtr = 1 To iArticleListCount
            For iCountryPtr = 1 To ArticleList(iArticlePtr).igReaderCountByCountryCount
                ' Capacity is checked before every entry and doubled when full, so the three
                ' parallel arrays always have room for one more name and keep the same length.
                ' Example: with 100 countries stored, the next check grows all three arrays to
                ' 200.
                If iCountryListCount = iCountryListMaxArraySize Then
                    iCountryListMaxArraySize *= 2
                    ReDim Preserve sCountryList(iCountryListMaxArraySize)
                    ReDim Preserve iCountryListLessPtr(iCountryListMaxArraySize)
                    ReDim Preserve iCountryListMorePtr(iCountryListMaxArraySize)
                End If

                'store the country name
                i_GetTriePositionForString(ArticleList(iArticlePtr).sgReaderCountByCountry(iCountryPtr), sCountryList, iCountryListLessPtr, iCountryListMorePtr, iCountryListCount, False)
            Next iCountryPtr
        Next iArticlePtr

    End Sub

    ''' <summary>
    ''' Same construction for disciplines, seeded with Computer Science and starting with room for
    ''' 1000 names instead of 100.
    ''' </summary>
    Private Sub MakeDisciplineListComputingFirst(ByRef ArticleList() As MendeleyArticle, ByRef iArticleListCount As Integer, ByRef sDisciplineList() As String, ByRef iDisciplineListLessPtr() As Integer, ByRef iDisciplineListMorePtr() As Integer, ByRef iDisciplineListCount As Integer)
        'make a list of disciplines, one by one, adding them as we go
        Dim iArticlePtr, iDisciplinePtr, iDisciplineListMaxArraySize As Integer

        iDisciplineListMaxArraySize = 1000
        ReDim sDisciplineList(iDisciplineListMaxArraySize)
        ReDim iDisciplineListLessPtr(iDisciplineListMaxArraySize)
        ReDim iDisciplineListMorePtr(iDisciplineListMaxArraySize)
        iDisciplineListCount = 0

        i_GetTriePositionForString("Computer Science", sDisciplineList, iDisciplineListLessPtr, iDisciplineListMorePtr, iDisciplineListCount, False)

        For iArticlePtr = 1 To iArticleListCount
            For iDisciplinePtr = 1 To ArticleList(iArticlePtr).igReaderCountByDisciplineCount
                If iDisciplineListCount = iDisciplineListMaxArraySize Then
                    iDisciplineListMaxArraySize *= 2
                    ReDim Preserve sDisciplineList(iDisciplineListMaxArraySize)
                    ReDim Preserve iDisciplineListLessPtr(iDisciplineListMaxArraySize)
                    ReDim Preserve iDisciplineListMorePtr(iDisciplineListMaxArraySize)
                End If

                'store the Discipline name
                i_GetTriePositionForString(ArticleList(iArticlePtr).sgReaderCountByDiscipline(iDisciplinePtr), sDisciplineList, iDisciplineListLessPtr, iDisciplineListMorePtr, iDisciplineListCount, False)
            Next iDisciplinePtr
        Next iArticlePtr

    End Sub

    ''' <summary>
    ''' Same construction for subdisciplines, seeded with a label that joins discipline and
    ''' subdiscipline with an underscore, the form these names take in the list.
    ''' </summary>
    Private Sub MakeSubdisciplineListComputingMiscFirst(ByRef ArticleList() As MendeleyArticle, ByRef iArticleListCount As Integer, ByRef sSubdisciplineList() As String, ByRef iSubdisciplineListLessPtr() As Integer, ByRef iSubdisciplineListMorePtr() As Integer, ByRef iSubdisciplineListCount As Integer)
        'make a list of sub disciplines, one by one, adding them as we go
        Dim iArticlePtr, iSubdisciplinePtr, iSubdisciplineListMaxArraySize As Integer

        iSubdisciplineListMaxArraySize = 100
        ReDim sSubdisciplineList(iSubdisciplineListMaxArraySize)
        ReDim iSubdisciplineListLessPtr(iSubdisciplineListMaxArraySize)
        ReDim iSubdisciplineListMorePtr(iSubdisciplineListMaxArraySize)
        iSubdisciplineListCount = 0

        i_GetTriePositionForString("Computer Science_Computer Science", sSubdisciplineList, iSubdisciplineListLessPtr, iSubdisciplineListMorePtr, iSubdisciplineListCount, False)

        For iArticlePtr = 1 To iArticleListCount
            For iSubdisciplinePtr = 1 To ArticleList(iArticlePtr).igReaderCountBySubDisciplineCount
                If iSubdisciplineListCount = iSubdisciplineListMaxArraySize Then
                    iSubdisciplineListMaxArraySize *= 2
                    ReDim Preserve sSubdisciplineList(iSubdisciplineListMaxArraySize)
                    ReDim Preserve iSubdisciplineListLessPtr(iSubdisciplineListMaxArraySize)
                    ReDim Preserve iSubdisciplineListMorePtr(iSubdisciplineListMaxArraySize)
                End If

                'store the Subdiscipline name
                i_GetTriePositionForString(ArticleList(iArticlePtr).sgReaderCountBySubDiscipline(iSubdisciplinePtr), sSubdisciplineList, iSubdisciplineListLessPtr, iSubdisciplineListMorePtr, iSubdisciplineListCount, False)
            Next iSubdisciplinePtr
        Next iArticlePtr

    End Sub

    ''' <summary>
    ''' Same construction for academic statuses, but seeded with twelve labels so their columns
    ''' exist even when no article reports them. The labels are entered exactly as written, double
    ''' space after Student included.
    ''' </summary>
    Private Sub MakeStatusListPhDFirst(ByRef ArticleList() As MendeleyArticle, ByRef iArticleListCount As Integer, ByRef sStatusList() As String, ByRef iStatusListLessPtr() As Integer, ByRef iStatusListMorePtr() As Integer, ByRef iStatusListCount As Integer)
        'make a list of Status, one by one, adding them as we go
        Dim iArticlePtr, iStatusPtr, iStatusListMaxArraySize As Integer

        iStatusListMaxArraySize = 100
        ReDim sStatusList(iStatusListMaxArraySize)
        ReDim iStatusListLessPtr(iStatusListMaxArraySize)
        ReDim iStatusListMorePtr(iStatusListMaxArraySize)
        iStatusListCount = 0

        'catalog API status labels
        i_GetTriePositionForString("Student  > Ph. D. Student", sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, False)
        i_GetTriePositionForString("Student  > Doctoral Student", sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, False)
        i_GetTriePositionForString("Student  > Postgraduate", sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, False)
        i_GetTriePositionForString("Student  > Master", sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, False)
        i_GetTriePositionForString("Student  > Bachelor", sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, False)
        i_GetTriePositionForString("Professor", sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, False)
        i_GetTriePositionForString("Professor > Associate Professor", sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, False)
        i_GetTriePositionForString("Lecturer > Senior Lecturer", sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, False)
        i_GetTriePositionForString("Lecturer", sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, False)
        i_GetTriePositionForString("Researcher", sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, False)
        i_GetTriePositionForString("Librarian", sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, False)
        i_GetTriePositionForString("Other", sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, False)

        For iArticlePtr = 1 To iArticleListCount
            For iStatusPtr = 1 To ArticleList(iArticlePtr).igReaderCountByAcademicStatusCount
                If iStatusListCount = iStatusListMaxArraySize Then
                    iStatusListMaxArraySize *= 2
                    ReDim Preserve sStatusList(iStatusListMaxArraySize)
                    ReDim Preserve iStatusListLessPtr(iStatusListMaxArraySize)
                    ReDim Preserve iStatusListMorePtr(iStatusListMaxArraySize)
                End If

                'store the Status name
                i_GetTriePositionForString(ArticleList(iArticlePtr).sgReaderCountByAcademicStatus(iStatusPtr), sStatusList, iStatusListLessPtr, iStatusListMorePtr, iStatusListCount, False)
            Next iStatusPtr
        Next iArticlePtr


    End Sub

    ''' <summary>
    ''' Runs every Mendeley request needed for one input line and appends the parsed records to
    ''' articleList and sArticleListSearch. It makes a catalog search when a query, title or author
    ''' is available, or when the source is to be included, and pages up to iMaxResults. It then
    ''' adds catalog records reached through a DOI or ISBN and through a PubMed id. All responses
    ''' are joined into one string before extraction, and iMatches receives the number of rows
    ''' added. iArticleListMax carries the array capacity between calls and must start at 0.
    ''' </summary>
    Private Sub SearchCatalog(ByRef sSearchMarker As String, _
                        ByRef sQuery As String, ByRef sTitle As String, ByRef sAuthors As String, ByVal iMinYear As Integer, ByVal iMaxYear As Integer, ByVal bInPress As Boolean, _
                        ByVal sDoi As String, ByVal sScopus As String, ByVal sPubMed As String, ByRef sSource As String, _
                        ByVal bIsPoP As Boolean, ByVal bDoiIsISBN As Boolean, ByVal bIncludeSourceInQueryParameters As Boolean, _
                        ByRef sOpenAccess As String, ByRef sView As String, ByVal iMaxResults As Integer, _
                        ByRef articleList() As MendeleyArticle, ByRef sArticleListSearch() As String, _
                        ByRef iArticleListCount As Integer, ByRef iArticleListMax As Integer, ByRef iMatches As Integer, ByRef iMatchesCount As Integer)

        Dim sURL As String = sgMendeleySearchCatalogURLStart
        Dim s, sJson, sJsonBit, sNextPageLink As String
        Dim c1, c2, p1 As Integer
        Dim bAlreadyHaveParameters As Boolean = False
        Dim bInclSourceInQueryParameters As Boolean = False
        Dim sTitleOriginal, sMetadataJson, sCatalogID As String

        ' Half-second pause before each input line's requests.
        ResponsiveSleep(500)

        ' A capacity of 0 means the arrays are not allocated yet; 1000 slots are reserved in both
        ' parallel arrays, and later growth happens in i_ExtractArticlesFromJsonList.
        If iArticleListMax = 0 Then
            iArticleListMax = 1000
            ReDim Preserve sArticleListSearch(iArticleListMax)
            ReDim Preserve articleList(iArticleListMax)
        End If
        ' The original title is kept so page progress can be shown in front of it.
        sTitleOriginal = frmgSearchForm.Text

        ' Page size p1 is iMaxResults limited to 1 to 100; zero, negative or larger values give
        ' 100. Example: 250 gives p1 = 100, with further pages fetched below, while 30 gives a
        ' single page of 30.
        If iMaxResults > 100 Or iMaxResults < 1 Then
            p1 = 100
        Else
            p1 = iMaxResults
        End If

        'journals in Mendeley each come with an extra ellipsis in the title, which you wouldn't expect,
        'given the PoP is usually complete.
        'It's not there for books or conference proceedings
        If bIsPoP Then
            ' Trim removes ellipsis characters only from the ends of the strings, not from inside
            ' them.
            If sAuthors IsNot Nothing AndAlso sAuthors <> "" AndAlso sAuthors.IndexOf("…") >= 0 Then sAuthors = sAuthors.Trim("…")
            If sSource IsNot Nothing AndAlso sSource <> "" AndAlso sSource.IndexOf("…") >= 0 Then sSource = sSource.Trim("…")
        End If

        'title, authors, Keywords and Abstract are analysed by fulltext search (as is "query"). Example:
        '   query=Merging"+"Text+and+Audio-Video+Metadata+for+EPG+Services
        If sQuery <> "" Then
            ' A supplied query wins: title and author parameters are then not sent, only the
            ' fulltext query.
            sURL &= "query=" & zPARSEURL.s_URLEncode(sQuery.Trim)
            bAlreadyHaveParameters = True
        Else 'query includes title + author
            If sTitle <> "" Then
                If Not bAlreadyHaveParameters Then
                    sURL &= "title=" & zPARSEURL.s_URLEncode(sTitle.Trim)
                    bAlreadyHaveParameters = True
                Else
                    sURL &= "&title=" & zPARSEURL.s_URLEncode(sTitle.Trim)
                End If
            End If

            ' Only the first author is sent, taken by s_FirstAuthor up to the first bar.
            If sAuthors <> "" Then
                If Not bAlreadyHaveParameters Then
                    'only the first author is used
                    sURL &= "author=" & zPARSEURL.s_URLEncode(s_FirstAuthor(sAuthors.Trim))
                    bAlreadyHaveParameters = True
                Else
                    sURL &= "&author=" & zPARSEURL.s_URLEncode(s_FirstAuthor(sAuthors.Trim))
                End If
            End If
        End If
        ' Removes the URL-encoded form of backslash-escaped curly quote codes that can appear in
        ' the input text.
        If sURL.IndexOf("%5Cu2018") > 0 Then sURL = sURL.Replace("%5Cu2018", "")
        If sURL.IndexOf("%5Cu2019") Then sURL = sURL.Replace("%5Cu2019", "")
        ' The catalog search is enabled whenever a query, title or author was added; with only DOI
        ' or PubMed ids it is skipped unless the source option below turns it on.
        If bAlreadyHaveParameters Then bInclSourceInQueryParameters = True

        'year MUST come after "query"! Example:
        '	&min_year=2011
        If bInPress Then
            ' In-press items are searched from the current year onwards, and the year arguments
            ' are ignored in that case.
            If Not bAlreadyHaveParameters Then
                sURL &= "min_year=" & Now.Year
                bAlreadyHaveParameters = True
            Else
                sURL &= "&min_year=" & Now.Year
            End If
        Else
            ' SearchForPublications passes the same year as minimum and maximum, giving a
            ' single-year filter; a year of 0 or -1 adds no filter.
            If iMinYear > 0 Then
                If Not bAlreadyHaveParameters Then
                    sURL &= "min_year=" & iMinYear
                    bAlreadyHaveParameters = True
                Else
                    sURL &= "&min_year=" & iMinYear
                End If
            End If
            If iMaxYear > 0 Then
                If Not bAlreadyHaveParameters Then
                    sURL &= "max_year=" & iMaxYear
                    bAlreadyHaveParameters = True
                Else
                    sURL &= "&max_year=" & iMaxYear
                End If
            End If
        End If

        'Source is the source paper (journal) title. Exact match, is not analysed by fulltext search (but is a parameter). Example:
        '	&source=American+Medical+Informatics+Association+Annual+Symposium+proceedings
        If bIncludeSourceInQueryParameters AndAlso sSource <> "" Then
            ' Including the source also enables the catalog search, so a line with only a source
            ' is still searched when this option is set.
            bInclSourceInQueryParameters = True
            If Not bAlreadyHaveParameters Then
                sURL &= "source=" & zPARSEURL.s_URLEncode(sSource.Trim)
                bAlreadyHaveParameters = True
            Else
                sURL &= "&source=" & zPARSEURL.s_URLEncode(sSource.Trim)
            End If
        End If

        'limit is the number of articles to return. Must be an integer between 0 and 100. Default = 20.
        '       &limit=1
        If Not bAlreadyHaveParameters Then
            ' A limit is always sent, so the first page holds at most p1 records.
            sURL &= "limit=" & p1
            bAlreadyHaveParameters = True
        Else
            sURL &= "&limit=" & p1
        End If

        'open_access shows only open access (free full-text) articles if set to true. Must be true or false. Default = false.
        'e.g. &open_access=true
        If sOpenAccess <> "" Then
            If Not bAlreadyHaveParameters Then
                sURL &= "open_access=" & sOpenAccess.Trim
                bAlreadyHaveParameters = True
            Else
                sURL &= "&open_access=" & sOpenAccess.Trim
            End If
        End If

        'view shows different amounts of data depending on the value. Possible values are: stats, bib, client, all. Default = stats.
        'Example:
        '	&view=all
        If sView <> "" Then
            If Not bAlreadyHaveParameters Then
                sURL &= "view=" & sView.Trim
                bAlreadyHaveParameters = True
            Else
                sURL &= "&view=" & sView.Trim
            End If
        End If

        ' Collects the JSON of all pages and lookups for this line; records are later split by
        ' content, so plain concatenation is enough.
        Dim sb As New Text.StringBuilder(10000)

        If bInclSourceInQueryParameters Then
            'cleanup any bracketed text
            If sURL.IndexOf("{") >= 0 AndAlso sURL.IndexOf("}") >= 0 Then sURL = s_StripOutBracketedText(sURL, "{", "}")

            ' The first page also sets sNextPageLink and the total match count iMatchesCount from
            ' the response headers.
            s = s_DownloadMendeleyResultsPage(sURL, sNextPageLink, iMatchesCount)
            sb.Append(s)
            If ResultsFilesProcessing.bgVerbose Then SaveTextToFileIfPossible(sURL & vbCrLf & s & vbCrLf, "E:\MendJson.txt", True)

            ' Paging starts only when the caller wants more than one page (iMaxResults above p1,
            ' or 0 or less for no limit), the server reports more matches than p1, and a next link
            ' exists. Example with p1 = 100 and 250 matches: with no limit, pages two and three
            ' are fetched, since the loop test passes at 100 and 200 and stops at 300. With
            ' iMaxResults = 150 only page two is fetched, so up to 200 records arrive, and none
            ' are cut off here.
            If (iMaxResults <= 0 Or iMaxResults > p1) AndAlso iMatchesCount > p1 AndAlso sNextPageLink <> "" Then
                'get all data if more results than p1 available
                Dim iPageCounter As Integer
                iPageCounter = 1
                ' The same variable is passed as URL and as next-link output; the download reads
                ' the page before overwriting the variable with the following link, so a retry
                ' inside the download still uses the original URL.
                Do While (iPageCounter * p1 < iMaxResults Or iMaxResults <= 0) And iPageCounter * p1 < iMatchesCount And sNextPageLink <> ""
                    'display p1 to indicate page number x pagesize: total estimated pages
                    s = s_DownloadMendeleyResultsPage(sNextPageLink, sNextPageLink, iMatchesCount)
                    frmgSearchForm.Text = iPageCounter * p1 & "/" & iMatchesCount & " (" & Format$(iPageCounter * p1 / iMatchesCount, "0.0%") & ") matches. " & sTitleOriginal
                    Application.DoEvents()

                    If ResultsFilesProcessing.bgVerbose Then SaveTextToFileIfPossible(sNextPageLink & vbCrLf & s & vbCrLf, "E:\MendJson.txt", True)

                    ' A response of 10 characters or fewer is taken as the end of the results and
                    ' stops paging.
                    If s <> "" AndAlso s.Length > 10 Then sb.Append(s) Else Exit Do
                    iPageCounter += 1
                Loop
            End If
        End If

        ' DOIs of 5 characters or fewer are ignored; spaces are removed because the metadata
        ' endpoint needs the exact identifier.
        If sDoi <> "" AndAlso sDoi.Length > 5 Then
            If sDoi.IndexOf(" ") >= 0 Then sDoi = sDoi.Replace(" ", "")
            'The DOI parameter value must be exact and can contain the special characters "-", ".", "/" and "_"
            'Examples:
            '   metadata?doi=10.1093/nar/gkl1087
            'OR, for ISBNs
            '   metadata?isbn=0-14-044603-0
            If bDoiIsISBN Then
                ' With bDoiIsISBN the column holds an ISBN: an isbn: prefix at the start, in any
                ' case, is dropped and all hyphens are removed, so isbn:0-14-044603-0 becomes
                ' 0140446030.
                If sDoi.ToLower.IndexOf("isbn:") = 0 Then sDoi = sDoi.Substring(5)
                If sDoi.IndexOf("-") >= 0 Then sDoi = sDoi.Replace("-", "")
                sURL = sgMendeleyMetadataURLStart & "isbn=" & zPARSEURL.s_URLEncode(sDoi)
            Else
                ' A doi: prefix is stripped, in any case, but only when it is at the very start.
                If sDoi.ToLower.IndexOf("doi:") = 0 Then sDoi = sDoi.Substring(4)
                sURL = sgMendeleyMetadataURLStart & "doi=" & zPARSEURL.s_URLEncode(sDoi)
            End If
            sMetadataJson = s_DownloadMendeleyResultsPage(sURL, sNextPageLink, iMatchesCount)
            If ResultsFilesProcessing.bgVerbose Then SaveTextToFileIfPossible(sURL & vbCrLf & sMetadataJson & vbCrLf, "E:\MendJson.txt", True)
            ' Each catalog_id in the metadata response names a catalog record that is then fetched
            ' in full.
            c1 = sMetadataJson.IndexOf("""catalog_id"":")
            ' Without any catalog_id, a response longer than 6 characters is kept as it is, so a
            ' found record without catalog entries still reaches the extraction step.
            If c1 < 0 AndAlso sMetadataJson.Length > 6 Then
                'v2.08: can happen if {"status":"found","counts":{"readers":0}}
                sb.Append(sMetadataJson)
            End If
            ' Each pass takes the text from one catalog_id key to the next, or almost to the end,
            ' reads the quoted id value and fetches that record with view=all. The search resumes
            ' 10 characters past the current key, inside the key itself, so the next key found is
            ' always a later one.
            While c1 > 0
                c2 = sMetadataJson.IndexOf("""catalog_id"":", c1 + 10)
                If c2 < 0 Then c2 = sMetadataJson.Length - 1
                sJsonBit = sMetadataJson.Substring(c1, c2 - c1)
                ' The id is the text between the opening quote after the key and the next quote.
                sCatalogID = WoSandScopus.s_ExtractTextBetweenTwoStrings(sJsonBit, """catalog_id"":""", """")
                If sCatalogID <> "" Then
                    sURL = sgMendeleyCatalogURLStart & zPARSEURL.s_URLEncode(sCatalogID) & "?view=all"
                    s = s_DownloadMendeleyResultsPage(sURL, sNextPageLink, iMatchesCount)
                    If ResultsFilesProcessing.bgVerbose Then SaveTextToFileIfPossible(sNextPageLink & vbCrLf & s & vbCrLf, "E:\MendJson.txt", True)
                    If s <> "" AndAlso s.Length > 10 Then sb.Append(s)
                End If
                c1 = sMetadataJson.IndexOf("""catalog_id"":", c1 + 10)
            End While

        End If
        ' PubMed ids take the same metadata-then-catalog route as DOIs; ids of 5 characters or
        ' fewer are ignored, and a response without catalog_id adds nothing.
        If sPubMed <> "" AndAlso sPubMed.Length > 5 Then
            If sPubMed.IndexOf(" ") >= 0 Then sPubMed = sPubMed.Replace(" ", "")
            'Example:
            '   metadata?pmid=11304928
            sURL = sgMendeleyMetadataURLStart & "pmid=" & zPARSEURL.s_URLEncode(sPubMed)
            sMetadataJson = s_DownloadMendeleyResultsPage(sURL, sNextPageLink, iMatchesCount)

            c1 = sMetadataJson.IndexOf("""catalog_id"":")
            While c1 > 0
                c2 = sMetadataJson.IndexOf("""catalog_id"":", c1 + 10)
                If c2 < 0 Then c2 = sMetadataJson.Length - 1
                sJsonBit = sMetadataJson.Substring(c1, c2 - c1)
                sCatalogID = WoSandScopus.s_ExtractTextBetweenTwoStrings(sJsonBit, """catalog_id"":""", """")
                If sCatalogID <> "" Then
                    sURL = sgMendeleyCatalogURLStart & zPARSEURL.s_URLEncode(sCatalogID) & "?view=all"
                    s = s_DownloadMendeleyResultsPage(sURL, sNextPageLink, iMatchesCount)
                    If s <> "" AndAlso s.Length > 10 Then sb.Append(s)
                End If
                c1 = sMetadataJson.IndexOf("""catalog_id"":", c1 + 10)
            End While

        End If

        ' Building one string from a very large result set can fail for lack of memory; the line
        ' is then abandoned, iMatches keeps its old value and no rows are added.
        Try
            sJson = sb.ToString
        Catch ex As Exception
            MsgBox("Sorry - not enough memory to process all articles found. Please try again with a lower maximum number of articles per query than " & iMaxResults & vbCrLf & ex.Message)
            Exit Sub
        End Try

        ' All search arguments are passed on so each record's match probability is computed
        ' against this line's own criteria.
        iMatches = i_ExtractArticlesFromJsonList(sJson, sSearchMarker, sQuery, sTitle, sAuthors, iMinYear, iMaxYear, sDoi, sScopus, sPubMed, sSource, _
                                         articleList, sArticleListSearch, iArticleListCount, iArticleListMax)

    End Sub

    ''' <summary>
    ''' Returns the text before the first bar of a bar-separated author list, or the whole text when
    ''' there is no bar. The result is empty when the list is empty, is Nothing, or starts with a
    ''' bar. Example: Alpha A|Beta B gives Alpha A.
    ''' </summary>
    Private Function s_FirstAuthor(ByRef sAuthorList As String) As String
        'don't analyse later authors
        If sAuthorList Is Nothing OrElse sAuthorList = "" Then Return ""
        Dim p As Integer
        Dim s As String
        p = sAuthorList.IndexOf("|")
        If p > 0 Then
            s = sAuthorList.Substring(0, p)
        ElseIf p = 0 Then
            s = ""
        Else
            s = sAuthorList
        End If
        Return s
    End Function

    ''' <summary>
    ''' Splits the joined JSON at each {"title": marker, turns each piece into a MendeleyArticle
    ''' with ProcessCatalogJson, tags it with the search key and its match probability, and appends
    ''' it after the rows already stored. The return value is the number of rows kept for this
    ''' search once duplicates are dropped. A search whose JSON contains no id text is still
    ''' recorded as one placeholder row, although 0 is returned.
    ''' </summary>
    Private Function i_ExtractArticlesFromJsonList(ByRef sJson As String, ByRef sSearchMarker As String, ByRef sQuery As String, ByRef sTitle As String, ByRef sAuthors As String, ByVal iMinYear As Integer, ByVal iMaxYear As Integer, ByVal sDoi As String, ByVal sScopus As String, ByVal sPubMed As String, ByRef sSource As String, _
                        ByRef articleList() As MendeleyArticle, ByRef sArticleListSearch() As String, _
                        ByRef iArticleListCount As Integer, ByRef iArticleListMax As Integer) As Integer

        'there are lots of open and closing brackets and double quotes, so it's tricky to break the string apart
        'the best approach seems to be grouping by fixed strings, because these always come in the same order
        'each article starts with {"title":


        Dim c1, c2, iArticlesInJsonList, iArticlesInJsonListcounter, iListStartArticlesCount As Integer

        If ResultsFilesProcessing.bgVerbose Then SaveTextToNextFreeNumberedFilename(sJson, "C:\Downloads1\MendeleyJson")

        ' Rows before this index belong to earlier searches and are left out of the duplicate
        ' check.
        iListStartArticlesCount = iArticleListCount

        'count matches as a guide to memory needed
        iArticlesInJsonList = i_CountMatchingStringsInString(sJson, "id")

        ' The count of the text id serves as an estimate of the number of records; it sizes the
        ' arrays and caps the loop below. Growth is checked once per call, with two spare rows.
        ' Example: with a capacity of 1000, 990 rows stored and an estimate of 50, the total of
        ' 1042 exceeds 1000, so the capacity becomes 2050.
        If iArticlesInJsonList + 2 + iArticleListCount > iArticleListMax Then
            'double iArticleListMax and resize arrays accordingly
            iArticleListMax = 2 * iArticleListMax + iArticlesInJsonList
            ReDim Preserve articleList(iArticleListMax)
            ReDim Preserve sArticleListSearch(iArticleListMax)
        End If

        ' No id in the JSON means nothing was found; the placeholder keeps the search in every
        ' report, and its reader count of -1 marks it as empty.
        If iArticlesInJsonList < 1 Then
            'at least record the search, with no article records, to justify a lack of coverage analysis
            iArticleListCount += 1
            articleList(iArticleListCount) = New MendeleyArticle(Nothing)
            sArticleListSearch(iArticleListCount) = sSearchMarker & vbTab & sQuery
            articleList(iArticleListCount).igReaderCount = -1
            Return 0
        End If

        iArticlesInJsonListcounter = 0
        ' If id occurs but no record starts with {"title":, the loop never runs and the search
        ' gets no row at all.
        c1 = sJson.IndexOf("{""title"":")
        ' Each piece runs from one marker to the next; after the last marker c1 is set to the
        ' final index, which bounds the last piece and also ends the loop through the length test.
        While c1 >= 0 AndAlso iArticlesInJsonListcounter <= iArticlesInJsonList AndAlso c1 < sJson.Length - 1
            c2 = c1
            ' The search resumes 8 characters on, inside the current marker, so the same marker is
            ' not found again.
            c1 = sJson.IndexOf("{""title"":", c2 + 8)
            If c1 < 0 Then c1 = sJson.Length - 1
            iArticleListCount += 1
            iArticlesInJsonListcounter += 1
            articleList(iArticleListCount) = New MendeleyArticle(Nothing)
            articleList(iArticleListCount).ProcessCatalogJson(sJson.Substring(c2, c1 - c2))
            sArticleListSearch(iArticleListCount) = sSearchMarker & vbTab & sQuery
            ' The probability is computed against this line's query, title, authors, years and
            ' identifiers; the reports compare it with their threshold.
            articleList(iArticleListCount).CalculateSearchMatchProbability(sQuery, sTitle, sAuthors, iMinYear, iMaxYear, sDoi, sScopus, sPubMed, sSource)

            'does this article already exist for this search? If so delete it!
            Dim p1 As Integer
            ' Only rows added for this search are compared. A new row whose non-empty ID equals an
            ' earlier one is dropped by lowering the count, so the next record overwrites its
            ' slot. Rows with an empty ID are never treated as duplicates.
            For p1 = iListStartArticlesCount + 1 To iArticleListCount - 1
                If articleList(iArticleListCount).sgID = articleList(p1).sgID AndAlso articleList(p1).sgID <> "" Then
                    iArticleListCount = iArticleListCount - 1
                    Exit For
                End If
            Next p1

        End While

        ' Net number of rows added by this call.
        Return iArticleListCount - iListStartArticlesCount

    End Function

    ''' <summary>
    ''' Parses catalog JSON read from a fixed local file instead of the web, splitting it at each
    ''' {"id" marker rather than at {"title":. Every record is then saved with SaveAllArticles as a
    ''' table for study.
    ''' </summary>
    Public Sub test(ByRef sSearchMarker As String, ByRef sQuery As String, ByRef sTitle As String, ByRef sAuthor As String, ByVal iMinYear As Integer, ByVal iMaxYear As Integer, ByRef sSource As String, ByRef sOpenAccess As String, ByRef sView As String, ByVal iMaxResults As Integer, ByRef articleList() As MendeleyArticle, ByRef sArticleListSearch() As String, ByRef iArticleListCount As Integer, ByRef iArticleListMax As Integer)

        Dim sURL As String = "https://api.mendeley.com:443/search/catalog?"
        Dim bAlreadyHaveParameters As Boolean = False
        Dim c1, iArticlesInJsonList, iArticlesInJsonListcounter, c3 As Integer
        Dim sJson As String
        Dim sr As System.IO.StreamReader


        '***********************************************
        'SUPERSEDED - now use fulltext search option
        'supported parameters: title, author, arxiv, pubmed, doi, issn, isbn, ids, mds, min_year, max_year, source, open_access, limit, view, order.
        '***********************************************

        If iMaxResults > 100 Then iMaxResults = 100
        ' In this routine the query text is sent as the arxiv parameter.
        If sQuery <> "" Then
            sURL = sURL & "arxiv=" & sQuery.Trim
            bAlreadyHaveParameters = True
        End If


        'title
        If sTitle <> "" Then
            If Not bAlreadyHaveParameters Then
                sURL &= "title=" & zPARSEURL.s_URLEncode(sTitle.Trim)
                bAlreadyHaveParameters = True
            Else
                sURL &= "&title=" & zPARSEURL.s_URLEncode(sTitle.Trim)
            End If
        End If

        'authors
        If sAuthor <> "" Then
            If Not bAlreadyHaveParameters Then
                sURL &= "author=" & zPARSEURL.s_URLEncode(sAuthor.Trim)
                bAlreadyHaveParameters = True
            Else
                sURL &= "&authors=" & zPARSEURL.s_URLEncode(sAuthor.Trim)
            End If
        End If

        'numeric minimum year, if the year is known and >0
        If iMinYear > 0 Then
            If Not bAlreadyHaveParameters Then
                sURL &= "min_year=" & iMinYear
                bAlreadyHaveParameters = True
            Else
                sURL &= "&min_year=" & iMinYear
            End If
        End If
        'numeric maximum year, if the year is known and >0
        If iMaxYear > 0 Then
            If Not bAlreadyHaveParameters Then
                sURL &= "max_year=" & iMaxYear
                bAlreadyHaveParameters = True
            Else
                sURL &= "&max_year=" & iMaxYear
            End If
        End If

        If sSource <> "" Then
            If Not bAlreadyHaveParameters Then
                sURL &= "source=" & zPARSEURL.s_URLEncode(sSource.Trim)
                bAlreadyHaveParameters = True
            Else
                sURL &= "&source=" & zPARSEURL.s_URLEncode(sSource.Trim)
            End If
        End If

        If iMaxResults > 0 Then
            If Not bAlreadyHaveParameters Then
                sURL = sURL & "limit=" & iMaxResults
                bAlreadyHaveParameters = True
            Else
                sURL = sURL & "&limit=" & iMaxResults
            End If
        End If

        If sOpenAccess <> "" Then
            If Not bAlreadyHaveParameters Then
                sURL = sURL & "open_access=" & sOpenAccess.Trim
                bAlreadyHaveParameters = True
            Else
                sURL = sURL & "&open_access=" & sOpenAccess.Trim
            End If
        End If
        If sView <> "" Then
            If Not bAlreadyHaveParameters Then
                sURL = sURL & "view=" & sView.Trim
                bAlreadyHaveParameters = True
            Else
                sURL = sURL & "&view=" & sView.Trim
            End If
        End If

        sr = New System.IO.StreamReader("F:\mendjsonsch.txt")
        sJson = sr.ReadToEnd
        sr.Close()

        'the JSON should include a title for each article
        iArticlesInJsonList = i_CountMatchingStringsInString(sJson, "id")
        ' A file without any id text leaves the arrays and count untouched.
        If iArticlesInJsonList < 1 Then Exit Sub

        ' Same growth rule as in i_ExtractArticlesFromJsonList, but without the two spare rows.
        If iArticlesInJsonList + iArticleListCount > iArticleListMax Then
            'double iArticleListMax and resize arrays accordingly
            iArticleListMax = 2 * iArticleListMax + iArticlesInJsonList
            ReDim Preserve articleList(iArticleListMax)
            ReDim Preserve sArticleListSearch(iArticleListMax)
        End If

        iArticlesInJsonListcounter = 0
        c1 = sJson.IndexOf("{""id""")
        ' Records are split at {"id" and the search resumes 4 characters on, inside the marker; no
        ' match probability is computed here.
        While c1 >= 0 AndAlso iArticlesInJsonListcounter <= iArticlesInJsonList AndAlso c1 < sJson.Length - 1
            c3 = c1
            c1 = sJson.IndexOf("{""id""", c3 + 4)
            If c1 < 0 Then c1 = sJson.Length - 1
            iArticleListCount += 1
            iArticlesInJsonListcounter += 1
            articleList(iArticleListCount) = New MendeleyArticle(Nothing)
            articleList(iArticleListCount).ProcessCatalogJson(sJson.Substring(c3, c1 - c3))
            sArticleListSearch(iArticleListCount) = sSearchMarker
        End While

        'save corrected json file for study
        Dim s1(iArticleListCount) As String
        ' s1 holds one empty search key per row and the header prefix is empty, so the table
        ' carries only the fixed and dynamic columns.
        SaveAllArticles(articleList, s1, iArticleListCount, "", "F:\mendjsonsch_table.txt")


    End Sub


    ''' <summary>
    ''' Fetches one URL with the bearer token and returns the body, or an empty string once it gives
    ''' up. On success it reads the next-page URL from the Link header into sNextPageLink and the
    ''' Mendeley-Count header into iMendeleyCount. Failures are told apart by the HTTP status code
    ''' in the exception message. Some show a dialog and return, some end the whole program, and the
    ''' rest are retried after pauses.
    ''' </summary>
    Private Function s_DownloadMendeleyResultsPage(ByRef sURL As String, ByRef sNextPageLink As String, ByRef iMendeleyCount As Integer) As String
        'downloads one page of results; the Link header gives the next page and Mendeley-Count the total number of matches

        Oauth2AuthoriseOrReauthoriseIfNecessary()

        ' These are Static so the user's choices last for the whole run. While iShow404ErrorDialog
        ' is 6 the 404 dialog appears; answering No sets it to 7 and hides it. Setting
        ' iShowRepeatedFailureDialog to 2 hides the repeated-failure dialog.
        Static iShowRepeatedFailureDialog As Integer = 7
        Static iShow404ErrorDialog As Integer = 6

        Dim header, sAll As String
        Dim newWebClient As New System.Net.WebClient
        Dim startPos As Integer = 0
        Dim endPos As Integer = 0
        Dim i2 As Integer = 0
        Dim needToAuth As Boolean = False
        Dim bGotPage As Boolean
        Dim sr As IO.Stream
        Dim tr As IO.StreamReader

        Dim sKeepOpening As String = ". Continue? Click cancel to exit and lose all unsaved data."
        ' Set only on the first call in the instance's lifetime, since the comparison with Nothing
        ' matches the default date.
        If dgEndOfRequestHour = Nothing Then dgEndOfRequestHour = Now.AddHours(1)

        Do
            Try
                ' A short pause and DoEvents keep the form responsive between attempts.
                System.Threading.Thread.Sleep(10)
                Application.DoEvents()

                ' Set on every attempt, so a token renewed by the 401 handling below is used by
                ' the retry.
                newWebClient.Headers("Authorization") = "Bearer " & access_token

                sr = newWebClient.OpenRead(sURL)
                tr = New StreamReader(sr)
                sAll = tr.ReadToEnd()
                sr.Close()

                Try
                    header = newWebClient.ResponseHeaders("Link")
                    If header IsNot Nothing AndAlso header <> "" Then
                        startPos = header.IndexOf("https://")
                        endPos = header.LastIndexOf(">; rel=""next""")
                        If startPos >= 0 And endPos > startPos Then
                            sNextPageLink = header.Substring(startPos, endPos - startPos)
                        Else
                            sNextPageLink = ""
                        End If
                        'Mendeley-Count: 151749
                        header = newWebClient.ResponseHeaders("Mendeley-Count")
                        ' iMendeleyCount changes only when this header is present, so otherwise it
                        ' keeps the caller's previous value.
                        If header IsNot Nothing AndAlso header <> "" Then
                            iMendeleyCount = Val(header)
                        End If
                    Else
                        sNextPageLink = ""
                    End If
                Catch ex As Exception
                    ' Header problems never fail the download; they only stop paging.
                    sNextPageLink = ""
                End Try

                bGotPage = True

                Return sAll

            Catch ex As Exception
                If sr IsNot Nothing Then sr.Close()
                ' Each status is recognised by looking for its number anywhere in the exception
                ' message. For 400, OK returns an empty page and Cancel ends the program at once
                ' through End.
                If ex.Message.IndexOf("400") >= 0 Then
                    Dim result1 As Integer = MsgBox(sURL & vbCrLf & newWebClient.Headers("Authorization") & vbCrLf & ex.Message & vbCrLf & "Bad Request – The request you sent to the server is invalid. (Malformed URL?)" & sKeepOpening, MsgBoxStyle.OkCancel)
                    If result1 = MsgBoxResult.Cancel Then End
                    Return ""
                End If
                ' For 401, Yes keeps the token and No clears it and logs in again. Both then fall
                ' through to the general retry path below, which pauses a minute and tries again
                ' with whatever token is now set.
                If ex.Message.IndexOf("401") >= 0 Then
                    Dim result1 As Integer = MsgBox(sURL & vbCrLf & newWebClient.Headers("Authorization") & vbCrLf & ex.Message & vbCrLf & "Unauthorized – perhaps your API key is wrong or the query is wrong." & vbCrLf & "Ignore this message? (No to get a new key, Cancel to give up)" & sKeepOpening, MsgBoxStyle.YesNoCancel, Format$(Now, "General date"))
                    If result1 = MsgBoxResult.No Then
                        access_token = ""
                        Oauth2AuthoriseOrReauthoriseIfNecessary()
                    ElseIf result1 = MsgBoxResult.Cancel Then
                        End
                    End If
                End If
                ' For 403 there is no retry: the token is shown in a box for copying and an empty
                ' page is returned.
                If ex.Message.IndexOf("403") >= 0 Then
                    Dim result1 As Integer = MsgBox(sURL & vbCrLf & newWebClient.Headers("Authorization") & vbCrLf & ex.Message & vbCrLf & "Forbidden – Access to the resource is not allowed" & sKeepOpening, MsgBoxStyle.OkCancel)
                    If result1 = MsgBoxResult.Cancel Then
                        End
                    Else
                        InputBox("Bearer token for you to copy if you want (this box does nothing)", , access_token)
                        Return ""
                    End If
                End If
                'this one can happen sporadically, if data is not always present
                If ex.Message.IndexOf("404") >= 0 Then
                    ' Metadata lookups may have no record, so a 404 there returns an empty result
                    ' without any dialog.
                    If sURL.IndexOf("metadata?") >= 0 Then
                        Return ""
                    End If
                    ' While the dialog is on, Yes returns an empty page. No turns the dialog off,
                    ' and that 404 and every later one fall through to the retry path. A lasting
                    ' 404 then costs three one-minute pauses before the empty result.
                    If iShow404ErrorDialog = 6 Then
                        Dim result1 As Integer = MsgBox(sURL & vbCrLf & newWebClient.Headers("Authorization") & vbCrLf & ex.Message & vbCrLf & "Not Found – The resource you were requesting cannot be found." & vbCrLf & vbCrLf & "Show this dialog box again?" & vbCrLf & "Yes: Continue, showing this dialog box" & vbCrLf & "No: Continue, hiding this dialog box" & vbCrLf & "Cancel: Give up and close program", MsgBoxStyle.YesNoCancel, "Mendeley 404 error")
                        If result1 = MsgBoxResult.Yes Then
                            Return ""
                        ElseIf result1 = MsgBoxResult.No Then
                            iShow404ErrorDialog = 7
                        ElseIf result1 = MsgBoxResult.Cancel Then
                            End
                        End If
                    End If
                End If
                ' 405, 406 and 503 each give an OK/Cancel dialog: OK returns an empty page without
                ' retrying, and Cancel ends the program.
                If ex.Message.IndexOf("405") >= 0 Then
                    Dim result1 As Integer = MsgBox(sURL & vbCrLf & newWebClient.Headers("Authorization") & vbCrLf & ex.Message & vbCrLf & "Method Not Allowed – The HTTP method (GET/POST/PUT/PATCH/DELETE) is not valid for this resource" & sKeepOpening, MsgBoxStyle.OkCancel)
                    If result1 = MsgBoxResult.Cancel Then
                        End
                    Else
                        Return ""
                    End If
                End If
                If ex.Message.IndexOf("406") >= 0 Then
                    Dim result1 As Integer = MsgBox(sURL & vbCrLf & newWebClient.Headers("Authorization") & vbCrLf & ex.Message & vbCrLf & "Not Acceptable – The media type in the Accept header is not valid for this resource" & sKeepOpening, MsgBoxStyle.OkCancel)
                    If result1 = MsgBoxResult.Cancel Then
                        End
                    Else
                        Return ""
                    End If
                End If
                ' For a 500, the first failure in this call waits ten minutes and later ones show
                ' a message; either way the general retry path then adds its one-minute pause.
                If ex.Message.IndexOf("500") >= 0 Then
                    If i2 < 1 Then
                        'wait 10 minutes for the mendeley system to fix itself
                        ResponsiveSleep(10 * 60 * 1000)
                    Else
                        MsgBox(sURL & vbCrLf & newWebClient.Headers("Authorization") & vbCrLf & ex.Message & vbCrLf & "Internal Server Error – We had a problem with our server. Try again later." & vbCrLf & vbCrLf & "Possibly a temporary error or a problem with this specific URL or article.", , Format$(Now, "General date"))
                    End If
                End If
                If ex.Message.IndexOf("503") >= 0 Then
                    Dim result1 As Integer = MsgBox(sURL & vbCrLf & newWebClient.Headers("Authorization") & vbCrLf & ex.Message & vbCrLf & "Service Unavailable – We’re temporarially offline for maintanance. Please try again later" & sKeepOpening, MsgBoxStyle.OkCancel)
                    If result1 = MsgBoxResult.Cancel Then
                        End
                    Else
                        Return ""
                    End If
                End If
                ' A 429 blocks the thread for an hour and does not raise i2, so rate-limit
                ' responses are retried without limit, an hour apart. The title is set and
                ' DoEvents called first, so the waiting message is drawn before the thread blocks.
                If ex.Message.IndexOf("(429)") > 0 Then

                    frmgSearchForm.Text = "429: Too many requests - restart at " & Format$(Now.AddHours(1), "General date") & frmgSearchForm.Text
                    Application.DoEvents()

                    System.Threading.Thread.Sleep(60 * 60 * 1000)
                    Application.DoEvents()
                Else
                    ' Other failures are retried after a one-minute pause, and i2 counts them.
                    ' Once i2 passes 2 the loop below ends and an empty string is returned.
                    ' Example: three failures in a row give three pauses, then the empty result.
                    If i2 < 3 Then
                        ResponsiveSleep(60000)
                        Application.DoEvents()
                    Else
                        If iShowRepeatedFailureDialog <> 2 Then

                            'mainly for 500: Internal Server Error – We had a problem with our server. Try again later.
                            Dim result1 As Integer = MsgBox("Despite 2 x 1 min pauses, failed to get results from URL" & vbCrLf & sURL & vbCrLf & ex.Message & vbCrLf & "Give up collecting all Mendeley data and discard all data? Click cancel to avoid seeing this message again, or No to continue with the next URL.", MsgBoxStyle.YesNoCancel)
                            If result1 = MsgBoxResult.Yes Then
                                End
                            ElseIf result1 = MsgBoxResult.Cancel Then
                                iShowRepeatedFailureDialog = 2
                            End If
                        End If
                    End If
                    i2 += 1
                End If
            End Try
            ' Leaving the loop here is the only way out besides a Return or End.
            If i2 > 2 Then
                Debug.Print(sURL)
                Exit Do
            End If
        Loop

        Return ""

    End Function


    ''' <summary>
    ''' Loops until access_token is non-empty. With no token it runs the interactive login, and with
    ''' an expired one it asks for a refresh and resets the expiry. If the token is still empty, the
    ''' user can retry the same step, force a new login, or end the program.
    ''' </summary>
    Private Sub Oauth2AuthoriseOrReauthoriseIfNecessary()
        Do
            If access_token Is Nothing OrElse access_token = "" Then
                'If not already authorised
                Oauth2Authorise()
            ElseIf Now >= dgTokenExpires Then
                'If token is old, renew it automatically
                RefreshMendeleyCredentials(refresh_token, access_token, token_type, expires_in, refresh_token)
                ' The refresh token passed in is also the output variable, so a response carrying
                ' a new refresh token replaces it for next time. Example: expires_in of 3600 sets
                ' the expiry 3599 seconds from now.
                dgTokenExpires = Now.AddSeconds(Val(expires_in) - 1) '1 sec contingency for timing
            End If
            If access_token IsNot Nothing AndAlso access_token <> "" Then Exit Do
            Select Case MsgBox("Failed to get permission to access Mendeley- try again?" & vbCrLf _
                               & "* Yes to try again with the same key (if there was a temporary problem - try this first)" & vbCrLf _
                               & "* No to try again with a new key and logging in again (if there was a key problem - try this second)" & vbCrLf _
                               & "* Cancel to give up if there is a permanent problem, such as with the file - do this last. Information will be lost if you give up, sorry.", MsgBoxStyle.YesNoCancel)
                ' Cancel ends the program at once through End, so results not yet written are
                ' lost.
                Case MsgBoxResult.Cancel
                    End
                Case MsgBoxResult.No
                    Oauth2Authorise()
                Case MsgBoxResult.Yes
                    'try again
            End Select
        Loop

    End Sub

    ''' <summary>
    ''' The user copies the redirect URL by hand, and the authorisation code is taken from it; the
    ''' tokens and the expiry are then stored in the shared fields.
    ''' </summary>
    Private Sub Oauth2Authorise()

        'get an authorisation code from the user's login, then exchange it for access and refresh tokens
        '   expires_in: the time in seconds until the access token expires
        '   refresh_token: used to get new access tokens when they expire

        Dim sPingCheck, iPingCheck, sAuthorisationURL, sAuthorisationResponseURL, sAuthorisationGrant As String
        Dim p2 As Integer

        ' These lookups never stop the login; on failure sPingCheck holds an explanatory text
        ' instead of an address.
        Try 'to check for connection before starting
            sPingCheck = Dns.GetHostName()
            iPingCheck = Dns.GetHostEntry(sPingCheck).AddressList(0).ToString
            sPingCheck = FileDownload.s_GetIPv4Address()
        Catch ex As Exception
            sPingCheck = "[Connection error or no internet connection?]"
        End Try

        Dim reviewer As String = ""
        If sPingCheck.IndexOf("203.0.113.164") >= 0 Then reviewer = "Reviewer server"
        If sPingCheck.IndexOf("203.0.113.223") >= 0 Then reviewer = "Reviewer workstation"
        If sPingCheck.IndexOf("203.0.113.127") >= 0 Then reviewer = "Reviewer workstation"


        ' Authorisation-code request with scope all; after sign-in the browser is sent to the
        ' redirect address with the code in its query string.
        sAuthorisationURL = "https://api-oauth2.mendeley.com/oauth/authorize?client_id=" & sgOAuth2ClientID2 & "&redirect_uri=" & sgRedirectURI2 & "&response_type=code&scope=all"

        MsgBox("Please log in to Mendeley/Elsevier to gain permission to search Mendeley." & vbCrLf & "(1) click OK" & vbCrLf & "(2) sign in to Mendeley/Elsevier in the web page that will appear" & vbCrLf & "(3) copy (control-C the ***URL*** of the webpage that Mendeley/Elsevier takes you to, and " & vbCrLf & "(4) return to this application and enter this URL." & vbCrLf & "Your account information will not be accessed or saved by PelneRel - this step just gives it permission to search Mendeley automatically.", vbOKOnly, reviewer)
        Try
            ' Opens the URL in the default browser; if that fails, the URL is shown in an input
            ' box for copying.
            Process.Start(sAuthorisationURL)
        Catch ex As Exception
            InputBox("Unable to open link " & sAuthorisationURL & vbCrLf & _
                     "Please copy and paste the URL below into your browser. PelneRel will NOT access or modify your account.", "", sAuthorisationURL)
        End Try
        sAuthorisationResponseURL = InputBox("Copy and paste here the full URL of the page that Mendeley has just directed you to, after logging in to authorise it.", "", "").Trim
        ' The code is the text after the last equals sign, that is, the last query value of the
        ' pasted URL; for example, ...?code=abc gives abc. Pasting a bare code also works, because
        ' without an equals sign the whole text is used.
        p2 = sAuthorisationResponseURL.LastIndexOf("=")
        If p2 > 0 Then
            sAuthorisationGrant = sAuthorisationResponseURL.Substring(p2 + 1)
        Else
            sAuthorisationGrant = sAuthorisationResponseURL
        End If

        ' The token fields are left unchanged when the exchange fails, and the expiry is then
        ' computed from whatever expires_in already holds.
        GetMendeleyCredentials(sAuthorisationGrant, access_token, token_type, expires_in, refresh_token) 'sets global Mendeley parameters using authorisation code
        dgTokenExpires = Now.AddSeconds(Val(expires_in) - 1) '1 sec contingency for timing

    End Sub

    ''' <summary>
    ''' Exchanges an authorisation code for tokens with a form-encoded POST to the token endpoint
    ''' and passes the response to GetMendeleyCredentialsFromJson, which writes the ByRef token
    ''' arguments. On any failure a message box is shown and the arguments keep their values.
    ''' </summary>
    Private Sub GetMendeleyCredentials(ByRef sAuthorisationGrant As String, ByRef sAccess_token As String, ByRef sToken_type As String, ByRef sExpires_in As String, ByRef sRefresh_token As String)
        'gets data from RESPONSE to request:
        'https://api-oauth2.mendeley.com/oauth/token   grant_type=authorization_code&code=CODE&redirect_uri=REDIRECT_URI&client_id=YOUR_CLIENT_ID&client_secret=YOUR_CLIENT_SECRET
        Dim wc As HttpWebRequest = CType(WebRequest.Create("https://api-oauth2.mendeley.com/oauth/token"), HttpWebRequest)
        wc.Method = "POST"
        wc.ContentType = "application/x-www-form-urlencoded"

        Dim requestBodyJson As String
        ' The body is form-encoded key=value pairs joined with ampersands, matching the content
        ' type set above; the values are inserted without URL encoding.
        requestBodyJson = "grant_type=authorization_code" & "&code=" + sAuthorisationGrant + "&redirect_uri=" + sgRedirectURI2 + "&client_id=" + sgOAuth2ClientID2 + "&client_secret=" + sgOAuth2ConsumerSecret2
        Dim enc As New Text.ASCIIEncoding()
        Dim dataByte As Byte() = enc.GetBytes(requestBodyJson)
        ' ContentLength has to be set before the request stream is opened; it is the byte count of
        ' the ASCII body.
        wc.ContentLength = dataByte.Length
        Try

            Dim postReqStream As Stream = wc.GetRequestStream
            postReqStream.Write(dataByte, 0, dataByte.Length)
            Dim hwrsp As WebResponse = wc.GetResponse()
            Dim stmResponse As Stream = hwrsp.GetResponseStream()
            Dim enc0 As System.Text.Encoding = System.Text.Encoding.GetEncoding("utf-8")
            ' Pipes the stream to a higher level stream reader with the required encoding format. 
            Dim reader As New StreamReader(stmResponse, enc0)
            Dim sResponse As String = ""
            sResponse = reader.ReadToEnd()

            reader.Close()
            hwrsp.Close()
            GetMendeleyCredentialsFromJson(sResponse, sAccess_token, sToken_type, sExpires_in, sRefresh_token)
        Catch ex As Exception
            Dim sHeaders As String
            Dim i, i3 As Integer
            ' Collects the request headers for the failure message.
            With wc.Headers
                For i = 0 To .AllKeys.GetUpperBound(0)
                    sHeaders &= vbCrLf & .AllKeys(i)
                    For i3 = 0 To .GetValues(i).GetUpperBound(0)
                        sHeaders &= " " & .GetValues(i)(i3)
                    Next i3
                Next i
            End With
            ' The restricted build shows only the error text; otherwise the headers and the
            ' request body, client credentials included, are shown too.
            If ResultsFilesProcessing.bgRestrictedVersion Then
                MsgBox("FAIL - Not able to GetMendeleyCredentials: " & ex.Message)
            Else
                MsgBox("FAIL - Not able to GetMendeleyCredentials: " & ex.Message & sHeaders & vbCrLf & requestBodyJson)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Picks four values out of the token response by plain text search. Each start offset is the
    ''' length of the key with its quotes and colon: 16 for access_token, 14 for token_type and 17
    ''' for refresh_token, each including the value's opening quote. The offset is 13 for
    ''' expires_in, whose value is unquoted. A missing key leaves the matching argument unchanged.
    ''' </summary>
    Private Sub GetMendeleyCredentialsFromJson(ByRef sJson As String, ByRef sAccess_token As String, ByRef sToken_type As String, ByRef sExpires_in As String, ByRef sRefresh_token As String)
        'gets the Access and Refresh tokens from the response to a "https://api-oauth2.mendeley.com/oauth/token" request
        'response is like:
        '{"access_token":"...","token_type":"bearer","expires_in":3600,"refresh_token":"..."}
        Dim i, i2 As Integer

        'get the access token
        i = sJson.IndexOf("""access_token"":""")
        If i >= 0 Then
            i += 16
            i2 = sJson.IndexOf("""", i + 1)
            If i2 > 0 Then
                sAccess_token = sJson.Substring(i, i2 - i)
            End If
        End If

        'get the token type
        i = sJson.IndexOf("""token_type"":""")
        If i >= 0 Then
            i += 14
            i2 = sJson.IndexOf("""", i + 1)
            If i2 > 0 Then
                sToken_type = sJson.Substring(i, i2 - i)
            End If
        End If

        'get the expiry time in seconds
        i = sJson.IndexOf("""expires_in"":")
        ' The expiry is read up to the next comma, so it is captured only when another field
        ' follows it, as in the sample above, where it gives 3600.
        If i >= 0 Then
            i += 13
            i2 = sJson.IndexOf(",", i + 1)
            If i2 > 0 Then
                sExpires_in = sJson.Substring(i, i2 - i)
            End If
        End If

        'get the refresh token
        i = sJson.IndexOf("""refresh_token"":""")
        If i >= 0 Then
            i += 17
            i2 = sJson.IndexOf("""", i + 1)
            If i2 > 0 Then
                sRefresh_token = sJson.Substring(i, i2 - i)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same POST as GetMendeleyCredentials but with the refresh_token grant; the earlier refresh
    ''' token is sent, and the response updates each of the four token arguments it contains.
    ''' </summary>
    Private Sub RefreshMendeleyCredentials(ByRef sPreviousRefreshToken As String, ByRef sAccess_token As String, ByRef sToken_type As String, ByRef sExpires_in As String, ByRef sRefresh_token As String)
        'gets data from RESPONSE to request:
        'https://api-oauth2.mendeley.com/oauth/token   
        'grant_type=refresh_token&refresh_token=REFRESH_TOKEN&redirect_uri=REDIRECT_URI&client_id=YOUR_CLIENT_ID&client_secret=YOUR_CLIENT_SECRET
        Dim wc As System.Net.HttpWebRequest = CType(WebRequest.Create("https://api-oauth2.mendeley.com/oauth/token"), System.Net.HttpWebRequest)
        wc.Method = "POST"
        wc.ContentType = "application/x-www-form-urlencoded"

        Dim requestBodyJson As String
        requestBodyJson = "grant_type=refresh_token" & "&refresh_token=" + sPreviousRefreshToken + "&redirect_uri=" + sgRedirectURI2 + "&client_id=" + sgOAuth2ClientID2 + "&client_secret=" + sgOAuth2ConsumerSecret2
        Dim enc As New Text.ASCIIEncoding()
        Dim dataByte As Byte() = enc.GetBytes(requestBodyJson)
        wc.ContentLength = dataByte.Length
        Try

            Dim postReqStream As IO.Stream = wc.GetRequestStream
            postReqStream.Write(dataByte, 0, dataByte.Length)
            Dim hwrsp As WebResponse = wc.GetResponse()
            Dim stmResponse As Stream = hwrsp.GetResponseStream()
            Dim enc0 As System.Text.Encoding = System.Text.Encoding.GetEncoding("utf-8")
            ' Pipes the stream to a higher level stream reader with the required encoding format. 
            Dim reader As New StreamReader(stmResponse, enc0)
            Dim sResponse As String = ""
            sResponse = reader.ReadToEnd()

            reader.Close()
            hwrsp.Close()
            GetMendeleyCredentialsFromJson(sResponse, sAccess_token, sToken_type, sExpires_in, sRefresh_token)

        Catch ex As Exception
            Dim sHeaders As String
            Dim i, i3 As Integer
            With wc.Headers
                For i = 0 To .AllKeys.GetUpperBound(0)
                    sHeaders &= vbCrLf & .AllKeys(i)
                    For i3 = 0 To .GetValues(i).GetUpperBound(0)
                        sHeaders &= " " & .GetValues(i)(i3)
                    Next i3
                Next i
            End With
            If ResultsFilesProcessing.bgRestrictedVersion Then
                MsgBox("FAIL - Not able to RefreshMendeleyCredentials: " & ex.Message)
            Else
                MsgBox("FAIL - Not able to RefreshMendeleyCredentials: " & ex.Message & sHeaders & vbCrLf & requestBodyJson)
            End If
        End Try

    End Sub

    Public Sub New(ByRef frmForm As Search)
        'need to get the Search form to put up results to assuage the user
        frmgSearchForm = frmForm
    End Sub

    ''' <summary>
    ''' Main entry point: processes the input file line by line and appends one results line per
    ''' non-blank line to the results file. At the end it writes the four article reports. Column
    ''' arguments are 1-based, with 0 meaning that the column is absent.
    ''' </summary>
    Public Sub SearchForPublications(ByVal sInputFile As String, _
                ByVal bHeaderLine As Boolean, _
                ByVal bBuildQueriesToSubmit As Boolean, _
                ByVal iMaxResultsPerQuery As Integer, _
                ByVal iQueryCol As Integer, _
                ByVal iTitleCol As Integer, _
                ByVal iAuthorCol As Integer, _
                ByVal iYearCol As Integer, _
                ByVal iSourceCol As Integer, _
                ByVal iDoiCol As Integer, _
                ByVal iScopusCol As Integer, _
                ByVal iPubMedCol As Integer, _
                ByVal bIsPoP As Boolean, _
                ByVal bDoiIsISBN As Boolean, _
                ByVal iMinTitleWordsToRunQuery As Integer, _
                ByVal bMendeleyIncludeSourceInQuery As Boolean, _
                ByVal sOutputPubsFoundFile As String, _
                ByVal sOutputSearchResultsFile As String, _
                ByVal bTitleInQuotes As Boolean, _
                ByVal bUseAuthorLastNameOnly As Boolean, _
                ByVal iMaxAuthors As Integer)

        ' Logging in first means all login dialogs come before any file is opened.
        Oauth2AuthoriseOrReauthoriseIfNecessary() 'sets global Mendeley parameters if not already set

        Dim sr As StreamReader
        Dim sw As StreamWriter
        Dim sLine As String
        Dim terms() As String
        Dim sQuery As String
        Dim iLineCounter As Integer
        Dim mystart As Date
        Dim iModelProcessingMaxCountlimit As Integer
        Dim sHeaderLine As String

        Dim sTitle, sAuthor, sSource, sDoi As String
        Dim sScopus, sPubMed As String
        Dim bInPress As Boolean
        Dim iYear As Integer
        Dim iArticleTotalCount As Integer
        Dim articleList() As MendeleyArticle
        Dim sArticleListSearch() As String
        Dim i1, iMatches, iMatchesCount As Integer

        ' Converting to 0-based turns an unused column 0 into -1, which every field lookup below
        ' rejects with its >= 0 test.
        iQueryCol -= 1
        iTitleCol -= 1
        iAuthorCol -= 1
        iYearCol -= 1
        iSourceCol -= 1
        iDoiCol -= 1
        iScopusCol -= 1
        iPubMedCol -= 1

        ' Total line count, used only for the progress percentage and the time estimate in the
        ' form title.
        iModelProcessingMaxCountlimit = i_CountLinesInFile(sInputFile, False)
        Application.DoEvents()

        sr = New StreamReader(sInputFile)

        'just a general check on the time to be taken
        mystart = Now()
        ' Appends to the results file; its header is three fixed names followed directly by the
        ' input file's header line when there is one.
        sw = New StreamWriter(sOutputSearchResultsFile, True, System.Text.Encoding.UTF8)
        sw.Write("HitCount" & vbTab & "MaxHits" & vbTab & "Source")

        sLine = sr.ReadLine
        ' A header line is copied to the results file and kept for the article reports; without
        ' one sHeaderLine stays Nothing, which VB joins as an empty string in SaveHeader.
        If sLine IsNot Nothing AndAlso bHeaderLine Then
            sw.WriteLine(sLine)
            sHeaderLine = sLine
            sLine = sr.ReadLine
        Else
            sw.WriteLine()
        End If

        While sLine IsNot Nothing
            iLineCounter += 1

            ' Blank lines are skipped, but iLineCounter still counts them, so progress stays in
            ' step with the file.
            If sLine <> "" Then 'v2.22 make count of blank lines obvious

                frmgSearchForm.Text = iLineCounter & " / " & iModelProcessingMaxCountlimit & ": " & Format$(iLineCounter / iModelProcessingMaxCountlimit, "0.0%") & ". Mendeley article records got: " & iArticleTotalCount & ". " & s_TimeLeftHrs(mystart, Now, iLineCounter, iModelProcessingMaxCountlimit)
                Application.DoEvents()

                terms = sLine.Split(vbTab)

                'obtain the fields required for this search
                If iTitleCol >= 0 AndAlso iTitleCol <= UBound(terms) Then sTitle = terms(iTitleCol) Else sTitle = ""
                If iAuthorCol >= 0 AndAlso iAuthorCol <= UBound(terms) Then sAuthor = terms(iAuthorCol) Else sAuthor = ""
                bInPress = False
                iYear = -1
                ' A year cell containing press, in any case, marks the item as in press. Otherwise
                ' the year is read with WoSandScopus.s_GetYearOrScopusYear and Val. A year that
                ' stays at -1 or comes out as 0 adds no year filter.
                If iYearCol >= 0 AndAlso iYearCol <= UBound(terms) AndAlso terms(iYearCol) <> "" Then
                    'may be "In Press"
                    If terms(iYearCol).ToLower.IndexOf("press") >= 0 Then
                        bInPress = True
                    Else
                        iYear = Val(WoSandScopus.s_GetYearOrScopusYear(terms(iYearCol)))
                    End If
                End If
                If iSourceCol >= 0 AndAlso iSourceCol <= UBound(terms) Then sSource = terms(iSourceCol) Else sSource = ""
                If iDoiCol >= 0 AndAlso iDoiCol <= UBound(terms) Then sDoi = terms(iDoiCol) Else sDoi = ""
                If iScopusCol >= 0 AndAlso iScopusCol <= UBound(terms) Then sScopus = terms(iScopusCol) Else sScopus = ""
                If iPubMedCol >= 0 AndAlso iPubMedCol <= UBound(terms) Then sPubMed = terms(iPubMedCol) Else sPubMed = ""

                ' With bBuildQueriesToSubmit the fulltext query is built from the line's title,
                ' authors and year. An empty result makes SearchCatalog fall back to title and
                ' first-author parameters.
                If bBuildQueriesToSubmit Then
                    'build what should be specific queries
                    sQuery = s_MakeMendeleyQueryFromLine(sLine, iQueryCol, iTitleCol, iAuthorCol, iYearCol, iMinTitleWordsToRunQuery, bTitleInQuotes, bUseAuthorLastNameOnly, iMaxAuthors)
                    ' i1 carries the array capacity between calls, starting at 0, and
                    ' iArticleTotalCount the running row count; the same year is passed as minimum
                    ' and maximum, and every record is requested with view all.
                    SearchCatalog(sLine, sQuery, sTitle, sAuthor, iYear, iYear, bInPress, sDoi, sScopus, sPubMed, sSource, bIsPoP, bDoiIsISBN, bMendeleyIncludeSourceInQuery, "", "all", iMaxResultsPerQuery, articleList, sArticleListSearch, iArticleTotalCount, i1, iMatches, iMatchesCount)
                Else
                    'use the supplied queries
                    If iQueryCol >= 0 AndAlso iQueryCol <= UBound(terms) Then sQuery = terms(iQueryCol) Else sQuery = ""
                    SearchCatalog(sLine, sQuery, sTitle, sAuthor, iYear, iYear, bInPress, sDoi, sScopus, sPubMed, sSource, bIsPoP, bDoiIsISBN, bMendeleyIncludeSourceInQuery, "", "all", iMaxResultsPerQuery, articleList, sArticleListSearch, iArticleTotalCount, i1, iMatches, iMatchesCount)
                End If
                ' One results line per searched input line: the rows added for it, the server's
                ' total match count, then the line itself. iMatchesCount is shared across lines
                ' and changes only when a response carries a Mendeley-Count header.
                sw.WriteLine(iMatches & vbTab & iMatchesCount & vbTab & sLine)

            End If '(whether this line is not blank)

            'get the next article/search
            sLine = sr.ReadLine

        End While
        sr.Close()
        sw.Close()

        'the whole file is now processed; save the files containing the results
        Application.DoEvents()

        ' All four reports are built from the same arrays, and each rebuilds its own column lists.
        ' The three filtered ones use a match probability of 0.85 and file names formed from the
        ' main output name without its extension.
        SaveAllArticles(articleList, sArticleListSearch, iArticleTotalCount, sHeaderLine, sOutputPubsFoundFile)
        SaveCorrectMatchingArticles(articleList, sArticleListSearch, iArticleTotalCount, sHeaderLine, 0.85, s_ChopFileNameExtension(sOutputPubsFoundFile) & "_corr85.log")
        SaveMostPopularCorrectMatchingArticle(articleList, sArticleListSearch, iArticleTotalCount, sHeaderLine, 0.85, s_ChopFileNameExtension(sOutputPubsFoundFile) & "_top85.log")
        SaveSumOfCorrectMatchingArticles(articleList, sArticleListSearch, iArticleTotalCount, sHeaderLine, 0.85, s_ChopFileNameExtension(sOutputPubsFoundFile) & "_total85.txt")

    End Sub

    ''' <summary>
    ''' Builds a fulltext query from one tab-separated line. It takes the query column, then adds a
    ''' cleaned title, up to iMaxAuthors authors and the year, joined with AND. It returns an empty
    ''' string when the title has too few words, and SearchCatalog then treats the line as having no
    ''' query.
    ''' </summary>
    Private Function s_MakeMendeleyQueryFromLine(ByRef sLine As String, ByVal iQueryCol As Integer, ByVal iTitleCol As Integer, _
                                        ByVal iAuthorCol As Integer, ByVal iYearCol As Integer, _
                                        ByVal iMinTitleWordsToRunQuery As Integer, ByVal bPutTitleInQuotes As Boolean, _
                                        ByVal bUseAuthorLastNameOnly As Boolean, ByVal iMaxAuthors As Integer) As String
        'construct Mendeley query from the line
        Dim authors() As String
        Dim sQuery As String
        Dim terms() As String
        Dim comma, i, iEndDiv2 As Integer

        ' A line without tabs, with the query in the first column, is used as it stands.
        If sLine.IndexOf(vbTab) = -1 AndAlso iQueryCol = 0 Then
            'no tabs in the line and QUERY is the only record
            Return sLine
        End If

        terms = sLine.Split(vbTab)
        If iQueryCol >= 0 AndAlso iQueryCol <= UBound(terms, 1) Then sQuery = terms(iQueryCol)

        If iTitleCol >= 0 AndAlso iTitleCol <= UBound(terms, 1) AndAlso terms(iTitleCol) <> "" Then

            ' Markup and punctuation are removed or replaced so the title reads as plain words.
            ' Braces become brackets, semicolons and commas go, and hyphens and the listed tags
            ' become spaces. Curly quotes become straight ones, and any remaining angle brackets
            ' become spaces. Example: <i>In vivo</i> test ends as In vivo test once spaces are
            ' collapsed and trimmed.
            RemoveStrangeCharacters(terms(iTitleCol))
            twitter.RemoveTagContentsAndTagsIfPresent(terms(iTitleCol), "<inline-formula>", "</inline-formula>")
            If terms(iTitleCol).IndexOf("{") >= 0 Then terms(iTitleCol) = terms(iTitleCol).Replace("{", "(")
            If terms(iTitleCol).IndexOf("}") >= 0 Then terms(iTitleCol) = terms(iTitleCol).Replace("}", ")")
            If terms(iTitleCol).IndexOf(";") >= 0 Then terms(iTitleCol) = terms(iTitleCol).Replace(";", "")
            If terms(iTitleCol).IndexOf(",") >= 0 Then terms(iTitleCol) = terms(iTitleCol).Replace(",", "")
            If terms(iTitleCol).IndexOf("-") >= 0 Then terms(iTitleCol) = terms(iTitleCol).Replace("-", " ")
            '<sup>2</sup>
            If terms(iTitleCol).IndexOf("<i>") >= 0 Then terms(iTitleCol) = terms(iTitleCol).Replace("<i>", " ")
            If terms(iTitleCol).IndexOf("</i>") >= 0 Then terms(iTitleCol) = terms(iTitleCol).Replace("</i>", " ")
            If terms(iTitleCol).IndexOf("<sup>") >= 0 Then terms(iTitleCol) = terms(iTitleCol).Replace("<sup>", " ")
            If terms(iTitleCol).IndexOf("</sup>") >= 0 Then terms(iTitleCol) = terms(iTitleCol).Replace("</sup>", " ")
            If terms(iTitleCol).IndexOf("<inf>") >= 0 Then terms(iTitleCol) = terms(iTitleCol).Replace("<inf>", " ")
            If terms(iTitleCol).IndexOf("</inf>") >= 0 Then terms(iTitleCol) = terms(iTitleCol).Replace("</inf>", " ")
            If terms(iTitleCol).IndexOf("‘") >= 0 Then terms(iTitleCol) = terms(iTitleCol).Replace("‘", "'")
            If terms(iTitleCol).IndexOf("’") >= 0 Then terms(iTitleCol) = terms(iTitleCol).Replace("’", "'")
            '<sup>3</sup>He
            If terms(iTitleCol).IndexOf("<") >= 0 Then terms(iTitleCol) = terms(iTitleCol).Replace("<", " ")
            If terms(iTitleCol).IndexOf(">") >= 0 Then terms(iTitleCol) = terms(iTitleCol).Replace(">", " ")
            ' Double spaces are collapsed in at most 10 passes, each roughly halving every run of
            ' spaces; i starts at 0 here and is reused as the author index below.
            While terms(iTitleCol).IndexOf("  ") >= 0 AndAlso i < 10
                terms(iTitleCol) = terms(iTitleCol).Replace("  ", " ")
                i += 1
            End While

            terms(iTitleCol) = terms(iTitleCol).Trim
            ' Words are counted as spaces plus one. Example: with a minimum of 4, a three-word
            ' title has 2 spaces, fewer than 3, so the whole query is abandoned and an empty
            ' string is returned.
            If i_CountMatchingCharsInString(terms(iTitleCol), " ") < iMinTitleWordsToRunQuery - 1 Then Return ""

            ' After a query column the title is added with a single space; without one the title
            ' becomes the query on its own. With bPutTitleInQuotes it is wrapped in double quotes.
            If sQuery <> "" Then
                If bPutTitleInQuotes Then
                    sQuery &= " title:""" & terms(iTitleCol) & """"
                Else
                    sQuery &= " title:" & terms(iTitleCol)
                End If
            Else
                sQuery &= " AND "
                If bPutTitleInQuotes Then
                    sQuery = "title:""" & terms(iTitleCol) & """"
                Else
                    sQuery = "title:" & terms(iTitleCol)
                End If
            End If
        End If

        ' Authors are split on bars, else on semicolons, else on commas when the text holds a full
        ' stop followed by a comma. Only the first iMaxAuthors are used, joined with plus signs
        ' after author:.
        If iAuthorCol >= 0 AndAlso iAuthorCol <= UBound(terms, 1) AndAlso terms(iAuthorCol) <> "" AndAlso iMaxAuthors > 0 Then

            'first iMaxAuthors authors
            RemoveStrangeCharacters(terms(iAuthorCol))

            If terms(iAuthorCol).IndexOf("|") >= 0 Then
                authors = terms(iAuthorCol).Split("|")
            ElseIf terms(iAuthorCol).IndexOf(";") >= 0 Then
                authors = terms(iAuthorCol).Split(";")
            ElseIf terms(iAuthorCol).IndexOf(".,") >= 0 Then
                authors = terms(iAuthorCol).Split(",")
            Else
                authors = terms(iAuthorCol).Split("|")
            End If
            ' comma holds the last author index to use. Example: three authors and an iMaxAuthors
            ' of 2 give comma = 1, so authors 0 and 1 are joined.
            comma = UBound(authors, 1)
            If comma > iMaxAuthors - 1 Then comma = iMaxAuthors - 1

            If sQuery <> "" Then
                sQuery &= " AND author:" 'don't URL encode - the spaces are naturally handled as in the other queries 
            Else
                sQuery = "author:"
            End If
            For i = 0 To comma
                ' With bUseAuthorLastNameOnly each name is cut at its first comma, or at its first
                ' space when there is no comma, keeping the text before it. Example: Alpha,
                ' A.|Beta, B. becomes author:Alpha+Beta.
                If bUseAuthorLastNameOnly Then 'v2.9
                    iEndDiv2 = authors(i).IndexOf(",")
                    If iEndDiv2 > 0 Then
                        authors(i) = authors(i).Substring(0, iEndDiv2)
                    Else
                        iEndDiv2 = authors(i).IndexOf(" ")
                        If iEndDiv2 > 0 Then
                            authors(i) = authors(i).Substring(0, iEndDiv2)
                        End If
                    End If
                End If
                If i = 0 Then
                    sQuery &= authors(i)
                Else
                    sQuery &= "+" & authors(i)
                End If
            Next
        End If

        ' The year comes from WoSandScopus.s_GetYearOrScopusYear and is joined with AND when
        ' anything came before it.
        If iYearCol >= 0 AndAlso iYearCol <= UBound(terms, 1) AndAlso terms(iYearCol) <> "" Then
            If sQuery <> "" Then
                sQuery &= " AND year:" & WoSandScopus.s_GetYearOrScopusYear(terms(iYearCol))
            Else
                sQuery = "year:" & WoSandScopus.s_GetYearOrScopusYear(terms(iYearCol))
            End If
        End If

        Return sQuery

    End Function


End Class
