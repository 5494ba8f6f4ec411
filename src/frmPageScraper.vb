''' <summary>
''' Turns search-engine result pages saved as HTML into tab-separated rows of URL, snippet and
''' query, and merges folders of text files into one file. The user picks one file to name a folder,
''' and each file in that folder is read whole. A single forward-moving position is then walked
''' through it: b_FindStringPosition advances that position past a chain of marker strings held in
''' the form's text boxes. UpdateScrapingFields fills those boxes from presets when the
''' search-engine combo changes, so scraping uses whatever the boxes hold at run time. A failed
''' marker search ends a page and leaves a numbered exit position, which s_ReportExitPosition maps
''' back to the marker text. Both the scraper and the merger append to the chosen results file
''' rather than overwriting it.
''' </summary>
Public Class frmPageScraper

    ''' <summary>
    ''' Opens the results file in append mode, so repeated runs add rows to it. Each file in the
    ''' sample page's folder then goes through ScrapePageForSearchResults with the same writer, and
    ''' the per-page counts are summed.
    ''' </summary>
    Private Sub ScrapePagesInFolder(ByVal sSampleSearchFilePage As String, ByVal sOutputFileName As String)
        Dim swOutputResults As System.IO.StreamWriter
        Dim sFoldername As String
        Dim sFilename As String
        Dim asFilenames() As String
        Dim iResultsGot As Integer
        Dim iResultsTotal As Integer = 0
        Dim iHTMLpagesTotal As Integer = 0
        Dim iExitPosition As Integer
        Try
            swOutputResults = New System.IO.StreamWriter(sOutputFileName, True)
            ' Keeps the trailing backslash or slash. Example: C:\pages\a.htm gives C:\pages\. A path
            ' without either gives an empty string, which fails the Exists check below.
            sFoldername = Mid(sSampleSearchFilePage, 1, InStrRev(sSampleSearchFilePage.Replace("/", "\"), "\", , CompareMethod.Binary))
        Catch e As Exception
            MsgBox("Sorry, could not open results file " & sOutputFileName & vbCrLf & e.Message)
            Exit Sub
        End Try
        If System.IO.Directory.Exists(sFoldername) Then
            ' GetFiles is given no pattern, so every file is scraped, including the results file
            ' if it was saved in this folder.
            asFilenames = System.IO.Directory.GetFiles(sFoldername)
            For Each sFilename In asFilenames
                ' iResultsGot and iExitPosition come back ByRef for this page. iResultsGot is
                ' reset inside, but iExitPosition is only set on the marker-search paths, so a
                ' page that cannot be read keeps the previous page's value.
                ScrapePageForSearchResults(sFilename, iResultsGot, iExitPosition, swOutputResults)
                iResultsTotal += iResultsGot
                ' Counts files tried, including ones that could not be read or gave no rows.
                iHTMLpagesTotal += 1
            Next
            ' The exit position and file name describe only the last file scanned. With an empty
            ' folder sFilename is Nothing and both counts are zero.
            MsgBox("Total results saved" & Str(iResultsTotal) & " in" & Str(iHTMLpagesTotal) & " pages." & vbCrLf & _
                "Last file results got" & Str(iResultsGot) & " Exit position " & Str(iExitPosition) & "=" & vbCrLf & _
                Me.s_ReportExitPosition(iExitPosition) & vbCrLf & sFilename)
        Else
            MsgBox("Error! HTML folder does not exist!! " & sFoldername)
        End If
        ' Reached from both branches, so the writer opened above is closed whether or not the
        ' folder existed.
        swOutputResults.Close()
    End Sub

    ''' <summary>
    ''' Reads one saved page and walks it with iStrPos, which only moves forward: header markers,
    ''' then the query, then first-result markers, then a loop that pulls one URL and one snippet
    ''' per result. Each result is written as soon as it is found, so rows from earlier results stay
    ''' in the file when a later search fails. Every Exit Sub after the read sets iExitPosition,
    ''' either to the number of the marker that was not found or to 0 when a pass made no progress.
    ''' </summary>
    Private Sub ScrapePageForSearchResults(ByRef sSearchFilePage As String, ByRef iResultsGot As Integer, ByRef iExitPosition As Integer, ByRef swOutputResults As System.IO.StreamWriter)
        Dim srInputText As System.IO.StreamReader
        Dim sHTML As String
        Dim iStrPos As Integer
        Dim iStartQueryStrPos As Integer
        Dim iEndQueryStrPos As Integer
        Dim iStartURLQueryStrPos As Integer
        Dim iEndURLQueryStrPos As Integer
        Dim iStartSnippetStrPos As Integer
        Dim iEndSnippetStrPos As Integer
        Dim sQuery As String
        Dim sURL As String
        Dim sSnippet As String
        Dim iTimes As Integer
        Dim iLoopStartStrPos As Integer
        ' Reset first so a page that cannot be read reports zero rows.
        iResultsGot = 0
        Try
            srInputText = New System.IO.StreamReader(sSearchFilePage)
            sHTML = srInputText.ReadToEnd
            srInputText.Close()
        Catch e As Exception
            MsgBox("Can't open/read/close file " & sSearchFilePage)
            Exit Sub
        End Try
        ' Searches start at iStrPos + 1, so with 1 here the first character of the page is never
        ' the start of a match.
        iStrPos = 1
        'first find the query term
        If b_FindStringPosition(sHTML, Me.txtBefore1.Text, iStrPos) = False Then
            iExitPosition = 1
            Exit Sub
        End If
        If b_FindStringPosition(sHTML, Me.txtBefore2.Text, iStrPos) = False Then
            iExitPosition = 2
            Exit Sub
        End If
        If b_FindStringPosition(sHTML, Me.txtBefore3.Text, iStrPos) = False Then
            iExitPosition = 3
            Exit Sub
        End If
        If b_FindStringPosition(sHTML, Me.txtBeforeQuery.Text, iStrPos) = False Then
            iExitPosition = 4
            Exit Sub
        End If
        If b_FindStringPosition(sHTML, Me.txtStartQuery.Text, iStrPos) = False Then
            iExitPosition = 5
            Exit Sub
        End If
        ' Skips past the start marker so the query begins at its first character. Example: with
        ' value=" found at position 4 in ab value="cat" x, the start is 4 + 7 = 11, the end quote
        ' is found at 14, and Mid(11, 14 - 11) gives cat.
        iStartQueryStrPos = iStrPos + Len(Me.txtStartQuery.Text)
        iStrPos = iStartQueryStrPos
        ' The end search begins one past iStartQueryStrPos. An end marker sitting right at the
        ' start, as with an empty value, is passed over and the next one is used.
        If b_FindStringPosition(sHTML, Me.txtEndQuery.Text, iStrPos) = False Then
            iExitPosition = 6
            Exit Sub
        End If
        iEndQueryStrPos = iStrPos
        sQuery = Mid(sHTML, iStartQueryStrPos, iEndQueryStrPos - iStartQueryStrPos)
        ' find first result
        If b_FindStringPosition(sHTML, Me.txtBeforeFirstResult1.Text, iStrPos) = False Then
            iExitPosition = 7
            Exit Sub
        End If
        If b_FindStringPosition(sHTML, Me.txtBeforeFirstResult2.Text, iStrPos) = False Then
            iExitPosition = 8
            Exit Sub
        End If
        If b_FindStringPosition(sHTML, Me.txtBeforeFirstResult3.Text, iStrPos) = False Then
            iExitPosition = 9
            Exit Sub
        End If
        ' find loop to find rest of results
        Do
            ' Saved so the no-progress check below can tell whether this pass found anything.
            iLoopStartStrPos = iStrPos
            'find fields in file without requiring each row to have them in the same order
            For iTimes = 1 To 2
                If (chkExtractURLBeforeSnippet.Checked = True And iTimes = 1) Or _
                    (chkExtractURLBeforeSnippet.Checked = False And iTimes = 2) Then
                    If b_FindStringPosition(sHTML, Me.txtBeforeURLStart1.Text, iStrPos) = False Then
                        iExitPosition = 10
                        Exit Sub
                    End If
                    If b_FindStringPosition(sHTML, Me.txtBeforeURLStart2.Text, iStrPos) = False Then
                        iExitPosition = 11
                        Exit Sub
                    End If
                    If b_FindStringPosition(sHTML, Me.txtBeforeURLStart3.Text, iStrPos) = False Then
                        iExitPosition = 12
                        Exit Sub
                    End If
                    If b_FindStringPosition(sHTML, Me.txtURLStart.Text, iStrPos) = False Then
                        iExitPosition = 13
                        Exit Sub
                    End If
                    ' Uses the same start and end arithmetic as the query: the URL runs from just
                    ' after the start marker up to, but not including, the end marker.
                    iStartURLQueryStrPos = iStrPos + Len(Me.txtURLStart.Text)
                    iStrPos = iStartURLQueryStrPos
                    If b_FindStringPosition(sHTML, Me.txtURLEnd.Text, iStrPos) = False Then
                        iExitPosition = 14
                        Exit Sub
                    End If
                    iEndURLQueryStrPos = iStrPos
                    sURL = Mid(sHTML, iStartURLQueryStrPos, iEndURLQueryStrPos - iStartURLQueryStrPos)
                Else
                    If b_FindStringPosition(sHTML, Me.txtBeforeSnippetStart1.Text, iStrPos) = False Then
                        iExitPosition = 15
                        Exit Sub
                    End If
                    If b_FindStringPosition(sHTML, Me.txtBeforeSnippetStart2.Text, iStrPos) = False Then
                        iExitPosition = 16
                        Exit Sub
                    End If
                    If b_FindStringPosition(sHTML, Me.txtBeforeSnippetStart3.Text, iStrPos) = False Then
                        iExitPosition = 17
                        Exit Sub
                    End If
                    If b_FindStringPosition(sHTML, Me.txtSnippetStart.Text, iStrPos) = False Then
                        iExitPosition = 18
                        Exit Sub
                    End If
                    ' With the Google presets the snippet start is >, so after the URL's closing
                    ' quote this finds the end of the anchor tag and the text runs up to </a>. For
                    ' <a href="u">Title</a> the snippet is Title.
                    iStartSnippetStrPos = iStrPos + Len(Me.txtSnippetStart.Text)
                    iStrPos = iStartSnippetStrPos
                    If b_FindStringPosition(sHTML, Me.txtSnippetEnd.Text, iStrPos) = False Then
                        iExitPosition = 19
                        Exit Sub
                    End If
                    iEndSnippetStrPos = iStrPos
                    sSnippet = Mid(sHTML, iStartSnippetStrPos, iEndSnippetStrPos - iStartSnippetStrPos)
                End If
            Next
            ' If every marker in the pass is empty, iStrPos never moves and the same row would be
            ' written without end. Exit position 0 marks this case.
            If iStrPos = iLoopStartStrPos Then
                iExitPosition = 0
                Exit Sub
            End If
            ' Writes one row per result: URL, the snippet after
            ' zPARSEURL.s_ConvertWhiteSpaceToSpace, and the page's query, separated by tabs. The
            ' row is written before the next pass, so it survives a later failure.
            swOutputResults.WriteLine(sURL & vbTab & zPARSEURL.s_ConvertWhiteSpaceToSpace(sSnippet) & vbTab & sQuery)
            iResultsGot += 1
        Loop Until 1 = 2
    End Sub

    ''' <summary>
    ''' Moves iStrPos to the next match of sMatchText strictly after its current value, using a
    ''' case-sensitive InStr with 1-based positions. An empty sMatchText leaves iStrPos unchanged
    ''' and returns True, since callers keep iStrPos at 1 or more. When nothing is found, InStr
    ''' gives 0, iStrPos is overwritten with 0 and the result is False; callers exit at once, so the
    ''' 0 is never searched from.
    ''' </summary>
    Private Function b_FindStringPosition(ByRef sHTML As String, ByRef sMatchText As String, ByRef iStrPos As Integer) As Boolean
        If sMatchText <> "" Then 'there should be a string here
            iStrPos = InStr(iStrPos + 1, sHTML, sMatchText, CompareMethod.Binary)
        End If
        If iStrPos < 1 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' TextChanged fires on every edit, so typing a name that exactly matches a case applies that
    ''' preset.
    ''' </summary>
    Private Sub cboSearchEngine_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboSearchEngine.TextChanged
        UpdateScrapingFields()
    End Sub

    ''' <summary>
    ''' Fills the marker boxes from the preset named by the combo text. Text that matches no case
    ''' leaves the boxes untouched, so a custom name keeps whatever the user has typed. The empty,
    ''' placeholder and New search engine names clear every box and the checkbox.
    ''' </summary>
    Private Sub UpdateScrapingFields()
        Dim sSearchEngine As String
        sSearchEngine = Me.cboSearchEngine.Text
        Select Case sSearchEngine
            Case "", "Select search engine here", "New search engine"
                Me.txtBefore1.Text = ""
                Me.txtBefore2.Text = ""
                Me.txtBefore3.Text = ""
                Me.txtBeforeQuery.Text = ""
                Me.txtStartQuery.Text = ""
                Me.txtEndQuery.Text = ""
                Me.txtBeforeFirstResult1.Text = ""
                Me.txtBeforeFirstResult2.Text = ""
                Me.txtBeforeFirstResult3.Text = ""
                Me.chkExtractURLBeforeSnippet.Checked = False
                Me.txtBeforeSnippetStart1.Text = ""
                Me.txtBeforeSnippetStart2.Text = ""
                Me.txtBeforeSnippetStart3.Text = ""
                Me.txtSnippetStart.Text = ""
                Me.txtSnippetEnd.Text = ""
                Me.txtBeforeURLStart1.Text = ""
                Me.txtBeforeURLStart2.Text = ""
                Me.txtBeforeURLStart3.Text = ""
                Me.txtURLStart.Text = ""
                Me.txtURLEnd.Text = ""
            Case "Google"
                Me.txtBefore1.Text = ""
                Me.txtBefore2.Text = ""
                Me.txtBefore3.Text = ""
                Me.txtBeforeQuery.Text = "<input type=text name=q"
                Me.txtStartQuery.Text = "value=" & Chr(34)
                Me.txtEndQuery.Text = Chr(34)
                Me.txtBeforeFirstResult1.Text = "Results " 'yes both results and result strings work
                Me.txtBeforeFirstResult2.Text = "<div id=res>"
                Me.txtBeforeFirstResult3.Text = "" 'This line is no longer present, but it identifies the start of the actual results in Google
                Me.chkExtractURLBeforeSnippet.Checked = True
                Me.txtBeforeSnippetStart1.Text = ""
                Me.txtBeforeSnippetStart2.Text = ""
                Me.txtBeforeSnippetStart3.Text = ""
                Me.txtSnippetStart.Text = ">"
                Me.txtSnippetEnd.Text = "</a>"
                Me.txtBeforeURLStart1.Text = "<h2 class=r>"
                Me.txtBeforeURLStart2.Text = ""
                Me.txtBeforeURLStart3.Text = ""
                Me.txtURLStart.Text = "href=" & Chr(34)
                Me.txtURLEnd.Text = Chr(34)  ' This is to allow it to work with new Google ONLY
            Case "Google English search in foreign language"
                Me.txtBefore1.Text = ""
                Me.txtBefore2.Text = ""
                Me.txtBefore3.Text = ""
                Me.txtBeforeQuery.Text = "<INPUT title=Search"
                Me.txtStartQuery.Text = "value='"
                Me.txtEndQuery.Text = "'"
                Me.txtBeforeFirstResult1.Text = "Results " 'yes both results and result strings work
                Me.txtBeforeFirstResult2.Text = " id=res>"
                Me.txtBeforeFirstResult3.Text = "" 'This line is no longer present, but it identifies the start of the actual results in Google
                Me.chkExtractURLBeforeSnippet.Checked = True
                Me.txtBeforeSnippetStart1.Text = ""
                Me.txtBeforeSnippetStart2.Text = ""
                Me.txtBeforeSnippetStart3.Text = ""
                Me.txtSnippetStart.Text = ">"
                Me.txtSnippetEnd.Text = "</A>"
                Me.txtBeforeURLStart1.Text = "2 class=r>"
                Me.txtBeforeURLStart2.Text = ""
                Me.txtBeforeURLStart3.Text = ""
                Me.txtURLStart.Text = "href=" & Chr(34)
                Me.txtURLEnd.Text = Chr(34)
            Case "Google Local language search (e.g., portuguese)"
                Me.txtBefore1.Text = ""
                Me.txtBefore2.Text = ""
                Me.txtBefore3.Text = ""
                Me.txtBeforeQuery.Text = "maxLength=2048"
                Me.txtStartQuery.Text = "value='"
                Me.txtEndQuery.Text = "'"
                Me.txtBeforeFirstResult1.Text = " id=res>"
                Me.txtBeforeFirstResult2.Text = ""
                Me.txtBeforeFirstResult3.Text = ""
                Me.chkExtractURLBeforeSnippet.Checked = True
                Me.txtBeforeSnippetStart1.Text = ""
                Me.txtBeforeSnippetStart2.Text = ""
                Me.txtBeforeSnippetStart3.Text = ""
                Me.txtSnippetStart.Text = ">"
                Me.txtSnippetEnd.Text = "</A>"
                Me.txtBeforeURLStart1.Text = "2 class=r>"
                Me.txtBeforeURLStart2.Text = ""
                Me.txtBeforeURLStart3.Text = ""
                Me.txtURLStart.Text = "href=" & Chr(34)
                Me.txtURLEnd.Text = Chr(34)
        End Select
    End Sub

    ''' <summary>
    ''' UpdateScrapingFields runs before the items are added, using whatever text the combo starts
    ''' with.
    ''' </summary>
    Private Sub frmPageScraper_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.UpdateScrapingFields()
        Me.cboSearchEngine.Items.Add("New search engine")
        Me.cboSearchEngine.Items.Add("Google")
        Me.cboSearchEngine.Items.Add("Google English search in foreign language")
        Me.cboSearchEngine.Items.Add("Google Local language search (e.g., portuguese)")
    End Sub

    ''' <summary>
    ''' Maps an exit code from ScrapePageForSearchResults back to the marker box whose search
    ''' failed, for the summary message. Codes 10 to 14 are the URL chain and 15 to 19 the snippet
    ''' chain, whatever order the checkbox sets. 0 and any unknown code give an empty string.
    ''' </summary>
    Public Function s_ReportExitPosition(ByVal iExitPosition As Integer) As String
        Select Case iExitPosition
            Case 1
                Return Me.txtBefore1.Text
            Case 2
                Return Me.txtBefore2.Text
            Case 3
                Return Me.txtBefore3.Text
            Case 4
                Return Me.txtBeforeQuery.Text
            Case 5
                Return Me.txtStartQuery.Text
            Case 6
                Return Me.txtEndQuery.Text
            Case 7
                Return Me.txtBeforeFirstResult1.Text
            Case 8
                Return Me.txtBeforeFirstResult2.Text
            Case 9
                Return Me.txtBeforeFirstResult3.Text
            Case 10
                Return Me.txtBeforeURLStart1.Text
            Case 11
                Return Me.txtBeforeURLStart2.Text
            Case 12
                Return Me.txtBeforeURLStart3.Text
            Case 13
                Return Me.txtURLStart.Text
            Case 14
                Return Me.txtURLEnd.Text
            Case 15
                Return Me.txtBeforeSnippetStart1.Text
            Case 16
                Return Me.txtBeforeSnippetStart2.Text
            Case 17
                Return Me.txtBeforeSnippetStart3.Text
            Case 18
                Return Me.txtSnippetStart.Text
            Case 19
                Return Me.txtSnippetEnd.Text
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Only the folder of the chosen page is used, and ScrapePagesInFolder then scans every file
    ''' there. The scrape runs on the UI thread between the two cursor changes, so the form does not
    ''' respond until it ends.
    ''' </summary>
    Private Sub mnuProcessAllSearchEngineHTMLFilesInFolder_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuProcessAllSearchEngineHTMLFilesInFolder.Click
        Dim sOneFileInFolder, sResultsFileName As String
        Me.ofdOneSearchPage.Title = "Select ONE web page saved from a search engine search"
        If Me.ofdOneSearchPage.ShowDialog() = Windows.Forms.DialogResult.OK Then
            sOneFileInFolder = Me.ofdOneSearchPage.FileName
            If sOneFileInFolder = "" Then
                Exit Sub
            End If

            Me.sfdResultsFile.Title = "Enter the name of a file to save the results to."
            If Me.sfdResultsFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
                sResultsFileName = Me.sfdResultsFile.FileName
                If sResultsFileName = "" Then
                    Exit Sub
                End If

                Me.Cursor = Cursors.WaitCursor
                Me.ScrapePagesInFolder(sOneFileInFolder, sResultsFileName)
                Me.Cursor = Cursors.Default
            End If
        End If
    End Sub

    Private Sub mnuMergeFilesWithName_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuMergeFilesWithName.Click
        MergeAllTextFilesInDirectory(True)
    End Sub

    Private Sub mnuMergeAllFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMergeAllFiles.Click
        MergeAllTextFilesInDirectory(False)
    End Sub

    ''' <summary>
    ''' Shared by both merge menus; the flag decides whether each copied line gets its source file
    ''' name appended. The output is appended to, and a .txt output in the same folder would itself
    ''' be listed by GetFiles.
    ''' </summary>
    Private Sub MergeAllTextFilesInDirectory(ByVal bIncludeFileNameAtEndOfEachLine As Boolean)
        Dim sOneFileInFolder, sResultsFileName As String
        Me.ofdOpenTextFile.Title = "Select ONE text file in the folder to be merged"
        If Me.ofdOpenTextFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
            sOneFileInFolder = Me.ofdOpenTextFile.FileName
            If sOneFileInFolder = "" Then
                Exit Sub
            End If

            Me.sfdResultsFile.Title = "Enter the name of a file to save the results to (in a different folder)."
            If Me.sfdResultsFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
                sResultsFileName = Me.sfdResultsFile.FileName
                If sResultsFileName = "" Then
                    Exit Sub
                End If
                Me.Cursor = Cursors.WaitCursor
                MergeFilesInInFolder(sOneFileInFolder, sResultsFileName, bIncludeFileNameAtEndOfEachLine)
                Me.Cursor = Cursors.Default
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends every *.txt file in the sample file's folder to the output, in the order GetFiles
    ''' returns them. Reports how many files were processed plus the last file name.
    ''' </summary>
    Private Sub MergeFilesInInFolder(ByRef sSampleTextFilePage As String, ByRef sOutputFileName As String, ByVal bIncludeFileNameAtEndOfEachLine As Boolean)
        Dim swOutputResults As System.IO.StreamWriter
        Dim sFolderName As String
        Dim sFileName As String
        Dim asFilenames() As String
        Dim iTextPagesTotal As Integer = 0

        Try
            swOutputResults = New System.IO.StreamWriter(sOutputFileName, True)
            sFolderName = Mid(sSampleTextFilePage, 1, InStrRev(sSampleTextFilePage.Replace("/", "\"), "\", , CompareMethod.Binary))
        Catch e As Exception
            MsgBox("Sorry, could not open results file " & sOutputFileName & vbCrLf & e.Message)
            Exit Sub
        End Try
        If System.IO.Directory.Exists(sFolderName) Then
            ' Only .txt files are merged, unlike the scraper, which reads every file.
            asFilenames = System.IO.Directory.GetFiles(sFolderName, "*.txt")
            For Each sFileName In asFilenames
                ' The same writer is passed to every copy, so lines from all files end up in one
                ' stream.
                CopyFile1ToFile2(sFileName, swOutputResults, bIncludeFileNameAtEndOfEachLine)
                iTextPagesTotal += 1
            Next
            MsgBox("Total pages" & Str(iTextPagesTotal) & " pages." & vbCrLf & sFileName)
        Else
            MsgBox("Error! HTML folder does not exist!! " & sFolderName)
        End If
        ' Reached from both branches, so the output is closed whether or not the folder existed.
        swOutputResults.Close()
    End Sub

    ''' <summary>
    ''' Copies one text file line by line to the shared writer. A file that cannot be opened is
    ''' reported and skipped, and the merge carries on with the next one.
    ''' </summary>
    Private Sub CopyFile1ToFile2(ByRef sTextFileName As String, ByRef swOutputResults As System.IO.StreamWriter, ByVal bIncludeFileNameAtEndOfEachLine As Boolean)
        Dim srInputText As System.IO.StreamReader
        Dim sRecord As String
        Dim sFileNameAtEndOfEachLine As String

        Try
            srInputText = New System.IO.StreamReader(sTextFileName)
        Catch e As Exception
            MsgBox("Can't open file " & sTextFileName)
            Exit Sub
        End Try
        If bIncludeFileNameAtEndOfEachLine = True Then
            ' Builds the suffix from the name after the last slash and drops its last four
            ' characters, which for the .txt files listed here is the extension. Example:
            ' C:\d\notes.txt gives (notes.txt, length 10, cut to (notes, then (notes).
            sFileNameAtEndOfEachLine = "(" & Mid(sTextFileName, InStrRev(sTextFileName.Replace("/", "\"), "\", , CompareMethod.Binary) + 1)
            sFileNameAtEndOfEachLine = Mid(sFileNameAtEndOfEachLine, 1, Len(sFileNameAtEndOfEachLine) - 4) & ")"
        End If
        ' ReadLine returns Nothing at end of file, which ends the loop; empty lines are still
        ' copied.
        sRecord = srInputText.ReadLine
        Do While sRecord IsNot Nothing
            If bIncludeFileNameAtEndOfEachLine = True Then
                ' The suffix is joined with no separator: a line abc from notes.txt becomes
                ' abc(notes).
                swOutputResults.WriteLine(sRecord & sFileNameAtEndOfEachLine)
            Else
                swOutputResults.WriteLine(sRecord)
            End If
            sRecord = srInputText.ReadLine
        Loop
        srInputText.Close()
    End Sub

    ''' <summary>
    ''' End stops the whole application at once rather than closing just this form.
    ''' </summary>
    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        End
    End Sub

End Class
