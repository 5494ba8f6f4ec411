' Downloads peer review reports for a list of DOIs and splits DOI lists into one file per
' publisher prefix. The list routine reads the DOI lines, writes the numbered _index.txt, opens
' one shared tab-separated index writer and passes it to the dispatcher for each DOI, in file
' order or random order. The dispatcher picks a handler by DOI prefix, through a Nature
' sub-dispatcher for 10.1038, or uses the Publons fallback. Each handler builds or scrapes a
' report URL, saves it under a name derived from the per-DOI save path, and writes its own row to
' that writer. Only the list routine opens and closes the writer, so handlers need it to be open
' while they run.
Imports System.IO

Partial Module FileDownload
    ''' <summary>
    ''' Report files are named by DOI line number, so they match _index.txt whatever the processing
    ''' order. _index_full.txt gets one or more rows per handled DOI. Entries without a "/" after
    ''' position 0 are skipped. The return value counts DOIs attempted, not files saved.
    ''' </summary>
    Public Function i_PeerReviewReportsDownloadFromPublonsOrJournal(ByRef sDoiList As String, ByVal iMillisecsPause As Integer, ByVal bRandomOrder As Boolean, ByVal bIgnorePublons As Boolean, ByVal sSaveFolder As String, ByRef frmSearch As Search) As Integer

        Dim sDoiContent() As String
        Dim bDownloaded As Boolean
        Dim iArraySize As Integer
        Dim iDOIsDownloaded As Integer
        Dim swIndex As StreamWriter
        Dim iRandomList() As Integer
        Dim iLine As Integer
        Dim iItem As Integer

        ' The backslash is added unconditionally so that the folder, the line number and ".txt"
        ' can be joined by plain concatenation in the download loop.
        sSaveFolder = sSaveFolder & "\"
        ' The loops below read indexes 1 to iArraySize, so ReadFileLines must fill the array at
        ' those indexes and report the line count in iArraySize.
        ReadFileLines(sDoiList, sDoiContent, iArraySize, True)
        ' This is written before any download, so each number in _index.txt matches the number in
        ' the file names saved later, whatever the processing order.
        SaveListAndNumbers(sDoiContent, iArraySize, s_FilenameNewEnding(sDoiList, "_index.txt"))
        ' All handlers append to this one writer through their swIndexOut argument, and it is
        ' closed only after the loop ends.
        swIndex = New StreamWriter(s_FilenameNewEnding(sDoiList, "_index_full.txt"))
        ' Every handler row follows these four tab-separated columns, with an empty first column
        ' when nothing was saved.
        swIndex.WriteLine("File" & Chr(9) & "Doi" & Chr(9) & "Journal/Publisher" & Chr(9) & "ReviewURL")
        If bRandomOrder Then
            ' The loop reads iRandomList(1) to iRandomList(iArraySize) as line numbers, so this
            ' call must fill those positions.
            MakeRandomOrderedListOfNumbers(iRandomList, iArraySize)
        Else
            ' Identity order 1..n when random order is off.
            ReDim iRandomList(iArraySize)
            ' ReDim gives indexes 0 to iArraySize; index 0 is never read.
            For iLine = 1 To iArraySize
                iRandomList(iLine) = iLine
            Next iLine
        End If

        For iItem = 1 To iArraySize
            ' IndexOf returns -1 for a line with no "/" and 0 for one that starts with it, so both
            ' are skipped. "10.1186/x" has its "/" at index 7 and is processed.
            If sDoiContent(iRandomList(iItem)).IndexOf("/") > 0 Then
                ' The counter goes up before the handler runs, so a DOI whose download fails or
                ' that no handler accepts is still counted.
                iDOIsDownloaded += 1
                bDownloaded = b_PeerReviewReportDownloadFromPublonsOrJournalByDoi(sDoiContent(iRandomList(iItem)), bIgnorePublons, sSaveFolder & iRandomList(iItem) & ".txt", swIndex, frmSearch)
                ' Gets the loop position iItem, not the line number, together with the total
                ' count.
                LookBusyAgain(sDoiContent(iRandomList(iItem)), frmSearch, iItem, iArraySize)
                ' The pause only follows DOIs that a handler accepted.
                If bDownloaded Then ResponsiveSleep(iMillisecsPause)
            End If
        Next iItem
        swIndex.Close()

        Return iDOIsDownloaded

    End Function

    ''' <summary>
    ''' Routes lines by the exact text before the first "/", e.g. 10.1186/x goes to the Bmc file.
    ''' Lines of 4 characters or fewer are dropped, and unknown prefixes go to Others.
    ''' </summary>
    Public Sub DoiSplitArticlesByPublisher(ByRef sDoiFile As String)

        ' Reads the input one line at a time until ReadLine returns Nothing at end of file.
        Dim srFile As StreamReader = New StreamReader(sDoiFile)
        Dim sLine As String
        Dim sPrefix As String
        ' All ten output files are created at the start, even if no line is routed to them. The
        ' StreamWriter(String) constructor overwrites any existing file with the same name.
        Dim swOthers As StreamWriter = New StreamWriter(s_FilenameNewEnding(sDoiFile, "Others.txt"))
        Dim swMdpi As StreamWriter = New StreamWriter(s_FilenameNewEnding(sDoiFile, "Mdpi USE WA CRAWL INSTEAD.txt"))
        Dim swBmc As StreamWriter = New StreamWriter(s_FilenameNewEnding(sDoiFile, "Bmc.txt"))
        Dim swBmj As StreamWriter = New StreamWriter(s_FilenameNewEnding(sDoiFile, "Bmj.txt"))
        Dim swCope As StreamWriter = New StreamWriter(s_FilenameNewEnding(sDoiFile, "Copernicus.txt"))
        Dim swNature As StreamWriter = New StreamWriter(s_FilenameNewEnding(sDoiFile, "Nature.txt"))
        Dim swPloS As StreamWriter = New StreamWriter(s_FilenameNewEnding(sDoiFile, "PloS 2019+.txt"))
        Dim swEmbo As StreamWriter = New StreamWriter(s_FilenameNewEnding(sDoiFile, "Embo FAILS.txt"))
        Dim swPeerJ As StreamWriter = New StreamWriter(s_FilenameNewEnding(sDoiFile, "PeerJ.txt"))
        Dim swElife As StreamWriter = New StreamWriter(s_FilenameNewEnding(sDoiFile, "Elife.txt"))

        sLine = srFile.ReadLine
        Do Until sLine Is Nothing
            If sLine.Length > 4 Then
                sPrefix = s_TextAtStart(sLine, "/")
                Select Case sPrefix
                    Case "10.3390" : swMdpi.WriteLine(sLine)
                    Case "10.1186" : swBmc.WriteLine(sLine)
                    Case "10.1136" : swBmj.WriteLine(sLine)
                    Case "10.5194" : swCope.WriteLine(sLine)
                    Case "10.1038" : swNature.WriteLine(sLine)
                    Case "10.1371" : swPloS.WriteLine(sLine)
                    Case "10.15252" : swEmbo.WriteLine(sLine)
                    Case "10.7717" : swPeerJ.WriteLine(sLine)
                    Case "10.7554" : swElife.WriteLine(sLine)
                    Case Else : swOthers.WriteLine(sLine)
                End Select
            End If
            sLine = srFile.ReadLine
        Loop

        ' Closing each writer flushes its buffered lines to disk. Output that is never closed can
        ' be lost.
        srFile.Close()
        swOthers.Close()
        swMdpi.Close()
        swBmc.Close()
        swBmj.Close()
        swCope.Close()
        swNature.Close()
        swPloS.Close()
        swEmbo.Close()
        swPeerJ.Close()
        swElife.Close()

    End Sub

    ''' <summary>
    ''' The first prefix found anywhere in the DOI picks the handler. False means no handler ran,
    ''' which happens only when the fallback is disabled or a sub-dispatcher declined.
    ''' </summary>
    Public Function b_PeerReviewReportDownloadFromPublonsOrJournalByDoi(ByRef sDoi As String, ByVal bIgnorePublons As Boolean, ByRef sSaveFile As String, ByRef swIndexOut As StreamWriter, ByRef frmSearch As Search) As Boolean

        ' IndexOf finds each prefix anywhere in the DOI, not only at the start. The order of tests
        ' matters only when one DOI contains two listed prefixes.
        If sDoi.IndexOf("10.3390/") >= 0 Then
            PeerReviewReportDownloadFromMdpiByDoi(sDoi, sSaveFile, swIndexOut, frmSearch)
            Return True
        ElseIf sDoi.IndexOf("10.1186/") >= 0 Then
            PeerReviewReportDownloadFromBmcByDoi(sDoi, sSaveFile, swIndexOut, frmSearch)
            Return True
        ElseIf sDoi.IndexOf("10.1136/") >= 0 Then
            ' Unlike most branches, BMJ and Nature return their sub-dispatcher's result. That
            ' result can be False when the sub-dispatcher finds no match and bIgnorePublons is
            ' set.
            Return b_PeerReviewReportDownloadFromBmjJournalsByDoi(sDoi, bIgnorePublons, sSaveFile, swIndexOut, frmSearch)
        ElseIf sDoi.IndexOf("10.5194/") >= 0 Then
            PeerReviewReportDownloadFromCopernicusJournalsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch)
            Return True
        ElseIf sDoi.IndexOf("10.1038/") >= 0 Then
            Return b_PeerReviewReportDownloadFromNatureJournalsByDoi(sDoi, bIgnorePublons, sSaveFile, swIndexOut, frmSearch)
        ElseIf sDoi.IndexOf("10.1371/") >= 0 Then
            PeerReviewReportDownloadFromPlosJournalsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch)
            Return True
        ElseIf sDoi.IndexOf("10.15252/") >= 0 Then
            PeerReviewReportDownloadFromEmboPressJournalsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch)
            Return True
        ElseIf sDoi.IndexOf("10.7717/") >= 0 Then
            PeerReviewReportDownloadFromPeerJJournalsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch)
            Return True
        ElseIf sDoi.IndexOf("10.7554/") >= 0 Then
            PeerReviewReportDownloadFromELifeByDoi(sDoi, sSaveFile, swIndexOut, frmSearch)
            Return True
        ElseIf sDoi.IndexOf("10.21468/") >= 0 Then
            PeerReviewReportDownloadFromSciPostByDoi(sDoi, sSaveFile, swIndexOut, frmSearch)
            Return True
        ElseIf bIgnorePublons = False Then
            'Publons
            PeerReviewReportDownloadFromPublonsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch)
            ' The Publons fallback is reached only for DOIs that match none of the ten prefixes
            ' above.
            Return True
        End If

        ' The list routine uses False to skip the pause after this DOI.
        Return False

    End Function

    ''' <summary>
    ''' Resolves the DOI through at most 3 redirects and saves the resulting page. One index row is
    ''' written, with an empty File column when nothing was saved.
    ''' </summary>
    Public Sub PeerReviewReportDownloadFromGigaScienceByDoi(ByRef sDoi As String, ByRef sSaveFile As String, ByRef swIndexOut As StreamWriter, ByRef frmSearch As Search)

        Dim sDoiUrl As String
        Dim sSaveFileName As String

        ' s_CleanDoi is applied before the DOI is joined to the doi.org resolver. The URL written
        ' to the index is the address after redirects, not the doi.org link.
        sDoiUrl = s_GetRedirectedURL("https://doi.org/" & s_CleanDoi(sDoi), 3, frmSearch)
        sSaveFileName = s_FilenameNewEnding(sSaveFile, " GigaScience.html")
        DownloadBinaryOrTextURL(sDoiUrl, sSaveFileName, 5)
        ' Only the existence of the path decides the File column. A file already at that name from
        ' an earlier run also produces a filled column.
        If File.Exists(sSaveFileName) Then
            swIndexOut.WriteLine(sSaveFileName & Chr(9) & sDoi & Chr(9) & "GigaScience" & Chr(9) & sDoiUrl)
        Else
            swIndexOut.WriteLine("" & Chr(9) & sDoi & Chr(9) & "GigaScience" & Chr(9) & sDoiUrl)
        End If

    End Sub

    ''' <summary>
    ''' Follows the same steps as the GigaScience handler: resolve through doi.org, save the page,
    ''' write one row. Only the file ending and the journal column differ.
    ''' </summary>
    Public Sub PeerReviewReportDownloadFromELifeByDoi(ByRef sDoi As String, ByRef sSaveFile As String, ByRef swIndexOut As StreamWriter, ByRef frmSearch As Search)

        Dim sDoiUrl As String
        Dim sSaveFileName As String

        sDoiUrl = s_GetRedirectedURL("https://doi.org/" & s_CleanDoi(sDoi), 3, frmSearch)
        sSaveFileName = s_FilenameNewEnding(sSaveFile, " eLife.html")
        DownloadBinaryOrTextURL(sDoiUrl, sSaveFileName, 5)
        If File.Exists(sSaveFileName) Then
            swIndexOut.WriteLine(sSaveFileName & Chr(9) & sDoi & Chr(9) & "eLife" & Chr(9) & sDoiUrl)
        Else
            swIndexOut.WriteLine("" & Chr(9) & sDoi & Chr(9) & "eLife" & Chr(9) & sDoiUrl)
        End If

    End Sub

    Public Sub PeerReviewReportDownloadFromSciPostByDoi(ByRef sDoi As String, ByRef sSaveFile As String, ByRef swIndexOut As StreamWriter, ByRef frmSearch As Search)

        Dim sArticleUrl As String
        Dim sHTML As String
        Dim sReportsUrl As String
        Dim iPos As Integer
        Dim sSaveFileName As String

        ' SCIPOSTPHYSCORE is replaced first because SCIPOSTPHYS is its prefix; the other order
        ' would leave "SciPostPhysCORE".
        sArticleUrl = "https://scipost.org/" & s_CleanDoi(sDoi).Replace("SCIPOSTPHYSCORE", "SciPostPhysCore").Replace("SCIPOSTPHYS", "SciPostPhys")
        ' The article URL is built directly from the cleaned DOI with corrected journal-code case,
        ' with no doi.org redirect.
        sHTML = s_GetHTML(sArticleUrl)
        ' A page under 50 characters is treated as missing.
        If sHTML Is Nothing OrElse sHTML.Length < 50 Then
            ' Rows for a missing page or a missing link have an empty URL column as well as an
            ' empty File column.
            swIndexOut.WriteLine("" & Chr(9) & sDoi & Chr(9) & "SciPost" & Chr(9))
        Else
            ' Takes the href of the anchor whose visible text is exactly "Submissions/Reports".
            ' The href is a site-relative path, so the host is prepended on the next line.
            sReportsUrl = s_TextInMiddleStartingWithEndText(sHTML, "a href=" & Chr(34), Chr(34) & ">Submissions/Reports</a>")
            If sReportsUrl = "" Then
                swIndexOut.WriteLine("" & Chr(9) & sDoi & Chr(9) & "SciPost" & Chr(9))
            Else
                sReportsUrl = "https://scipost.org" & sReportsUrl
                iPos = sReportsUrl.LastIndexOf("v")
                ' A link without v1 is cut at its last "v" and ends with "v1/", e.g.
                ' "abc_00012v3/" becomes "abc_00012v1/".
                If sReportsUrl.IndexOf("v1") < 0 And iPos > 0 Then sReportsUrl = sReportsUrl.Substring(0, iPos) & "v1/"
                sSaveFileName = s_FilenameNewEnding(sSaveFile, " SciPost.html")
                DownloadBinaryOrTextURL(sReportsUrl, sSaveFileName, 5)
                If File.Exists(sSaveFileName) Then
                    swIndexOut.WriteLine(sSaveFileName & Chr(9) & sDoi & Chr(9) & "SciPost" & Chr(9) & sReportsUrl)
                Else
                    swIndexOut.WriteLine("" & Chr(9) & sDoi & Chr(9) & "SciPost" & Chr(9) & sReportsUrl)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only forwards its arguments, giving the top-level dispatcher one entry point per publisher.
    ''' </summary>
    Public Sub PeerReviewReportDownloadFromPeerJJournalsByDoi(ByRef sDoi As String, ByRef sSaveFile As String, ByRef swIndexOut As StreamWriter, ByRef frmSearch As Search)

        PeerReviewReportDownloadFromPeerJByDoi(sDoi, sSaveFile, swIndexOut, frmSearch)

    End Sub

    Public Sub PeerReviewReportDownloadFromPeerJByDoi(ByRef sDoi As String, ByRef sSaveFile As String, ByRef swIndexOut As StreamWriter, ByRef frmSearch As Search)

        Dim sReviewUrl As String
        Dim sSaveFileName As String

        ' A DOI like "10.7717/peerj.1234" takes the first branch. A form like
        ' "10.7717/peerj-cs.55" does not contain "peerj.", so it takes the second branch, where
        ' dots in the remainder become hyphens.
        If sDoi.IndexOf("peerj.") > 0 Then
            sReviewUrl = "https://peerj.com/articles/" & s_TextAtEnd(sDoi, ".") & "/reviews/"
        Else
            sReviewUrl = "https://peerj.com/articles/" & s_TextAtEnd(sDoi, "peerj-").Replace(".", "-") & "/reviews/"
        End If
        sSaveFileName = s_FilenameNewEnding(sSaveFile, " PeerJ.html")
        DownloadBinaryOrTextURL(sReviewUrl, sSaveFileName, 5)
        If File.Exists(sSaveFileName) Then
            ' The journal column says "PeerJs" while the file ending says "PeerJ", so index
            ' filters must use the column text exactly.
            swIndexOut.WriteLine(sSaveFileName & Chr(9) & sDoi & Chr(9) & "PeerJs" & Chr(9) & sReviewUrl)
        Else
            swIndexOut.WriteLine("" & Chr(9) & sDoi & Chr(9) & "PeerJs" & Chr(9) & sReviewUrl)
        End If

    End Sub

    Public Sub PeerReviewReportDownloadFromEmboPressJournalsByDoi(ByRef sDoi As String, ByRef sSaveFile As String, ByRef swIndexOut As StreamWriter, ByRef frmSearch As Search)

        PeerReviewReportDownloadFromEmboJournalByDoi(sDoi, sSaveFile, swIndexOut, frmSearch)

    End Sub

    Public Sub PeerReviewReportDownloadFromEmboJournalByDoi(ByRef sDoi As String, ByRef sSaveFile As String, ByRef swIndexOut As StreamWriter, ByRef frmSearch As Search)

        Dim sFileId As String
        Dim sPdfUrl As String
        Dim sSaveFileName As String

        ' The DOI suffix with its dots removed names the supplement file.
        sFileId = s_TextAtEnd(sDoi, "/").Replace(".", "")
        ' Unlike the handlers that use s_CleanDoi, this one puts the raw sDoi into the query
        ' string. For "10.15252/embj.2019103456" the file id is "embj2019103456", so the URL ends
        ' "&file=embj2019103456.reviewer_comments.pdf".
        sPdfUrl = "https://www.embopress.org/action/downloadSupplement?doi=" & sDoi & "&file=" & sFileId & ".reviewer_comments.pdf"
        sSaveFileName = s_FilenameNewEnding(sSaveFile, " Embo.pdf")
        ' Downloads with DownloadBinaryOrTextURL2, so it has no timeout argument and no minimum
        ' size.
        DownloadBinaryOrTextURL2(sPdfUrl, sSaveFileName)
        If File.Exists(sSaveFileName) Then
            swIndexOut.WriteLine(sSaveFileName & Chr(9) & sDoi & Chr(9) & "Embo" & Chr(9) & sPdfUrl)
        Else
            swIndexOut.WriteLine("" & Chr(9) & sDoi & Chr(9) & "Embo" & Chr(9) & sPdfUrl)
        End If

    End Sub

    Public Sub PeerReviewReportDownloadFromPlosJournalsByDoi(ByRef sDoi As String, ByRef sSaveFile As String, ByRef swIndexOut As StreamWriter, ByRef frmSearch As Search)

        PeerReviewReportDownloadFromPlosJournalAllByDoi(sDoi, sSaveFile, swIndexOut, frmSearch)

    End Sub

    Public Sub PeerReviewReportDownloadFromPlosJournalAllByDoi(ByRef sDoi As String, ByRef sSaveFile As String, ByRef swIndexOut As StreamWriter, ByRef frmSearch As Search)

        Dim sReviewUrl As String
        Dim sSaveFileName As String

        ' Every DOI under this prefix uses the same article path.
        sReviewUrl = "https://journals.plos.org/plosone/article/peerReview?id=" & sDoi
        ' This handler saves with ".htm", not ".html", and marks its rows "PLoS J".
        sSaveFileName = s_FilenameNewEnding(sSaveFile, " Plos J.htm")
        DownloadBinaryOrTextURL(sReviewUrl, sSaveFileName, 5)
        If File.Exists(sSaveFileName) Then
            swIndexOut.WriteLine(sSaveFileName & Chr(9) & sDoi & Chr(9) & "PLoS J" & Chr(9) & sReviewUrl)
        Else
            swIndexOut.WriteLine("" & Chr(9) & sDoi & Chr(9) & "PLoS J" & Chr(9) & sReviewUrl)
        End If

    End Sub

    Public Function b_PeerReviewReportDownloadFromNatureJournalsByDoi(ByRef sDoi As String, ByVal bIgnorePublons As Boolean, ByRef sSaveFile As String, ByRef swIndexOut As StreamWriter, ByRef frmSearch As Search) As Boolean

        ' The lowercase copy is used only for matching, so the handler and the index row still get
        ' the DOI exactly as it was given.
        Dim sLowerDoi As String = sDoi.ToLower

        ' All listed prefixes share one handler. Any other DOI under this prefix goes to the
        ' fallback unless bIgnorePublons is set.
        If sLowerDoi.IndexOf("10.1038/s41467") >= 0 Then
            ' Each prefix is matched anywhere in the lowercased DOI, so "10.1038/NCOMMS1234" and
            ' "10.1038/ncomms1234" both reach this handler.
            PeerReviewReportDownloadFromNatureCommunicationsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch) : Return True
        ElseIf sLowerDoi.IndexOf("10.1038/ncomms") >= 0 Then
            PeerReviewReportDownloadFromNatureCommunicationsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch) : Return True
        ElseIf sLowerDoi.IndexOf("10.1038/s42003") >= 0 Then
            PeerReviewReportDownloadFromNatureCommunicationsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch) : Return True
        ElseIf sLowerDoi.IndexOf("10.1038/s42004") >= 0 Then
            PeerReviewReportDownloadFromNatureCommunicationsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch) : Return True
        ElseIf sLowerDoi.IndexOf("10.1038/s42005") >= 0 Then
            PeerReviewReportDownloadFromNatureCommunicationsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch) : Return True
        ElseIf sLowerDoi.IndexOf("10.1038/s43247") >= 0 Then
            PeerReviewReportDownloadFromNatureCommunicationsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch) : Return True
        ElseIf sLowerDoi.IndexOf("10.1038/s43246") >= 0 Then
            PeerReviewReportDownloadFromNatureCommunicationsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch) : Return True
        ElseIf sLowerDoi.IndexOf("10.1038/s43856") >= 0 Then
            PeerReviewReportDownloadFromNatureCommunicationsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch) : Return True
        ElseIf sLowerDoi.IndexOf("10.1038/s41551") >= 0 Then
            PeerReviewReportDownloadFromNatureCommunicationsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch) : Return True
        ElseIf sLowerDoi.IndexOf("10.1038/s41556") >= 0 Then
            PeerReviewReportDownloadFromNatureCommunicationsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch) : Return True
        ElseIf sLowerDoi.IndexOf("10.1038/ncb") >= 0 Then
            PeerReviewReportDownloadFromNatureCommunicationsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch) : Return True
        ElseIf sLowerDoi.IndexOf("10.1038/s41559") >= 0 Then
            PeerReviewReportDownloadFromNatureCommunicationsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch) : Return True
        ElseIf sLowerDoi.IndexOf("10.1038/s41562") >= 0 Then
            PeerReviewReportDownloadFromNatureCommunicationsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch) : Return True
        ElseIf sLowerDoi.IndexOf("10.1038/s41590") >= 0 Then
            PeerReviewReportDownloadFromNatureCommunicationsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch) : Return True
        ElseIf sLowerDoi.IndexOf("10.1038/ni.") >= 0 Then
            ' The trailing dot limits the match to suffixes that begin with "ni." rather than
            ' every suffix that begins with "ni". "10.1038/nsmb." below works the same way.
            PeerReviewReportDownloadFromNatureCommunicationsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch) : Return True
        ElseIf sLowerDoi.IndexOf("10.1038/s41564") >= 0 Then
            PeerReviewReportDownloadFromNatureCommunicationsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch) : Return True
        ElseIf sLowerDoi.IndexOf("10.1038/nmicrobiol") >= 0 Then
            PeerReviewReportDownloadFromNatureCommunicationsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch) : Return True
        ElseIf sLowerDoi.IndexOf("10.1038/s41594") >= 0 Then
            PeerReviewReportDownloadFromNatureCommunicationsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch) : Return True
        ElseIf sLowerDoi.IndexOf("10.1038/nsmb.") >= 0 Then
            PeerReviewReportDownloadFromNatureCommunicationsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch) : Return True
        ElseIf bIgnorePublons = False Then
            PeerReviewReportDownloadFromPublonsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch)
            Return True
        End If

        ' Reached only when the DOI matches none of the listed prefixes and bIgnorePublons is
        ' True.
        Return False

    End Function

    Public Sub PeerReviewReportDownloadFromNatureCommunicationsBiologyByDoi_notUsed(ByRef sDoi As String, ByRef sSaveFile As String, ByRef swIndexOut As StreamWriter, ByRef frmSearch As Search)

        PeerReviewReportDownloadFromNatureCommunicationsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch)

    End Sub

    Public Sub PeerReviewReportDownloadFromNatureCommunicationsByDoi(ByRef sDoi As String, ByRef sSaveFile As String, ByRef swIndexOut As StreamWriter, ByRef frmSearch As Search)

        Dim sDoiUrl As String
        Dim sHTML As String
        Dim iStartPos As Integer
        Dim sLink As String
        Dim sExtension As String
        Dim sSaveFileName As String

        ' Resolves the DOI through doi.org, then downloads the article page as text to search it
        ' for the report link.
        sDoiUrl = s_GetRedirectedURL("https://doi.org/" & s_CleanDoi(sDoi), 3, frmSearch)
        sHTML = s_DownloadTextURL2(sDoiUrl)

        ' The first anchor whose text names the report file is downloaded and ends the search. A
        ' link with no known extension is saved as .pdf.
        iStartPos = sHTML.IndexOf("<a ")
        Do While iStartPos > 0
            sLink = s_TextInMiddle(sHTML, "<a ", "</a>", iStartPos)
            ' Each anchor is checked for several spellings of the link text. The lowercase test
            ' also catches forms such as "Peer review file" that the exact-case tests miss.
            If sLink.IndexOf("Review&nbsp;Reports") > 0 Or sLink.IndexOf("Review Reports") > 0 Or sLink.IndexOf("Su_PR File") > 0 Or sLink.IndexOf("Peer Review File") > 0 Or sLink.ToLower.IndexOf("peer review file") > 0 Then
                sLink = s_TextInMiddle(sLink, "href=" & Chr(34), Chr(34))
                ' If the anchor has no href, sSaveFileName is never assigned. File.Exists then
                ' gets Nothing and returns False, so the row has an empty File column and an empty
                ' URL.
                If sLink <> "" Then
                    sExtension = s_FileNameExtension(sLink)
                    ' A link ending in "_ESM.pdf" keeps "pdf". An empty extension or the "unknown"
                    ' result also becomes "pdf".
                    If sExtension = "" Or sExtension = "unknown" Then sExtension = "pdf"
                    sSaveFileName = s_FilenameNewEnding(sSaveFile, " Nature Journals." & sExtension)
                    DownloadBinaryOrTextURL(sLink, sSaveFileName, 5)
                End If
                If File.Exists(sSaveFileName) Then
                    swIndexOut.WriteLine(sSaveFileName & Chr(9) & sDoi & Chr(9) & "Nature J" & Chr(9) & sLink)
                Else
                    swIndexOut.WriteLine("" & Chr(9) & sDoi & Chr(9) & "Nature J" & Chr(9) & sLink)
                End If
                ' Only the first matching anchor is used. Later anchors are not checked, and the
                ' no-match row below is not written.
                Exit Sub
            End If
            ' Starting six characters past the current match skips the "<a " just found, so the
            ' same anchor is not found again.
            iStartPos = sHTML.IndexOf("<a ", iStartPos + 6)
        Loop
        ' No matching link gives one row with empty File and URL columns.
        swIndexOut.WriteLine("" & Chr(9) & sDoi & Chr(9) & "Nature Journals" & Chr(9))

    End Sub

End Module
