' Turns tab-separated bibliographic exports and PubMed Central full-text data into tab-separated
' summary tables. Folder-level drivers list the input files, open one StreamWriter, write a header
' row, then hand each file and the shared writer to a per-file routine. Between files they update
' the Search form caption and call DoEvents, and the driver that opened the writer closes it. The
' citation-distribution routines run in a fixed order: read a file into a section-by-article
' array, select articles from it, then correlate or average the selected columns. Other routines
' count authors per paper and alphabetical author order, tally references per section for each
' source article, and copy query-match rows that contain hits.
Imports System.IO
Imports PelneRel.modBasicFileOperations

Partial Module WoSandScopus

    ''' <summary>
    ''' Reads a tab-separated export whose first line is a header. Each row is put in a bucket by
    ''' the number of "|"-separated names in column iAuthorCol, and the code counts how many rows in
    ''' each bucket list their names in case-insensitive non-descending order. It then writes one
    ''' summary row to swOut comparing those counts with the share expected by chance. The caller
    ''' owns swOut and closes it.
    ''' </summary>
    Public Sub CountAuthorsPerPaperAndAlphabeticalFile(ByRef sInputScopusFile As String, ByVal iAuthorCol As Integer, ByRef swOut As StreamWriter)
        ' Bucket cap: the arrays run from 0 to 13, but rows only ever land in buckets 0 to 11.
        Dim iMaxAuthors As Integer = 12
        Dim iArticleCount As Integer
        Dim iAuthorsPerPaper(iMaxAuthors + 1) As Integer
        Dim iAlphaAuthorsPerPaper(iMaxAuthors + 1) As Integer
        Dim srIn As New StreamReader(sInputScopusFile)
        Dim sLine() As String
        Dim sAuthors() As String
        Dim i As Integer
        Dim iAuthCount As Integer
        Dim bAlphabetical As Boolean
        Dim sInput As String

        ' The first line is read and discarded as a header. An empty file leaves sInput as
        ' Nothing, so the loop is skipped.
        sInput = srIn.ReadLine 'skip first line
        If Not sInput Is Nothing Then
            sInput = srIn.ReadLine
        End If
        While Not sInput Is Nothing
            sLine = sInput.Split(vbTab)
            ' Rows too short to reach the author column are neither counted as articles nor put in
            ' a bucket.
            If UBound(sLine) >= iAuthorCol Then
                iArticleCount = iArticleCount + 1
                bAlphabetical = True
                ' An empty author field goes into bucket 0. Because no pair is compared, it counts
                ' as alphabetical.
                If sLine(iAuthorCol) = "" Then
                    iAuthCount = 0
                Else
                    sAuthors = sLine(iAuthorCol).Split("|")
                    ' A UBound above 9 means eleven or more names, and all such rows share bucket
                    ' 11; for example, 15 names give bucket 11, not 15.
                    If UBound(sAuthors) > 9 Then
                        iAuthCount = 11
                    Else
                        iAuthCount = UBound(sAuthors) + 1
                    End If
                    ' Compares each adjacent pair after lowercasing, and one descending pair marks
                    ' the whole row as non-alphabetical. For example, "smith|brown" fails while
                    ' "brown|Smith" passes, and equal neighbours do not fail. A single name has no
                    ' pair, so it always counts as alphabetical.
                    For i = 1 To UBound(sAuthors)
                        If sAuthors(i - 1).ToLower > sAuthors(i).ToLower Then
                            bAlphabetical = False
                        End If
                    Next
                End If
                iAuthorsPerPaper(iAuthCount) += 1
                If bAlphabetical Then
                    iAlphaAuthorsPerPaper(iAuthCount) += 1
                End If
            End If
            sInput = srIn.ReadLine
        End While
        srIn.Close()


        Dim ArticlesPerAuthor As Double
        Dim AlphaFrac, AlphaAut, AlphaArt, AlphaAuthorsPerArticle, TotalAlphaAut, TotalAlphaArt As Double
        Dim TotalArticles, TotalAlphaPapers As Integer

        ' The row starts with the input path and the number of rows that reached the author
        ' column. Five columns per bucket and five totals follow.
        swOut.Write(sInputScopusFile & vbTab & CStr(iArticleCount))
        ' Totals are seeded with the single-author bucket, because the loop below only adds
        ' buckets 2 to 11. So each one-name row counts as an article, as an alphabetical paper and
        ' as one chance-expected alphabetical article.
        TotalAlphaArt = iAuthorsPerPaper(1)
        TotalArticles = iAuthorsPerPaper(1)
        TotalAlphaPapers = iAuthorsPerPaper(1)
        For i = 0 To iMaxAuthors + 1
            If iAuthorsPerPaper(i) > 0 Then
                AlphaFrac = iAlphaAuthorsPerPaper(i) / iAuthorsPerPaper(i)
            Else
                AlphaFrac = 0
            End If
            ' Chance share of alphabetical order. Bucket 0 gets 1, so its expected column equals
            ' its row count. Bucket 1 and buckets 12 and 13 get 0.
            If i = 0 Then
                ArticlesPerAuthor = 1
            Else
                ArticlesPerAuthor = 0
            End If
            ' For 2 to 11 names, a random order is alphabetical with chance 1/i!. AlphaArt
            ' rescales the observed share above that chance to 0..1 (it is negative when the share
            ' is below chance), and AlphaAut scales it by (i-1)/i. Example: i=3 with 100 rows, 40
            ' of them alphabetical: chance 0.1667, AlphaArt 0.28, AlphaAut 0.1867, written as
            ' 16.667, 28.000 and 18.667.
            If i > 1 And i < iMaxAuthors Then
                ArticlesPerAuthor = 1 / i_Factorial(i)
                AlphaArt = (AlphaFrac - ArticlesPerAuthor) / (1 - ArticlesPerAuthor)
                AlphaAut = AlphaArt * (i - 1) / i
                TotalArticles = TotalArticles + iAuthorsPerPaper(i)
                TotalAlphaPapers = TotalAlphaPapers + iAlphaAuthorsPerPaper(i)
                TotalAlphaArt += iAuthorsPerPaper(i) / i_Factorial(i)
                TotalAlphaAut += AlphaArt * iAuthorsPerPaper(i)
                AlphaAuthorsPerArticle += AlphaAut * iAuthorsPerPaper(i)
            Else
                AlphaArt = 0
                AlphaAut = 0
            End If
            ' Five columns per bucket, each to three decimals: rows, alphabetical rows, rows times
            ' chance share, rows times AlphaArt, and rows times AlphaAut.
            swOut.Write(vbTab & CStr(iAuthorsPerPaper(i)) & vbTab & CStr(iAlphaAuthorsPerPaper(i)) & vbTab & Format(iAuthorsPerPaper(i) * ArticlesPerAuthor, "0.000") & vbTab & Format(iAuthorsPerPaper(i) * AlphaArt, "0.000") & vbTab & Format(iAuthorsPerPaper(i) * AlphaAut, "0.000"))
        Next i
        ' Totals, in order: articles and alphabetical papers for buckets 1 to 11, the
        ' chance-expected alphabetical count, AlphaArt weighted by rows, and AlphaAut weighted by
        ' rows.
        swOut.WriteLine(vbTab & CStr(TotalArticles) & vbTab & CStr(TotalAlphaPapers) & vbTab & Format(TotalAlphaArt, "0.000") & vbTab & Format(TotalAlphaAut, "0.000") & vbTab & Format(AlphaAuthorsPerArticle, "0.000"))

    End Sub


    ''' <summary>
    ''' Multiplies 2 through N in Integer arithmetic, so N=4 gives 24. Any N below 2, including zero
    ''' and negatives, returns 1. Results fit in Integer only up to N=12, and the author code above
    ''' calls it with at most 11 (39916800).
    ''' </summary>
    Function i_Factorial(ByVal N As Integer) As Integer
        'Returns N!
        Dim i As Integer
        Dim Fact As Integer

        If N < 2 Then
            Return 1
        Else
            Fact = 1
            For i = 2 To N
                Fact = Fact * i
            Next
            Return Fact
        End If

    End Function


    ''' <summary>
    ''' Writes one header row, then passes each .nxml file to ExtractPubMedXMLFileRecord along with
    ''' the shared writer. The article types are sTypesToProcessInXML split on "|".
    ''' </summary>
    Public Sub PublicationRecordsFromPubMed(ByRef sInputFullTextFile As String, ByVal bRepeatForAllFiles As Boolean, ByVal bIncludeReferenceDOIs As Boolean, ByRef sTypesToProcessInXML As String, ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim sTypeList() As String = sTypesToProcessInXML.Split("|")
        ' The file list comes from the folder that contains sInputFullTextFile. In repeat mode,
        ' the named file only fixes that folder.
        Dim sFiles() As String = Directory.GetFiles(modSiteNameExtractionAndSiteADMs.s_FolderOfFile(sInputFullTextFile), "*.nxml")
        Dim swOut As New StreamWriter(sSaveFile)
        Dim i As Integer

        ' The header has 17 columns, and "Type" appears twice.
        swOut.WriteLine("PubMedId" & vbTab & "Title" & vbTab & "Journal" & vbTab & "ISSN" & vbTab & "Vol" & vbTab & "Issue" & vbTab & "Pages" & vbTab & "Type" & vbTab & "Subtype" & vbTab & "DOI" & vbTab & "PubYear" & vbTab & "Abstract" & vbTab & "Keywords" & vbTab & "Type" & vbTab & "RefDOIs" & vbTab & "AuthorLastName" & vbTab & "AuthorFirstName")
        ' Repeat mode first processes the folder's own files, then the .nxml files in each
        ' immediate subfolder. GetDirectories without a search option does not go deeper.
        If bRepeatForAllFiles Then
            'CODE: radic199801_802
            For i = 0 To UBound(sFiles)
                ExtractPubMedXMLFileRecord(sFiles(i), bIncludeReferenceDOIs, sTypeList, swOut)
                Application.DoEvents()
            Next
            Dim iDir As Integer
            Dim sSubDirs() As String = Directory.GetDirectories(modSiteNameExtractionAndSiteADMs.s_FolderOfFile(sInputFullTextFile))
            For iDir = 0 To UBound(sSubDirs)
                sFiles = Directory.GetFiles(sSubDirs(iDir), "*.nxml")
                ' The caption shows the subfolder being processed, and DoEvents after each file
                ' lets the form repaint.
                frmSearch.Text = sSubDirs(iDir)
                For i = 0 To UBound(sFiles)
                    ExtractPubMedXMLFileRecord(sFiles(i), bIncludeReferenceDOIs, sTypeList, swOut)
                    Application.DoEvents()
                Next
            Next
        Else
            'CODE: acta200201_259
            ExtractPubMedXMLFileRecord(sInputFullTextFile, bIncludeReferenceDOIs, sTypeList, swOut)
        End If
        ' Closing flushes the buffered rows to sSaveFile.
        swOut.Close()
    End Sub

    ''' <summary>
    ''' Dispatches on bProcessXML. bIncludeMetadata and sPubMedJournalNameAbbrList only reach the
    ''' text path, and sTypesToProcessInXML only reaches the XML path.
    ''' </summary>
    Public Sub ExtractCitationContexts(ByRef sInputFullTextFile As String, ByVal bRepeatForAllFiles As Boolean, ByVal bIncludeFilename As Boolean, ByVal bIncludeMetadata As Boolean, ByVal bProcessXML As Boolean, ByRef sTypesToProcessInXML As String, ByRef sPubMedJournalNameAbbrList As String, ByRef sSaveFile As String, ByRef frmSearch As Search)
        If bProcessXML Then
            ExtractCitationContextsXML(sInputFullTextFile, bRepeatForAllFiles, bIncludeFilename, sTypesToProcessInXML, sSaveFile, frmSearch)
        Else
            ExtractCitationContextsText(sInputFullTextFile, bRepeatForAllFiles, bIncludeFilename, bIncludeMetadata, sPubMedJournalNameAbbrList, sSaveFile, frmSearch)
        End If
    End Sub


    ''' <summary>
    ''' Uses the same folder and subfolder traversal as PublicationRecordsFromPubMed but writes
    ''' citation contexts. The header gets a leading File column when bIncludeFilename is set.
    ''' </summary>
    Public Sub ExtractCitationContextsXML(ByRef sInputFullTextFile As String, ByVal bRepeatForAllFiles As Boolean, ByVal bIncludeFilename As Boolean, ByRef sTypesToProcessInXML As String, ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim sTypeList() As String = sTypesToProcessInXML.Split("|")
        Dim sFiles() As String = Directory.GetFiles(modSiteNameExtractionAndSiteADMs.s_FolderOfFile(sInputFullTextFile), "*.nxml")
        Dim swOut As New StreamWriter(sSaveFile)
        Dim i As Integer

        If bIncludeFilename Then
            swOut.WriteLine("File" & vbTab & "CitationContext" & vbTab & "Reference")
        Else
            swOut.WriteLine("CitationContext" & vbTab & "Reference")
        End If
        If bRepeatForAllFiles Then
            For i = 0 To UBound(sFiles)
                'CODE: radic199801_802
                ExtractCitationContextsXMLFile(sFiles(i), bIncludeFilename, sTypeList, swOut)
                ' In the top folder the caption shows each file name; in subfolders it shows the
                ' subfolder path.
                frmSearch.Text = s_FileNameOfFile(sFiles(i))
                Application.DoEvents()
            Next

            Dim iDir As Integer
            Dim sSubDirs() As String = Directory.GetDirectories(modSiteNameExtractionAndSiteADMs.s_FolderOfFile(sInputFullTextFile))
            For iDir = 0 To UBound(sSubDirs)
                sFiles = Directory.GetFiles(sSubDirs(iDir), "*.nxml")
                frmSearch.Text = sSubDirs(iDir)
                For i = 0 To UBound(sFiles)
                    ExtractCitationContextsXMLFile(sFiles(i), bIncludeFilename, sTypeList, swOut)
                    Application.DoEvents()
                Next
            Next
        Else
            ExtractCitationContextsXMLFile(sInputFullTextFile, bIncludeFilename, sTypeList, swOut)
        End If
        swOut.Close()
    End Sub

    ''' <summary>
    ''' Asks for a "|"-separated list of article types, with "research-article" as the default
    ''' answer. InputBox returns an empty string when cancelled.
    ''' </summary>
    Public Function s_PmcChooseTypes() As String
        Return InputBox("Article types to process (|-separated if multiple)" & vbCrLf & vbCrLf & "review-article|systematic-review|brief-report" & vbCrLf & "case-report|letter|rapid-communication" & vbCrLf & "editorial|article-commentary|reply" & vbCrLf & "news|in-brief|book-review" & vbCrLf & "other|abstract|calendar" & vbCrLf & "correction|retraction|obituary" & vbCrLf & "introduction|meeting-report|addendum", , "research-article")
    End Function

#Region "CitationDistributions"
    ''' <summary>
    ''' For each .txt file in sFolder whose path lacks "PmcDistribution", writes one correlation row
    ''' per section. An empty folder exits before the target file is created.
    ''' </summary>
    Public Sub PmcCorrelateCitationCountsBySection(ByRef sFolder As String, ByVal bSectionMustBeMax As Boolean, ByVal iArticleCitationsSectionMin As Integer, ByRef sTargetFile As String, ByRef frmSearch As Search)
        Dim sFiles() As String = Directory.GetFiles(sFolder, "*.txt")
        If UBound(sFiles) < 0 Then Exit Sub
        Dim swOut As StreamWriter = New StreamWriter(sTargetFile)
        Dim j As Integer

        swOut.WriteLine("File" & vbTab & "Section" & vbTab & "SectionMin" & vbTab & "SectionMustBeMax" & vbTab & "SampleSize" & vbTab & "All6" & vbTab & "Introduction" & vbTab & "Background" & vbTab & "Methods" & vbTab & "Results" & vbTab & "Discussion" & vbTab & "Conclusions")
        For j = 0 To UBound(sFiles)
            ' IndexOf tests the full path and is case-sensitive, so folder names also affect the
            ' check.
            If sFiles(j).IndexOf("PmcDistribution") < 0 Then
                PmcCorrelateCitationCountsBySectionFile(sFiles(j), bSectionMustBeMax, iArticleCitationsSectionMin, swOut)
                ' The caption shows j+1 out of the total number of files, and the total includes
                ' skipped files.
                frmSearch.Text = CStr(j + 1) & "/" & CStr(UBound(sFiles) + 1) & " " & sFiles(j)
                System.Windows.Forms.Application.DoEvents()
            End If
        Next j
        swOut.Close()
    End Sub
    ''' <summary>
    ''' Reads the file into a section-by-article array, selects articles once by section 0, and
    ''' then, for each section from 0 to igPmcSectionCount, writes that section's Spearman
    ''' correlation with every section.
    ''' </summary>
    Public Sub PmcCorrelateCitationCountsBySectionFile(ByRef sFile As String, ByVal bSectionMustBeMax As Boolean, ByVal iArticleCitationsSectionMin As Integer, ByRef swOut As StreamWriter)
        'CODE: radit200101_804
        Dim iLineCount As Integer = i_CountLinesInFile(sFile)
        Application.DoEvents()
        ' An empty or header-only file writes nothing.
        If iLineCount < 2 Then Exit Sub
        Dim fArticleCitationsRaw(igPmcSectionCount, iLineCount) As Double
        Dim iArticleCountRaw As Integer
        Call PmcReadExtendedFile(sFile, 1, fArticleCitationsRaw, iArticleCountRaw)
        ' The selected array is sized to the raw article count, so selection can only keep or drop
        ' articles.
        Dim fArticleCitationsSelected(igPmcSectionCount, iArticleCountRaw) As Double
        Dim iArticleCountSelected As Integer
        ' Selection runs once, keyed on section 0, so every correlation row for this file uses the
        ' same subset of articles.
        Call PmcSelectArticleCitations(fArticleCitationsRaw, iArticleCountRaw, 0, bSectionMustBeMax, iArticleCitationsSectionMin, fArticleCitationsSelected, iArticleCountSelected)
        Dim i As Integer
        For i = 0 To igPmcSectionCount
            Call PmcCorrelateCitationCounts(modBasicFileOperations.s_FileNameOfFile(sFile), i, bSectionMustBeMax, iArticleCitationsSectionMin, fArticleCitationsSelected, iArticleCountSelected, swOut)
        Next i

    End Sub

    ''' <summary>
    ''' Works like the correlation driver but averages columns iFirstColumn to iLastColumn of each
    ''' file, and it skips paths that contain "PmcCitations".
    ''' </summary>
    Public Sub PmcAverageCitationCountFromSectionSummarise(ByRef sFolder As String, ByVal iFirstColumn As Integer, ByVal iLastColumn As Integer, ByVal bSectionMustBeMax As Boolean, ByVal iArticleCitationsSectionMin As Integer, ByRef sTargetFile As String, ByRef frmSearch As Search)
        Dim sFiles() As String = Directory.GetFiles(sFolder, "*.txt")
        If UBound(sFiles) < 0 Then Exit Sub
        Dim swOut As StreamWriter = New StreamWriter(sTargetFile)
        Dim j As Integer
        ' A span of 6 means seven columns, named Other plus six sections, each with L95 and U95
        ' columns. Any other span gets only the five leading headers.
        If (iLastColumn - iFirstColumn) = 6 Then
            swOut.WriteLine("File_CitationsFromGeomean" & vbTab & "Section" & vbTab & "SectionMin" & vbTab & "SectionMustBeMax" & vbTab & "SampleSize" & vbTab & "Other" & vbTab & "Introduction" & vbTab & "Background" & vbTab & "Methods" & vbTab & "Results" & vbTab & "Discussion" & vbTab & "Conclusions" & vbTab & "OtherL95" & vbTab & "IntroductionL95" & vbTab & "BackgroundL95" & vbTab & "MethodsL95" & vbTab & "ResultsL95" & vbTab & "DiscussionL95" & vbTab & "ConclusionsL95" & vbTab & "OtherU95" & vbTab & "IntroductionU95" & vbTab & "BackgroundU95" & vbTab & "MethodsU95" & vbTab & "ResultsU95" & vbTab & "DiscussionU95" & vbTab & "ConclusionsU95")
        Else
            swOut.WriteLine("File_CitationsFromGeomean" & vbTab & "Section" & vbTab & "SectionMin" & vbTab & "SectionMustBeMax" & vbTab & "SampleSize")
        End If
        For j = 0 To UBound(sFiles)
            If sFiles(j).IndexOf("PmcCitations") < 0 Then
                PmcSummariseCitationCountsFromSectionFile(sFiles(j), iFirstColumn, iLastColumn, bSectionMustBeMax, iArticleCitationsSectionMin, swOut)
                frmSearch.Text = CStr(j + 1) & "/" & CStr(UBound(sFiles) + 1) & " " & sFiles(j)
                System.Windows.Forms.Application.DoEvents()
            End If
        Next j
        swOut.Close()
    End Sub
    ''' <summary>
    ''' Reads columns iFirstColumn to iLastColumn into rows 0 to span and selects articles by row 0.
    ''' It then writes one averaged row, passing the span as the upper column index.
    ''' </summary>
    Public Sub PmcSummariseCitationCountsFromSectionFile(ByRef sFile As String, ByVal iFirstColumn As Integer, ByVal iLastColumn As Integer, ByVal bSectionMustBeMax As Boolean, ByVal iArticleCitationsSectionMin As Integer, ByRef swOut As StreamWriter)
        Dim iLineCount As Integer = i_CountLinesInFile(sFile)
        Application.DoEvents()
        If iLineCount < 2 Then Exit Sub
        Dim fArticleCitationsRaw(iLastColumn - iFirstColumn, iLineCount) As Double
        Dim iArticleCountRaw As Integer
        Call PmcReadMergedCitationSectionsFile(sFile, iFirstColumn, iLastColumn, fArticleCitationsRaw, iArticleCountRaw)
        Dim fArticleCitationsSelected(iLastColumn - iFirstColumn, iArticleCountRaw) As Double
        Dim iArticleCountSelected As Integer
        Call PmcSelectArticleCitations(fArticleCitationsRaw, iArticleCountRaw, 0, bSectionMustBeMax, iArticleCitationsSectionMin, fArticleCitationsSelected, iArticleCountSelected)
        Call PmcAverageCitationCounts2(modBasicFileOperations.s_FileNameOfFile(sFile), 0, bSectionMustBeMax, iArticleCitationsSectionMin, fArticleCitationsSelected, iArticleCountSelected, iLastColumn - iFirstColumn, swOut)

    End Sub
    ''' <summary>
    ''' Fills fArticleCitations(column - iFirstColumn, article) with articles numbered from 1, so
    ''' article index 0 is left unused. iArticleCount returns the number of rows stored.
    ''' </summary>
    Private Sub PmcReadMergedCitationSectionsFile(ByRef sFile As String, ByVal iFirstColumn As Integer, ByVal iLastColumn As Integer, ByRef fArticleCitations(,) As Double, ByRef iArticleCount As Integer)
        'reads a file and copies citation counts of certain columns to the array fArticle Citations
        iArticleCount = 0
        Dim srIn As StreamReader = New StreamReader(sFile)
        Dim sInput As String = srIn.ReadLine() 'skip header
        Dim sLine() As String
        Dim i As Integer

        If Not sInput Is Nothing Then
            sInput = srIn.ReadLine()
        End If
        While Not sInput Is Nothing
            sLine = sInput.Split(vbTab)
            ' A row is stored only if it has a field beyond iLastColumn, that is, at least
            ' iLastColumn+2 fields. For example, with iLastColumn 9 a row needs 11 fields.
            If UBound(sLine) > iLastColumn Then
                iArticleCount += 1
                For i = iFirstColumn To iLastColumn
                    ' Val reads the leading number and gives 0 for text. With iFirstColumn 3,
                    ' field 3 lands in row 0.
                    fArticleCitations(i - iFirstColumn, iArticleCount) = Val(sLine(i))
                Next
            End If
            sInput = srIn.ReadLine()
        End While

        srIn.Close()
    End Sub

    ''' <summary>
    ''' For each .txt file whose path lacks "PmcDistribution", writes one averaged row per section
    ''' with lower and upper 95% bounds.
    ''' </summary>
    Public Sub PmcSummariseDistributionOfCitationCountsBySection(ByRef sFolder As String, ByVal bSectionMustBeMax As Boolean, ByVal iArticleCitationsSectionMin As Integer, ByRef sTargetFile As String, ByRef frmSearch As Search)
        Dim sFiles() As String = Directory.GetFiles(sFolder, "*.txt")
        If UBound(sFiles) < 0 Then Exit Sub
        Dim swOut As StreamWriter = New StreamWriter(sTargetFile)
        Dim j As Integer
        swOut.WriteLine("File" & vbTab & "Section" & vbTab & "SectionMin" & vbTab & "SectionMustBeMax" & vbTab & "SampleSize" & vbTab & "Introduction" & vbTab & "Background" & vbTab & "Methods" & vbTab & "Results" & vbTab & "Discussion" & vbTab & "Conclusions" & vbTab & "IntroductionL95" & vbTab & "BackgroundL95" & vbTab & "MethodsL95" & vbTab & "ResultsL95" & vbTab & "DiscussionL95" & vbTab & "ConclusionsL95" & vbTab & "IntroductionU95" & vbTab & "BackgroundU95" & vbTab & "MethodsU95" & vbTab & "ResultsU95" & vbTab & "DiscussionU95" & vbTab & "ConclusionsU95")
        For j = 0 To UBound(sFiles)
            If sFiles(j).IndexOf("PmcDistribution") < 0 Then
                PmcSummariseDistributionOfCitationCountsBySectionFile(sFiles(j), bSectionMustBeMax, iArticleCitationsSectionMin, swOut)
                frmSearch.Text = CStr(j + 1) & "/" & CStr(UBound(sFiles) + 1) & " " & sFiles(j)
                System.Windows.Forms.Application.DoEvents()
            End If
        Next j
        swOut.Close()
    End Sub
    ''' <summary>
    ''' Unlike the correlation path, this passes 0 as the second read argument. It also re-selects
    ''' articles for each section i before averaging, so each row uses its own subset; the selected
    ''' array and count are overwritten on every pass.
    ''' </summary>
    Public Sub PmcSummariseDistributionOfCitationCountsBySectionFile(ByRef sFile As String, ByVal bSectionMustBeMax As Boolean, ByVal iArticleCitationsSectionMin As Integer, ByRef swOut As StreamWriter)
        Dim iLineCount As Integer = i_CountLinesInFile(sFile)
        Application.DoEvents()
        If iLineCount < 2 Then Exit Sub
        Dim fArticleCitationsRaw(igPmcSectionCount, iLineCount) As Double
        Dim iArticleCountRaw As Integer
        Call PmcReadExtendedFile(sFile, 0, fArticleCitationsRaw, iArticleCountRaw)
        Dim fArticleCitationsSelected(igPmcSectionCount, iArticleCountRaw) As Double
        Dim iArticleCountSelected As Integer
        Dim i As Integer
        For i = 0 To igPmcSectionCount
            Call PmcSelectArticleCitations(fArticleCitationsRaw, iArticleCountRaw, i, bSectionMustBeMax, iArticleCitationsSectionMin, fArticleCitationsSelected, iArticleCountSelected)
            Call PmcAverageCitationCounts(modBasicFileOperations.s_FileNameOfFile(sFile), i, bSectionMustBeMax, iArticleCitationsSectionMin, fArticleCitationsSelected, iArticleCountSelected, swOut)
        Next i

    End Sub


    ''' <summary>
    ''' Writes one row: the file name without extension, the section name, the filter settings and
    ''' the sample size. It then adds the Spearman correlation between column iSection and each
    ''' column j over the selected articles; the j = iSection entry is the section correlated with
    ''' itself.
    ''' </summary>
    Private Sub PmcCorrelateCitationCounts(ByRef sFile As String, ByVal iSection As Integer, ByVal bSectionMustBeMax As Boolean, ByVal iArticleCitationsSectionMin As Integer, ByRef fArticleCitationsSelected(,) As Double, ByRef iArticleCitationsSelectedCount As Integer, ByRef swOut As StreamWriter)
        Dim j As Integer
        Dim fCorrel(igPmcSectionCount) As Double
        Dim fProductSum(igPmcSectionCount) As Double
        Dim fDiffSq(igPmcSectionCount) As Double

        swOut.Write(modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sFile) & vbTab & s_PmcSectionName(iSection) & vbTab & CStr(iArticleCitationsSectionMin) & vbTab & CStr(bSectionMustBeMax) & vbTab & CStr(iArticleCitationsSelectedCount))
        For j = 0 To igPmcSectionCount
            fCorrel(j) = Stats.f_SpearmanCorrelation(fArticleCitationsSelected, iSection, fArticleCitationsSelected, j, iArticleCitationsSelectedCount, -1)
            swOut.Write(vbTab & Format(fCorrel(j), "0.000"))
        Next j
        swOut.WriteLine()

    End Sub

    ''' <summary>
    ''' Loads DOIs, reference positions, publication years, quartiles and citation counts from
    ''' sExtendedFile once, as parallel arrays. It then writes one row per "|"-separated section,
    ''' labelled with the extended file's name without extension.
    ''' </summary>
    Public Sub PmcAverageCitationCountByReferencePosition(ByRef sPmcDoiReferencesBySectionFile As String, ByRef sExtendedFile As String, ByRef sSectionsToProcess As String, ByRef sSaveFile As String)
        Dim sSectionArray() As String
        Dim sDois() As String
        Dim iPos() As Integer
        Dim iPubYear() As Integer
        Dim iArticleCount As Integer
        Dim iQuartile() As Integer
        Dim fCitations() As Double
        Call PmcReadExtendedFileForCitationCounts(sExtendedFile, sDois, iPos, iPubYear, iArticleCount, iQuartile, fCitations)
        sSectionArray = sSectionsToProcess.Split("|")
        Dim i As Integer
        Dim swOut As New StreamWriter(sSaveFile)
        Call PmcWriteAverageCitationHeaders(swOut)
        For i = 0 To UBound(sSectionArray)
            Call PmcCountAverageCitationsByOrder(modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(s_FileNameOfFile(sExtendedFile)), sPmcDoiReferencesBySectionFile, sSectionArray(i), sDois, iPos, iPubYear, iArticleCount, iQuartile, fCitations, swOut)
        Next i
        swOut.Close()
    End Sub

    ''' <summary>
    ''' Works like the method above, but citation data comes from the references file itself, with
    ''' fixed column arguments 3 and 4. In folder mode, every .txt file in the references file's
    ''' folder is processed except paths containing "Position.txt", and each file gives one row per
    ''' section.
    ''' </summary>
    Public Sub PmcAverageCitationCountByReferencePosition_CitationIndex(ByRef sPmcDoiReferencesBySectionFile As String, ByRef sSectionsToProcess As String, ByVal bRepeatForAllFilesInFolder As Boolean, ByRef sSaveFile As String)
        Dim i As Integer
        Dim sSectionArray() As String = sSectionsToProcess.Split("|")
        Dim swOut As New StreamWriter(sSaveFile)
        Call PmcWriteAverageCitationHeaders(swOut)
        Dim j As Integer
        If bRepeatForAllFilesInFolder Then
            Dim sFiles() As String = Directory.GetFiles(modSiteNameExtractionAndSiteADMs.s_FolderOfFile(sPmcDoiReferencesBySectionFile), "*.txt")
            For j = 0 To UBound(sFiles)
                If sFiles(j).IndexOf("Position.txt") < 0 Then
                    For i = 0 To UBound(sSectionArray)
                        PmcCountAverageCitationsByOrderCitationIndex(sFiles(j), sSectionArray(i), 3, 4, swOut)
                    Next i
                End If
            Next
        Else
            For i = 0 To UBound(sSectionArray)
                PmcCountAverageCitationsByOrderCitationIndex(sPmcDoiReferencesBySectionFile, sSectionArray(i), 3, 4, swOut)
            Next i
        End If

        swOut.Close()
    End Sub

    ''' <summary>
    ''' Writes 68 columns: File, geometric mean, and positions 1 to 10 plus "11+". Then come 11
    ''' columns each for lower bound, upper bound, median, total citations and article count.
    ''' </summary>
    Private Sub PmcWriteAverageCitationHeaders(ByRef swOut As StreamWriter)
        Dim i As Integer
        swOut.Write("File" & vbTab & "Geometric mean citations")
        For i = 1 To 10
            swOut.Write(vbTab & CStr(i))
        Next
        swOut.Write(vbTab & "11+")
        For i = 1 To 11
            swOut.Write(vbTab & CStr(i) & "L95")
        Next
        For i = 1 To 11
            swOut.Write(vbTab & CStr(i) & "U95")
        Next
        For i = 1 To 11
            swOut.Write(vbTab & CStr(i) & "_MedianCitations")
        Next
        For i = 1 To 11
            swOut.Write(vbTab & CStr(i) & "_TotalCitations")
        Next
        For i = 1 To 11
            swOut.Write(vbTab & CStr(i) & "_Articles")
        Next
        swOut.WriteLine()
    End Sub

    ''' <summary>
    ''' For each consecutive run of lines that share a PMC ID and a DOI, sums how many references
    ''' fall into each listed section and writes one row per run. The input must be grouped by those
    ''' two columns, because a key that reappears later starts a new row.
    ''' </summary>
    Public Sub PmcAverageCitationCountBySection(ByRef sPmcDoiReferencesBySectionFile As String, ByRef sSectionsToProcess As String, ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim i, iNum, iSec As Integer
        Dim sSectionArray() As String = sSectionsToProcess.Split("|")
        Dim sLine() As String
        Dim sPrevFile, sPrevDoi As String
        ' Slot 0 is Other, and slots 1 to n follow sSectionArray, matching the header order.
        Dim iFileNum(UBound(sSectionArray) + 1) As Integer
        Dim srIn As StreamReader = New StreamReader(sPmcDoiReferencesBySectionFile)
        Dim swOut As StreamWriter = New StreamWriter(sSaveFile)
        swOut.Write("SourcePmcID" & vbTab & "SourceDoi" & vbTab & "Other")
        For i = 0 To UBound(sSectionArray)
            swOut.Write(vbTab & sSectionArray(i))
        Next i
        swOut.WriteLine()
        Dim sInput As String = srIn.ReadLine
        If Not sInput Is Nothing Then
            sInput = srIn.ReadLine
        End If
        While Not sInput Is Nothing
            sLine = sInput.Split(vbTab)
            ' Lines with fewer than four fields are ignored and do not end a run.
            If Not UBound(sLine) < 3 Then
                'Code: vetcy1990275_284
                'Code: croamj200401_003

                If sLine(0) <> sPrevFile OrElse sLine(1) <> sPrevDoi Then
                    ' sPrevFile and sPrevDoi start as Nothing, which VB compares as equal to "",
                    ' so the first key change writes nothing. When a run is written, its counts
                    ' are then reset to zero.
                    If sPrevFile <> "" OrElse sPrevDoi <> "" Then
                        swOut.Write(sPrevFile & vbTab & sPrevDoi)
                        For i = 0 To UBound(iFileNum)
                            swOut.Write(vbTab & CStr(iFileNum(i)))
                        Next i
                        swOut.WriteLine()
                        For i = 0 To UBound(iFileNum)
                            iFileNum(i) = 0
                        Next i
                    End If
                    sPrevFile = sLine(0)
                    sPrevDoi = sLine(1)
                End If
                ' Column 3 holds references separated by spaces, so the space count plus one gives
                ' the number of references; for example, "a b c" gives 3. An empty field adds
                ' nothing.
                If sLine(3).Length > 0 Then
                    iNum = i_CountMatchingCharsInString(sLine(3), " ") + 1
                    iSec = i_PmcIdentifySection(sLine(2).ToLower)
                    ' A section number above 0 is used as the slot index directly. A result of 0
                    ' or less goes to Other.
                    If iSec > 0 Then
                        iFileNum(iSec) += iNum
                    Else
                        iFileNum(0) += iNum
                    End If
                End If
            End If
            sInput = srIn.ReadLine
        End While
        ' Writes the last run. A file with no data lines still gets one row with empty keys and
        ' zeros.
        swOut.Write(sPrevFile & vbTab & sPrevDoi)
        For i = 0 To UBound(iFileNum)
            swOut.Write(vbTab & CStr(iFileNum(i)))
        Next
        swOut.WriteLine()
        srIn.Close()
        swOut.Close()
    End Sub


    ''' <summary>
    ''' Copies the header line, then copies every data line that has a value other than the literal
    ''' "0" in any column from iFirstColumn on. It returns the number of data lines copied, and
    ''' lines too short to reach iFirstColumn are dropped.
    ''' </summary>
    Public Function i_PmcCopySearchMatchHits(ByRef sQueryMatchFile As String, ByVal iFirstColumn As Integer, ByRef sSaveFile As String, ByRef frmSearch As Search) As Integer
        Dim sLine() As String
        Dim iCol As Integer
        Dim iCount As Integer

        Dim srIn As StreamReader = New StreamReader(sQueryMatchFile)
        Dim swOut As StreamWriter = New StreamWriter(sSaveFile)
        Dim sInput As String = srIn.ReadLine 'assume this is a header line, reproduce it in the output file
        If Not sInput Is Nothing Then
            swOut.WriteLine(sInput)
            sInput = srIn.ReadLine
        End If
        While Not sInput Is Nothing
            sLine = sInput.Split(vbTab)
            If Not UBound(sLine) < iFirstColumn Then
                For iCol = iFirstColumn To UBound(sLine)
                    ' Any other text counts as a hit, including "" and "0.0". Exit For makes sure
                    ' a line is copied only once.
                    If sLine(iCol) <> "0" Then
                        swOut.WriteLine(sInput)
                        iCount += 1
                        ' The caption refreshes every 10 copied lines.
                        If iCount Mod 10 = 0 Then
                            frmSearch.Text = CStr(iCount)
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        Exit For
                    End If
                Next
            End If
            sInput = srIn.ReadLine
        End While
        srIn.Close()
        swOut.Close()
        Return iCount
    End Function
    ''' <summary>
    ''' The header has 25 pMatch columns and then 25 total columns, for 1996 to 2020. Each .txt file
    ''' in the folder whose path lacks "SummaryByYear" then adds its counts for that same fixed
    ''' range through the per-file routine.
    ''' </summary>
    Public Sub PmcCountFrequencyOfTextsInArticleBodiesSummariseByYear(ByRef sQueryMatchFilesFolder As String, ByVal iFirstColumn As Integer, ByVal iLastColumn As Integer, ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim Y As Integer
        Dim sFiles() As String = Directory.GetFiles(sQueryMatchFilesFolder, "*.txt")
        Dim swOut As New StreamWriter(sSaveFile)
        Dim iFile As Integer

        swOut.Write("File")
        For Y = 1996 To 2020
            swOut.Write(vbTab & CStr(Y) & "pMatch")
        Next Y
        For Y = 1996 To 2020
            swOut.Write(vbTab & CStr(Y) & "total")
        Next Y
        swOut.WriteLine()

        For iFile = 0 To UBound(sFiles)
            ' The caption updates before the name check, so skipped files are shown too.
            frmSearch.Text = "Processinng " & CStr(iFile + 1) & "/" & CStr(UBound(sFiles) + 1) & ": " & sFiles(iFile)
            System.Windows.Forms.Application.DoEvents()
            If sFiles(iFile).IndexOf("SummaryByYear") < 0 Then
                PmcCountFrequencyOfTextsInArticleBodiesSummariseByYearFile(sFiles(iFile), iFirstColumn, iLastColumn, 1996, 2020, swOut)
            End If
        Next iFile

        swOut.Close()
    End Sub
#End Region
End Module
