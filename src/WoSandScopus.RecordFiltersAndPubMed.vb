' Tab-separated bibliographic exports from Web of Science and Scopus are read line by line and
' filtered, rewritten or summarised into new files. The routines pull email addresses out of a
' column, tally authorship by email domain, drop records whose DOI or PubMed ID already appeared,
' drop journals with a low share of cited articles, sort records by how well their authors match
' their query, and fetch NCBI efetch records for each row. Each routine opens its own reader and
' writers and closes them before returning. Distinct strings are tracked through
' Trie.i_GetTriePositionForString, using parallel arrays and a count passed by reference. Callers
' grow these arrays by doubling before the count reaches their bound, and read an unchanged count
' as meaning the string was already stored. Some routines take 1-based column numbers and subtract
' one, while the journal, author-matching and PubMed routines use the indexes as given.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports System.Windows.Forms

Partial Module WoSandScopus
    Private id As Boolean

    ''' <summary>
    ''' Copies the header line unchanged, then rewrites each non-empty line with column iCol
    ''' (1-based) replaced by the text after its last "email: " marker, or by an empty field when
    ''' the marker is absent. Lines too short to have that column are copied as they are, and empty
    ''' lines are not written.
    ''' </summary>
    Public Sub ExtractEmailsFromColumn(ByRef sInputFile As String, ByVal iCol As Integer, ByRef sOutputFile As String)

        Dim tstrmReader As StreamReader = New StreamReader(sInputFile)
        Dim tstrmWriter As StreamWriter = New StreamWriter(sOutputFile)
        Dim sLine As String
        Dim sLineParts() As String

        Dim i As Integer, iAtPos As Integer

        sLine = tstrmReader.ReadLine
        tstrmWriter.WriteLine(sLine)
        sLine = tstrmReader.ReadLine
        ' Turns the 1-based column number into a 0-based index for sLineParts.
        iCol = (iCol - 1)

        Do While Not sLine Is Nothing
            If sLine <> "" Then
                sLineParts = sLine.Split(New Char() {ControlChars.Tab})
                If UBound(sLineParts) < iCol Then
                    tstrmWriter.WriteLine(sLine)
                Else
                    iAtPos = sLineParts(iCol).LastIndexOf("email: ")
                    If iAtPos >= 0 Then
                        Try
                            sLineParts(iCol) = sLineParts(iCol).Substring(iAtPos + 7)
                            ' Double quotes are stripped only when the first one is after position
                            ' 0.
                            If sLineParts(iCol).IndexOf("""") > 0 Then sLineParts(iCol) = sLineParts(iCol).Replace("""", "")
                        Catch excError As Exception
                            sLineParts(iCol) = ""
                        End Try
                    Else
                        sLineParts(iCol) = ""
                    End If

                    ' Rejoins the fields with tabs, writing the last one without a trailing tab so
                    ' the column count is unchanged.
                    For i = 0 To (UBound(sLineParts) - 1)
                        tstrmWriter.Write(sLineParts(i) & vbTab)
                    Next i
                    tstrmWriter.WriteLine(sLineParts(UBound(sLineParts)))
                End If
            End If
            sLine = tstrmReader.ReadLine
        Loop
        tstrmReader.Close()
        tstrmWriter.Close()
    End Sub
    ''' <summary>
    ''' Counts, for each email key, how often it appears as author 1 to 5, how often later (the
    ''' remainder), and a fractional count in which each record shares one unit among its addresses.
    ''' iLevel 1 keys on the part after "@", iLevel 2 on the part after the last dot, and any other
    ''' value on the whole address.
    ''' </summary>
    Public Sub AnalyseAuthorshipInWosData(ByVal sInputFile As String, ByVal iEmailCol As Integer, ByVal iLevel As Integer, ByVal sOutFile As String)

        'This reads from a WoS data file including emails.  It can analyse authorship by email address and thus determine the size of
        'author groups working together by assuming that a research group will all use the same extension on their email addresses.
        'This will not work for countries like Finland, which have completely standard email extensions.

        Dim iMaxTerms As Integer = 100000

        Dim i As Integer, j As Integer, k As Integer, m As Integer, iLastCount As Integer, iRemainder As Integer
        Dim sLine As String, sLastLine As String
        Dim sAuthorEmail(iMaxTerms) As String
        Dim sLineParts() As String
        Dim sEmails() As String
        Dim sEmail As String
        Dim iNumColonPosition(iMaxTerms) As Integer, iNumsColon(iMaxTerms) As Integer
        Dim iNumTerms As Integer
        Dim fFractionalCount(iMaxTerms) As Single
        Dim iResults(5, iMaxTerms) As Integer
        Dim tstrmReader As StreamReader = New StreamReader(sInputFile)
        Dim tstrmWriter As StreamWriter

        sLine = tstrmReader.ReadLine()
        iEmailCol = (iEmailCol - 1)
        Do While sLine IsNot Nothing
            ' Skips a line only when it matches the line just before it, so repeated adjacent
            ' records are counted once; sLastLine starts as Nothing, which VB compares as an empty
            ' string.
            If sLine <> sLastLine Then
                sLineParts = sLine.Split(New Char() {ControlChars.Tab})
                If UBound(sLineParts) >= iEmailCol Then
                    ' Fields of 5 characters or fewer are treated as holding no addresses.
                    If sLineParts(iEmailCol).Length > 5 Then
                        sEmails = sLineParts(iEmailCol).Split(New Char() {";"c})
                        For i = 0 To UBound(sEmails)
                            sEmail = sEmails(i).Trim
                            If iLevel = 1 Then
                                k = sEmail.IndexOf("@")
                                If k > 0 Then
                                    sEmail = sEmail.Substring(k + 1)
                                Else
                                    sEmail = ""
                                End If
                            ElseIf iLevel = 2 Then
                                k = sEmail.LastIndexOf(".")
                                If k > 0 Then
                                    sEmail = sEmail.Substring(k + 1)
                                Else
                                    sEmail = ""
                                End If
                            End If
                            If sEmail <> "" Then
                                ' Doubles all parallel arrays before the count reaches their
                                ' bound; iResults can be resized with Preserve because only its
                                ' last dimension changes.
                                If iNumTerms = iMaxTerms Then
                                    iMaxTerms = (iMaxTerms * 2)
                                    ReDim Preserve sAuthorEmail(iMaxTerms), iNumColonPosition(iMaxTerms), iNumsColon(iMaxTerms), fFractionalCount(iMaxTerms)
                                    ReDim Preserve iResults(5, iMaxTerms)
                                End If
                                ' Keys are lowercased, so addresses differing only in case share
                                ' one row; j is the row used in every parallel array.
                                j = Trie.i_GetTriePositionForString(sEmail.ToLower, sAuthorEmail, iNumColonPosition, iNumsColon, iNumTerms, False)
                                ' The share divides by all parts of the split, including skipped
                                ' ones, so with four entries each counted address receives 0.25.
                                fFractionalCount(j) += (1 / (UBound(sEmails) + 1))
                                ' The first five addresses go to columns 1 to 5 (i = 0 gives
                                ' column 1), and every later one goes to slot 0, the remainder.
                                If i < 5 Then
                                    m = i + 1
                                Else
                                    m = 0
                                End If
                                iResults(m, j) += 1
                            End If
                        Next i
                    End If
                End If
                sLastLine = sLine
            End If
            sLine = tstrmReader.ReadLine()
        Loop
        tstrmReader.Close()

        tstrmWriter = New StreamWriter(sOutFile)
        tstrmWriter.Write("Email" & vbTab)
        For i = 1 To 5
            tstrmWriter.Write("Author " & i & vbTab)
        Next i
        tstrmWriter.WriteLine("Remainder" & vbTab & "Fractional Total" & vbTab & "Total")
        ' Rows run from 1 to iNumTerms, matching the positions from the trie lookup. Total is the
        ' remainder plus the five position counts, so a key seen twice as author 1 and once as
        ' author 7 shows 2, 0, 0, 0, 0, remainder 1 and total 3.
        For j = 1 To iNumTerms
            iLastCount = iResults(0, j)
            tstrmWriter.Write(sAuthorEmail(j) & vbTab)
            For i = 1 To 5
                iLastCount += iResults(i, j)
                tstrmWriter.Write(iResults(i, j) & vbTab)
            Next i
            tstrmWriter.WriteLine(iResults(0, j) & vbTab & Format(fFractionalCount(j), "0.000") & vbTab & iLastCount)
        Next j
        tstrmWriter.Close()


    End Sub
    ''' <summary>
    ''' Every line, including the first, is scanned. An address longer than 5 characters is written
    ''' in its original case, together with the whole line, the first time its lowercase form is
    ''' seen.
    ''' </summary>
    Public Sub ExtractEmailsFromFile(ByVal sInputFile As String, ByVal iEmailCol As Integer, ByVal sOutFile As String)

        'This reads from a WoS data file including emails and saves each different email address with the line where it was first found.

        Dim iMaxTerms As Integer = 10000

        Dim sLine As String
        Dim sAuthorEmail(iMaxTerms) As String
        Dim sLineParts() As String
        Dim sEmails() As String
        Dim sEmail As String
        Dim iNumColonPosition(iMaxTerms) As Integer, iNumsColon(iMaxTerms) As Integer
        Dim iNumTerms As Integer, iNumIn As Integer
        Dim tstrmReader As StreamReader = New StreamReader(sInputFile)
        Dim tstrmWriter As New StreamWriter(sOutFile)

        sLine = tstrmReader.ReadLine()
        iEmailCol = (iEmailCol - 1)
        Do While sLine IsNot Nothing
            sLineParts = sLine.Split(New Char() {ControlChars.Tab})
            If UBound(sLineParts) >= iEmailCol Then
                If sLineParts(iEmailCol).Length > 5 Then
                    sEmails = sLineParts(iEmailCol).Split(New Char() {";"c})
                    For Each sEmail In sEmails
                        sEmail = sEmail.Trim
                        If sEmail.Length > 5 Then
                            If iNumTerms = iMaxTerms Then
                                iMaxTerms = (iMaxTerms * 2)
                                ReDim Preserve sAuthorEmail(iMaxTerms), iNumColonPosition(iMaxTerms), iNumsColon(iMaxTerms)
                            End If
                            ' The count is saved before the lookup so that a change afterwards
                            ' marks a new address.
                            iNumIn = iNumTerms
                            Trie.i_GetTriePositionForString(sEmail.ToLower, sAuthorEmail, iNumColonPosition, iNumsColon, iNumTerms, False)
                            If iNumIn <> iNumTerms Then
                                tstrmWriter.WriteLine(sEmail & vbTab & sLine)
                            End If
                        End If
                    Next
                End If
            End If
            sLine = tstrmReader.ReadLine()
        Loop
        tstrmReader.Close()
        tstrmWriter.Close()

        MsgBox("Saved " & iNumTerms & " different email addresses to " & sOutFile)


    End Sub
    ''' <summary>
    ''' Writes each line with a usable DOI or PubMed ID to sOutFile unless one of those identifiers
    ''' was already seen. Lines with neither go to a file named after sOutFile ending in
    ''' "_noInfo.txt", and the rest are dropped as duplicates; the first line is handled like any
    ''' other.
    ''' </summary>
    Public Sub FilterOutDOIandPubmedDuplicatesFromScopus(ByVal sInputTSVFile As String, ByVal iDoiCol As Integer, ByVal iPubMedCol As Integer, ByVal sOutFile As String)
        'This might not be necessary if you have used the filter by DOI options when downloading from Scopus/Embase.
        'But it is designed to get rid of non-DOI-containing duplicates as well.

        Dim iMaxTerms As Integer = 100000

        Dim bFoundAlready As Boolean
        Dim bPmOk As Boolean
        Dim bDoiOk As Boolean
        Dim iTotalCount As Integer
        Dim iNumWithInfo As Integer, iNumWithInfoButNoDuplicate As Integer
        Dim sLine As String
        Dim sDois(iMaxTerms) As String
        Dim sLineParts() As String
        Dim iDoiNumColonPosition(iMaxTerms) As Integer, iDoiNumsColon(iMaxTerms) As Integer
        Dim iNumDois As Integer
        Dim iLastNumTerms As Integer
        Dim sPubMeds(iMaxTerms) As String
        Dim iPubMedNumColonPosition(iMaxTerms) As Integer, iPubMedNumsColon(iMaxTerms) As Integer
        Dim iNumPubMeds As Integer
        Dim tstrmReader As StreamReader = New StreamReader(sInputTSVFile)
        Dim tstrmWriter As New StreamWriter(sOutFile)
        Dim tstrmWriterNoInfo As New StreamWriter(modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sOutFile) & "_noInfo.txt")


        sLine = tstrmReader.ReadLine()
        iDoiCol = (iDoiCol - 1)
        iPubMedCol = (iPubMedCol - 1)
        Do While sLine IsNot Nothing
            bFoundAlready = False
            bPmOk = False
            bDoiOk = False
            sLineParts = sLine.Split(New Char() {ControlChars.Tab})
            Application.DoEvents()
            ' Each line adds at most one entry to each store, so growing both stores when either
            ' count reaches the bound keeps room for this line.
            If iNumPubMeds = iMaxTerms Or iNumDois = iMaxTerms Then
                iMaxTerms = (iMaxTerms * 2)
                ReDim Preserve sDois(iMaxTerms), iDoiNumColonPosition(iMaxTerms), iDoiNumsColon(iMaxTerms)
                ReDim Preserve sPubMeds(iMaxTerms), iPubMedNumColonPosition(iMaxTerms), iPubMedNumsColon(iMaxTerms)
            End If
            If UBound(sLineParts) >= iDoiCol Then
                ' A DOI counts only with 13 to 49 characters and a PubMed ID only with 7 to 11;
                ' anything outside those ranges is treated as if the field were empty.
                If sLineParts(iDoiCol).Length > 12 AndAlso sLineParts(iDoiCol).Length < 50 Then
                    iLastNumTerms = iNumDois
                    bDoiOk = True
                    ' Both identifiers are stored before the decision, so a line rejected for a
                    ' repeated PubMed ID still records its DOI, and later lines sharing only that
                    ' DOI are dropped too.
                    Call Trie.i_GetTriePositionForString(sLineParts(iDoiCol).ToLower, sDois, iDoiNumColonPosition, iDoiNumsColon, iNumDois, False)
                    If iLastNumTerms = iNumDois Then bFoundAlready = True
                End If
            End If
            If UBound(sLineParts) >= iPubMedCol Then
                If sLineParts(iPubMedCol).Length > 6 AndAlso sLineParts(iPubMedCol).Length < 12 Then
                    iLastNumTerms = iNumPubMeds
                    bPmOk = True
                    Call Trie.i_GetTriePositionForString(sLineParts(iPubMedCol).ToLower, sPubMeds, iPubMedNumColonPosition, iPubMedNumsColon, iNumPubMeds, False)
                    If iLastNumTerms = iNumPubMeds Then bFoundAlready = True
                End If
            End If
            If bDoiOk Or bPmOk Then
                If Not bFoundAlready Then
                    tstrmWriter.WriteLine(sLine)
                    iNumWithInfoButNoDuplicate += 1
                End If
            Else
                tstrmWriterNoInfo.WriteLine(sLine)
                ' Despite its name, this counts the lines written to the no-info file.
                iNumWithInfo += 1
            End If
            sLine = tstrmReader.ReadLine()
            iTotalCount += 1
        Loop
        tstrmReader.Close()
        tstrmWriter.Close()
        tstrmWriterNoInfo.Close()
        ' Duplicates are derived as total minus kept minus no-info; for 100 lines with 70 kept and
        ' 5 without identifiers, 25 are reported as duplicates.
        MsgBox("Saved " & iNumWithInfoButNoDuplicate & " non-duplicates to " & sOutFile & vbCrLf & "There were " & iNumWithInfo & " without info and " & iTotalCount - iNumWithInfoButNoDuplicate - iNumWithInfo & " duplicates out of " & iTotalCount)

    End Sub
    ''' <summary>
    ''' Makes two passes over the same file. The first counts articles per journal and how many have
    ''' a citation value of at least 1; the second copies the header and only the lines whose
    ''' journal's cited share reaches fProportionNonZero.
    ''' </summary>
    Public Sub RemoveLowCitedJournalsFromScopusData(ByRef sInputScopus As String, ByVal iCitationCol As Integer, ByVal iJournalNameCol As Integer, _
                                                     ByVal fProportionNonZero As Double, ByRef sOutFile As String)

        ' Journals cannot outnumber data lines, so the line count plus one sizes every array
        ' without growth.
        Dim iInitialMaxJournals As Integer = modBasicFileOperations.i_CountLinesInFile(sInputScopus, False) + 1, iNumJournals As Integer

        Application.DoEvents()

        Dim sJournals(iInitialMaxJournals) As String
        Dim iJournalNumColonPosition(iInitialMaxJournals) As Integer
        Dim iJournalNumsColon(iInitialMaxJournals) As Integer
        Dim iArticles(iInitialMaxJournals) As Integer
        Dim iCited(iInitialMaxJournals) As Integer
        Dim iKeepJournal(iInitialMaxJournals) As Integer
        Dim sLine As String, sLineParts() As String, iCounter As Integer, iThisJournal As Integer

        Dim tstrmReader As StreamReader = New StreamReader(sInputScopus)
        sLine = tstrmReader.ReadLine()

        sLine = tstrmReader.ReadLine()
        Do While sLine IsNot Nothing
            sLineParts = sLine.Split(New Char() {ControlChars.Tab})
            ' Only lines that reach the citation column get a counter value. The second pass
            ' applies the same test, so iCounter maps each line to the journal index stored for it
            ' in iKeepJournal.
            If UBound(sLineParts) >= iCitationCol Then
                iCounter += 1
                ' Journal names are not lowercased, so names differing in case count as separate
                ' journals.
                iThisJournal = Trie.i_GetTriePositionForString(sLineParts(iJournalNameCol), sJournals, iJournalNumColonPosition, iJournalNumsColon, iNumJournals, False)
                iKeepJournal(iCounter) = iThisJournal
                iArticles(iThisJournal) += 1
                Try
                    If sLineParts(iCitationCol) <> "" Then
                        ' Val reads the leading number, so "12" counts as cited while a
                        ' non-numeric field does not.
                        If Val(sLineParts(iCitationCol)) >= 1 Then
                            iCited(iThisJournal) += 1
                        End If
                    End If
                Catch excError As Exception

                End Try
            End If
            sLine = tstrmReader.ReadLine()
        Loop
        tstrmReader.Close()

        Application.DoEvents()

        ' The per-journal table goes to a .log file beside sOutFile.
        Dim tstrmWriter As StreamWriter = New StreamWriter(modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sOutFile) & ".log")
        tstrmWriter.WriteLine("Journal" & vbTab & "Articles" & vbTab & "Cited" & vbTab & "Proportion cited" & vbTab & "Keep")
        Dim j As Integer
        Dim bKeepThisJournal(iNumJournals + 1) As Boolean
        Dim fProportionOfJournalCited As Double
        For j = 1 To iNumJournals
            ' A journal index exists only after an article was counted for it, so iArticles(j) is
            ' never zero here. For example, 3 cited out of 10 gives 0.300, which is kept when the
            ' threshold is 0.3 or lower.
            fProportionOfJournalCited = (iCited(j) / iArticles(j))
            If fProportionOfJournalCited >= fProportionNonZero Then
                bKeepThisJournal(j) = True
            Else
                bKeepThisJournal(j) = False
            End If
            tstrmWriter.WriteLine(sJournals(j) & vbTab & iArticles(j) & vbTab & iCited(j) & vbTab & Format(fProportionOfJournalCited, "0.000") & vbTab & bKeepThisJournal(j))
        Next j
        tstrmWriter.Close()

        ' The file is read again, so it must not change between the passes or the stored journal
        ' indexes would not line up with the lines.
        tstrmReader = New StreamReader(sInputScopus)
        Dim tstrmWriterFilteredScopus As New StreamWriter(sOutFile)
        sLine = tstrmReader.ReadLine()
        tstrmWriterFilteredScopus.WriteLine(sLine)

        iCounter = 0
        sLine = tstrmReader.ReadLine()
        Do While sLine IsNot Nothing
            sLineParts = sLine.Split(New Char() {ControlChars.Tab})
            If UBound(sLineParts) >= iCitationCol Then
                iCounter += 1
                If bKeepThisJournal(iKeepJournal(iCounter)) Then tstrmWriterFilteredScopus.WriteLine(sLine)
            End If
            sLine = tstrmReader.ReadLine()
        Loop
        tstrmReader.Close()
        tstrmWriterFilteredScopus.Close()

    End Sub
    ''' <summary>
    ''' The header goes to all four outputs, with two extra columns on the probability file. Rows
    ''' lacking the query column, or with an empty query, are written to none of them; column
    ''' indexes are used as given.
    ''' </summary>
    Public Sub ScopusRemoveNonmatchingAuthors(ByVal sInputTSVFile As String, ByVal iQueryCol As Integer, ByVal iAuthorCol As Integer, ByVal iAuthorIdCol As Integer, ByVal iAffiliationCol As Integer, ByRef sMatchFile As String, ByRef sNomatchFile As String, ByRef sUnknownFile As String, ByRef sProbabilityFile As String)
        'This function will scan a TSV file downloaded from Scopus and compare the authors and affiliations of each item
        'with those in its query, saving the items to the match, no match or unknown file, with the match probabilities in a separate file.

        Dim sLine As String, sLineParts() As String
        Dim iNumMatches As Integer
        Dim tstrmReader As StreamReader
        Dim tstrmWriterMatch As StreamWriter, tstrmWriterNomatch As StreamWriter, tstrmWriterUnknown As StreamWriter
        Dim tstrmWriterProbability As StreamWriter
        Dim iLineCount As Integer
        Dim asAuthors(), sAffiliations() As String

        ' The term arrays are reused for every row, with the counts passed by reference so each
        ' call sets how many entries are current.
        Dim sAuthorSearchTerms(10000) As String, sAffiliationSearchTerms(10000) As String
        Dim iNumAuthorTerms As Integer, iNumAffiliationTerms As Integer
        Dim dBiDirectionalAnalysisProbability As Double
        Dim iFirstMatchingAuthorPosition As Integer

        tstrmReader = New StreamReader(sInputTSVFile)
        tstrmWriterMatch = New StreamWriter(sMatchFile)
        tstrmWriterNomatch = New StreamWriter(sNomatchFile)
        tstrmWriterUnknown = New StreamWriter(sUnknownFile)
        tstrmWriterProbability = New StreamWriter(sProbabilityFile)
        sLine = tstrmReader.ReadLine()
        tstrmWriterMatch.WriteLine(sLine)
        tstrmWriterNomatch.WriteLine(sLine)
        tstrmWriterUnknown.WriteLine(sLine)
        tstrmWriterProbability.WriteLine(sLine & vbTab & "BiProb" & vbTab & "MatchingAuthorID")

        sLine = tstrmReader.ReadLine()
        Do While Not sLine Is Nothing
            sLineParts = sLine.Split(New Char() {ControlChars.Tab})

            iLineCount += 1
            Application.DoEvents()
            If UBound(sLineParts) >= iQueryCol Then
                If sLineParts(iQueryCol) <> "" Then
                    ' Get Scopus authors and affiliations
                    asAuthors = modBasicFileOperations.s_StripAccentMarks(sLineParts(iAuthorCol)).ToLower.Replace("-", " ").Split(New Char() {"|"c})
                    sAffiliations = modBasicFileOperations.s_StripAccentMarks(sLineParts(iAffiliationCol)).ToLower.Split(New Char() {"|"c})

                    Call GetAuthorsAndAffiliationsFromScopusQuery(sLineParts(iQueryCol), sAuthorSearchTerms, sAffiliationSearchTerms, iNumAuthorTerms, iNumAffiliationTerms)
                    dBiDirectionalAnalysisProbability = f_AuthorAndAffiliationMatch(sLineParts(iAuthorCol), sLineParts(iAffiliationCol), sAuthorSearchTerms, sAffiliationSearchTerms, iNumAuthorTerms, iNumAffiliationTerms, iFirstMatchingAuthorPosition)

                    ' Scores above 0.8 go to the match file and scores below -0.8 to the no-match
                    ' file. Everything else, including exactly 0.8 or -0.8, goes to the unknown
                    ' file, and every scored row also goes to the probability file.
                    Select Case dBiDirectionalAnalysisProbability
                        Case Is > 0.8
                            tstrmWriterMatch.WriteLine(sLine)
                            iNumMatches += 1
                        Case Is < -0.8
                            tstrmWriterNomatch.WriteLine(sLine)
                        Case Else
                            tstrmWriterUnknown.WriteLine(sLine)
                    End Select
                    tstrmWriterProbability.WriteLine(sLine & vbTab & Format(dBiDirectionalAnalysisProbability, "0.000") & vbTab & iFirstMatchingAuthorPosition)


                End If

            End If
            sLine = tstrmReader.ReadLine()
        Loop
        tstrmReader.Close()
        tstrmWriterMatch.Close()
        tstrmWriterNomatch.Close()
        tstrmWriterUnknown.Close()
        tstrmWriterProbability.Close()

    End Sub
    ''' <summary>
    ''' Saves one efetch response per row into sSaveFolder, preferring the PubMed or PMC ID column
    ''' over the DOI column. A negative column index turns that source off, and the first line of
    ''' sArticleFile is skipped as a header.
    ''' </summary>
    Public Sub PubMedGetArticleXml(ByRef sArticleFile As String, ByRef sDataBaseString As String, ByVal iDoiCol As Integer, ByVal iPmOrPmcIdCol As Integer, ByRef sEmailAddress As String, ByRef sSaveFolder As String, ByRef frmSearch As Search)

        'This subroutine retrieves from PubMed the Xml file corresponding to each article which is listed in the sArticleFile, which should have been downloaded from Scopus or WoS.

        Dim sLine As String
        Dim sLineParts() As String
        Dim sHtmlOrXml As String
        Dim sUrlString As String
        ' Rows must reach the larger of the two indexes before either field is read.
        Dim iLine As Integer, iMaxCol As Integer = Math.Max(iDoiCol, iPmOrPmcIdCol)
        Dim iNumLines As Integer = modBasicFileOperations.i_CountLinesInFile(sArticleFile, False)
        Dim sDoiOrId As String
        Dim sBaseUrl As String = "https://eutils.ncbi.nlm.nih.gov/entrez/eutils/efetch.fcgi?db=" & sDataBaseString & "&"
        Dim sEmail As String = "&email=" & sEmailAddress
        Dim tstrmReader As StreamReader = New StreamReader(sArticleFile)
        sLine = tstrmReader.ReadLine()

        sLine = tstrmReader.ReadLine()
        Do While sLine IsNot Nothing
            sLineParts = sLine.Split(New Char() {ControlChars.Tab})
            iLine += 1
            ' The form title shows progress, for example "12.5%: 25/200" at row 25 of 200.
            frmSearch.Text = Format(iLine / iNumLines, "0.0%") & ": " & iLine & "/" & iNumLines
            ' ResponsiveSleep(500) is called between requests, from the second row on.
            If iLine > 1 Then Call modBasicFileOperations.ResponsiveSleep(500)
            If UBound(sLineParts) >= iMaxCol Then
                If iPmOrPmcIdCol >= 0 AndAlso sLineParts(iPmOrPmcIdCol) <> "" Then
                    sDoiOrId = s_PmcOrPmIdFromURL(sLineParts(iPmOrPmcIdCol)).Trim
                    sUrlString = sBaseUrl & "id=" & sDoiOrId & sEmail
                ElseIf iDoiCol >= 0 AndAlso sLineParts(iDoiCol) <> "" Then
                    ' The DOI goes into the URL with its slash, but the file name uses "_", so
                    ' "10.1000/abc" is saved as "10.1000_abc.xml".
                    sDoiOrId = sLineParts(iDoiCol).Trim
                    sUrlString = sBaseUrl & "doi=" & sDoiOrId & sEmail
                    sDoiOrId = sDoiOrId.Replace("/", "_")
                Else
                    sUrlString = ""
                End If
                ' The ID or DOI ("/" as "_") becomes the file name, so any line whose name would
                ' resolve outside the save folder is skipped without a download.
                If sUrlString <> "" AndAlso b_PathIsInsideFolder(sSaveFolder & "\", sSaveFolder & "\" & sDoiOrId & ".xml") Then
                    sHtmlOrXml = JSON.s_GetPageWaitAndTryAgainIfCantGetSimple(sUrlString, Nothing)
                    Call modBasicFileOperations.SaveTextToFile(sHtmlOrXml, sSaveFolder & "\" & sDoiOrId & ".xml", False)
                End If
            End If
            sLine = tstrmReader.ReadLine()
        Loop
        tstrmReader.Close()
    End Sub
    ''' <summary>
    ''' Writes a copy of sArticleFile with 16 metadata columns appended, fetched by PubMed or PMC ID
    ''' when present and otherwise by DOI. Rows too short for both columns, or with neither
    ''' identifier, are left out. Rows whose response has 20 characters or fewer are written without
    ''' the extra columns.
    ''' </summary>
    Public Sub PubMedGetArticleMetadata(ByRef sArticleFile As String, ByRef sDataBaseString As String, ByVal iDoiCol As Integer, ByVal iPmOrPmcIdCol As Integer, ByRef sEmailAddress As String, ByRef sSaveFile As String, ByRef frmSearch As Search)

        'This subroutine retrieves from PubMed the Xml file corresponding to each article which is listed in the sArticleFile, which should have been downloaded from Scopus or WoS.

        Dim sLine As String
        Dim sLineParts() As String
        Dim sHtmlOrXml As String
        Dim sUrlString As String
        Dim iLine As Integer, iMaxCol As Integer = Math.Max(iDoiCol, iPmOrPmcIdCol)
        Dim iNumLines As Integer = modBasicFileOperations.i_CountLinesInFile(sArticleFile, False)
        Dim sTitle As String, sAuthors As String, sJournalFull As String, sJournalAbbrev As String, sPublicationYear As String
        Dim sVolume As String, sIssue As String, sPages As String, sArticleType As String, sDoi As String, sPubMedId As String, sPmcId As String
        Dim sIssn As String, sIssnEPub As String
        Dim sAbstract As String, sKeywords As String
        Dim sBaseUrl As String = "https://eutils.ncbi.nlm.nih.gov/entrez/eutils/efetch.fcgi?db=" & sDataBaseString & "&"
        Dim sEmail As String = "&tool=my_tool&email=" & sEmailAddress
        Dim tstrmReader As StreamReader = New StreamReader(sArticleFile)
        Dim tstrmWriter As New StreamWriter(sSaveFile)
        sLine = tstrmReader.ReadLine()
        tstrmWriter.WriteLine(sLine & vbTab & "Title" & vbTab & "Authors" & vbTab & "Journal" & vbTab & "JournalAbbrev" & vbTab & "Issn" & vbTab & "IssnEpub" & vbTab & _
                    "Year" & vbTab & "Volume" & vbTab & "Issue" & vbTab & "Pages" & vbTab & "ArticleType" & vbTab & "Doi" & vbTab & "PMID" & vbTab & "PMCID" & vbTab & _
                    "Abstract" & vbTab & "Keywords")
        sLine = tstrmReader.ReadLine()
        Do While sLine IsNot Nothing
            sLineParts = sLine.Split(New Char() {ControlChars.Tab})
            iLine += 1
            frmSearch.Text = Format(iLine / iNumLines, "0.0%") & ": " & iLine & "/" & iNumLines
            ' Each row after the first waits 200 ms and then processes pending UI messages;
            ' ResponsiveSleep(334) is also called after every row.
            If iLine > 1 Then
                System.Threading.Thread.Sleep(200)
                Application.DoEvents()
            End If
            If UBound(sLineParts) >= iMaxCol Then
                If iPmOrPmcIdCol >= 0 AndAlso sLineParts(iPmOrPmcIdCol) <> "" Then
                    sUrlString = sBaseUrl & "id=" & s_PmcOrPmIdFromURL(sLineParts(iPmOrPmcIdCol)).Trim & sEmail
                ElseIf iDoiCol >= 0 AndAlso sLineParts(iDoiCol) <> "" Then
                    sUrlString = sBaseUrl & "doi=" & sLineParts(iDoiCol).Trim & sEmail
                Else
                    sUrlString = ""
                End If
                If sUrlString <> "" Then
                    sHtmlOrXml = JSON.s_GetPageWaitAndTryAgainIfCantGetSimple(sUrlString, Nothing)
                    ' In verbose mode the raw response is also saved, named as sSaveFile followed
                    ' by the row number and ".json.txt".
                    If ResultsFilesProcessing.bgVerbose AndAlso sHtmlOrXml <> "" Then modBasicFileOperations.SaveTextToFile(sHtmlOrXml, sSaveFile & iLine & ".json.txt", False)
                    If sHtmlOrXml.Length > 20 Then
                        ' ExtractEfetchMetadata fills the ByRef strings, which are then appended
                        ' in the same order as the header columns.
                        ExtractEfetchMetadata(sHtmlOrXml, sTitle, sAuthors, sJournalFull, sJournalAbbrev, sIssn, sIssnEPub, sPublicationYear, sVolume, sIssue, sPages, sArticleType, sDoi, sPubMedId, sPmcId, sAbstract, sKeywords)
                        tstrmWriter.WriteLine(sLine & vbTab & sTitle & vbTab & sAuthors & vbTab & sJournalFull & vbTab & sJournalAbbrev & vbTab & sIssn & vbTab & sIssnEPub & vbTab & sPublicationYear & vbTab & _
                                              sVolume & vbTab & sIssue & vbTab & sPages & vbTab & sArticleType & vbTab & sDoi & vbTab & sPubMedId & vbTab & sPmcId & vbTab & sAbstract & vbTab & sKeywords)
                    Else
                        tstrmWriter.WriteLine(sLine)
                    End If
                End If
            End If
            sLine = tstrmReader.ReadLine()
            Call modBasicFileOperations.ResponsiveSleep(334)
        Loop
        tstrmReader.Close()
        tstrmWriter.Close()
    End Sub
    ''' <summary>
    ''' Resolves both paths to absolute form, so ".." parts are applied, and accepts sPath only if
    ''' it starts with the folder plus one separator, ignoring case. For folder "C:\out\", the path
    ''' "C:\out\..\x.xml" becomes "C:\x.xml" and is refused, and the added separator stops
    ''' "C:\out2\x.xml" from passing as inside "C:\out". Any exception from GetFullPath, such as one
    ''' for an invalid character, yields False.
    ''' </summary>
    Private Function b_PathIsInsideFolder(ByVal sFolder As String, ByVal sPath As String) As Boolean
        Try
            Dim sBase As String = Path.GetFullPath(sFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim sFull As String = Path.GetFullPath(sPath)
            Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
        Catch excError As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the text after the first "PMC" when it appears after the start, so "id/PMC123456"
    ''' gives "123456". A string that starts with "PMC", or does not contain it, is returned
    ''' unchanged.
    ''' </summary>
    Public Function s_PmcOrPmIdFromURL(ByRef sURL As String) As String
        Dim iPos As Integer = sURL.IndexOf("PMC")
        If iPos > 0 AndAlso iPos < sURL.Length - 2 Then
            Return sURL.Substring(iPos + 3)
        Else
            Return sURL
        End If
    End Function
End Module
