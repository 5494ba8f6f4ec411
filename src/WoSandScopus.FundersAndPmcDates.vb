' Summarises a tab-separated export of articles by funder and extracts publication metadata and
' dates from PMC-style XML. ScopusApiFundingForFile reads one row per article and sorts each row
' into a bucket: a funder, university or missing, or unknown. It writes the mean, SD and
' confidence bars per bucket to a companion file and to a shared writer the caller owns.
' StandardiseFunderName rewrites funder names in place before they are looked up.
' PmcExtractPublicationDatesFromXML scans the XML line by line with state flags and writes one
' tab-separated row per article, using s_PmcCountryOfAffiliation for the country column.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Xml
Imports System.Xml.XPath

Partial Module WoSandScopus
#Region "APIs and use of APIs"

#Region "Funding"
    ''' <summary>
    ''' Column indexes are zero-based positions in the tab-split row. sUni must be sorted and is
    ''' searched over entries 1 to iUnisCount. swOut is written to but not closed here, so the
    ''' caller can collect several files into one summary.
    ''' </summary>
    Private Sub ScopusApiFundingForFile(ByRef sScopusFile As String, ByVal iFunderCol As Integer, ByVal iScoreCol As Integer, _
                                        ByVal iNlcsCol As Integer, ByVal iAuthorsLogCol As Integer, _
                                        ByRef sUni() As String, ByVal iUnisCount As Integer, ByRef swOut As StreamWriter)
        'OK this is what we want to do to begin with.
        'Get the funder names
        'check whether the funder is a university
        'if it is not a university, get the funder's TriePosition
        'Filter on those funded outside university system
        'Analyse and save

        Dim iMaxNumberOfLines As Integer = i_CountLinesInFile(sScopusFile, False)
        'Trie nodes, sTrieChars() = letter at each node, iTrieStart() = start of links at each node,
        'iTrieArrayEntry() = point to first link at each node
        Dim sTrieChars(iMaxNumberOfLines) As String, iTrieStart(iMaxNumberOfLines) As Int32, iTrieArrayEntry(iMaxNumberOfLines) As Int32
        ' Each i_GetTriePositionForString call updates this. After the read loop the code relies
        ' on every returned position being at most iTrieCount, because each per-funder array is
        ' sized iTrieCount + 2.
        Dim iTrieCount As Integer
        Dim iFunderScore(iMaxNumberOfLines) As Integer
        ' Per-row arrays are filled from index 1 by iThisFunderCount, and slot 0 is unused. In
        ' iFunded, 1 marks a non-university funder and 0 marks a university or an empty funder
        ' cell.
        Dim iTriePos(iMaxNumberOfLines) As Integer, iFunded(iMaxNumberOfLines) As Integer, iThisFunderCount As Integer
        Dim dFunderNlcs(iMaxNumberOfLines) As Double, dFunderAuthorsLog(iMaxNumberOfLines) As Double
        ' A row must have at least this many columns for every index used below to exist, and
        ' shorter rows are skipped at the UBound test.
        Dim iLastColRequired As Integer = {iFunderCol, iScoreCol, iNlcsCol, iAuthorsLogCol}.Max

        Dim srReadFunders As StreamReader = New StreamReader(sScopusFile)
        Dim swStatsIn As New StreamWriter(s_FilenameNewEnding(sScopusFile, "_stats_in.text"))
        swStatsIn.WriteLine("Funded" & vbTab & "LogAuthors" & vbTab & "Nlcs" & vbTab & "Score")
        ' Writes the header row of the stats input file before any data rows.
        Dim dTemp As Double, sLine As String = srReadFunders.ReadLine
        ' The first line read is the header, so the loop starts on the second line, and an empty
        ' file never enters the loop.
        If sLine IsNot Nothing Then sLine = srReadFunders.ReadLine 'Throw away the header
        Do While sLine IsNot Nothing
            'Get the funder(s) on each line and check whether it is a university
            'If it is not, get the Trie position for each funder
            Dim sFields() As String = sLine.Split(vbTab)
            If UBound(sFields) >= iLastColRequired Then
                iThisFunderCount += 1
                ' Val returns 0 for text with no leading number, so a malformed cell counts as a
                ' zero score rather than raising an error.
                iFunderScore(iThisFunderCount) = Val(sFields(iScoreCol))
                dFunderNlcs(iThisFunderCount) = Val(sFields(iNlcsCol))
                dFunderAuthorsLog(iThisFunderCount) = Val(sFields(iAuthorsLogCol))
                If sFields(iFunderCol) <> "" Then
                    ' Only the first pipe-separated funder is classified, and any later co-funders
                    ' on the same row are ignored.
                    Dim sFunderFields() As String = sFields(iFunderCol).Split("|")
                    ' Standardising before the university search and the trie lookup makes
                    ' spelling variants land on the same list entry or trie position.
                    If sFunderFields(0) <> "" Then StandardiseFunderName(sFunderFields(0))
                    ' A positive result from the sorted-list search is treated as a match. When
                    ' the university list is empty the search is skipped, so every named funder
                    ' counts as non-university.
                    If iUnisCount > 0 AndAlso i_FastFindStringInSortedList(sFunderFields(0), sUni, 1, iUnisCount) > 0 Then
                        'This is a university funder - funder filtering goes here
                        iFunded(iThisFunderCount) = 0
                        ' A university row keeps trie position 0 here. The grouping loop moves it
                        ' into the last slot anyway, because only rows with iFunded = 1 use their
                        ' trie position.
                        iTriePos(iThisFunderCount) = 0
                    Else
                        iFunded(iThisFunderCount) = 1 'This is a non-university funder
                        'Get the Trie position of the funder
                        If sFunderFields(0) <> "" Then iTriePos(iThisFunderCount) = _
                        i_GetTriePositionForString(sFunderFields(0), sTrieChars, iTrieStart, iTrieArrayEntry, iTrieCount, False)
                    End If
                End If
                ' The log-authors column is undone as ln(1 + n). For example, 1.0986 gives exp − 1
                ' = 2 authors, and the stats line records ln 2 = 0.693. Rows with fewer than one
                ' recovered author are left out of that file.
                dTemp = Math.Exp(dFunderAuthorsLog(iThisFunderCount)) - 1
                If dTemp > 0.5 Then swStatsIn.WriteLine(iFunded(iThisFunderCount) & vbTab & Format(Math.Log(dTemp), "0.000") & vbTab & sFields(iNlcsCol) & vbTab & sFields(iScoreCol))
            End If
            sLine = srReadFunders.ReadLine
        Loop
        srReadFunders.Close()

        ' With no usable rows, no funding file is created and nothing is written to swOut.
        If iThisFunderCount = 0 Then
            swStatsIn.Close()
            Exit Sub
        End If

        'Analyse for bibliometrics grouped by funder
        'for this we will need:
        'Trie position of each funder - iTriePos(iFunderCount) / No. of unique funders - iTrieCount
        Dim dSummedScore(iTrieCount + 1) As Double, dSummedNlcs(iTrieCount + 1) As Double, dSummedLogAuthors(iTrieCount + 1) As Double
        Dim dSumSquaredScore(iTrieCount + 1) As Double, dSumSquaredNlcs(iTrieCount + 1) As Double
        Dim dSumSquaredLogAuthors(iTrieCount + 1) As Double, iTotalArticles(iTrieCount + 1) As Integer
        Dim iUnisTriePos As Integer
        For i = 1 To iThisFunderCount
            If iFunded(i) = 1 Then
                iUnisTriePos = iTriePos(i)
            Else
                iUnisTriePos = iTrieCount + 1 'we are lumping unis and missing funder info together, iTriePos = 0 if unknown or unused
            End If
            iTotalArticles(iUnisTriePos) += 1
            dSummedScore(iUnisTriePos) += iFunderScore(i)
            dSummedNlcs(iUnisTriePos) += dFunderNlcs(i)
            dSummedLogAuthors(iUnisTriePos) += dFunderAuthorsLog(i)
            ' Sums of squares are kept so the SD can be found in one pass without storing each
            ' bucket's values.
            dSumSquaredScore(iUnisTriePos) += iFunderScore(i) * iFunderScore(i)
            dSumSquaredNlcs(iUnisTriePos) += dFunderNlcs(i) * dFunderNlcs(i)
            dSumSquaredLogAuthors(iUnisTriePos) += dFunderAuthorsLog(i) * dFunderAuthorsLog(i)
        Next i
        swStatsIn.Close()

        Dim dFunderMeanScore(iTrieCount + 1) As Double, dFunderMeanNlcs(iTrieCount + 1) As Double, dFunderMeanLogAuthors(iTrieCount + 1) As Double
        Dim dFunderSdScore(iTrieCount + 1) As Double, dFunderSdNlcs(iTrieCount + 1) As Double, dFunderSdLogAuthors(iTrieCount + 1) As Double
        ' Empty buckets keep a mean and SD of 0. A bucket with one article gets a mean but keeps
        ' SD 0, because the n − 1 divisor would be zero.
        For iUniTriePos = 0 To iTrieCount + 1
            If iTotalArticles(iUniTriePos) > 0 Then
                dFunderMeanScore(iUniTriePos) = dSummedScore(iUniTriePos) / iTotalArticles(iUniTriePos)
                dFunderMeanNlcs(iUniTriePos) = dSummedNlcs(iUniTriePos) / iTotalArticles(iUniTriePos)
                dFunderMeanLogAuthors(iUniTriePos) = dSummedLogAuthors(iUniTriePos) / iTotalArticles(iUniTriePos)
                If iTotalArticles(iUniTriePos) > 1 Then
                    ' Sample SD is sqrt((Σx² − n·mean²)/(n − 1)). For scores 2 and 4: Σx² = 20,
                    ' mean = 3, 20 − 2·9 = 2, divided by 1 gives 2, so SD ≈ 1.414.
                    dFunderSdScore(iUniTriePos) = Math.Sqrt((dSumSquaredScore(iUniTriePos) - iTotalArticles(iUniTriePos) * dFunderMeanScore(iUniTriePos) * _
                    dFunderMeanScore(iUniTriePos)) / (iTotalArticles(iUniTriePos) - 1))
                    dFunderSdNlcs(iUniTriePos) = Math.Sqrt((dSumSquaredNlcs(iUniTriePos) - iTotalArticles(iUniTriePos) * dFunderMeanNlcs(iUniTriePos) * _
                 dFunderMeanNlcs(iUniTriePos)) / (iTotalArticles(iUniTriePos) - 1))
                    dFunderSdLogAuthors(iUniTriePos) = Math.Sqrt((dSumSquaredLogAuthors(iUniTriePos) - iTotalArticles(iUniTriePos) * dFunderMeanLogAuthors(iUniTriePos) * _
                     dFunderMeanLogAuthors(iUniTriePos)) / (iTotalArticles(iUniTriePos) - 1))
                End If
            End If
        Next iUniTriePos
        ' Entry 0 keeps its default of 0, so after this loop every slot maps to itself before the
        ' sort.
        Dim iTriePosArray(iTrieCount + 1) As Integer
        For iUniTriePos = 1 To iTrieCount + 1
            iTriePosArray(iUniTriePos) = iUniTriePos
        Next iUniTriePos

        ' The counts and the index array go in together. The output loop then visits buckets in
        ' the order the sort leaves in iTriePosArray.
        QuickSortNumbersDescendingViaIndex(iTotalArticles, iTriePosArray, 0, iTrieCount + 1)
        Dim swStats As New StreamWriter(s_FilenameNewEnding(sScopusFile, "funding.text"))
        swOut.WriteLine(sScopusFile)
        ' These two labels overwrite the node letters in the bucket slots that have no funder
        ' name, so every output row gets a readable first column.
        sTrieChars(0) = "Unknown funder" : sTrieChars(iTrieCount + 1) = "No funding info"
        swOut.WriteLine("Funder" & vbTab & "Articles" & vbTab & "ScoreMean" & vbTab & "ScoreSd" & vbTab & "ScoreLower95bar" & vbTab & "ScoreUpper95bar" & _
                        vbTab & "NlcsMean" & vbTab & "NlcsSd" & vbTab & "NlcsLower95bar" & vbTab & "NlcsUpper95Bar" & _
                        vbTab & "AuthorsGeoMean" & vbTab & "LogAuthorsSd" & vbTab & "AuthorsGeoMeanLower95bar" & vbTab & "AuthorsGeoMeanUpper95Bar")
        swStats.WriteLine("Funder" & vbTab & "Articles" & vbTab & "ScoreMean" & vbTab & "ScoreSd" & vbTab & "ScoreLower95bar" & vbTab & "ScoreUpper95bar" & _
                        vbTab & "NlcsMean" & vbTab & "NlcsSd" & vbTab & "NlcsLower95bar" & vbTab & "NlcsUpper95Bar" & _
                        vbTab & "AuthorsGeoMean" & vbTab & "LogAuthorsSd" & vbTab & "AuthorsGeoMeanLower95bar" & vbTab & "AuthorsGeoMeanUpper95Bar")
        Dim iUniTriePosFromArray As Integer, dScoreLower As Double, dScoreUpper As Double, dNlcsLower As Double, dNlcsUpper As Double
        Dim dAuthorsLower As Double, dAuthorsUpper As Double
        For iUniTriePos = 0 To iTrieCount + 1
            iUniTriePosFromArray = iTriePosArray(iUniTriePos)
            ' Each call fills the lower and upper values for one measure from its mean, SD and
            ' article count, and the two values are written out as given.
            Call MeanConfidenceIntervalBars(dFunderMeanScore(iUniTriePosFromArray), dFunderSdScore(iUniTriePosFromArray), iTotalArticles(iUniTriePosFromArray), dScoreLower, dScoreUpper)
            Call MeanConfidenceIntervalBars(dFunderMeanNlcs(iUniTriePosFromArray), dFunderSdNlcs(iUniTriePosFromArray), iTotalArticles(iUniTriePosFromArray), dNlcsLower, dNlcsUpper)
            Call MeanConfidenceIntervalBars(dFunderMeanLogAuthors(iUniTriePosFromArray), dFunderSdLogAuthors(iUniTriePosFromArray), iTotalArticles(iUniTriePosFromArray), dAuthorsLower, dAuthorsUpper)
            'Now convert the log author confidence bars into geometric mean bars
            Dim dTempAuthorsGeoMean As Double = dFunderMeanLogAuthors(iUniTriePosFromArray)
            ' The mean log is replaced by its back-transformed count, so the AuthorsGeoMean column
            ' holds exp(mean) − 1. The SD column stays on the log scale.
            dFunderMeanLogAuthors(iUniTriePosFromArray) = Math.Exp(dTempAuthorsGeoMean) - 1
            ' The bars are rebuilt on the count scale, so they are uneven. For a mean log of ln 3
            ' (geo mean 2) and a bar of 0.2, the upper bar is e^1.2986 − 1 − 2 ≈ 0.664 and the
            ' lower bar is 2 − (e^0.8986 − 1) ≈ 0.544.
            dAuthorsUpper = Math.Exp(dTempAuthorsGeoMean + dAuthorsUpper) - 1 - dFunderMeanLogAuthors(iUniTriePosFromArray)
            dAuthorsLower = dFunderMeanLogAuthors(iUniTriePosFromArray) - (Math.Exp(dTempAuthorsGeoMean - dAuthorsLower) - 1)
            swOut.WriteLine(sTrieChars(iUniTriePosFromArray) & vbTab & iTotalArticles(iUniTriePosFromArray) & vbTab & Format(dFunderMeanScore(iUniTriePosFromArray), "0.000000") & _
            vbTab & Format(dFunderSdScore(iUniTriePosFromArray), "0.000000") & vbTab & Format(dScoreLower, "0.000000") & vbTab & Format(dScoreUpper, "0.000000") & _
            vbTab & Format(dFunderMeanNlcs(iUniTriePosFromArray), "0.000000") & vbTab & Format(dFunderSdNlcs(iUniTriePosFromArray), "0.000000") & vbTab & _
            Format(dNlcsLower, "0.000000") & vbTab & Format(dNlcsUpper, "0.000000") & _
            vbTab & Format(dFunderMeanLogAuthors(iUniTriePosFromArray), "0.000000") & vbTab & Format(dFunderSdLogAuthors(iUniTriePosFromArray), "0.000000") & _
            vbTab & Format(dAuthorsLower, "0.000000") & vbTab & Format(dAuthorsUpper, "0.000000"))
            swStats.WriteLine(sTrieChars(iUniTriePosFromArray) & vbTab & iTotalArticles(iUniTriePosFromArray) & vbTab & Format(dFunderMeanScore(iUniTriePosFromArray), "0.000000") & _
            vbTab & Format(dFunderSdScore(iUniTriePosFromArray), "0.000000") & vbTab & Format(dScoreLower, "0.000000") & vbTab & Format(dScoreUpper, "0.000000") & _
            vbTab & Format(dFunderMeanNlcs(iUniTriePosFromArray), "0.000000") & vbTab & Format(dFunderSdNlcs(iUniTriePosFromArray), "0.000000") & vbTab & _
            Format(dNlcsLower, "0.000000") & vbTab & Format(dNlcsUpper, "0.000000") & _
            vbTab & Format(dFunderMeanLogAuthors(iUniTriePosFromArray), "0.000000") & vbTab & Format(dFunderSdLogAuthors(iUniTriePosFromArray), "0.000000") & _
            vbTab & Format(dAuthorsLower, "0.000000") & vbTab & Format(dAuthorsUpper, "0.000000"))
        Next iUniTriePos

        ' A blank line separates this file's table from the next one the caller writes to the same
        ' swOut.
        swOut.WriteLine()
        swStats.Close()


    End Sub
    ''' <summary>
    ''' Works in place through ByRef. The character and word replacements run first, so the
    ''' exact-name tests below compare the already rewritten text. At most one branch of the ElseIf
    ''' chain applies.
    ''' </summary>
    Public Sub StandardiseFunderName(ByRef sFunder As String)
        ' Each listed two-character sequence becomes the single accented letter shown, so names
        ' with the sequence and names with the letter compare equal.
        If sFunder.IndexOf("’") >= 0 Then sFunder = sFunder.Replace("’", "'")
        If sFunder.IndexOf("Ã£") >= 0 Then sFunder = sFunder.Replace("Ã£", "ã")
        If sFunder.IndexOf("Ã" & ChrW(160)) >= 0 Then sFunder = sFunder.Replace("Ã" & ChrW(160), "à")
        If sFunder.IndexOf("Ã¥") >= 0 Then sFunder = sFunder.Replace("Ã¥", "å")
        If sFunder.IndexOf("Ã§") >= 0 Then sFunder = sFunder.Replace("Ã§", "ç")
        If sFunder.IndexOf("Ãª") >= 0 Then sFunder = sFunder.Replace("Ãª", "ê")
        If sFunder.IndexOf("Ã©") >= 0 Then sFunder = sFunder.Replace("Ã©", "é")
        If sFunder.IndexOf("Ã³") >= 0 Then sFunder = sFunder.Replace("Ã³", "ó")
        If sFunder.IndexOf("Ã¶") >= 0 Then sFunder = sFunder.Replace("Ã¶", "ö")
        If sFunder.IndexOf("Ã¼") >= 0 Then sFunder = sFunder.Replace("Ã¼", "ü")
        'Deal with "of" versus "Of"
        If sFunder.IndexOf(" Of ") >= 0 Then sFunder = sFunder.Replace(" Of ", " of ")
        If sFunder.IndexOf(" &amp; ") >= 0 Then sFunder = sFunder.Replace(" &amp; ", " and ")
        'Deal with other standardisations
        If sFunder = "Wellcome" Then
            sFunder = "Wellcome Trust"
        ElseIf sFunder = "Alzheimer Society" Then
            sFunder = "Alzheimer's Society"
        ElseIf sFunder = "Arts and Humanities Research Board" Then
            sFunder = "Arts and Humanities Research Council"
        ElseIf sFunder = "Association of Anaesthetists of Great Britain" Then
            sFunder = "Association of Anaesthetists of Great Britain and Ireland"
        ElseIf sFunder = "Centrum for Idrottsforskning" Then
            sFunder = "Centrum för idrottsforskning"
        ElseIf sFunder = "City University London" Then
            sFunder = "City, University of London"
        ElseIf sFunder = "City, University London" Then
            sFunder = "City, University of London"
        ElseIf sFunder = "Coordenação de Aperfeiçoamento de Pessoal de NÃ" & ChrW(173) & "vel Superior" Then
            sFunder = "Coordenação de Aperfeiçoamento de Pessoal de Nível Superior"
        ElseIf sFunder = "Department for Children Schools and Families" Then
            sFunder = "Department for Children, Schools and Families"
        ElseIf sFunder = "Direction Générale de lâ" & ChrW(128) & ChrW(153) & "Armement" Then
            sFunder = "Direction Générale de l'Armement"
        ElseIf sFunder.IndexOf("FP7 ") = 0 Then
            sFunder = "FP7/H2020"
        ElseIf sFunder.IndexOf("H2020 ") = 0 Then
            sFunder = "FP7/H2020"
        ElseIf sFunder.IndexOf("Horizon 2020 Framework Programme") = 0 Then
            sFunder = "FP7/H2020"
        ElseIf sFunder.IndexOf("Horizon 2020") = 0 Then
            sFunder = "FP7/H2020"
        ElseIf sFunder.IndexOf("Seventh Framework Programme") = 0 Then
            sFunder = "FP7/H2020"
        ElseIf sFunder = "Higher Education Commision, Pakistan" Then
            sFunder = "Higher Education Commission, Pakistan"
        ElseIf sFunder = "Kingâ" & ChrW(128) & ChrW(153) & "s College London" Then
            sFunder = "King's College London"
        ElseIf sFunder = "Kings College London" Then
            sFunder = "King's College London"
        ElseIf sFunder = "Shell Exploration and Production Company" Then
            sFunder = "Shell"
        End If
        'Other corrections made in script 'unique funder names.txt'
    End Sub
#End Region

#Region "PMC"
#Region "Current version (including conversion to XML and PubMed)"
    ''' <summary>
    ''' Reads the file as plain text, not as parsed XML, so each tag must fall on the line where the
    ''' matching test expects it. All per-article values build up in local variables and are written
    ''' and reset when a closing article tag is seen. Lines after the last closing tag are never
    ''' written.
    ''' </summary>
    Public Sub PmcExtractPublicationDatesFromXML(ByRef sXMLFileMultipleArticles As String, _
                                 ByRef sSaveFile As String, ByRef frmSearch As Search)
        'The coding of "<article>" and "</article>" is OK at the time of writing (16/8/2016).
        Dim sDoi As String = "", sPmc As String = "", sTitle As String = "", sFunders As String = "", sFundingStatement As String = ""
        Dim sSurname As String = "", sjournal As String = "", sEmail As String = "", sType As String = "", sYear As String = ""
        Dim sCorrespAffRef As String = "", sCorrespAffiliation As String = ""
        Dim sAuthorSurname As String = "", sAuthorEmail As String = "", sAuthorAff As String = "", iPos As Integer
        Dim sPmcCountry As String = "", sAcknowledgements As String = ""
        Dim sReceivedDates(2) As String, sAcceptedDates(2) As String
        Dim iArticleCount As Integer, srReadPmcXML As New StreamReader(sXMLFileMultipleArticles), swOut As New StreamWriter(sSaveFile)
        Dim bSearchForHeaderLevels As Boolean = True
        Dim bMultiLineAff As Boolean = False, bHistory As Boolean = False
        Dim bsinglelineaff As Boolean = False, bSingleLineAuthorCorrespAff As Boolean = False, bMultiLineAck As Boolean = False
        Dim bSingleLineReceived As Boolean = False, bSingleLineAccepted As Boolean = False, bMultiLineFunding As Boolean = False, bSingleLineYear As Boolean = False, bSingleLineTitle As Boolean = False

        Dim sReceived As String, sAccepted As String
        swOut.WriteLine("Pmc" & vbTab & "Doi" & vbTab & "Year" & vbTab & "Title" & vbTab & "Journal" & vbTab & "Type/Subject" & vbTab & "Corresponder" & vbTab & "Corresponder Email" & vbTab & "Corresponder Affiliation" & vbTab & "Corresponder Country" & vbTab & "Received" & vbTab & "Accepted" & vbTab & "Funders" & vbTab & "Funding Statement" & vbTab & "Acknowledgement")
        Dim sLine As String = srReadPmcXML.ReadLine
        Do While sLine IsNot Nothing
            ' A record is only written when its closing tag appears, and the values gathered since
            ' the previous closing tag form one row.
            If sLine.IndexOf("</article>") >= 0 Then
                'New article starts - print the results for the article
                iArticleCount += 1
                ' Every 100th article updates the progress display with the running count and the
                ' current title.
                If iArticleCount Mod 100 = 0 Then LookBusyAgain(iArticleCount & ": " & sTitle, frmSearch, 0, 0)
                ' Dates are joined as day-month-year, and missing parts leave gaps. A received
                ' date with only a year becomes "--2015". ReDim clears the arrays for the next
                ' article.
                sReceived = sReceivedDates(0) & "-" & sReceivedDates(1) & "-" & sReceivedDates(2)
                ReDim sReceivedDates(2)
                sAccepted = sAcceptedDates(0) & "-" & sAcceptedDates(1) & "-" & sAcceptedDates(2)
                ReDim sAcceptedDates(2)
                ' The country comes from the corresponding affiliation text collected for this
                ' article.
                sPmcCountry = s_PmcCountryOfAffiliation(sCorrespAffiliation)
                swOut.WriteLine(sPmc & vbTab & sDoi & vbTab & sYear & vbTab & sTitle & vbTab & sjournal & vbTab & sType & vbTab & sSurname & vbTab & sEmail & vbTab & _
                sCorrespAffiliation & vbTab & sPmcCountry & vbTab & sReceived & vbTab & sAccepted & vbTab & sFunders.Trim("|") & vbTab & sFundingStatement & vbTab & sAcknowledgements)
                'Now reset values
                sDoi = "" : sPmc = "" : sTitle = "" : sjournal = ""
                sYear = "" : sSurname = "" : sType = "" : sEmail = "" : sCorrespAffiliation = "" : sPmcCountry = "" : sReceived = "" : sAccepted = ""
                sFunders = "" : sFundingStatement = "" : sAcknowledgements = "" : sAuthorSurname = "" : sAuthorEmail = "" : sAuthorAff = "" : sCorrespAffRef = ""
                bSingleLineAuthorCorrespAff = False : bsinglelineaff = False : bMultiLineAck = False
                bSingleLineYear = False : bMultiLineFunding = False : bMultiLineAff = False : bHistory = False : bSearchForHeaderLevels = True
                bSingleLineReceived = False : bSingleLineAccepted = False : bSingleLineTitle = False
            Else
                ' Header fields are only searched until the front section closes. This stops body
                ' references and citations from overwriting the DOI, title or authors.
                ' Acknowledgements are still searched after this point.
                If sLine.IndexOf("</front>") >= 0 Then bSearchForHeaderLevels = False
                If bSearchForHeaderLevels Then
                    If sLine.IndexOf("<article-id pub-id-type=""doi"">") >= 0 Then sDoi = s_TextInMiddle(sLine, "<article-id pub-id-type=""doi"">", "</article-id>", 0, sLine.Length)
                    If sLine.IndexOf("<article-id pub-id-type=""pmc"">") >= 0 Then sPmc = s_TextInMiddle(sLine, "<article-id pub-id-type=""pmc"">", "</article-id>", 0, sLine.Length)
                    If sLine.IndexOf("<journal-title>") >= 0 Then sjournal = s_TextInMiddle(sLine, "<journal-title>", "</journal-title>", 0, sLine.Length)
                    ' Several subject lines are joined with "|" in the order they are met.
                    If sLine.IndexOf("<subject>") >= 0 Then
                        If sType = "" Then
                            sType = s_TextInMiddle(sLine, "<subject>", "</subject>", 0, sLine.Length)
                        Else
                            sType &= "|" & s_TextInMiddle(sLine, "<subject>", "</subject>", 0, sLine.Length)
                        End If
                    End If
                    ' Each author contrib opening line sets or clears the flag. An author marked
                    ' corresp="yes" has the lines that follow captured straight into the
                    ' corresponder fields.
                    If sLine.IndexOf("<contrib ") >= 0 AndAlso sLine.IndexOf("contrib-type=""author""") >= 0 Then
                        If sLine.IndexOf("corresp=""yes""") > 0 Then
                            bSingleLineAuthorCorrespAff = True
                        Else
                            bSingleLineAuthorCorrespAff = False
                        End If
                    End If
                    ' The flag carries year capture across lines until the pub-date closes. When
                    ' several pub-date elements appear, the last year seen wins.
                    If sLine.IndexOf("<pub-date") >= 0 OrElse bSingleLineYear Then
                        If sLine.IndexOf("<year>") >= 0 Then sYear = s_TextInMiddle(sLine, "<year>", "</year>", 0, sLine.Length)
                        If sLine.IndexOf("</pub-date>") >= 0 Then
                            bSingleLineYear = False
                        Else
                            bSingleLineYear = True
                        End If
                    End If
                    ' Title lines are joined with single spaces and the outer title tags removed.
                    ' Inline markup inside the title is kept.
                    If sLine.IndexOf("<article-title>") >= 0 OrElse bSingleLineTitle Then
                        sTitle = (sTitle & " " & sLine.Replace("<article-title>", "").Replace("</article-title>", "").Trim).Trim
                        If sLine.IndexOf("</article-title>") >= 0 Then
                            bSingleLineTitle = False
                        Else
                            bSingleLineTitle = True
                        End If
                    End If

                    ' While the corresponding-author flag is set, names, email and the affiliation
                    ' reference go straight to the corresponder fields. A closing contrib or
                    ' contrib-group tag ends the capture.
                    If bSingleLineAuthorCorrespAff Then
                        If sLine.IndexOf("<surname>") >= 0 Then
                            sSurname = s_TextInMiddle(sLine, "<surname>", "</surname>", 0, sLine.Length)
                            ReplaceAllEscapedCharacters(sSurname)
                        End If
                        If sLine.IndexOf("<given-names>") >= 0 Then
                            sSurname &= ", " & s_TextInMiddle(sLine, "<given-names>", "</given-names>", 0, sLine.Length)
                            ReplaceAllEscapedCharacters(sSurname)
                        End If
                        If sLine.IndexOf("<email>") >= 0 Then sEmail = s_TextInMiddle(sLine, "<email>", "</email>", 0, sLine.Length)
                        ' The affiliation reference is rebuilt as an opening tag so it can be
                        ' found by substring later. For example, rid="aff1" gives <aff id="aff1">.
                        ' Only the first rid on the line is used.
                        If sLine.IndexOf(" ref-type=""aff""") >= 0 Then sCorrespAffRef = "<aff id=""" & s_TextInMiddle(sLine, "rid=""", """", 0, sLine.Length) & """>"
                        If sLine.IndexOf("</contrib-group>") >= 0 Then bSingleLineAuthorCorrespAff = False
                        If sLine.IndexOf("</contrib>") >= 0 Then bSingleLineAuthorCorrespAff = False
                    Else
                        ' Without the corresp attribute, every author's details are kept
                        ' temporarily. They become the corresponder's only when a corresp
                        ' cross-reference line follows, so the last author seen before that line
                        ' is the one taken.
                        If sLine.IndexOf("<surname>") >= 0 Then
                            sAuthorSurname = s_TextInMiddle(sLine, "<surname>", "</surname>", 0, sLine.Length)
                            ReplaceAllEscapedCharacters(sAuthorSurname)
                        End If
                        If sLine.IndexOf("<given-names>") >= 0 Then
                            sAuthorSurname &= ", " & s_TextInMiddle(sLine, "<given-names>", "</given-names>", 0, sLine.Length)
                            ReplaceAllEscapedCharacters(sAuthorSurname)
                        End If
                        If sLine.IndexOf("<email>") >= 0 Then sAuthorEmail = s_TextInMiddle(sLine, "<email>", "</email>", 0, sLine.Length)
                        If sLine.IndexOf(" ref-type=""aff""") >= 0 Then sAuthorAff = "<aff id=""" & s_TextInMiddle(sLine, "rid=""", """", 0, sLine.Length) & """>"

                        If sLine.IndexOf("ref-type=""corresp""") >= 0 Then
                            sSurname = sAuthorSurname
                            sEmail = sAuthorEmail
                            sCorrespAffRef = sAuthorAff
                        End If
                    End If
                    ' Once a line holds the remembered affiliation tag, trimmed lines are appended
                    ' with no separator until </aff> closes it.
                    If (sCorrespAffRef <> "" AndAlso sLine.IndexOf(sCorrespAffRef) >= 0) OrElse bMultiLineAff Then
                        sCorrespAffiliation &= sLine.Trim
                        If sLine.IndexOf("</aff>") >= 0 Then
                            bMultiLineAff = False
                        Else
                            bMultiLineAff = True
                        End If
                    End If
                    ' As a fallback, the first untagged <aff> is taken when no corresponding
                    ' affiliation has been collected yet.
                    If bsinglelineaff OrElse (sCorrespAffiliation = "" AndAlso sLine.IndexOf("<aff>") >= 0) Then
                        sCorrespAffiliation &= sLine.Trim
                        If sLine.IndexOf("</aff>") >= 0 Then
                            bsinglelineaff = False
                        Else
                            bsinglelineaff = True
                        End If
                    End If
                    ' Received and accepted dates are only read inside the history element, and
                    ' each date's own flag lets its day, month and year sit on separate lines.
                    If sLine.IndexOf("<history>") >= 0 OrElse bHistory Then
                        If sLine.IndexOf("<date date-type=""received"">") >= 0 OrElse bSingleLineReceived Then
                            If sLine.IndexOf("<day>") >= 0 Then sReceivedDates(0) = s_TextInMiddle(sLine, "<day>", "</day>", 0, sLine.Length)
                            If sLine.IndexOf("<month>") >= 0 Then sReceivedDates(1) = s_TextInMiddle(sLine, "<month>", "</month>", 0, sLine.Length)
                            If sLine.IndexOf("<year>") >= 0 Then sReceivedDates(2) = s_TextInMiddle(sLine, "<year>", "</year>", 0, sLine.Length)
                            If sLine.IndexOf("</date>") >= 0 Then
                                bSingleLineReceived = False
                            Else
                                bSingleLineReceived = True
                            End If
                        End If
                        If sLine.IndexOf("<date date-type=""accepted"">") >= 0 OrElse bSingleLineAccepted Then
                            If sLine.IndexOf("<day>") >= 0 Then sAcceptedDates(0) = s_TextInMiddle(sLine, "<day>", "</day>", 0, sLine.Length)
                            If sLine.IndexOf("<month>") >= 0 Then sAcceptedDates(1) = s_TextInMiddle(sLine, "<month>", "</month>", 0, sLine.Length)
                            If sLine.IndexOf("<year>") >= 0 Then sAcceptedDates(2) = s_TextInMiddle(sLine, "<year>", "</year>", 0, sLine.Length)
                            If sLine.IndexOf("</date>") >= 0 Then
                                bSingleLineAccepted = False
                            Else
                                bSingleLineAccepted = True
                            End If
                        End If
                        If sLine.IndexOf("</history>") >= 0 Then
                            bHistory = False
                        Else
                            bHistory = True
                        End If
                    End If
                    ' Capture starts on any line holding "<funding-" and stops on any line holding
                    ' "</funding". Each funding element's opening line therefore restarts
                    ' institution capture.
                    If sLine.IndexOf("<funding-") >= 0 Then bMultiLineFunding = True
                    If bMultiLineFunding Then
                        If sLine.IndexOf("<institution>") >= 0 Then
                            If sLine.IndexOf("</institution>") >= 0 Then
                                ' Funder names are joined with a leading "|", and the separators
                                ' at the ends are trimmed off when the row is written.
                                sFunders &= "|" & s_TextInMiddle(sLine, "<institution>", "</institution>", 0, sLine.Length)
                            Else
                                ' For an institution split over lines, only the text on its
                                ' opening line is kept.
                                sFunders &= "|" & sLine.Replace("<institution>", "").Trim
                            End If
                        End If
                        If sLine.IndexOf("<funding-statement>") >= 0 Then
                            If sLine.IndexOf("</funding-statement>") >= 0 Then
                                sFundingStatement = s_TextInMiddle(sLine, "<funding-statement>", "</funding-statement>", 0, sLine.Length)
                            Else
                                sFundingStatement = sLine.Replace("<funding-statement>", "").Trim
                            End If
                        End If
                    End If
                    If sLine.IndexOf("</funding") >= 0 Then bMultiLineFunding = False
                End If
                ' Acknowledgements are collected anywhere in the article, including after the
                ' front section, from <ack> or <ack with attributes until </ack>.
                If sLine.IndexOf("<ack>") >= 0 OrElse sLine.IndexOf("<ack ") >= 0 Then
                    bMultiLineAck = True
                End If
                If bMultiLineAck Then
                    If sAcknowledgements = "" Then
                        sAcknowledgements = sLine.Replace("<ack>", "").Trim
                    Else
                        ' Later lines are appended untrimmed with a space, so inner markup and
                        ' indentation stay in the text.
                        sAcknowledgements &= " " & sLine
                    End If
                    If sLine.IndexOf("</ack>") >= 0 Then
                        bMultiLineAck = False
                        sAcknowledgements = sAcknowledgements.Replace("</ack>", "")
                        ' A "</title>" closing inside the first 40 characters counts as a heading
                        ' and is cut off. For "<title>Acknowledgements</title>We thank…", iPos =
                        ' 23, so the text from index 31 onwards is kept.
                        iPos = sAcknowledgements.IndexOf("</title>")
                        If iPos > 0 AndAlso iPos < 40 Then sAcknowledgements = sAcknowledgements.Substring(iPos + 8).Trim
                    End If
                End If
            End If
            sLine = srReadPmcXML.ReadLine
        Loop
        srReadPmcXML.Close()
        swOut.Close()
    End Sub
    ''' <summary>
    ''' Tries three sources in turn: a &lt;country&gt; element, then a &lt;country&gt; element with
    ''' attributes, then the text after the last comma of the affiliation body. Each result passes
    ''' through s_CleanCountryPmc. The static separator array is created once and shared by all
    ''' calls.
    ''' </summary>
    Private Function s_PmcCountryOfAffiliation(ByRef sCorresponderAffiliation As String) As String
        'Give me the last word of the affiliation, with any full stop removed
        Static cPmcSplitters() As Char = {" "c, "."c, ","c, ";"c}
        Dim iPos As Integer, sAffiliationEnd As String
        ' Nothing or text shorter than two characters gives an empty country without any search.
        If sCorresponderAffiliation Is Nothing OrElse sCorresponderAffiliation.Length < 2 Then
            Return ""
        ElseIf sCorresponderAffiliation.IndexOf("<country>") >= 0 Then
            Return s_CleanCountryPmc(s_TextInMiddle(sCorresponderAffiliation, "<country>", "</country>"))
        Else
            iPos = sCorresponderAffiliation.IndexOf("<country ")
            ' The search starts a few characters past "<country " so the ">" found is the end of
            ' that opening tag and the attributes are skipped.
            If iPos > 0 Then
                Return s_CleanCountryPmc(s_TextInMiddle(sCorresponderAffiliation, ">", "</country>", iPos + 6))
            Else
                ' When an email follows the affiliation, only the text before it is used, so the
                ' address cannot be mistaken for the country. The text after </label> is preferred
                ' so a leading label number is skipped.
                iPos = sCorresponderAffiliation.IndexOf("<email>")
                If iPos > 0 Then
                    sAffiliationEnd = s_TextInMiddle(sCorresponderAffiliation, "</label>", "<email>")
                    If sAffiliationEnd = "" Then sAffiliationEnd = s_TextInMiddle(sCorresponderAffiliation, ">", "<email>")
                Else
                    sAffiliationEnd = s_TextInMiddle(sCorresponderAffiliation, "</label>", "</aff>")
                    If sAffiliationEnd = "" Then sAffiliationEnd = s_TextInMiddle(sCorresponderAffiliation, ">", "</aff>")
                End If
                ' These removals drop leftover tags and email captions that would otherwise stick
                ' to the final segment.
                If sAffiliationEnd.IndexOf("</addr-line>") >= 0 Then sAffiliationEnd = sAffiliationEnd.Replace("</addr-line>", "")
                If sAffiliationEnd.IndexOf("Email:") >= 0 Then sAffiliationEnd = sAffiliationEnd.Replace("Email:", "")
                If sAffiliationEnd.IndexOf("E-Mail:") >= 0 Then sAffiliationEnd = sAffiliationEnd.Replace("E-Mail:", "")
                If sAffiliationEnd.IndexOf("<addr-line>") >= 0 Then sAffiliationEnd = sAffiliationEnd.Replace("<addr-line>", "")
                If sAffiliationEnd.IndexOf("</italic>") >= 0 Then sAffiliationEnd = sAffiliationEnd.Replace("</italic>", "")
                If sAffiliationEnd.IndexOf("</institution>") >= 0 Then sAffiliationEnd = sAffiliationEnd.Replace("</institution>", "")
                ' Spaces, full stops, commas and semicolons are trimmed from both ends, so "…,
                ' UK." becomes "…, UK" before the split.
                If sAffiliationEnd <> "" Then sAffiliationEnd = sAffiliationEnd.Trim(cPmcSplitters)
                ' The text after the last comma is taken as the country. For "Dept X, Univ Y,
                ' City, UK" this gives "UK", and text with no comma is passed on whole.
                iPos = sAffiliationEnd.LastIndexOf(",")
                If iPos > 0 Then sAffiliationEnd = sAffiliationEnd.Substring(iPos + 1).Trim
                Return s_CleanCountryPmc(sAffiliationEnd)
            End If
        End If
    End Function
#End Region

#End Region


#End Region

End Module
