' Reads, filters and summarises tab-separated result files whose records hold a URL, a title, a
' query and a snippet in columns 0 to 3, and writes kept and removed records to separate files.
' The pattern filter splits pipe-separated lists and turns leading and trailing asterisks into
' per-pattern wildcard flags. It then matches each record's title, snippet and URL on word
' boundaries, after spacing out punctuation the same way in patterns and text. The deduplicating
' and comparing routines keep strings in an array with paired less/more pointer arrays and a
' running count, all filled by i_GetTriePositionForString. A count that does not grow after an
' insert is read as an already present string, and a positive return from a lookup is read as
' found. Other routines count results per query, keep one URL's results under the containing core
' query, append merged query collections, extract matching lines and drive a web-search statistics
' pipeline.
Partial Module ResultsFilesProcessing

#Region "Searching in search results files"
    ''' <summary>
    ''' A record is kept only if its title, snippet or URL matches at least one include pattern and
    ''' neither its URL nor its title matches an exclude pattern. Blank lines and lines with fewer
    ''' than four tab fields are written to neither output file. Because the pattern strings are
    ''' passed ByRef, the caller's copies come back lowercased and respaced.
    ''' </summary>
    Public Sub CheckSearchResultsForSyllabusMentions(ByRef sLongResults As String, ByRef sSnippetIncludeCS As String, ByRef sTitleIncludeNCS As String, ByRef sTitleExcludeNCS As String, ByRef sURLIncludeNCS As String, ByRef sURLExcludeNCS As String, ByRef sFilteredResults As String, ByRef sFilteredOutResults As String, ByRef frmForm As Windows.Forms.Form)
        Dim i As Integer
        Dim iLoc As Integer
        Dim sURLNCS As String
        Dim ssplit() As String
        Dim sRecord As String
        Dim sTitleNCS As String
        Dim sSnippetCS As String
        Dim ssplitTitle() As String
        Dim ssplitSnippet() As String
        Dim ssplitURLInclude() As String
        Dim ssplitURLExclude() As String
        Dim ssplitTitleExclude() As String
        Dim bTitleIncludeHasWildcardAtStart() As Boolean
        Dim bTitleExcludeHasWildcardAtStart() As Boolean
        Dim bSnippetIncludeHasWildcardAtStart() As Boolean
        Dim bURLIncludeHasWildcardAtStart() As Boolean
        Dim bURLExcludeHasWildcardAtStart() As Boolean
        Dim bTitleIncludeHasWildcardAtEnd() As Boolean
        Dim bTitleExcludeHasWildcardAtEnd() As Boolean
        Dim bSnippetIncludeHasWildcardAtEnd() As Boolean
        Dim bURLIncludeHasWildcardAtEnd() As Boolean
        Dim bURLExcludeHasWildcardAtEnd() As Boolean

        ' Title and URL patterns are lowercased to match the lowercased record fields. Snippet
        ' patterns keep their case, so snippet matching is case-sensitive.
        sTitleIncludeNCS = sTitleIncludeNCS.ToLower
        sURLIncludeNCS = sURLIncludeNCS.ToLower
        sURLExcludeNCS = sURLExcludeNCS.ToLower
        sTitleExcludeNCS = sTitleExcludeNCS.ToLower

        ' Patterns get the same punctuation spacing as record titles and snippets, so that for
        ' example "biology." and "biology" both become "biology" followed by a separate token. The
        ' word-boundary test in b_AtLeastOneMatch depends on this. URL patterns are not respaced
        ' because they are matched with "/" as the separator.
        ResultsFilesProcessing.InsertSpacesAroundPunctuation(sTitleIncludeNCS)
        ResultsFilesProcessing.InsertSpacesAroundPunctuation(sSnippetIncludeCS)
        ResultsFilesProcessing.InsertSpacesAroundPunctuation(sTitleExcludeNCS)

        ' The spacing step can leave a space beside a pipe, for example "(x)|y" becomes " ( x )
        ' |y". Dropping it stops the space from becoming part of the next pattern after the split.
        sTitleIncludeNCS = sTitleIncludeNCS.Replace(" |", "|").Replace("| ", "|")
        sSnippetIncludeCS = sSnippetIncludeCS.Replace(" |", "|").Replace("| ", "|")
        sTitleExcludeNCS = sTitleExcludeNCS.Replace(" |", "|").Replace("| ", "|")

        ' Each split yields at least one element, so an empty list becomes one empty pattern.
        ' MakeWildCardBoolean then strips the asterisks from these arrays in place and sizes the
        ' flag arrays to match.
        ssplitTitle = sTitleIncludeNCS.Split("|")
        ResultsFilesProcessing.MakeWildCardBoolean(ssplitTitle, bTitleIncludeHasWildcardAtStart, bTitleIncludeHasWildcardAtEnd)
        ssplitTitleExclude = sTitleExcludeNCS.Split("|")
        ResultsFilesProcessing.MakeWildCardBoolean(ssplitTitleExclude, bTitleExcludeHasWildcardAtStart, bTitleExcludeHasWildcardAtEnd)
        ssplitSnippet = sSnippetIncludeCS.Split("|")
        ResultsFilesProcessing.MakeWildCardBoolean(ssplitSnippet, bSnippetIncludeHasWildcardAtStart, bSnippetIncludeHasWildcardAtEnd)
        ssplitURLInclude = sURLIncludeNCS.Split("|")
        ResultsFilesProcessing.MakeWildCardBoolean(ssplitURLInclude, bURLIncludeHasWildcardAtStart, bURLIncludeHasWildcardAtEnd)
        ssplitURLExclude = sURLExcludeNCS.Split("|")
        ResultsFilesProcessing.MakeWildCardBoolean(ssplitURLExclude, bURLExcludeHasWildcardAtStart, bURLExcludeHasWildcardAtEnd)

        ' Records are streamed one line at a time. Both output files are created or overwritten
        ' even when no record reaches them.
        Dim SR As New IO.StreamReader(sLongResults)
        Dim SWFiltered As New IO.StreamWriter(sFilteredResults)
        Dim SWRemoved As New IO.StreamWriter(sFilteredOutResults)
        sRecord = SR.ReadLine

        While Not sRecord Is Nothing
            If Not sRecord = "" Then
                ssplit = sRecord.Split(ControlChars.Tab)
                ' At least four tab fields are needed because column 3, the snippet, is read
                ' below. Extra columns are ignored for matching but are copied with the whole
                ' line.
                If Not UBound(ssplit) < 3 Then
                    ' The URL and title are lowercased and the snippet is not, matching how the
                    ' pattern lists were prepared. Title and snippet are spaced like their
                    ' patterns.
                    sURLNCS = ssplit(0).ToLower
                    sTitleNCS = ssplit(1).ToLower
                    sSnippetCS = ssplit(3)
                    ResultsFilesProcessing.InsertSpacesAroundPunctuation(sTitleNCS)
                    ResultsFilesProcessing.InsertSpacesAroundPunctuation(sSnippetCS)

                    ' The nested tests act as an OR across the three include lists: the jump to
                    ' Exclude happens only when title, snippet and URL all fail. If all three
                    ' include strings are empty, each list holds only an empty, flagless pattern,
                    ' which never matches, so every record is removed.
                    If Not b_AtLeastOneMatch(sTitleNCS, ssplitTitle, bTitleIncludeHasWildcardAtStart, bTitleIncludeHasWildcardAtEnd, " ") Then
                        If Not b_AtLeastOneMatch(sSnippetCS, ssplitSnippet, bSnippetIncludeHasWildcardAtStart, bSnippetIncludeHasWildcardAtEnd, " ") Then
                            If Not b_AtLeastOneMatch(sURLNCS, ssplitURLInclude, bURLIncludeHasWildcardAtStart, bURLIncludeHasWildcardAtEnd, "/") Then
                                GoTo Exclude
                            End If
                        End If
                    End If
                    ' Exclusion is checked only for records that passed an include test. A URL or
                    ' title hit sends the record to the removed file.
                    If b_AtLeastOneMatch(sURLNCS, ssplitURLExclude, bURLExcludeHasWildcardAtStart, bURLExcludeHasWildcardAtEnd, "/") OrElse b_AtLeastOneMatch(sTitleNCS, ssplitTitleExclude, bTitleExcludeHasWildcardAtStart, bTitleExcludeHasWildcardAtEnd, " ") Then
' Records that matched no include list land here through the GoTo as well.
Exclude:                SWRemoved.WriteLine(sRecord)
                    Else
                        SWFiltered.WriteLine(sRecord)
                    End If
                End If
            End If
            sRecord = SR.ReadLine
        End While

        SR.Close()
        SWFiltered.Close()
        SWRemoved.Close()
    End Sub

    ''' <summary>
    ''' Returns True as soon as any pattern matches at a boundary. The start of the text and the
    ''' separator character count as boundaries on the left; the end of the text and the separator
    ''' count as boundaries on the right. A start or end wildcard flag lifts the requirement on that
    ''' side. Only the first occurrence of each pattern in the text is examined. For example, with
    ''' separator " ", "cat" is not matched in "concat cat", because the first hit at 3 is preceded
    ''' by "n".
    ''' </summary>
    Public Function b_AtLeastOneMatch(ByRef sText As String, ByRef sFind() As String, ByRef bHasWildcardAtStart() As Boolean, ByRef bHasWildcardAtEnd() As Boolean, ByRef sSeparator As String) As Boolean
        Dim i As Integer
        Dim iLoc As Integer

        For i = 0 To UBound(sFind)
            iLoc = sText.IndexOf(sFind(i))
            ' An empty pattern, left by a blank list or a doubled "|", matches nothing; a lone "*"
            ' (empty with the end flag) still matches every text.
            If iLoc >= 0 AndAlso (sFind(i) <> "" OrElse bHasWildcardAtEnd(i)) Then
                ' The left boundary holds when the hit is at position 0 or the character before it
                ' is the separator.
                If iLoc = 0 OrElse sText.Substring(iLoc - 1, 1) = sSeparator Then
                    ' With a left boundary, the match succeeds if there is an end wildcard, if the
                    ' hit reaches the end of the text, or if the next character is the separator.
                    ' For example, in "intro to biology ." the pattern "bio" at 9 succeeds only
                    ' with its end flag, because "l" follows.
                    If Not (Not bHasWildcardAtEnd(i) AndAlso sText.Length <> iLoc + sFind(i).Length) OrElse sText.Substring(iLoc + sFind(i).Length, 1) = sSeparator Then
                        Return True
                    End If
                Else
                    ' Without a left boundary, only a start-wildcard pattern can match. With no
                    ' end wildcard it must still end at the text's end or before a separator. For
                    ' example, "logy" at 12 in "intro to biology ." is followed by a space at 16
                    ' and matches.
                    If bHasWildcardAtStart(i) Then
                        If bHasWildcardAtEnd(i) Then
                            Return True
                        Else
                            If sText.Length = iLoc + sFind(i).Length OrElse sText.Substring(iLoc + sFind(i).Length, 1) = sSeparator Then
                                Return True
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' Reached when no pattern in the list met its boundary rules.
        b_AtLeastOneMatch = False
    End Function

    ''' <summary>
    ''' Rewrites the pattern array in place, removing one trailing "*" and one leading "*" from each
    ''' element and recording them in two all-False flag arrays sized to the patterns. For example,
    ''' "*bio*" becomes "bio" with both flags set. An asterisk anywhere else stays in the pattern
    ''' and is searched for literally.
    ''' </summary>
    Public Sub MakeWildCardBoolean(ByRef sTexts() As String, ByRef bHasWildcardAtStart() As Boolean, ByRef bHasWildcardAtEnd() As Boolean)
        'This procedure is called for both includes and excludes in order to prepare a wildcard separator, with the two boolean arrays corresponding in their elements to the sText array
        Dim i As Integer

        ' With no array the flag arrays are left as the caller passed them.
        If sTexts Is Nothing Then Exit Sub
        ReDim bHasWildcardAtStart(UBound(sTexts))
        ReDim bHasWildcardAtEnd(UBound(sTexts))
        For i = 0 To UBound(sTexts)
            ' An empty element is left as it is, with no flags. The trailing "*" is stripped before
            ' the leading one, so a lone "*" becomes "" with only the end flag set.
            If sTexts(i).Length > 0 AndAlso sTexts(i).LastIndexOf("*") = sTexts(i).Length - 1 Then
                sTexts(i) = sTexts(i).Substring(0, sTexts(i).Length - 1)
                bHasWildcardAtEnd(i) = True
            End If
            If sTexts(i).IndexOf("*") = 0 Then
                sTexts(i) = sTexts(i).Substring(1)
                bHasWildcardAtStart(i) = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' Puts a space before . , ? : ; and spaces on both sides of ( ) / and the double quote, then
    ''' collapses double spaces. Punctuation thus becomes its own space-separated token. For
    ''' example, "Intro (2nd ed.)" becomes "Intro ( 2nd ed . ) ", with the trailing space kept.
    ''' </summary>
    Public Sub InsertSpacesAroundPunctuation(ByRef sText As String)
        Dim iLength As Integer
        ' Each IndexOf guard only skips a Replace that would change nothing.
        If Not sText.IndexOf(".") < 0 Then sText = sText.Replace(".", " .")
        If Not sText.IndexOf(",") < 0 Then sText = sText.Replace(",", " ,")
        If Not sText.IndexOf("?") < 0 Then sText = sText.Replace("?", " ?")
        If Not sText.IndexOf(":") < 0 Then sText = sText.Replace(":", " :")
        If Not sText.IndexOf(";") < 0 Then sText = sText.Replace(";", " ;")
        If Not sText.IndexOf("(") < 0 Then sText = sText.Replace("(", " ( ")
        If Not sText.IndexOf(")") < 0 Then sText = sText.Replace(")", " ) ")
        If Not sText.IndexOf("/") < 0 Then sText = sText.Replace("/", " / ")
        If Not sText.IndexOf("""") < 0 Then sText = sText.Replace("""", " "" ")

        ' Each Replace pass roughly halves every run of spaces, so the loop repeats until no
        ' double space is left. The length check ends the loop if a pass changes nothing.
        While Not sText.IndexOf("  ") < 0
            iLength = sText.Length
            sText = sText.Replace("  ", " ")
            If iLength = sText.Length Then Exit Sub
        End While
    End Sub

    ''' <summary>
    ''' Replaces the apostrophe and the same punctuation as InsertSpacesAroundPunctuation with
    ''' single spaces, rather than keeping them as tokens.
    ''' </summary>
    Public Sub PunctuationRemove(ByRef sText As String)
        If Not sText.IndexOf("'") < 0 Then sText = sText.Replace("'", " ")
        If Not sText.IndexOf(".") < 0 Then sText = sText.Replace(".", " ")
        If Not sText.IndexOf("/") < 0 Then sText = sText.Replace("/", " ")
        If Not sText.IndexOf(",") < 0 Then sText = sText.Replace(",", " ")
        If Not sText.IndexOf("?") < 0 Then sText = sText.Replace("?", " ")
        If Not sText.IndexOf(":") < 0 Then sText = sText.Replace(":", " ")
        If Not sText.IndexOf(";") < 0 Then sText = sText.Replace(";", " ")
        If Not sText.IndexOf("(") < 0 Then sText = sText.Replace("(", " ")
        If Not sText.IndexOf(")") < 0 Then sText = sText.Replace(")", " ")
        If Not sText.IndexOf("""") < 0 Then sText = sText.Replace("""", " ")
        ' Merging of the spaces left behind starts with a four-space pass and then runs at most
        ' three two-space passes. Each pass roughly halves a run.
        If Not sText.IndexOf("    ") < 0 Then sText = sText.Replace("    ", " ")

        If Not sText.IndexOf("  ") < 0 Then
            sText = sText.Replace("  ", " ")
            If Not sText.IndexOf("  ") < 0 Then
                sText = sText.Replace("  ", " ")
                If Not sText.IndexOf("  ") < 0 Then
                    sText = sText.Replace("  ", " ")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The parameter is ByVal, so PunctuationRemove changes only this local copy. The caller's
    ''' string is untouched and the cleaned copy is returned.
    ''' </summary>
    Public Function s_ReplacePunctuationWithSpaces(sText As String) As String
        PunctuationRemove(sText)
        Return sText
    End Function

#End Region

#Region "Filtering and combining long results files"
    ''' <summary>
    ''' Walks the long results file and the query file in parallel and expects both in the same
    ''' query order: the query is column 2 of a long record and column 0 of a query line. For every
    ''' query line it writes an empty first field, the query and the number of consecutive long
    ''' records carrying that query. Queries with no long records get 0.
    ''' </summary>
    Public Sub MakeShortResultsFromLongResultsAndQueries(ByRef sLongResults As String, ByRef sQueryFile As String, ByRef sShortResultsFile As String)
        Dim sQuery As String
        Dim iCount As Integer

        Dim SRLong As New IO.StreamReader(sLongResults)
        Dim SRQuery As New IO.StreamReader(sQueryFile)
        Dim SW As New IO.StreamWriter(sShortResultsFile)
        Try

        ' The first line of each file is split before any check, so both files need at least one
        ' line.
        Dim sLongRecord As String = SRLong.ReadLine
        Dim ssplitLongRecord() As String = sLongRecord.Split(ControlChars.Tab)
        Dim sQueryRecord As String = SRQuery.ReadLine
        Dim ssplitQueryRecord() As String = sQueryRecord.Split(ControlChars.Tab)

        While Not sLongRecord Is Nothing
            iCount = 0
            sQuery = ssplitLongRecord(2)
            ' Query lines before the current long query are given a count of 0. If the query file
            ' ends here, only this inner loop is left.
            While Not sQuery = ssplitQueryRecord(0)
                SW.WriteLine(ControlChars.Tab & ssplitQueryRecord(0) & ControlChars.Tab & "0")
                sQueryRecord = SRQuery.ReadLine
                If sQueryRecord Is Nothing Then Exit While
                ssplitQueryRecord = sQueryRecord.Split(ControlChars.Tab)
            End While
            ' Counts the run of consecutive long records that share the current query. For
            ' example, with records q, q, q, r the reads return q, q and r, and the count stops at
            ' 3 with r held for the next round. If the long file ends inside the run, the outer
            ' loop is left before the count is written, and the final branch writes it.
            Do
                sLongRecord = SRLong.ReadLine
                iCount += 1
                If sLongRecord Is Nothing Then
                    Exit While
                Else
                    ssplitLongRecord = sLongRecord.Split(ControlChars.Tab)
                End If
            Loop While ssplitLongRecord(2) = sQuery
            ' After the count is written, the query file is advanced so that its current line
            ' lines up with the held long record.
            SW.WriteLine(ControlChars.Tab & sQuery & ControlChars.Tab & iCount)

            sQueryRecord = SRQuery.ReadLine
            If sQueryRecord Is Nothing Then Exit While
            ssplitQueryRecord = sQueryRecord.Split(ControlChars.Tab)
        End While

        ' Reached when the query file ended while long records remained, including when the
        ' current long query never appeared in it.
        If sQueryRecord Is Nothing Then
            SW.WriteLine(ControlChars.Tab & sQuery & ControlChars.Tab & iCount)
            MsgBox("Error! Ran out of queries in " & sQueryFile & " before ran out of long results in " & sLongResults & ". " & _
                   "The short results file created will be incomplete." & vbCrLf & vbCrLf & _
                   "The link that couldn't be found in the query file is:" & vbCrLf & _
                   sQuery & vbCrLf & vbCrLf & _
                   "To solve this problem, please copy the long results file from after this query and then try again. " & _
                   "This will make the second half of the short results file." & vbCrLf & vbCrLf & _
                   "Alternatively, please try removing all quotes from the long results file and query file and then trying again - " & _
                   "this sometimes helps.")
        Else
            ' The long file is finished and the held query line is the one just counted, so it
            ' gets the last run's count. iCount is then reset, so every remaining query line is
            ' written with 0.
            Do
                ssplitQueryRecord = sQueryRecord.Split(ControlChars.Tab)
                SW.WriteLine(ControlChars.Tab & ssplitQueryRecord(0) & ControlChars.Tab & iCount)
                iCount = 0
                sQueryRecord = SRQuery.ReadLine
            Loop While Not sQueryRecord Is Nothing
        End If

        Finally
        SRLong.Close()
        SRQuery.Close()
        SW.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Copies long results grouped by the extraction call into two files: records whose
    ''' title-and-snippet key was already seen in the same group go to the removed file, the rest to
    ''' the filtered file. Every output line is rebuilt as URL, title, the group's core query and
    ''' snippet.
    ''' </summary>
    Public Sub FilterOutDuplicateTitlesAndDescriptionsInLongResults(ByRef sInLongResultsFileName As String, ByRef sFilteredFileName As String, ByRef sRemovedFileName As String)
        Dim i As Integer
        Dim iURLCount As Integer
        Dim iPreviousSearchURLMinima As Integer
        Dim iPreviousSearchURLMaxima As Integer
        Dim iTitleLength As Integer
        Dim sURLs() As String
        Dim sTitles() As String
        Dim sSnippets() As String
        Dim iURLsLessPtr() As Integer
        Dim iURLsMorePtr() As Integer
        Dim sCoreQuery As String
        ' This is the starting size. MarkDuplicateTitleDescriptionResults enlarges the array ByRef
        ' when a group has more entries.
        Dim bDuplicate(10000) As Boolean
        Dim sw As IO.StreamWriter
        Dim swRemoved As IO.StreamWriter

        sw = New IO.StreamWriter(sFilteredFileName)
        swRemoved = New IO.StreamWriter(sRemovedFileName)

        ' The loop relies on each call with the same file name yielding the next group, with
        ' 1-based arrays and its count, and on a count of zero at the end.
        ExtractURLsFromLongResultsFileForNextIndividualSearch(sInLongResultsFileName, 1, sURLs, sTitles, sSnippets, iURLsLessPtr, iURLsMorePtr, iURLCount, iTitleLength, sCoreQuery, True, True)
        While iURLCount > 0
            ' Duplicate detection starts afresh for every group, so the same title and snippet
            ' under two different groups are both kept.
            MarkDuplicateTitleDescriptionResults(sTitles, sSnippets, iURLCount, bDuplicate)
            For i = 1 To iURLCount
                If bDuplicate(i) Then
                    swRemoved.WriteLine(sURLs(i) & ControlChars.Tab & sTitles(i) & ControlChars.Tab & sCoreQuery & ControlChars.Tab & sSnippets(i))
                Else
                    sw.WriteLine(sURLs(i) & ControlChars.Tab & sTitles(i) & ControlChars.Tab & sCoreQuery & ControlChars.Tab & sSnippets(i))
                End If
            Next
            ExtractURLsFromLongResultsFileForNextIndividualSearch(sInLongResultsFileName, 1, sURLs, sTitles, sSnippets, iURLsLessPtr, iURLsMorePtr, iURLCount, iTitleLength, sCoreQuery, True, True)
        End While

        sw.Close()
        swRemoved.Close()
    End Sub

    ''' <summary>
    ''' Reads every record into memory and keys URLs into a string trie. When a URL repeats, it
    ''' compares core queries: if one contains the other, only the record under the longer core
    ''' query is kept. The record dropped from the result, or the one it displaced, is logged in the
    ''' removed file. The kept records are written sorted by the core-query array as URL, title,
    ''' original query, snippet and core query.
    ''' </summary>
    Public Sub AssignDuplicateLongResultsToLongestMatchingQuery(ByRef sInLongResultsFileName As String, ByRef sFilteredFileName As String, ByRef sRemovedFileName As String)
        Dim i As Integer
        Dim n As Integer
        Dim y As Integer
        Dim m As Integer
        Dim qq As Integer
        Dim iLineCount As Integer
        Dim iLastSimilarNode As Integer
        Dim bSuperceded As Boolean
        Dim sURLs() As String
        Dim sCoreQueries() As String
        Dim iCoreQueryLessPtr() As Integer
        Dim iCoreQueryMorePtr() As Integer
        Dim iOriginalQueriesPositions() As Integer
        Dim sRecord() As String
        Dim sOriginalQueries() As String
        Dim sLine As String
        Dim sQuery As String
        Dim ssplit() As String
        Dim iPtr() As Integer
        Dim stempTitles() As String

        ' With fewer than two lines nothing is done, and neither output file is created.
        iLineCount = i_CountLinesInFile(sInLongResultsFileName, False)
        If iLineCount < 2 Then Exit Sub

        ReDim sURLs(iLineCount)
        ReDim stempTitles(iLineCount)
        ReDim sRecord(iLineCount)
        ReDim sOriginalQueries(iLineCount)
        ReDim sCoreQueries(iLineCount)
        ReDim iCoreQueryLessPtr(iLineCount)
        ReDim iCoreQueryMorePtr(iLineCount)
        ReDim iOriginalQueriesPositions(iLineCount)

        Dim srMain As New System.IO.StreamReader(sInLongResultsFileName)
        Dim swDups As New System.IO.StreamWriter(sRemovedFileName)
        sLine = srMain.ReadLine
        While Not sLine Is Nothing
            If Not sLine = "" Then
                ssplit = sLine.Split(ControlChars.Tab)
                If Not UBound(ssplit) < 3 Then
                    sQuery = s_GetCoreQuery(ssplit(2))
                    bSuperceded = False
                    ' The URL count before insertion. If it grows, the URL is new and y is its
                    ' trie position.
                    iLastSimilarNode = m
                    y = i_GetTriePositionForString(ssplit(0), sURLs, iCoreQueryLessPtr, iCoreQueryMorePtr, m, False)
                    ' Each new URL adds exactly one record, so the record count n never falls
                    ' below the URL count m. A new record remembers its URL's trie position.
                    If m > iLastSimilarNode Then
                        'URL was unique - assign to exist full query
                        n += 1
                        stempTitles(n) = ssplit(1)
                        sRecord(n) = ssplit(3)
                        sOriginalQueries(n) = ssplit(2)
                        sCoreQueries(n) = sQuery
                        iOriginalQueriesPositions(n) = m
                    Else
                        'Search previous matching URLs to see if the core query is an update
                        For qq = y To n
                            ' The scan can start at y: the first record for URL y was created when
                            ' the URL count became y, so its index is at least y. Only records for
                            ' the same URL are compared.
                            If iOriginalQueriesPositions(qq) = y Then
                                ' The new core query contains the old one, so the old record is
                                ' overwritten in place. Identical core queries also land here, so
                                ' the later line's title and snippet win. For example, old
                                ' "climate" and new "climate change" keep the second.
                                If Not sQuery.IndexOf(sCoreQueries(qq)) < 0 Then
                                    'New query superceded the old, so assign to the new one
                                    swDups.WriteLine(sCoreQueries(qq) & " superceded by new more complex query: " & sQuery & vbTab & sURLs(y) & vbTab & stempTitles(qq) & vbTab & sOriginalQueries(qq) & vbTab & sRecord(qq))
                                    sCoreQueries(qq) = sQuery
                                    stempTitles(qq) = ssplit(1)
                                    sOriginalQueries(qq) = ssplit(2)
                                    sRecord(qq) = ssplit(3)
                                    bSuperceded = True
                                    Exit For
                                Else
                                    ' The old core query contains the new one, so the new line is
                                    ' only logged and discarded.
                                    If Not sCoreQueries(qq).IndexOf(sQuery) < 0 Then
                                        'This query superceded by previous query on same url, so just discard this line result
                                        swDups.WriteLine(sQuery & " superceded by previous more complex query: " & sCoreQueries(qq) & vbTab & sLine)
                                        bSuperceded = True
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                        ' Neither core query contains the other, so the URL gets another record
                        ' under the new query.
                        If Not bSuperceded Then
                            n += 1
                            stempTitles(n) = ssplit(1)
                            sRecord(n) = ssplit(3)
                            sOriginalQueries(n) = ssplit(2)
                            sCoreQueries(n) = sQuery
                            iOriginalQueriesPositions(n) = y
                        End If
                    End If
                End If
            End If
            sLine = srMain.ReadLine
        End While
        srMain.Close()
        swDups.Close()

        ' The index array starts as 1 to n. Lines are written in the order it holds after
        ' QuickSortStringsViaIndex has run over sCoreQueries.
        ReDim iPtr(n + 1)
        For i = 1 To n
            iPtr(i) = i
        Next
        QuickSortStringsViaIndex(sCoreQueries, iPtr, 1, n)
        Dim sw As New IO.StreamWriter(sFilteredFileName)
        For i = 1 To n
            y = iPtr(i)
            sw.WriteLine(sURLs(iOriginalQueriesPositions(y)) & vbTab & stempTitles(y) & vbTab & sOriginalQueries(y) & vbTab & sRecord(y) & vbTab & sCoreQueries(y))
        Next
        sw.Close()
    End Sub

    ''' <summary>
    ''' Reduces a full query to its core. It keeps text before the first "|" and before " site:",
    ''' drops a leading "journal " or quoted "journal " and anything from " journal" on, removes
    ''' quotes, strips multiple spaces and lowercases. For example, "\"Marine Biology\" journal
    ''' site:x|y" becomes "marine biology". The leading "journal" checks are case-sensitive.
    ''' </summary>
    Private Function s_GetCoreQuery(ByVal sFullQuery As String) As String
        Dim iPos As Integer
        If sFullQuery = "" Then Return ""
        iPos = sFullQuery.IndexOf("|")
        If Not iPos < 0 Then
            sFullQuery = sFullQuery.Substring(0, iPos)
        End If
        iPos = sFullQuery.IndexOf(" site:")
        If Not iPos < 0 Then
            sFullQuery = sFullQuery.Substring(0, iPos)
        End If
        sFullQuery = sFullQuery.Trim
        iPos = sFullQuery.IndexOf("journal ")
        If iPos = 0 Then sFullQuery = sFullQuery.Substring(8)
        iPos = sFullQuery.IndexOf("""journal ")
        If iPos = 0 Then sFullQuery = sFullQuery.Substring(9)
        iPos = sFullQuery.IndexOf(" journal")
        ' The "iPos > 0" test stops a query that begins with " journal" from being cut to nothing.
        If iPos > 0 Then sFullQuery = sFullQuery.Substring(0, iPos)
        Return s_StripMultipleSpaces(sFullQuery.Replace("""", "")).Trim.ToLower
    End Function

    ''' <summary>
    ''' Flags entries 1 to iURLCount of one group whose title-plus-snippet key was already seen
    ''' earlier in the same group; first occurrences stay unflagged. The trie arrays are local and
    ''' sized to the group, so nothing carries over between calls.
    ''' </summary>
    Private Sub MarkDuplicateTitleDescriptionResults(ByRef sTitle() As String, ByRef sSnippet() As String, ByVal iURLCount As Integer, ByRef bDuplicate() As Boolean)
        Dim i As Integer
        Dim i2 As Integer
        Dim p As Integer
        Dim iLastNode As Integer
        Dim sCompound As String
        Dim sNames() As String
        Dim iNamesLessPtr() As Integer
        Dim iNamesMorePtr() As Integer
        Dim iNamesCount As Integer
        Dim iNamesMax As Integer

        ' bDuplicate is enlarged ByRef when too small, so the caller keeps the larger array.
        If UBound(bDuplicate) < iURLCount Then ReDim bDuplicate(iURLCount + 1)
        ReDim sNames(iURLCount + 1)
        ReDim iNamesLessPtr(iURLCount + 1)
        ReDim iNamesMorePtr(iURLCount + 1)
        For i = 1 To iURLCount
            bDuplicate(i) = False
            i2 = iNamesCount
            If Not sTitle(i) = "www.google.com" AndAlso Not sTitle(i) = "Patents" Then
                p = sTitle(i).IndexOf("-")
                ' When "Patent" occurs before the first hyphen, and that hyphen is not at position
                ' 0, the key drops everything up to the hyphen. For example, "Acme Patent -
                ' Widget" and "Beta Patent - Widget" with the same snippet both key to " Widget"
                ' plus the snippet, so the second is flagged.
                If p > 0 AndAlso Not sTitle(i).LastIndexOf("Patent", p) < 0 Then
                    'Remove the name of the patent (often the company) 
                    'Helps find duplicate patent names
                    sCompound = sTitle(i).Substring(p + 1) & sSnippet(i)
                    i_GetTriePositionForString(sCompound, sNames, iNamesLessPtr, iNamesMorePtr, iNamesCount, False)
                Else
                    sCompound = sTitle(i) & sSnippet(i)
                    i_GetTriePositionForString(sCompound, sNames, iNamesLessPtr, iNamesMorePtr, iNamesCount, False)
                End If
                ' An unchanged count after the insert means the key was already present.
                If iNamesCount = i2 Then bDuplicate(i) = True
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Writes every entry returned by the repeated extraction call, rebuilt as URL, title, the
    ''' group's core query and snippet. This routine makes no comparisons of its own.
    ''' </summary>
    Public Sub FilterOutDuplicateURLsInLongResults(ByRef sInLongResultsFileName As String, ByRef sOutFileName As String)
        Dim i As Integer
        Dim iURLCount As Integer
        Dim iPreviousSearchURLMinima As Integer
        Dim iPreviousSearchURLMaxima As Integer
        Dim iTitleLength As Integer
        Dim sURLs() As String
        Dim sTitles() As String
        Dim sSnippets() As String
        Dim iURLsLessPtr() As Integer
        Dim iURLsMorePtr() As Integer
        Dim sCoreQuery As String
        Dim sw As IO.StreamWriter

        sw = New IO.StreamWriter(sOutFileName)

        ExtractURLsFromLongResultsFileForNextIndividualSearch(sInLongResultsFileName, 1, sURLs, sTitles, sSnippets, iURLsLessPtr, iURLsMorePtr, iURLCount, iTitleLength, sCoreQuery, True, True)
        While iURLCount > 0
            For i = 1 To iURLCount
                sw.WriteLine(sURLs(i) & ControlChars.Tab & sTitles(i) & ControlChars.Tab & sCoreQuery & ControlChars.Tab & sSnippets(i))
            Next
            ExtractURLsFromLongResultsFileForNextIndividualSearch(sInLongResultsFileName, 1, sURLs, sTitles, sSnippets, iURLsLessPtr, iURLsMorePtr, iURLCount, iTitleLength, sCoreQuery, True, True)
        End While

        sw.Close()
    End Sub
#End Region


    ''' <summary>
    ''' Copies the source file unchanged to the target. It also collects URL and title from each
    ''' line of three or more fields whose query contains any of sQueries(1 to iQueryCount). These
    ''' pairs are appended as extra records whose query field names all the merged queries joined by
    ''' " OR ".
    ''' </summary>
    Public Sub MergeMultipleQueriesInLongFile(ByRef sSourceLongFile As String, ByRef sQueries() As String, ByVal iQueryCount As Integer, ByRef sTargetLongFile As String)
        Dim sLine As String
        Dim ssplit() As String
        Dim sTitle As String
        Dim sMerged(200000) As String
        Dim iLines As Integer
        Dim i As Integer
        Dim ii As Integer

        Dim SR As New IO.StreamReader(sSourceLongFile)
        Dim SW As New IO.StreamWriter(sTargetLongFile)

        sLine = SR.ReadLine
        While Not sLine Is Nothing
            ssplit = Split(sLine, ControlChars.Tab)

            If Not UBound(ssplit) < 2 Then
                For i = 1 To iQueryCount
                    ' Exit For makes each line collected at most once, for the first query it
                    ' contains.
                    If Not ssplit(2).IndexOf(sQueries(i)) < 0 Then
                        iLines += 1
                        sMerged(iLines) = ssplit(0) & ControlChars.Tab & ssplit(1)
                        Exit For
                    End If
                Next
            End If
            ' Every line is copied, including lines with fewer fields and lines collected for
            ' merging.
            SW.WriteLine(sLine)
            sLine = SR.ReadLine
        End While
        SR.Close()

        ' sQueries is 1-based and needs at least one query. The leading tab makes the merged text
        ' the third field; appended records have no snippet field.
        sTitle = ControlChars.Tab & "Merged queries matching: " & sQueries(1)
        For i = 2 To iQueryCount
            sTitle = sTitle & " OR " & sQueries(i)
        Next
        For ii = 1 To iLines
            SW.WriteLine(sMerged(ii) & sTitle)
        Next
        SW.Close()

        MsgBox("Finished! Merged " & iLines & " queries into a collection at the end")
    End Sub


#Region "Comparison of two result pages"
    Sub CompareAndContrastTwoResultsPages(ByRef sReport1 As String, ByRef sReport2 As String, ByRef sOutputFileName As String)
        Dim iReportURLCount As Integer
        Dim iComparisonReportURLCount As Integer
        Dim iReportMaxURLs As Integer = 100000
        Dim iComparisonReportMaxURLs As Integer = 100000
        Dim sReportURLs(iReportMaxURLs) As String
        Dim iReportURLsLessPtr(iReportMaxURLs) As Integer
        Dim iReportURLsMorePtr(iReportMaxURLs) As Integer
        Dim sComparisonReportURLs(iComparisonReportMaxURLs) As String
        Dim iComparisonReportURLsLessPtr(iComparisonReportMaxURLs) As Integer
        Dim iComparisonReportURLsMorePtr(iComparisonReportMaxURLs) As Integer

        If sReport1.IndexOf("\urls") > 0 Then
            'Create name arrays of all entities in two reports
            ReadAllReportURLsIntoTrie(sReport1, sReportURLs, iReportURLsLessPtr, iReportURLsMorePtr, iReportURLCount, iReportMaxURLs)
            ReadAllReportURLsIntoTrie(sReport2, sComparisonReportURLs, iComparisonReportURLsLessPtr, iComparisonReportURLsMorePtr, iComparisonReportURLCount, iComparisonReportMaxURLs)
        Else
            ReadAllReportDomainsTLDsIntoTrie(sReport1, sReportURLs, iReportURLsLessPtr, iReportURLsMorePtr, iReportURLCount, iReportMaxURLs)
            ReadAllReportDomainsTLDsIntoTrie(sReport2, sComparisonReportURLs, iComparisonReportURLsLessPtr, iComparisonReportURLsMorePtr, iComparisonReportURLCount, iComparisonReportMaxURLs)
        End If

        'Look up each name in both reports
        Dim i As Integer
        Dim i2 As Integer
        Dim iBothReportsCount As Integer
        Dim iJustFirstReportCount As Integer
        Dim iJustSecondReportCount As Integer

        Dim SW As New System.IO.StreamWriter(sOutputFileName)

        SW.WriteLine(sgStandardHTMLStartUpToTitleLine & ControlChars.NewLine & "<title>Comparison of two reports</title>" & ControlChars.NewLine & "</head>" & vbNewLine & "<body>" & vbNewLine & _
                     "<h1>Comparison of two reports</h1>" & vbNewLine & _
                     "<p>" & sReport1 & " and " & sReport2 & "</p>" & vbNewLine & "<h2>List of elements in both reports</h2>" & vbNewLine & "<ul>")
        ' Lookups pass True as the last argument, and a result above zero is read as a name
        ' present in the other report.
        For i = 1 To iReportURLCount
            i2 = i_GetTriePositionForString(sReportURLs(i), sComparisonReportURLs, iComparisonReportURLsLessPtr, iComparisonReportURLsMorePtr, iComparisonReportURLCount, True)
            If i2 > 0 Then
                iBothReportsCount += 1
                SW.WriteLine("<li>" & sReportURLs(i) & "</li>" & ControlChars.NewLine)
            End If
        Next
        SW.WriteLine("</ul>" & vbNewLine & "<h2>List of elements just in " & sReport1 & "</h2>" & vbNewLine & "<ul>")
        For i = 1 To iReportURLCount
            ' Names missing from the second report, found by the same lookup as above.
            If i_GetTriePositionForString(sReportURLs(i), sComparisonReportURLs, iComparisonReportURLsLessPtr, iComparisonReportURLsMorePtr, iComparisonReportURLCount, True) < 1 Then
                iJustFirstReportCount += 1
                SW.WriteLine("<li>" & sReportURLs(i) & "</li>" & ControlChars.NewLine)
            End If
        Next
        SW.WriteLine("</ul>" & vbNewLine & "<h2>List of elements just in " & sReport2 & "</h2>" & vbNewLine & "<ul>")
        For i2 = 1 To iComparisonReportURLCount
            ' The direction is reversed: names of the second report are looked up in the first
            ' report's trie.
            If i_GetTriePositionForString(sComparisonReportURLs(i2), sReportURLs, iReportURLsLessPtr, iReportURLsMorePtr, iReportURLCount, True) < 1 Then
                iJustSecondReportCount += 1
                SW.WriteLine("<li>" & sComparisonReportURLs(i2) & "</li>" & ControlChars.NewLine)
            End If
        Next
        SW.WriteLine("</ul>" & vbNewLine & "<p>There were " & iBothReportsCount & " elements in both reports, " & iJustFirstReportCount & " just in the first and " & iJustSecondReportCount & " just in the second.</p>" & vbNewLine & "</body>" & vbNewLine & "</html>")
        SW.Close()
    End Sub

    ''' <summary>
    ''' Collects the link targets of list items that start exactly with &lt;li&gt;&lt;a href=" and
    ''' run past 19 characters. The target is the text from position 13 up to the next
    ''' quote-and-bracket. For example, &lt;li&gt;&lt;a href="abc"&gt;x&lt;/a&gt;&lt;/li&gt; yields
    ''' "abc".
    ''' </summary>
    Sub ReadAllReportURLsIntoTrie(ByRef sReportHTMLPage As String, ByRef sReportURLs() As String, ByRef iReportURLsLessPtr() As Integer, ByRef iReportURLsMorePtr() As Integer, ByRef iURLs As Integer, ByRef iMaxURLs As Integer)
        Dim sRecord As String
        Dim sURL As String
        Dim iPos As Integer

        Dim SRReportHTMLPage As New System.IO.StreamReader(sReportHTMLPage)

        sRecord = SRReportHTMLPage.ReadLine
        While Not sRecord Is Nothing
            If sRecord.Length > 19 AndAlso sRecord.Substring(0, 13) = "<li><a href=""" Then
                ' The search starts at 14, so a found end gives a target of at least one
                ' character.
                iPos = sRecord.IndexOf(""">", 14)
                If iPos > 0 Then
                    sURL = sRecord.Substring(13, iPos - 13)
                    ' Capacity doubles before an insert when the count reaches it. ReDim Preserve
                    ' keeps the stored strings and pointers, and iMaxURLs is ByRef, so the caller
                    ' sees the new size.
                    If iURLs = iMaxURLs Then
                        iMaxURLs *= 2
                        ReDim Preserve sReportURLs(iMaxURLs), iReportURLsLessPtr(iMaxURLs), iReportURLsMorePtr(iMaxURLs)
                    End If
                    i_GetTriePositionForString(sURL, sReportURLs, iReportURLsLessPtr, iReportURLsMorePtr, iURLs, False)
                End If
            End If
            sRecord = SRReportHTMLPage.ReadLine
        End While

        SRReportHTMLPage.Close()
    End Sub

    ''' <summary>
    ''' Collects the first cell of each table row that starts exactly with &lt;tr&gt;&lt;td&gt;,
    ''' taking the text up to the first &lt;/td&gt;&lt;td&gt;. For example,
    ''' "&lt;tr&gt;&lt;td&gt;name&lt;/td&gt;&lt;td&gt;3" yields "name".
    ''' </summary>
    Sub ReadAllReportDomainsTLDsIntoTrie(ByRef sReportHTMLPage As String, ByRef sReportURLs() As String, ByRef iReportURLsLessPtr() As Integer, ByRef iReportURLsMorePtr() As Integer, ByRef iURLs As Integer, ByRef iMaxURLs As Integer)
        Dim sRecord As String
        Dim sURL As String
        Dim iPos As Integer

        Dim SRReportHTMLPage As New System.IO.StreamReader(sReportHTMLPage)

        sRecord = SRReportHTMLPage.ReadLine
        While Not sRecord Is Nothing
            If sRecord.Length > 8 AndAlso sRecord.Substring(0, 8) = "<tr><td>" Then
                iPos = sRecord.IndexOf("</td><td>")
                If iPos > 0 Then
                    sURL = sRecord.Substring(8, iPos - 8)
                    ReDim Preserve sReportURLs(iMaxURLs), iReportURLsLessPtr(iMaxURLs), iReportURLsMorePtr(iMaxURLs)
                    i_GetTriePositionForString(sURL, sReportURLs, iReportURLsLessPtr, iReportURLsMorePtr, iURLs, False)
                End If
            End If
            sRecord = SRReportHTMLPage.ReadLine
        End While

        SRReportHTMLPage.Close()
    End Sub

#End Region

    ''' <summary>
    ''' Writes the lines of a file that start with, or merely contain, any of sSearches(1 to
    ''' iSearches) to a sibling file ending ".matching.txt". The first line is always copied as a
    ''' header. Blank lines are skipped, and each line is written at most once, tagged with the
    ''' first search that matched when bReportMatch is set.
    ''' </summary>
    Sub MakeNewFileFromAllLinesMatchingSearch(ByRef sSearches() As String, ByVal iSearches As Integer, ByVal bLineStartOnly As Boolean, ByVal bReportMatch As Boolean, ByRef sSearchedFile As String)
        Dim iMatches As Integer
        Dim iLines As Integer = i_CountLinesInFile(sSearchedFile, False)
        Dim iRecord As Integer
        Dim i As Integer
        Dim sLine As String

        Dim sr As New IO.StreamReader(sSearchedFile)
        Dim sw As New IO.StreamWriter(s_ChopFileNameExtension(sSearchedFile) & ".matching.txt")
        sLine = sr.ReadLine
        ' The header gets a "Matching text" column only when matches are being reported, so
        ' columns stay aligned.
        If Not sLine Is Nothing Then
            If bReportMatch Then
                sw.WriteLine(sLine & ControlChars.Tab & "Matching text")
            Else
                sw.WriteLine(sLine)
            End If
            sLine = sr.ReadLine
        End If
        While Not sLine Is Nothing
            If Not sLine = "" Then
                If bLineStartOnly Then
                    For i = 1 To iSearches
                        ' With bLineStartOnly, a search must match at position 0, not anywhere in
                        ' the line.
                        If sLine.IndexOf(sSearches(i)) = 0 Then
                            If bReportMatch Then
                                sw.WriteLine(sLine & ControlChars.Tab & sSearches(i))
                            Else
                                sw.WriteLine(sLine)
                            End If
                            iMatches += 1
                            Exit For
                        End If
                    Next
                Else
                    For i = 1 To iSearches
                        If Not sLine.IndexOf(sSearches(i)) < 0 Then
                            If bReportMatch Then
                                sw.WriteLine(sLine & ControlChars.Tab & sSearches(i))
                            Else
                                sw.WriteLine(sLine)
                            End If
                            iMatches += 1
                            Exit For
                        End If
                    Next
                End If
            End If
            iRecord += 1
            sLine = sr.ReadLine
        End While
        sw.Close()
        sr.Close()
    End Sub

#Region "Calculate g, mNLCS and Np for web searches"
    ''' <summary>
    ''' Runs a fixed sequence: discover the world and group query and long files in the folder, load
    ''' them, compute the normalised log citation values, write the data file, then write the
    ''' report. The routine stops silently if discovery fails, finds no worlds or loading fails.
    ''' </summary>
    Public Sub CalculategMnlcsNpcForWebSearchesInStructuredFilenames(ByRef sFolderOfStructuredLongAndQueryFiles As String, ByRef sSaveDataFile As String, ByRef sSaveReportFile As String)
        Dim sWorlds() As String = Nothing
        Dim sGroups() As String
        Dim sYears() As String
        Dim iYears() As Integer
        Dim sQueryFiles(,) As String
        Dim sLongFiles(,) As String

        If Not b_GetWorldAndGroupQueryAndLongFiles(sFolderOfStructuredLongAndQueryFiles, sWorlds, sGroups, sYears, iYears, sQueryFiles, sLongFiles) Then Exit Sub
        If UBound(sWorlds) < 0 Then Exit Sub

        Dim sQueries As BingQueriesAndResults()
        Dim sResults(,) As BingQueriesAndResults
        If Not b_GetFieldAndYearGroupBingQueriesAndResults(sGroups, sYears, iYears, sQueryFiles, sLongFiles, sQueries, sResults) Then Exit Sub

        ' The calculation must run before either printing step, since both print from the same
        ' loaded structures.
        CalculateWorldNormalisedLogCitationPlusOneForLoadedWebSearches(sGroups, iYears, sQueryFiles, sQueries, sResults)

        PrintAllDataForLoadedWebSearches(sGroups, iYears, sQueryFiles, sQueries, sResults, sSaveDataFile)

        PrintReportForLoadedWebSearches(sFolderOfStructuredLongAndQueryFiles, sGroups, iYears, sQueryFiles, sQueries, sResults, True, sSaveDataFile, sSaveReportFile)
    End Sub

#End Region

End Module
