Imports System.IO
Imports System.Threading

Partial Module PageScraping
    ''' <summary>
    ''' Holds the last answer from the file-error dialog.
    ''' </summary>
    Private giFileExistsLevel As Integer
    Private giFileError As Integer

    ''' <summary>
    ''' The module-level counters are not reset in this module, so the totals build up across calls
    ''' in a session.
    ''' </summary>
    Private giEmail As Integer
    ''' <summary>
    ''' Fills the parallel arrays from index 1 with one thread's rows, where a thread is the set of
    ''' rows sharing the value in column 1. Returns True when it stops at the first row of another
    ''' thread, and False at end of stream. iPostCount is reset on each call.
    ''' </summary>
    Public Function b_ExtractDiggForum(ByRef srIn As StreamReader, ByRef sUnusedLine As String, ByRef sText() As String, ByRef iPostID() As Integer, ByRef iFromUserID() As Integer, ByRef iTimeSecs() As Integer, ByRef iReplyToPostID() As Integer, ByRef iThreadID() As Integer, ByRef iIndexID() As Integer, ByRef iPostCount As Integer, ByRef iMaxPosts As Integer) As Boolean
        'Return true if read beyond the end of a forum thread
        'Digg forum outcomes file:
        'TopicID	UserID	created_at	PostID	Comment	ReplyTo	InstitutionThreadID	IndexID
        'Deal with extra cols if present:
        'Col 2 is "PostID" 
        'Col 3 is "Comment" 
        'Col 4 is "ReplyTo" - post id to which this post replies
        'Col 5 is "InstitutionThreadID" - thread/institution (I forgot which) 
        'Col 6 is "IndexID" - nothing
        Dim iTimeSecsCol As Integer = 3 'Time since Unix epoch
        Dim iThreadIDCol As Integer = 8 'last token in ThreadID string, that identifies the thread within the institution
        Dim iFromUserIDCol As Integer = 2
        Dim iPostTextCol As Integer = 4
        Dim iPostIDCol As Integer = 0
        Dim iReplyToPostIDCol As Integer = 7
        Dim sToken() As String
        Dim iTimeSecsString As String
        Dim sFromThreadID As String
        Dim iThreadStartedCol As Integer = 1 'Not really thread id bnut he date when the thread starts, which conveniently is the same for all posts in the thread!
        iPostCount = 0
        ' A carried-over row is used first. In VB a Nothing string equals "", so a Nothing value
        ' also leads to a fresh read.
        If sUnusedLine = "" Then sUnusedLine = srIn.ReadLine
        Dim iThreadStarted As Integer
        Do While Not (sUnusedLine Is Nothing)
            sToken = sUnusedLine.Split(vbTab)
            ' Rows with fewer than nine tab-separated columns are skipped without counting.
            If UBound(sToken) >= iThreadIDCol Then
                ' The first accepted row fixes the thread this call collects.
                If iPostCount = 0 Then iThreadStarted = Val(sToken(iThreadStartedCol))
                If iPostCount > 0 Then
                    ' This row belongs to the next thread. Returning here, before the count is
                    ' increased and before the next ReadLine, leaves the row in sUnusedLine so the
                    ' next call starts with it.
                    If Not Val(sToken(iThreadStartedCol)) = iThreadStarted Then 'Have surpassed the last line of the last thread
                        Return True
                    End If
                End If

                iPostCount = iPostCount + 1
                ' Index 0 is not used. The arrays grow when the count reaches iMaxPosts. For
                ' example, 100 becomes 200, so index 100 is valid for the post that set off the
                ' growth. Arrays passed in must already allow indices up to iMaxPosts - 1.
                If iPostCount = iMaxPosts Then
                    iMaxPosts = iMaxPosts * 2
                    ReDim Preserve sText(iMaxPosts), iPostID(iMaxPosts), iFromUserID(iMaxPosts), iTimeSecs(iMaxPosts), iReplyToPostID(iMaxPosts), iThreadID(iMaxPosts), iIndexID(iMaxPosts)
                End If
                iThreadID(iPostCount) = Val(sToken(iThreadIDCol))
                sText(iPostCount) = sToken(iPostTextCol)
                iPostID(iPostCount) = Val(sToken(iPostIDCol))
                iFromUserID(iPostCount) = Val(sToken(iFromUserIDCol))
                ' The last three characters are dropped before parsing, so this field must be at
                ' least three characters long. For example, "1500000000123" gives 1500000000. The
                ' Double from Val must fit in an Integer, or the assignment throws.
                iTimeSecsString = sToken(iTimeSecsCol).Substring(0, sToken(iTimeSecsCol).Length - 3) 'Remove the last 3 decimal digits which are of suprecision that varies with the post
                iTimeSecs(iPostCount) = Val(iTimeSecsString)
                iReplyToPostID(iPostCount) = Val(sToken(iReplyToPostIDCol))
            End If
            sUnusedLine = srIn.ReadLine
        Loop
        Return False
    End Function

    ''' <summary>
    ''' Same as b_ExtractDiggForum, but the thread boundary is found by comparing column 8 with the
    ''' thread id of post 1. Returns True on reaching another thread and False at end of stream.
    ''' </summary>
    Public Function b_ExtractDiggThread(ByRef srIn As StreamReader, ByRef sUnusedLine As String, ByRef sText() As String, ByRef iPostID() As Integer, ByRef iFromUserID() As Integer, ByRef iTimeSecs() As Integer, ByRef iReplyToPostID() As Integer, ByRef iThreadID() As Integer, ByRef iIndexID() As Integer, ByRef iPostCount As Integer, ByRef iMaxPosts As Integer) As Boolean
        'Return true if read beyond the end of a thread, false otherwise
        'Digg forum outcomes file:
        'TopicID	UserID	created_at	PostID	Comment	ReplyTo	InstitutionThreadID	IndexID
        'Deal with extra cols if present:
        'Col 2 is "PostID" 
        'Col 3 is "Comment" 
        'Col 4 is "ReplyTo" - post id to which this post replies
        'Col 5 is "InstitutionThreadID" - thread/institution (I forgot which) 
        'Col 6 is "IndexID" - nothing
        Dim iTimeSecsCol As Integer = 3 'Time since Unix epoch
        Dim iThreadIDCol As Integer = 8 'last token in ThreadID string, that identifies the thread within the institution
        Dim iFromUserIDCol As Integer = 2
        Dim iPostTextCol As Integer = 4
        Dim iPostIDCol As Integer = 0
        Dim iReplyToPostIDCol As Integer = 7
        Dim sToken() As String
        Dim iTimeSecsString As String
        Dim sFromThreadID As String
        iPostCount = 0
        If sUnusedLine = "" Then sUnusedLine = srIn.ReadLine
        Do While Not (sUnusedLine Is Nothing)
            sToken = sUnusedLine.Split(vbTab)
            If UBound(sToken) >= iThreadIDCol Then
                iPostCount = iPostCount + 1
                If iPostCount = iMaxPosts Then
                    iMaxPosts = iMaxPosts * 2
                    ReDim Preserve sText(iMaxPosts), iPostID(iMaxPosts), iFromUserID(iMaxPosts), iTimeSecs(iMaxPosts), iReplyToPostID(iMaxPosts), iThreadID(iMaxPosts), iIndexID(iMaxPosts)
                End If
                ' Stored before the boundary check below, so it can be compared with post 1.
                iThreadID(iPostCount) = Val(sToken(iThreadIDCol))

                If iPostCount > 1 Then 'Check nothing from the previous thread has crept in
                    If Not iThreadID(1) = iThreadID(iPostCount) Then
                        ' Drops the row from the count, so this thread keeps only rows whose
                        ' thread id matches post 1. The row stays in sUnusedLine for the next
                        ' call.
                        iPostCount = iPostCount - 1
                        Return True
                    End If
                End If

                sText(iPostCount) = sToken(iPostTextCol)
                iPostID(iPostCount) = Val(sToken(iPostIDCol))
                iFromUserID(iPostCount) = Val(sToken(iFromUserIDCol))
                iTimeSecsString = sToken(iTimeSecsCol).Substring(0, sToken(iTimeSecsCol).Length - 3) 'Remove the last 3 decimal digits which are of suprecision that varies with the post
                iTimeSecs(iPostCount) = Val(iTimeSecsString)
                iReplyToPostID(iPostCount) = Val(sToken(iReplyToPostIDCol))
            End If
            sUnusedLine = srIn.ReadLine
        Loop
        Return False
    End Function

    Public Sub ExtractReferencesFromNiceCKSs(ByRef sFolder As String, ByRef sSaveFile As String)


        Dim sFile() As String = Directory.GetFiles(sFolder, "*.html")
        Dim i As Integer

        If UBound(sFile) < 0 Then Exit Sub
        Dim swOut As New StreamWriter(sSaveFile)
        ' The column order must match the row written by ExtractReferencesFromNiceCKS.
        swOut.WriteLine("Filename" & vbTab & "Topic" & vbTab & "LastRevised" & vbTab & "Authors" & vbTab & "Year" & vbTab & "Title" & vbTab & "Journal" & vbTab & "Volume" & vbTab & "Part" & vbTab & "Pages" & vbTab & "AbstractURL" & vbTab & "FullTextURL" & vbTab & "Website" & vbTab & "Collection" & vbTab & "Doi")
        For i = 0 To UBound(sFile) Step 1
            ExtractReferencesFromNiceCKS(sFile(i), swOut)
        Next
        swOut.Close()
    End Sub
    ''' <summary>
    ''' Writes one tab-separated row per reference found in the page, each repeating the file's
    ''' topic and revision text.
    ''' </summary>
    Private Sub ExtractReferencesFromNiceCKS(ByRef sFilename As String, ByRef swOut As StreamWriter)

        Dim sTopic As String
        Dim sLastRevised As String
        Dim sAuthors As String
        Dim sYear As String
        Dim sTitle As String
        Dim sJournal As String
        Dim sVolume As String
        Dim sPart As String
        Dim sPages As String
        Dim sAbstractURL As String
        Dim sFullTextURL As String
        Dim sWebsite As String
        Dim sCollection As String
        Dim sDoi As String
        Dim iNext As Integer
        Dim iNextNext As Integer
        Dim srIn As New StreamReader(sFilename)
        Dim sText As String = srIn.ReadToEnd
        srIn.Close()

        Dim sTextBefore As String = "<title>"
        Dim sTextAfter As String = "</title>"
        sTopic = s_ExtractTextBetweenLimits(sText, sTextBefore, sTextAfter, 1, sText.Length)
        sTextBefore = "<span class=""last_revision"">Last revised in"
        sTextAfter = "</span>"
        sLastRevised = s_ExtractTextBetweenLimits(sText, sTextBefore, sTextAfter, 1, sText.Length)
        If sLastRevised = "" Then
            sTextBefore = "<span class=""last_revision"">"
            sTextAfter = "</span>"
            sLastRevised = s_ExtractTextBetweenLimits(sText, sTextBefore, sTextAfter, 1, sText.Length)
        End If
        ' The guard skips titles no longer than the 11-character suffix being removed.
        If Not sTopic Is Nothing AndAlso sTopic.Length > 11 Then sTopic = sTopic.Replace(" - NICE CKS", "")

        Dim iFirstReference As Integer = sText.IndexOf("<span property=""author bibo:authorList"">")
        Dim iNextReference As Integer
        Dim bLastReference As Boolean = False
        Dim sReferences As String
        Dim sAllAuthors As String
        ' Each reference starts at an author span. The loop runs only while one is found past
        ' position 0.
        Do While iFirstReference > 0 And Not bLastReference
            ' The offset moves past the current marker so the same one is not found again.
            iNextReference = sText.IndexOf("<span property=""author bibo:authorList"">", iFirstReference + 22)
            If iNextReference < 0 Then
                ' The last reference ends at the next closing div, or near the end of the text if
                ' there is none.
                iNextReference = sText.IndexOf("</div>", iFirstReference + 22)
                If iNextReference < 0 Then iNextReference = sText.Length - 23
                bLastReference = True
            End If
            sReferences = sText.Substring(iFirstReference, iNextReference - iFirstReference) 'sReferences only contains 1 reference (not always the notmal 2)
            sAllAuthors = ""

            sTextBefore = ">"
            sTextAfter = "</span>"
            ' The authors are the text between the end of the opening span tag and its closing
            ' tag.
            sAuthors = s_ExtractTextBetweenLimits(sReferences, sTextBefore, sTextAfter, 1, sReferences.Length)
            ' For example, "Smith, J., Jones, K. and Brown, L." becomes "Smith, J.; Jones, K;
            ' Brown, L."
            sAuthors = sAuthors.Replace("., ", ".; ").Replace(". and ", "; ")
            sTextBefore = "<span property=""datePublished dcterms:issued"">"
            sTextAfter = "</span>"
            sYear = s_ExtractTextBetweenLimits(sReferences, sTextBefore, sTextAfter, 1, sReferences.Length)
            If sYear = "" Then
                ' Fallback for a year written in brackets after a span, as in "</span> (2005) ".
                ' The start marker is passed first even though it is held in sTextAfter.
                sTextAfter = "</span> ("
                sTextBefore = ") "
                sYear = s_ExtractTextBetweenLimits(sReferences, sTextAfter, sTextBefore, 1, sReferences.Length)
            End If
            sTextBefore = "<span property=""name dc:title"">"
            sTextAfter = "</span>"

            sTitle = s_ExtractTextBetweenLimits(sReferences, sTextBefore, sTextAfter, 1, sReferences.Length).Replace("&amp;", "&")
            If Not sTitle = "" Then
                ' Removes one trailing full stop only.
                If sTitle.LastIndexOf(".") = sTitle.Length - 1 Then
                    sTitle = sTitle.Substring(0, sTitle.Length - 1)
                End If
            End If
            sTextAfter = "<i property=""publisher dc:publisher"">"
            sTextBefore = "</i>"
            sJournal = s_ExtractTextBetweenLimits(sReferences, sTextAfter, sTextBefore, 1, sReferences.Length).Replace("&amp;", "&")
            Select Case sJournal
                Case "BMJ"
                    Try
                        ' Val gives 0 for an empty or non-numeric year, so such BMJ entries are
                        ' also expanded.
                        If Val(sYear) < 2008 Then
                            sJournal = "British Medical Journal"
                        End If
                    Catch ex As Exception
                        '!!Keep expanding this sillyness to cover all the main medical journals if necessary!!!
                    End Try
                Case "JAMA" 'Could extract volume from colleciton for more JAMAs if it actually matters- a lot of work!!!

                    sJournal = "Journal of the American Medical Association"

            End Select
            sTextBefore = "<b property=""bibo:volume"">"
            sTextAfter = "</b>"
            sVolume = s_ExtractTextBetweenLimits(sReferences, sTextBefore, sTextAfter, 1, sReferences.Length)

            sTextAfter = "<span property=""bibo:Issue"">"
            sTextBefore = "</span>"

            sPart = s_ExtractTextBetweenLimits(sReferences, sTextAfter, sTextBefore, 1, sReferences.Length)

            sTextBefore = "<span property=""bibo:pageStart"">"
            sTextAfter = "</span>"
            ' When both page spans are missing, this gives "-".
            sPages = (s_ExtractTextBetweenLimits(sReferences, sTextBefore, sTextAfter, 1, sReferences.Length)) & "-" & (s_ExtractTextBetweenLimits(sReferences, "<span property=""bibo:pageEnd"">", "</span>", 1, sReferences.Length))


            sTextBefore = "[<span><a href="""
            sTextAfter = """>Abstract</a>"
            sAbstractURL = s_ExtractTextBetweenLimits(sReferences, sTextBefore, sTextAfter, 1, sReferences.Length)

            sTextAfter = "[<span><a href="""
            sTextBefore = """>Free Full-text"
            sFullTextURL = s_ExtractTextBetweenLimits(sReferences, sTextAfter, sTextBefore, 1, sReferences.Length)
            sTextBefore = "<span property=""bibo:Website"">"
            sTextAfter = "</span>"
            sWebsite = s_ExtractTextBetweenLimits(sReferences, sTextBefore, sTextAfter, 1, sReferences.Length)
            sTextAfter = "<span property=""bibo:Collection"">"
            sTextBefore = "</span>"
            sCollection = s_ExtractTextBetweenLimits(sReferences, sTextAfter, sTextBefore, 1, sReferences.Length)

            swOut.WriteLine(sFilename & vbTab & sTopic & vbTab & sLastRevised & vbTab & sAuthors & vbTab & sYear & vbTab & sTitle & vbTab & sJournal & vbTab & sVolume & vbTab & sPart & vbTab & sPages & vbTab & sAbstractURL & vbTab & sFullTextURL & vbTab & sWebsite & vbTab & sCollection & vbTab & sAllAuthors)

            iFirstReference = iNextReference
        Loop


    End Sub
    ''' <summary>
    ''' For each line, the site from column iCol is looked up once. Every occurrence writes the site
    ''' with its cached lookup result.
    ''' </summary>
    Public Sub WhoIs(ByRef sSourceFile As String, ByVal iCol As Integer, ByRef sTargetFile As String, ByRef frmSearch As Search)
        'Not used and web version dead 2016. Keeping for historicaal interest.
        'Parse url, probably in cols of a XLA resuts file, and find whois of the unique sites
        Dim iUniqueSeed As Integer = 1000, sUniqueUrl(iUniqueSeed) As String, sUniqueWho(iUniqueSeed) As String, iUniquePointer(iUniqueSeed) As Integer, iUniqueCount(iUniqueSeed) As Integer
        Dim sSite As String
        Dim iUnique As Integer
        Dim sToken() As String
        Dim srIn As New StreamReader(sSourceFile), swOut As New StreamWriter(sTargetFile)
        Dim sLine As String
        Dim sURL As String
        Dim iUniqueTriePosition As Integer
        sLine = srIn.ReadLine()
        Do While Not sLine Is Nothing
            ' A line with no dot cannot hold a site, so it is skipped.
            If Not sLine = "" AndAlso Not sLine.IndexOf(".") < 0 Then
                If Not sLine.IndexOf(vbTab) = 0 Then
                    sToken = sLine.Split(vbTab)
                    If Not UBound(sToken) < iCol Then
                        sURL = sToken(iCol)
                    Else
                        sURL = ""
                    End If

                Else
                    If iCol > 0 Then
                        sURL = ""
                    Else
                        sURL = sLine 'Only one col expected of single URLs
                    End If
                End If
                If Not sURL = "" Then
                    sSite = modSiteNameExtractionAndSiteADMs.s_SiteofURL(sURL)
                    If Not sSite = "" Then
                        'Look up
                        If iUnique = iUniqueSeed Then
                            iUniqueSeed = iUniqueSeed * 2
                            ReDim Preserve sUniqueUrl(iUniqueSeed), sUniqueWho(iUniqueSeed), iUniquePointer(iUniqueSeed), iUniqueCount(iUniqueSeed)
                        End If

                        ' The trie call changes iUnique only when it adds a site, so comparing
                        ' with this saved value tells a new site from a repeat.
                        Dim iCount As Integer = iUnique
                        Dim bAddPlaceHolderForThisStringToTrie As Boolean = False
                        iUniqueTriePosition = Trie.i_GetTriePositionForString(sSite, sUniqueUrl, iUniquePointer, iUniqueCount, iUnique, bAddPlaceHolderForThisStringToTrie) 'Put placeholder at the last* position, even if iunique = 0

                        If iCount = iUnique Then 'This is not the 1st instance of string in the trie
                            swOut.WriteLine(sSite & vbTab & sUniqueWho(iUniqueTriePosition))
                        Else 'New string- process it as follows:
                            sUniqueWho(iUnique) = s_WhoIs(sSite)
                            frmSearch.Text = ("WhoIs " & sSite)
                            Application.DoEvents()
                            swOut.WriteLine(sSite & vbTab & sUniqueWho(iUnique))
                        End If
                    End If
                End If

            End If
            sLine = srIn.ReadLine
            ' Waits 2 seconds after every line, including repeats and skipped lines, but not after
            ' the last one.
            If Not sLine Is Nothing Then Thread.Sleep(2000)
        Loop
        srIn.Close()
        swOut.Close()

    End Sub
    Private Function s_WhoIs(ByRef sWebsite As String) As String
        Dim sURL As String = "http://whoiz.herokuapp.com/lookup.json?url=" & sWebsite
        ' The answer is JSON, which the page download drops, so it is read as text.
        s_WhoIs = FileDownload.s_DownloadTextURL2(sURL)
    End Function


    ''' <summary>
    ''' Downloads the URL in column 0 of each non-empty line and writes the line back with the
    ''' extraction result added as a new column.
    ''' </summary>
    Public Sub ExtractEmailAddressesFromURLListInLongResultsFile(sLongResults As String, ByRef sEndMarker() As String, ByRef iEndMarkerCount As Integer, ByRef sCountry() As String, ByRef iCountryCount As Integer, sLongResultsPlusEmailSaveFile As String, sSaveFileRoot As String, ByRef frmSearch As Search)
        'This extracts the first email from co-opted pages of URL-containing longresults files 
        Dim s As String
        Dim sToken() As String
        Dim sResults As String
        Dim srIn As New StreamReader(sLongResults)
        Dim swOut As New StreamWriter(sLongResultsPlusEmailSaveFile)
        Dim iCount As Integer
        ' Used only for the progress text.
        Dim iExpectedLines As Integer = modBasicFileOperations.i_CountLinesInFile(sLongResults, False)
        ResultsFilesProcessing.s_CleanEmail("", True)
        Dim swTemp As StreamWriter
        s = srIn.ReadLine

        Do While Not s Is Nothing
            If Not s = "" Then
                ' Counts only non-empty lines. Saved page numbers follow this count, not the raw
                ' line number.
                iCount = iCount + 1
                frmSearch.Text = iCount & "/" & iExpectedLines
                Application.DoEvents()
                sToken = s.Split(vbTab)
                WebDownload.Download(sToken(0))
                ' The page is read from httpClass.sgHTML, so this must come straight after
                ' Download.
                sResults = ResultsFilesProcessing.s_ExtractEmailAndCountryFromPage(httpClass.sgHTML, sEndMarker, iEndMarkerCount, sCountry, iCountryCount, True)
                swOut.WriteLine(s & vbTab & sResults)
                If Not sSaveFileRoot = "" Then
                    ' A failure to save the page is ignored, because the result row has already
                    ' been written.
                    Try
                        swTemp = New StreamWriter(sSaveFileRoot & iCount & ".txt")
                        swTemp.Write(httpClass.sgHTML)
                        swTemp.Close()
                    Catch ex As Exception

                    End Try
                End If
            End If
            s = srIn.ReadLine
        Loop
        srIn.Close()
        swOut.Close()
    End Sub
    ''' <summary>
    ''' sLine is ByRef and is rewritten in place even when False is returned. Callers see the partly
    ''' cleaned text.
    ''' </summary>
    Public Function b_ParseLineForSearch(ByRef sLine As String, ByVal iMaxCharsToSearch As Integer, ByVal iMinCharsToSearch As Integer) As Boolean
        'Search for and isolate a suitable portion of the line for a google search:
        'Remove comma, fullstop
        'Return false if non-alphabetic chars present (excluding/removing comma and fullstop)
        'Starting at a random place as far from the start as possible, using spaces,
        ' -Try to isolate max number of iMaxCharsToSearch chars
        Dim iChar As Integer
        Dim iMinCharsThreshold As Integer = iMinCharsToSearch
        Dim iMaxSearchLength As Integer = iMaxCharsToSearch
        Dim i As Integer, c As Char
        Dim iPosition As Integer, iTryCount As Integer
        If sLine Is Nothing Then Return False
        Try
            If Not sLine.IndexOf("""") < 0 Then Return False
            If Not sLine.IndexOf("&") < 0 Then Return False
            ' Rejects both "Journal" and "journal".
            If Not sLine.IndexOf("ournal") < 0 Then Return False
            If Not sLine.IndexOf(",") < 0 Then sLine = sLine.Replace(",", " ")
            If Not sLine.IndexOf(":") < 0 Then sLine = sLine.Replace(":", " ")
            If Not sLine.IndexOf(".") < 0 Then sLine = sLine.Replace(".", " ")
            ' Each pass halves a run of spaces, rounding up. Four passes reduce any run of up to
            ' 16 spaces to one, for example 16, 8, 4, 2, 1.
            If Not sLine.IndexOf("  ") < 0 Then sLine = sLine.Replace("  ", " ")
            If Not sLine.IndexOf("  ") < 0 Then sLine = sLine.Replace("  ", " ")
            If Not sLine.IndexOf("  ") < 0 Then sLine = sLine.Replace("  ", " ")
            If Not sLine.IndexOf("  ") < 0 Then sLine = sLine.Replace("  ", " ")

            'Ensure only alphabetic characters remain in the string, i.e. no numeric or other punctuation
            For iChar = 1 To sLine.Length - 1
                c = sLine(iChar)
                If (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "A"c AndAlso c <= "Z"c) OrElse (c = " "c OrElse c = "'"c) Then
                    'Ok, character
                Else    'Not an alphabetic character or space, therefore cannot process if want to create meaningful searches - return false
                    Return False
                End If
            Next
            'Ok, no illegal characters here. 
            If sLine.Length < iMinCharsThreshold Then Return False 'Too short
            'Remove leading or lagging spaces, if any
            If sLine.IndexOf(" ") = 0 Then sLine = sLine.Substring(1)
            If sLine.LastIndexOf(" ") = sLine.Length - 1 Then sLine = sLine.Substring(0, sLine.Length - 1)
            If sLine.Length <= iMaxSearchLength Then Return True 'String is of legal length- nothing further to do
            'String is longer than permitted, so start isolating with the shortest possible search string
            iPosition = CInt(Int((Rnd() * (sLine.Length - iMinCharsThreshold - 6)) + 0.5)) 'Position to start length-reduction from
            iPosition = sLine.IndexOf(" ", iPosition)
            ' The text after the chosen space must be longer than the minimum. Otherwise the line
            ' is rejected rather than retried.
            If iPosition >= 0 AndAlso iPosition < sLine.Length - iMinCharsThreshold Then 'The rest of the line after this start point can give a search of at least the minimum length
                sLine = sLine.Substring(iPosition + 1) 'Remove some characters at the start from the first space found at the random position
                If sLine.Length <= iMaxSearchLength Then Return True 'line is OK
            Else
                Return False 'Did not find a space near the selected starting point and/or found a space too close to the end to give the minimum search length 
            End If

            ' sLine is longer than iMaxSearchLength here, so index iMaxSearchLength exists.
            ' Cutting at the last space at or before it keeps whole words and gives between min
            ' and max characters.
            For i = iMaxSearchLength To iMinCharsThreshold Step -1
                If sLine(i) = " " Then
                    sLine = sLine.Substring(0, i)
                    Return True 'succeeded in truncating the line
                End If
            Next
            'Failed to truncate the line, return false.
        Catch ex As Exception
            ' Any exception is reported to the user, and the line is rejected.
            MsgBox("Sorry could not process line " & sLine & ": char " & iChar.ToString() & vbNewLine & ex.Message)
        End Try
        Return False
    End Function

    Public Sub ExtractFirstEmailFromAllFilesInFolderWithCountryFiltering(sSourceFilesFolder As String, sResultsFile As String, ByRef frmSearch As Search)
        'This extracts the first email from a pdf page incuding the country of the domain, only processing the province if the domain is a recognised country.

        'NOT IN USE- AS I NOW REQUIRE ALL EMAILS IN THE FILE, BUT AM KEEPING FOR HISTORICAL PURPOSES AS THIS MAY BE WANTED LATER

        'This procedure also convert pdf files to txt files using xpdf tools.

        Dim sEndMarker() As String
        Dim sCountry() As String
        Dim iCountryCount As Integer
        Dim iEndMarkerCount As Integer
        ' Marker and country lists are loaded once and shared by all passes.
        WoSandScopus.GetEndMarkersAndCountries(sEndMarker, iEndMarkerCount, sCountry, iCountryCount)
        ResultsFilesProcessing.s_CleanEmail("", True)

        Dim swOut As New StreamWriter(sResultsFile)
        Dim sFile() As String = Directory.GetFiles(sSourceFilesFolder, "*.pdf")
        ' PDFs are converted before the txt pass, so the text files produced are picked up below.
        If UBound(sFile) >= 0 Then 'Batch convert any pdf files to txt using xpdf tools, etc
            Dim sdir As String = "C:\xpdf-tools-win-4.02\bin64\pdftotext.exe"
            ConvertPdfToText(sSourceFilesFolder, sdir, frmSearch)
        End If
        'Then process existing txt files and also any new that might have been created


        Dim sFileCanContainAtSign As String = "*.txt"
        ExtractFirstEmailFromAllFilesInFolderPattern(sSourceFilesFolder, sFileCanContainAtSign, sEndMarker, iEndMarkerCount, sCountry, iCountryCount, swOut, frmSearch)
        sFileCanContainAtSign = "*.htm"
        ExtractFirstEmailFromAllFilesInFolderPattern(sSourceFilesFolder, sFileCanContainAtSign, sEndMarker, iEndMarkerCount, sCountry, iCountryCount, swOut, frmSearch)
        sFileCanContainAtSign = "*.html"
        ExtractFirstEmailFromAllFilesInFolderPattern(sSourceFilesFolder, sFileCanContainAtSign, sEndMarker, iEndMarkerCount, sCountry, iCountryCount, swOut, frmSearch)

        swOut.Close()
        MsgBox("Finished processing " & sSourceFilesFolder & "! Results in " & sResultsFile)
    End Sub
    Public Function i_ExtractAllEmailsFromAllHTMLFilesInFolderAndSubfolders(ByRef sSourceFilesFolder As String, ByRef sResultsFile As String, ByRef frmSearch As Search) As Integer
        'Changed to include URL

        Dim swOut As New StreamWriter(sResultsFile)
        Dim iEmailCount As Integer
        ' The column order must match the WriteLine in i_ExtractAllEmailsAndURLFromFile.
        swOut.WriteLine("Email" & vbTab & "URL")
        ResultsFilesProcessing.s_CleanEmail("", True)


        iEmailCount = i_ExtractAllEmailsAndURLsFromAllFilesInFolderAndSubfolders(sSourceFilesFolder, "*.htm", swOut, frmSearch)
        iEmailCount = iEmailCount + i_ExtractAllEmailsAndURLsFromAllFilesInFolderAndSubfolders(sSourceFilesFolder, "*.html", swOut, frmSearch)


        swOut.Close()
        frmSearch.sbrStatusBar.Text = (iEmailCount & " emails from " & sSourceFilesFolder)
        Return iEmailCount

    End Function
    Private Function i_ExtractAllEmailsAndURLsFromAllFilesInFolderAndSubfolders(ByRef sSourceFilesFolder As String, ByRef sFileNameEndingPattern As String, ByRef swResults As StreamWriter, ByRef frmSearch As Search) As Integer
        Dim sFile() As String = Directory.GetFiles(sSourceFilesFolder, sFileNameEndingPattern)
        Dim i As Integer
        Dim iEmailCount As Integer
        frmSearch.Text = sSourceFilesFolder
        Application.DoEvents()
        For i = 0 To UBound(sFile) Step 1
            iEmailCount = iEmailCount + i_ExtractAllEmailsAndURLFromFile(sFile(i), swResults)
            ' Progress is shown on the first file and every 100th after it.
            If i Mod 100 = 0 Then
                frmSearch.Text = iEmailCount & " emails found at  file " & i + 1 & "/" & UBound(sFile) + 1 & " " & sFile(i) & " in " & sSourceFilesFolder
                Application.DoEvents()
            End If
        Next
        Dim sFolder As String()
        sFolder = Directory.GetDirectories(sSourceFilesFolder)
        Dim sFolder2 As String
        For Each sFolder2 In sFolder
            ' Files in this folder are handled first, then each subfolder recursively. The counts
            ' add up into one total.
            iEmailCount = iEmailCount + i_ExtractAllEmailsAndURLsFromAllFilesInFolderAndSubfolders(sFolder2, sFileNameEndingPattern, swResults, frmSearch)
        Next
        Return iEmailCount

    End Function
    Private Function i_ExtractAllEmailsAndURLFromFile(ByRef sFileName As String, ByRef swResults As StreamWriter) As Integer
        'Returns 0 if there were no emails in the file or the file could not be processed,
        'otherwise returns the number of emails in the file
        'Includes just the URL (1st url is name of file itself which should be appended by calling subroutine.
        Dim s As String, sEmail As String
        Dim iEmailCount As Integer
        Dim sURL As String
        Dim iEmailPos As Integer
        Try
            s = modBasicFileOperations.s_ContentsOfFile(sFileName)
            ' iEmailPos carries the search position between calls, so each call returns the next
            ' address. The loop ends when "" is returned.
            sEmail = ResultsFilesProcessing.s_ExtractEmailFromPage(s, True, iEmailPos)
            Do While Not sEmail = ""
                iEmailCount = iEmailCount + 1
                Dim sMarker As String = "http"
                ' The same URL, taken from the first "http" up to the end of that line, is paired
                ' with every address in the file.
                sURL = modBasicFileOperations.s_TextInMiddle(s, sMarker, vbNewLine)
                ' A quote means the text came from inside markup, so the file path is written
                ' instead.
                If Not sURL = "" AndAlso (sURL.IndexOf("""") < 0) Then
                    swResults.WriteLine(sEmail & vbTab & "http" & sURL.Trim())
                Else
                    swResults.WriteLine(sEmail & vbTab & sFileName)
                End If
                sEmail = ResultsFilesProcessing.s_ExtractEmailFromPage(s, True, iEmailPos)
            Loop
        Catch
            ' Rows already written for this file stay in the output, but the file counts as 0.
            Return 0
        End Try
        Return iEmailCount

    End Function

    Private Sub ExtractFirstEmailFromAllFilesInFolderPattern(ByRef sSourceFilesFolder As String, ByRef sPattern As String, ByRef sEndMarker() As String, ByRef iEndMarkerCount As Integer, ByRef sCountry() As String, ByRef iCountryCount As Integer, ByRef swResults As StreamWriter, frmSearch As Search)
        'This processes all files which match the search pattern and can thus contain an @ sign
        'Country files, being html, cannot get more than 1 at sign in.
        Dim sFile() As String
        Dim s As String, sLine As String, sEmail As String, sTruncatedFileName As String
        Dim iFilecount As Integer

        Dim bCountryFiltering As Boolean
        ' Country filtering applies only to the htm and html patterns.
        If Not sPattern.IndexOf(".htm") < 0 Then
            bCountryFiltering = True 'Only searching html file without an @ sign plus the possiblity of more than one at sign: the one we want is the one which matches a country if there is one
        Else
            bCountryFiltering = False
        End If

        sFile = Directory.GetFiles(sSourceFilesFolder, sPattern)

        For Each sLine In sFile
            iFilecount = iFilecount + 1
            If iFilecount Mod 100 = 0 Then
                frmSearch.Text = iFilecount & "/" & UBound(sFile) & " " & Format(iFilecount / UBound(sFile), "0.0%") & ". emails:" & giEmail & " file errors: " & giFileError
                Application.DoEvents()
            End If
            Try
                Dim srIn As New StreamReader(sLine)
                s = srIn.ReadToEnd
                srIn.Close()

                Try
                    sEmail = ResultsFilesProcessing.s_ExtractEmailAndCountryFromPage(s, sEndMarker, iEndMarkerCount, sCountry, iCountryCount, bCountryFiltering)
                Catch
                    sEmail = ""
                End Try


                If Not sEmail Is Nothing AndAlso Not sEmail.IndexOf("@") < 0 Then
                    'ok
                    giEmail = giEmail + 1
                Else
                    'try again with sanity checks disabled in the same file
                    Try
                        ' Zero counts stop the end marker and country lists from being used on
                        ' this second attempt.
                        sEmail = ResultsFilesProcessing.s_ExtractEmailAndCountryFromPage(s, sEndMarker, 0, sCountry, 0, bCountryFiltering)
                    Catch
                        sEmail = ""
                    End Try
                    If Not sEmail Is Nothing AndAlso Not sEmail.IndexOf("@") < 0 Then
                        'ok
                        giEmail = giEmail + 1
                    Else
                        ' Nothing here means no result row is written for the file.
                        sEmail = Nothing
                    End If

                End If
                If Not sEmail Is Nothing Then
                    ' Keeps the file name up to its first dot, with the folder removed. For
                    ' example, "C:\in\report.v2.txt" gives "report".
                    sTruncatedFileName = sLine.Substring(sLine.LastIndexOfAny({"\"c, "/"c}) + 1)
                    sTruncatedFileName = sTruncatedFileName.Substring(0, sTruncatedFileName.IndexOf("."))

                    swResults.WriteLine(sTruncatedFileName & vbTab & sEmail)
                End If

            Catch ex As Exception
                giFileError = giFileError + 1
                ' The module-level answer persists across calls. Once "No" (7) is chosen, no
                ' further error dialogs appear in this session.
                If Not giFileExistsLevel = 7 Then
                    giFileExistsLevel = MsgBox("Error reading/writing file " & sLine & vbNewLine & "Show future messages?", MsgBoxStyle.YesNo, ex.Message)
                    If giFileExistsLevel = 2 Then End
                End If
            End Try
        Next
        frmSearch.Text = ("Final total " & iFilecount & "/" & UBound(sFile) & ". Running totals- emails:" & giEmail & " file errors: " & giFileError)

    End Sub

End Module
