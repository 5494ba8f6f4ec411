' Builds journal-by-broad-field tables from tab-delimited Scopus API result files, copies records
' from selected journals into per-field, per-year files with each article kept once, converts
' records to an id, title and abstract form with JSON escapes, and assembles regression tables.
' Broad fields come from a two-digit code at the start of each file name, mapped to 0..26 by
' subtracting 10. Journals and article ids are held in trie-style arrays (values, less and more
' pointers, and a count) that callers pass by reference and grow by doubling before each lookup.
' PersonalHomePage holds one page's HTML and extracts links, an email and a country name from it.
Imports System.Math
Imports System.IO
Imports Microsoft.VisualBasic.FileIO


Partial Module WoSandScopus
    ''' <summary>
    ''' Writes one output file per year, named root plus year plus ".txt"; the year's index, not the
    ''' year itself, selects the slice of iJournalFields written.
    ''' </summary>
    Private Sub SaveJournalsByBroadFieldAndYear(ByRef iYears() As Integer, ByRef sJournal() As String, ByVal iJournalCount As Integer, ByRef iJournalFields(,,) As Integer, ByRef sRootSaveFile As String)
						For iYear As Integer = 0 To UBound(iYears)
								Call SaveJournalsByBroadField(iYear, sJournal, iJournalCount, iJournalFields, sRootSaveFile & iYears(iYear) & ".txt")
						Next
    End Sub
    ''' <summary>
    ''' Writes one year's tab-delimited matrix: header columns 0 to 26 are broad field codes minus
    ''' 10, and each row is a journal name followed by its 27 flags. Only journal slots 1 to
    ''' iJournalCount are written, so slot 0 never appears.
    ''' </summary>
    Private Sub SaveJournalsByBroadField(ByVal iYearIndex As Integer, ByRef sJournal() As String, ByVal iJournalCount As Integer, ByRef iJournalFields(,,) As Integer, ByRef sSaveFile As String)
        Dim i As Integer, j As Integer
        Dim swOut As New StreamWriter(sSaveFile)
        swOut.Write("Journal")
        For i = 0 To 26
            swOut.Write(vbTab & i)
        Next i
        swOut.WriteLine()
        For j = 1 To iJournalCount
            swOut.Write(sJournal(j)) : For i = 0 To 26 : swOut.Write(vbTab & iJournalFields(i, iYearIndex, j)) : Next i : swOut.WriteLine()
        Next
        swOut.Close()
    End Sub
    Private Sub ListJournalsByBroadFieldAndYearFromFile(ByRef sScopusFile As String, ByRef iYearIndex As Integer, ByVal iYearsUbound As Integer, _
                                         ByRef sJournal() As String, ByRef iJournalLessPtr() As Integer, ByRef iJournalMorePtr() As Integer, ByRef iJournalCount As Integer, _
                                         ByRef iJournalFields(,,) As Integer, ByRef iJournalMax As Integer)
        Dim i As Integer, j As Integer
        ' A file named "12..." gives field 2; codes outside 10..36 make the array write below go
        ' out of range.
        Dim iField As Integer = i_BroadFieldOfScopusFile(sScopusFile) - 10
        Dim srIn As New StreamReader(sScopusFile)
        Dim sLine As String = srIn.ReadLine
        ' The first line is a header and is skipped.
        If sLine IsNot Nothing Then sLine = srIn.ReadLine
        Do While sLine IsNot Nothing
            Dim sLineList() As String = sLine.Split(vbTab)
            If UBound(sLineList) >= igScopusApiPublicationCol Then
                ' Growth happens before the lookup so a newly inserted journal always has a slot.
                ' Capacity 1000 reached becomes 2000. The journal dimension is last because ReDim
                ' Preserve can only resize the last dimension.
                If iJournalCount = iJournalMax Then ' need to reallocate everything
                    iJournalMax *= 2
                    ReDim Preserve sJournal(iJournalMax), iJournalLessPtr(iJournalMax), iJournalMorePtr(iJournalMax), iJournalFields(26, iYearsUbound, iJournalMax)
                End If
                j = i_GetTriePositionForString(sLineList(igScopusApiPublicationCol), sJournal, iJournalLessPtr, iJournalMorePtr, iJournalCount, False)
                ' The value is a presence flag, so several articles from one journal in the same
                ' field and year still leave it at 1.
                iJournalFields(iField, iYearIndex, j) = 1
            End If
            sLine = srIn.ReadLine
        Loop
        srIn.Close()
    End Sub

    ''' <summary>
    ''' Opens 27 field files per year and routes each source file to its field's writer. The header
    ''' comes from the first matching file of the first year and is reused for every output; an
    ''' empty first folder makes the index 0 lookup fail. The article id arrays are created once
    ''' here and shared by all years and files, so an id is written only the first time it is met
    ''' anywhere.
    ''' </summary>
    Private Sub CopyJournalsInOneBroadFieldAndAllYear(ByRef sScopusApiRoot As String, ByRef iYears() As Integer, _
                                                        ByRef sJournal() As String, ByRef iJournalLessPtr() As Integer, ByRef iJournalMorePtr() As Integer, ByRef iJournalCount As Integer, ByRef bJournalSelected() As Boolean, _
                                                        ByRef sSaveFolder As String, ByRef frmSearch As Search)

        Dim i As Integer, j As Integer, k As Integer, l As Integer

        ' Initial capacity only; the per-file routine doubles it, and passing the arrays by
        ' reference keeps the grown copies here.
        Dim iArticleMax As Integer = 1000000
        Dim iArticleScopusId(iArticleMax) As Long, iArticleScopusIDLessPtr(iArticleMax) As Integer, iArticleScopusIDMorePtr(iArticleMax) As Integer, iArticleCount As Integer
        Dim swOut(26) As StreamWriter
        Dim sFolder As String = s_ScopusApiMainFilesFolderMatchingYear(sScopusApiRoot, iYears(0))
        Dim sFile As String = Directory.GetFiles(sFolder, "*_ScopusResults.txt")(0)
        Dim sHeader As String = s_FirstLineOfFile(sFile)
        Dim sAllFiles() As String

        For i = 0 To UBound(iYears)
            LookBusyAgain("2: Copying records in relevant journals in " & iYears(i), frmSearch, i + 1, UBound(iYears) + 1)

            For l = 0 To 26
                ' For l = 2 and year 2020 this creates "Broad12 2020.txt" inside sSaveFolder,
                ' which is given without a trailing separator.
                swOut(l) = New StreamWriter(sSaveFolder & "\Broad" & l + 10 & " " & iYears(i) & ".txt")
                swOut(l).WriteLine(sHeader)
            Next

            sFolder = s_ScopusApiMainFilesFolderMatchingYear(sScopusApiRoot, iYears(i))
            sAllFiles = Directory.GetFiles(sFolder, "*_ScopusResults.txt")
            For k = 0 To UBound(sAllFiles)

                l = i_BroadFieldOfScopusFile(sAllFiles(k)) - 10

                Call CopyNewArticlesInSelectedJournalsFromFile(sAllFiles(k), _
                                                               sJournal, iJournalLessPtr, iJournalMorePtr, iJournalCount, bJournalSelected, _
                                                               iArticleScopusId, iArticleScopusIDLessPtr, iArticleScopusIDMorePtr, iArticleCount, iArticleMax, swOut(l))
            Next k

            For l = 0 To 26
                swOut(l).Close()
            Next
            ' Lets the form process pending messages between years during a long run.
            Application.DoEvents()
        Next i

    End Sub

    ''' <summary>
    ''' Copies a row only when its journal is selected and its Scopus id has not been stored before,
    ''' keeping the original line text unchanged.
    ''' </summary>
    Private Sub CopyNewArticlesInSelectedJournalsFromFile(ByRef sScopusFile As String, _
                                                            ByRef sJournal() As String, _
                                                            ByRef iJournalLessPtr() As Integer, ByRef iJournalMorePtr() As Integer, ByRef iJournalCount As Integer, _
                                                            ByRef bJournalSelected() As Boolean, _
                                                            ByRef iArticleScopusId() As Long, ByRef iArticleScopusIDLessPtr() As Integer, ByRef iArticleScopusIDMorePtr() As Integer, _
ByRef iArticleCount As Integer, ByRef iArticleMax As Integer, ByRef swOut As StreamWriter)
        Dim j As Integer, k As Integer, [iN] As Integer, l As Long
        Dim srIn As New StreamReader(sScopusFile)
        Dim sLine As String = srIn.ReadLine
        If sLine IsNot Nothing Then sLine = srIn.ReadLine
        Do While sLine IsNot Nothing
            Dim sLineList() As String = sLine.Split(vbTab)
            If UBound(sLineList) >= igScopusApiPublicationCol Then
                ' 1st part: Does publication occur in bJournalSelected()
                j = i_GetTriePositionForString(sLineList(igScopusApiPublicationCol), sJournal, iJournalLessPtr, iJournalMorePtr, iJournalCount, False)
                ' bJournalSelected is indexed by the journal's trie slot, so it must stay in step
                ' with sJournal.
                If bJournalSelected(j) Then
                    If iArticleCount = iArticleMax Then ' need to reallocate everything
                        iArticleMax *= 2
                        ReDim Preserve iArticleScopusId(iArticleMax), iArticleScopusIDLessPtr(iArticleMax), iArticleScopusIDMorePtr(iArticleMax)
                    End If

                    ' The count is saved before the lookup; the code treats a rise afterwards as
                    ' meaning the id was new. With 500 stored ids before and 501 after, the line
                    ' is written; an id seen in an earlier file or year leaves the count at 500
                    ' and is dropped.
                    [iN] = iArticleCount
                    l = i_ScopusRecordId(sLineList(igScopusApiIdCol))
                    k = i_GetTriePositionForLong(l, iArticleScopusId, iArticleScopusIDLessPtr, iArticleScopusIDMorePtr, iArticleCount, False)
                    If iArticleCount > [iN] Then
                        swOut.WriteLine(sLine)
                    End If
                End If
            End If

            sLine = srIn.ReadLine
        Loop
        srIn.Close()
    End Sub

    Public Function i_BroadFieldOfScopusFile(ByRef sFilenameAndPath As String) As Integer
        ' A name starting "27_..." gives 27; non-numeric first characters give 0 through Val, and
        ' names shorter than two characters make Substring throw.
        Return CInt(Val(s_FileNameOfFile(sFilenameAndPath).Substring(0, 2)))
    End Function


    ''' <summary>
    ''' Converts every file matching the pattern, writing each to a file of the same name with the
    ''' ending "_4json.txt".
    ''' </summary>
    Public Sub ConvertScopusApiFormatToIDTabTitleAbstract(ByRef sFolder As String, ByRef sFilenamePattern As String, ByVal iTitleCol As Integer, _
                                                        ByVal iAbstractCol As Integer, _
                                                        ByRef frmSearch As Search)
        Dim sFiles() As String = Directory.GetFiles(sFolder, sFilenamePattern)
        For i As Integer = 0 To UBound(sFiles)
            Call ConvertScopusApiFormatToIDTabTitleAbstractFile(sFiles(i), iTitleCol, iAbstractCol, s_FilenameNewEnding(sFiles(i), "_4json.txt"))

        Next
    End Sub

    Public Sub ConvertScopusApiFormatToIDTabTitleAbstractFile(ByRef sFile As String, ByVal iTitleCol As Integer, _
                                                        ByVal iAbstractCol As Integer, _
                                                        ByRef sSaveFile As String)
        Dim srIn As New StreamReader(sFile)
        Dim swOut As New StreamWriter(sSaveFile)

        Dim sLine As String = srIn.ReadLine
        If sLine IsNot Nothing Then sLine = srIn.ReadLine
        Do While sLine IsNot Nothing
            Dim sLineList() As String = sLine.Split(vbTab)
            ' Only the abstract column is range-checked, so the title and id columns are assumed
            ' to lie at or before it.
            If UBound(sLineList) >= iAbstractCol Then
                ' The results are not captured, so the line written below relies on these calls
                ' altering the array elements in place.
                EscapeLineForJson(sLineList(iTitleCol))
                EscapeLineForJson(sLineList(iAbstractCol))
                ' VB has no backslash escapes, so "\n" is written as two characters, giving a JSON
                ' newline escape and keeping each record on one line. An id "SCOPUS_ID:123" with
                ' title T and abstract A becomes "123", a tab, then T\nAbstract\nA.
                swOut.WriteLine(sLineList(igScopusApiIdCol).Replace("SCOPUS_ID:", "") & vbTab & sLineList(iTitleCol) & "\nAbstract\n" & sLineList(iAbstractCol))
            End If
            sLine = srIn.ReadLine
        Loop
        srIn.Close()
        swOut.Close()
    End Sub


    Public Sub MakeSetOfRegressionFilesForScopusApiWithChatGptScores(ByRef sInFolder As String, ByVal iChatGptCol As Integer, ByVal iFilenameCommonPartLength As Integer, ByVal iFilenameYearStart As Integer, _
                                                                        ByRef sCountries As String, ByRef sOutFolder As String, ByRef frmSearch As Search)
        ' sCountries is a string of comma delimited country names. The order of the country names is important because if an article includes multiple country names only the first is used
        ' sOutFolder for output file should be ..\GPTBatchOutputProcessed
        ' Creates separate regression file for each value in the first iFilenameCommonPartLength characters of filename, which must be sorted together so splitting input
        ' file only known when opening and closing them and at non-zero value of iFilenameCommonPartLength
        Dim sCountryName() As String = sCountries.Split(",")
        Dim sFiles() As String = Directory.GetFiles(sInFolder, "*.txt")
        Dim i As Integer
        If UBound(sFiles) < 0 Then Exit Sub
        ' Prefixes, years and a sort index are sized to the file count; iSort starts as 0..n-1 and
        ' is reordered instead of the file list.
        Dim sPrefix() As String = New String(UBound(sFiles)) {}, sFilenameAndPath As String, iSort(UBound(sFiles)) As Integer, iYear(UBound(sFiles)) As Integer
        Dim swOut, swOut2 As StreamWriter, sSortedFile As String
        For i = 0 To UBound(sFiles)
            sFilenameAndPath = s_FileNameOfFile(sFiles(i))
            iSort(i) = i
            ' The prefix length must not exceed the file name length or Substring throws.
            If iFilenameCommonPartLength > 0 Then sPrefix(i) = sFilenameAndPath.Substring(0, iFilenameCommonPartLength)
            If iFilenameYearStart >= 0 Then iYear(i) = CInt(Val(sFilenameAndPath.Substring(iFilenameYearStart, 4)))
        Next i
        If iFilenameCommonPartLength > 0 Then
            ' Sort by sPrefix() - can't rely on order in sFiles()
            Call QuickSortStringsViaIndex(sPrefix, iSort, 0, UBound(sFiles))
            ' Consecutive sorted files with equal prefixes share one output. With length 2,
            ' "A1_2020.txt", "A1_2021.txt" and "B2_2020.txt" give A1.txt holding two files' rows
            ' and B2.txt holding one, each with a single header.
            For i = 0 To UBound(sFiles)
                If i > 0 Then If sPrefix(iSort(i)) <> sPrefix(iSort(i - 1)) Then swOut.Close()
                If i = 0 OrElse sPrefix(iSort(i)) <> sPrefix(iSort(i - 1)) Then
                    ' sOutFolder is concatenated directly, so it must end with a path separator.
                    sSortedFile = sOutFolder & sPrefix(iSort(i)) & ".txt"
                    ' The message only warns; the file is still overwritten once it is dismissed.
                    If File.Exists(sSortedFile) Then MsgBox("Warning! File about to be overwritten!" & vbCrLf & sSortedFile)
                    swOut = New StreamWriter(sSortedFile)
                    MakeRegressionOutputForScopusApiWithChatGptScores_Header(sCountryName, "", swOut)
                End If
                ' The extra text passed here is not written by the row routine, and the header is
                ' written with "", so header and row column counts match.
                MakeRegressionOutputForScopusApiWithChatGptScores(sFiles(iSort(i)), iChatGptCol, sCountryName, vbTab & "Year", swOut)
            Next
            swOut.Close()
        Else
            MsgBox("Not done")
        End If
    End Sub

    ''' <summary>
    ''' Each row holds id, combined title and abstract length, its natural log, year, one column per
    ''' listed country, then the ChatGPT column copied as text.
    ''' </summary>
    Private Sub MakeRegressionOutputForScopusApiWithChatGptScores(ByRef sInfile As String, ByVal iChatGptCol As Integer, _
                                                      ByRef sCountryName() As String, ByRef sExtraTextForLines As String, _
                                                      ByRef swOut As StreamWriter)
        ' Assumes one line of header which is ignored in processing
        ' Finds first field in Affiliation(s)
        Dim j As Integer
        Dim sFirstAuthorCountry As String
								Dim srIn As New StreamReader(sInfile)
								Dim sLine As String = srIn.ReadLine
								If sLine IsNot Nothing Then sLine = srIn.ReadLine
								Do While sLine IsNot Nothing
                Dim sLineList() As String = sLine.Split(vbTab)
                If UBound(sLineList) >= iChatGptCol Then
										' An empty title and abstract give 0, whose Log is
										' negative infinity.
										Dim iLen As Integer = sLineList(igScopusApiTitleCol).Length + sLineList(igScopusApiAbstractCol).Length
                    ' A 10-character title and 90-character abstract give 100 and 4.605170.
                    swOut.Write(i_ScopusID(sLineList(igScopusApiIdCol)) & vbTab & iLen & vbTab & Format(Log(iLen), "0.000000") & vbTab & s_GetYearOrScopusYear(sLineList(igScopusApiDateCol)))
                    sFirstAuthorCountry = s_ScopusFirstAuthorCountryAffiliation(sLineList(igScopusApiCountryCol))
                    For j = 0 To UBound(sCountryName)
                        ' Each country gets its own column from i_TextEqual comparing it with the
                        ' first author's country, in the order given in sCountries.
                        swOut.Write(vbTab & i_TextEqual(sCountryName(j), sFirstAuthorCountry))
                    Next j
                    swOut.WriteLine(vbTab & sLineList(iChatGptCol))
                End If
            sLine = srIn.ReadLine
								Loop
        srIn.Close()
    End Sub
    Private Sub MakeRegressionOutputForScopusApiWithChatGptScores_Header(ByRef sCountryName() As String, ByRef sExtraTextForLines As String, _
                                                      ByRef swOut As StreamWriter)
        ' Column names follow the same order as the values written by the row routine.
        swOut.Write("ID" & vbTab & "AbsTitleLen" & vbTab & "AbsTitleLogLen" & vbTab & "Year")
        For Each s As String In sCountryName
            swOut.Write(vbTab & s)
        Next
        swOut.WriteLine(sExtraTextForLines & vbTab & "ChatGPT")
    End Sub


End Module
''' <summary>
''' Keeps one page's HTML with its URL and source file name; the search methods below all work on
''' that stored HTML.
''' </summary>
Public Class PersonalHomePage
    Private pageHTML As String
    Private sourceFileName As String
    Private pageURL As String

    ''' <summary>
    ''' The URL and file name are assigned before reading, so a failed read returns False with them
    ''' updated while pageHTML keeps its previous content.
    ''' </summary>
    Public Function loadPageFromFile(ByRef sFileName As String, ByRef sURL As String) As Boolean
        Try
            pageURL = sURL
            sourceFileName = sFileName
            Dim sr As New StreamReader(sFileName)
            pageHTML = sr.ReadToEnd()
            sr.Close()
            loadPageFromFile = True
        Catch ex As Exception
            loadPageFromFile = False
        End Try
    End Function

    Public Sub loadPageFromString(ByRef sPageHTML As String, ByRef sURL As String)
        ' Clearing the name lets the next savePage adopt its own file name as the source.
        sourceFileName = ""
        pageURL = sURL
        pageHTML = sPageHTML
    End Sub


    Public Sub savePage(ByRef sFileName As String)
        ' The first save name is recorded only when no source name is set; the page is written on
        ' every call.
        If sourceFileName = "" Then sourceFileName = sFileName
        Dim sw As New StreamWriter(sFileName)
        sw.Write(pageHTML)
        sw.Close()
    End Sub

    Public Sub extractLinkURLsAndAnchorTexts(ByRef sURLs() As String, ByRef sAnchorText() As String, ByRef iURLCount As Integer)
        ' Both link extractors receive the stored URL together with the HTML.
        Call ExtractURLsAndAnchorTextsRegEx(pageURL, pageHTML, sURLs, sAnchorText, iURLCount, False)
    End Sub

    Public Sub extractLinkURLs(ByRef sURLs() As String, ByRef iURLCount As Integer)
        Call ExtractURLsRegEx(pageURL, pageHTML, sURLs, iURLCount)
    End Sub

    Private Function findFirstOccurrenceOfAnyText(ByRef sText() As String, ByRef iTextCount As Integer, _
                                                    Optional ByVal iStartPos As Integer = 100, Optional ByVal iEndPos As Integer = 0) As Integer
        ' returns position in pageHTML of a first occurrence of any element of sText before iEndPos, otherwise iEndPos
        Dim i As Integer, j As Integer, N As Integer
        ' iStartPos is not used; each search runs from the start of the page.
        If iEndPos = 0 Then iEndPos = pageHTML.Length - 10
        N = iEndPos
        For i = 1 To iTextCount
            j = pageHTML.IndexOf(sText(i))
            ' Matches at index 0 are ignored. With markers first found at 500 and 300 and iEndPos
            ' 1000, the result is 300; with no match before 1000 it stays 1000.
            If j > 0 Then If j < iEndPos Then If N > j Then N = j
        Next
        Return N
    End Function

    Private Function findAnyText(ByRef sText() As String, ByRef iTextCount As Integer, _
                                 Optional ByVal iStartPos As Integer = 100, Optional ByVal iEndPos As Integer = 0) As Integer
        ' returns number in the range 1..iTextCount if any element of sText() occurs before iEndPos, otherwise returns 0
        Dim i As Integer, j As Integer
        If iEndPos = 0 Then iEndPos = pageHTML.Length - 10
        ' Returns the first list entry found, not the earliest on the page: "Spain" at 900 as
        ' entry 1 and "Chile" at 200 as entry 2 with end 1000 give 1.
        For i = 1 To iTextCount
            j = pageHTML.IndexOf(sText(i))
            If j > 0 Then
                If j < iEndPos Then Return i
            End If
        Next
        Return 0
    End Function

    Public Function extractEmailAndCountryOccurringBeforeAnyMarker(ByRef sEndMarker() As String, ByVal iEndMarkerCount As Integer, _
                                                                   ByRef sCountry() As String, ByRef iCountryCount As Integer, _
                                                                   ByVal bIsHTML As Boolean) As String
        ' Finds first element of endMarker occurring in the page
        ' If no endMarker found then continues to end of document minus 10 characters
        ' Looks for any element of sCountry() before the end of search and adds it to end of email
        Dim iStartPos As Integer = 100
        Dim iEndPos As Integer = pageHTML.Length - 10
        Dim iLocalEndPos As Integer, iLocalCountryPos As Integer

        iEndPos = findFirstOccurrenceOfAnyText(sEndMarker, iEndMarkerCount, iStartPos, iEndPos)

        iLocalCountryPos = findAnyText(sCountry, iCountryCount, iStartPos, iEndPos)
        ' No country before the end position gives "" even if an email exists.
        If iLocalCountryPos = 0 Then Return ""

        ' The country is appended directly with no separator; if no email is found, only the
        ' country name is returned.
        Return extractEmail(iStartPos, iEndPos) & sCountry(iLocalCountryPos)
    End Function

    Public Function extractEmail(Optional ByVal iStartPos As Integer = 100, Optional ByVal iEndPos As Integer = 0) As String
        ' If iEndPos = 0 then defaults to end of file
        ' Finds next '@'. Works backwards to first character that's not a lower case char or '-' or '.' and then works forwards from '@'

        If iEndPos = 0 Then iEndPos = pageHTML.Length - 10
        ' The start of the '@' search is clamped to lie between 0 and the page length.
        Dim iPos As Integer = pageHTML.IndexOf("@", Max(0, Min(iStartPos + 1, pageHTML.Length)))
        Dim i As Integer, iStartLocalPart As Integer, iEndLocalPart As Integer, iAtPos As Integer, sEmail As String
        ' The loop ends when IndexOf returns -1 or the next '@' lies at or past the end position.
        Do While iPos > iStartPos And iPos < iEndPos
            i = iPos - 1
            ' Scans left over characters allowed in addresses; i stops on the first other
            ' character, or at iStartPos, and that position is excluded from the result.
            Do While i > iStartPos
                Select Case pageHTML.Substring(i, 1)
                    Case ".", "a" To "z", "A" To "Z", "0" To "9", "_", "-", "@"
                    Case Else
                        Exit Do
                End Select
                i -= 1
            Loop
            iStartLocalPart = i
            i = iPos + 1
            ' The forward scan also accepts '%' so encoded sequences like %20 stay in the text for
            ' TidyEmail to remove.
            Do While i < pageHTML.Length
                Select Case pageHTML.Substring(i, 1)
                    Case ".", "a" To "z", "A" To "Z", "0" To "9", "_", "-", "@", "%"
                    Case Else
                        Exit Do
                End Select
                i += 1
            Loop
            iEndLocalPart = i
            If iPos - iStartLocalPart > 1 AndAlso iEndLocalPart - iPos > 3 AndAlso iEndLocalPart - iStartLocalPart < 150 Then
                sEmail = pageHTML.Substring(iStartLocalPart + 1, iEndLocalPart - iStartLocalPart - 1) : TidyEmail(sEmail)
                ' The '@' is found again because tidying can shift it; a result at 0 means nothing
                ' remains before it.
                iAtPos = sEmail.IndexOf("@")
                If iAtPos > 0 Then If wantedEmail(sEmail, iAtPos) Then Return sEmail
            End If
            ' The next search starts three characters on, skipping the two characters after this
            ' '@'.
            iPos = pageHTML.IndexOf("@", iPos + 3)
        Loop
        Return ""
    End Function

    Private Sub TidyEmail(ByRef sEmail As String)
        ' Replacements run only when the sequence occurs after index 0; an occurrence only at
        ' index 0 is left, and leading or trailing dots are then trimmed.
        If sEmail.IndexOf("%20") > 0 Then sEmail = sEmail.Replace("%20", "")
        If sEmail.IndexOf("%22") > 0 Then sEmail = sEmail.Replace("%22", "")
        If sEmail.IndexOf("--") > 0 Then sEmail = sEmail.Replace("--", "")
        sEmail = sEmail.Trim("."c)
    End Sub

    Private Function wantedEmail(ByRef sEmail As String, ByVal iAtPos As Integer) As Boolean
        ' Returns False for strings that are not used in regarded emails
        ' Otherwise returns True

        If sEmail.IndexOf(".", iAtPos + 1) < 0 Then Return False ' Force email to be name@xxx.xxx
        If sEmail.IndexOf("..") >= 0 OrElse _
            sEmail.IndexOf("webmaster@") >= 0 OrElse _
            sEmail.IndexOf("info@") >= 0 OrElse _
            sEmail.IndexOf("mail@") >= 0 OrElse _
            sEmail.IndexOf("office@") >= 0 OrElse _
            sEmail.IndexOf("helpdesk@") >= 0 OrElse _
            sEmail.IndexOf("help@") >= 0 OrElse _
            sEmail.IndexOf("web@") >= 0 OrElse _
            sEmail.IndexOf("post@") >= 0 OrElse _
            sEmail.IndexOf("www@") >= 0 OrElse _
            sEmail.IndexOf("support@") >= 0 OrElse _
            sEmail.IndexOf("@", iAtPos + 1) >= 0 OrElse _
            sEmail.IndexOf("contact@") >= 0 OrElse _
            sEmail.IndexOf("redak") >= 0 OrElse _
            sEmail.IndexOf("admin@") >= 0 OrElse _
            sEmail.IndexOf("kontact@") >= 0 Then
            Return False
        Else
            Return True
        End If
    End Function

End Class
