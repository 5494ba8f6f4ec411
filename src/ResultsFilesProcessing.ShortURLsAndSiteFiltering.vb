Option Strict Off
Option Explicit On

Imports System.IO
Imports VB = Microsoft.VisualBasic
Partial Module ResultsFilesProcessing

    Public Sub ConsolidateLongResultsFromBooleanQueries_old(ByRef sLongOutputFileName As String, ByRef sPartQueries() As String, ByRef sMainQueries() As String, ByRef iPartQueryMainQueryID() As Integer, ByVal iPartQueryCount As Integer, ByVal iMainQueryCount As Integer)
        'nb sPartQueries is indexed from 1 to iPartQueryCount.
        'iPartQueryMainQueryID must be indexed from 1 and contain values between 1 and iMainQueryCount
        Dim sOldLongOutputFileName As String
        'temp file for old long results file
        sOldLongOutputFileName = sLongOutputFileName & "old"
        ' File.Move throws if the destination exists, so an earlier "old" file is removed first.
        ' After the run the "old" file is left as a copy of the input.
        If System.IO.File.Exists(sOldLongOutputFileName) Then System.IO.File.Delete(sOldLongOutputFileName)
        System.IO.File.Move(sLongOutputFileName, sOldLongOutputFileName)
        Dim iPartQuery As Integer, iCol As Integer
        Dim sLine As String, sSplit() As String
        Dim sr As System.IO.StreamReader, sw As System.IO.StreamWriter
        sr = New System.IO.StreamReader(sOldLongOutputFileName)
        sw = New System.IO.StreamWriter(sLongOutputFileName)
        sLine = sr.ReadLine
        While Not sLine Is Nothing
            If sLine <> "" Then
                sSplit = sLine.Split(vbTab)
                If UBound(sSplit) >= 2 Then
                    'See if we can find the query
                    For iPartQuery = 1 To iPartQueryCount
                        If sSplit(2) = sPartQueries(iPartQuery) Then
                            ' Only the first part query equal to column 3 is used. It is replaced
                            ' by its main query, and columns 1, 2 and 4 onward are kept in order.
                            ' Lines with fewer than three columns, and blank lines, are not
                            ' written.
                            sw.Write(sSplit(0) & vbTab & sSplit(1) & vbTab & sMainQueries(iPartQueryMainQueryID(iPartQuery)))
                            For iCol = 3 To UBound(sSplit)
                                sw.Write(vbTab & sSplit(iCol))
                            Next
                            sw.WriteLine()
                            Exit For
                        End If
                    Next
                    ' After Exit For the counter stays at the matching index. A loop that ends
                    ' without a match leaves it at iPartQueryCount + 1, so the line is copied
                    ' unchanged. With no part queries, every line is copied unchanged.
                    If iPartQuery > iPartQueryCount Then
                        'text in file that should not be there
                        sw.WriteLine(sLine)
                    End If
                End If
            End If
            sLine = sr.ReadLine
        End While
        sr.Close()
        sw.Close()
    End Sub

    Public Sub MatchQueryFileWithLongResultsSaveShortestURL(ByRef sQueryFile As String, ByRef sLongResultsFile As String, ByRef sQueryMatchingFile As String)
        'Takes a list of (passage) queries in sQueryFile and a long search results file, sLongResultsFile, and matches the queries to
        'the query field in the long serach results file.  MatchQueryFileWithLongResultsSaveShortestURL then writes out the matchign
        'table.
        Dim iMaxQueries As Integer
        ' The arrays hold one slot per line of the query file plus one, because Dim gives indices
        ' 0 to iMaxQueries.
        iMaxQueries = i_CountLinesInFile(sQueryFile, False) + 1
        Dim sQryStem(iMaxQueries) As String, sYesKey(iMaxQueries) As String
        Dim iNext(iMaxQueries) As Integer, iPrev(iMaxQueries) As Integer
        'temporary variables for Trie search routine
        Dim iQuery As Integer, i As Integer, iCharPosition As Integer
        'temporary variable for searchin
        Dim sQuery As String
        'open query file
        Dim sr As StreamReader
        sr = New System.IO.StreamReader(sQueryFile)
        sQuery = sr.ReadLine
        While Not sQuery Is Nothing
            If sQuery <> "" Then
                Trie.i_GetTriePositionForString(sQuery, sQryStem, iNext, iPrev, iCharPosition, False)
            End If
            sQuery = sr.ReadLine
        End While
        sr.Close()
        System.Windows.Forms.Application.DoEvents()

        Dim sURL As String, sFields() As String
        sr = New System.IO.StreamReader(sLongResultsFile)
        sURL = sr.ReadLine

        While Not sURL Is Nothing
            If sURL <> "" Then
                sFields = sURL.Split(vbTab)
                If UBound(sFields) >= 2 Then
                    ' The same trie arrays are used for lookup, with the final argument True
                    ' instead of False. A result above 0 is taken as the slot of the matching
                    ' query.
                    i = Trie.i_GetTriePositionForString(sFields(2), sQryStem, iNext, iPrev, iCharPosition, True)
                    If i > 0 Then
                        ' An empty key means no URL has been seen yet for this query. A strictly
                        ' shorter URL replaces the stored one. On a tie in length the first URL
                        ' read is kept.
                        If sYesKey(i) = "" OrElse sFields(0).Length < sYesKey(i).Length Then
                            sYesKey(i) = sFields(0)
                        End If
                    Else
                        ' A blocking message box appears for every result line whose query is not
                        ' in the trie.
                        MsgBox("error at line" & VB.vbCrLf & sURL & "query " & VB.vbCrLf & sFields(2))
                    End If
                End If
            End If
            sURL = sr.ReadLine
        End While

        sr.Close()
        Dim sw As StreamWriter
        sw = New StreamWriter(sQueryMatchingFile)
        ' iCharPosition, as left by the trie calls, is used as the number of stored queries in
        ' slots 1 upward. A query with no matching result line is written with an empty second
        ' column.
        For i = 1 To iCharPosition
            sw.WriteLine(sQryStem(i) & vbTab & sYesKey(i))
        Next
        sw.Close()
    End Sub

    Public Sub RemoveWebSiteFromLongSearchFile(ByRef sLongResultsFile As String, ByRef sSite As String, ByRef sBackupFile As String)
        'Only deals with searches that have just 1 URL in each line of results
        'NB the file must have no headers and the URLs to be checked must be in column 1 i.e. iURLCol=0
        Dim iURLCol As Integer
        iURLCol = 0
        If Not System.IO.File.Exists(sLongResultsFile) Then Exit Sub
        If System.IO.File.Exists(sBackupFile) Then
            If MsgBox("OK to overwrite " & sBackupFile & "?", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.Yes Then
                Exit Sub
            End If
            System.IO.File.Delete(sBackupFile)
            System.Windows.Forms.Application.DoEvents()
        End If

        Dim srIn As System.IO.StreamReader, srOut As System.IO.StreamWriter, sLine As String, sSplit() As String
        Dim sCleanSite As String, i As Integer, iSiteLen As Integer
        Try
            System.IO.File.Move(sLongResultsFile, sBackupFile)
        Catch ex As Exception
            MsgBox("Could not move " & sLongResultsFile & " to " & sBackupFile & VB.vbCrLf & ex.Message)
            Exit Sub
        End Try


        srIn = New System.IO.StreamReader(sBackupFile)
        srOut = New System.IO.StreamWriter(sLongResultsFile)


        sCleanSite = sSite.ToLower
        i = sCleanSite.IndexOf("://")
        If i >= 0 Then sCleanSite = sCleanSite.Substring(i + 3)
        ' A site with no slash gives -1, so any URL containing it anywhere is dropped. An empty
        ' site matches every line at position 0, so every line is dropped.
        iSiteLen = sCleanSite.IndexOf("/")

        sLine = srIn.ReadLine
        While Not (sLine Is Nothing)
            sSplit = sLine.Split(vbTab)
            If UBound(sSplit) >= iURLCol Then
                i = sSplit(iURLCol).ToLower.IndexOf(sCleanSite)
                If i < 0 Then
                    'no match so write out line
                    srOut.WriteLine(sLine)
                Else
                    ' if iSiteLen<0 then we have a site without a URL so if siteMatched then don't write out
                    'if iSiteLen >=0 then we have a site with a url
                    'so have site but outside url e.g., contain site but not inside URL
                    If iSiteLen >= 0 Then
                        If i > iSiteLen Then srOut.WriteLine(sLine)
                    End If
                End If
            End If
            sLine = srIn.ReadLine
        End While

        srIn.Close()
        srOut.Close()

    End Sub

    Public Sub RemoveURLCitationSiteSelflinksFromLongSearchFile(ByRef sLongResultsFile As String, ByRef sBackupFile As String)
        'Only deals with searches that have just 1 URL in each line of results.  Data file must contain a column with the URL of the citing page and a column with the URL citation query
        'This sub removes any citing pages whose URL is the same as the website that was searched for
        'NB the file must have no headers and the URL citation queries must be in column 3 i.e. iQueryCol=2
        Dim iURLCol As Integer, iQueryCol As Integer
        iURLCol = 0
        iQueryCol = 2

        If Not System.IO.File.Exists(sLongResultsFile) Then Exit Sub
        If System.IO.File.Exists(sBackupFile) Then
            If MsgBox("OK to overwrite " & sBackupFile & "?", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.Yes Then
                Exit Sub
            End If
            System.IO.File.Delete(sBackupFile)
            System.Windows.Forms.Application.DoEvents()
        End If

        Dim srIn As System.IO.StreamReader, srOut As System.IO.StreamWriter, sLine As String, sSplit() As String
        Dim sCleanSite As String, i As Integer, iSiteLen As Integer
        Try
            System.IO.File.Move(sLongResultsFile, sBackupFile)
        Catch ex As Exception
            MsgBox("Could not move " & sLongResultsFile & " to " & sBackupFile & VB.vbCrLf & ex.Message)
            Exit Sub
        End Try

        srIn = New System.IO.StreamReader(sBackupFile)
        srOut = New System.IO.StreamWriter(sLongResultsFile)


        sLine = srIn.ReadLine
        While Not (sLine Is Nothing)
            sSplit = sLine.Split(vbTab)
            ' Lines with fewer than three columns, blank lines included, are not written to the
            ' output.
            If UBound(sSplit) >= iQueryCol Then
                ' When the query holds no quoted text, the site is "". IndexOf("") is 0, so such a
                ' line counts as a match and is dropped unless the site has a slash.
                sCleanSite = s_GetWebsiteFromURLCitationQuery(sSplit(iQueryCol)).ToLower
                i = sSplit(iURLCol).ToLower.IndexOf(sCleanSite)
                If i < 0 Then
                    'no match so write out line
                    srOut.WriteLine(sLine)
                Else
                    ' if iSiteLen<0 then we have a site without a URL so if siteMatched then don't write out
                    'if iSiteLen >=0 then we have a site with a url
                    'so have site but outside url e.g., contain site but not inside URL
                    iSiteLen = sCleanSite.IndexOf("/")
                    If iSiteLen >= 0 Then
                        If i > iSiteLen Then srOut.WriteLine(sLine)
                    End If
                End If
            End If
            sLine = srIn.ReadLine
        End While

        srIn.Close()
        srOut.Close()

    End Sub

    Public Function s_GetWebsiteFromURLCitationQuery(ByRef sQuery As String) As String
        Dim i As Integer, iEnd As Integer
        If sQuery = "" Then Return ""
        'get first quote
        i = sQuery.IndexOf("""")
        If i < 0 Or i > sQuery.Length - 1 Then Return ""
        'now get next quote
        iEnd = sQuery.IndexOf("""", i + 1)
        If iEnd < 0 Then Return ""
        Dim sURL As String
        sURL = sQuery.Substring(i + 1, iEnd - i - 1).Trim(Chr(47)).ToLower
        i = sURL.IndexOf("://")
        If i >= 0 Then sURL = sURL.Substring(i + 3)

        Return sURL

    End Function

    Public Sub GetShortURLsFromText(ByRef sLine As String, ByRef sShortURLFormatList() As String, ByRef sShortURL() As String, ByRef iShortURLCount As Integer)
        'Extract all strings that contain the URL patterns in sShortURLFormatList from sLine into sShortURL.
        'Valid URLs must be followed by a possible end character
        Dim iStart As Integer, iLen As Integer, iEnd As Integer, iFormat As Integer, iEndChar As Integer
        iShortURLCount = 0
        'for all possible url patterns
        For iFormat = 0 To UBound(sShortURLFormatList)
            'first occurrence of this format
            iStart = sLine.IndexOf(sShortURLFormatList(iFormat))
            While iStart >= 0
                'find start of next character
                iLen = iStart + sShortURLFormatList(iFormat).Length - 1
                'find a possible end character
                iEnd = sLine.IndexOf(" ", iLen)
                iEndChar = sLine.IndexOf(vbTab, iLen)
                ' iEnd ends as the earliest end character after the pattern, or -1 if there is
                ' none. In that case the rest of the line is taken.
                If iEndChar > 0 AndAlso (iEndChar < iEnd Or iEnd < 0) Then iEnd = iEndChar
                iEndChar = sLine.IndexOf(",", iLen)
                If iEndChar > 0 AndAlso (iEndChar < iEnd Or iEnd < 0) Then iEnd = iEndChar
                iEndChar = sLine.IndexOf(":", iLen)
                If iEndChar > 0 AndAlso (iEndChar < iEnd Or iEnd < 0) Then iEnd = iEndChar
                iEndChar = sLine.IndexOf(";", iLen)
                If iEndChar > 0 AndAlso (iEndChar < iEnd Or iEnd < 0) Then iEnd = iEndChar
                iEndChar = sLine.IndexOf(".", iLen)
                If iEndChar > 0 AndAlso (iEndChar < iEnd Or iEnd < 0) Then iEnd = iEndChar
                iEndChar = sLine.IndexOf("?", iLen)
                If iEndChar > 0 AndAlso (iEndChar < iEnd Or iEnd < 0) Then iEnd = iEndChar
                iEndChar = sLine.IndexOf("""", iLen)
                If iEndChar > 0 AndAlso (iEndChar < iEnd Or iEnd < 0) Then iEnd = iEndChar
                iEndChar = sLine.IndexOf("'", iLen)
                If iEndChar > 0 AndAlso (iEndChar < iEnd Or iEnd < 0) Then iEnd = iEndChar
                iEndChar = sLine.IndexOf(")", iLen)
                If iEndChar > 0 AndAlso (iEndChar < iEnd Or iEnd < 0) Then iEnd = iEndChar
                iShortURLCount = iShortURLCount + 1
                If iEnd > 0 Then
                    sShortURL(iShortURLCount) = sLine.Substring(iStart, iEnd - iStart)
                Else
                    sShortURL(iShortURLCount) = sLine.Substring(iStart)
                End If
                'correct for abnormalities in Twitter messages
                If sShortURL(iShortURLCount).Length > 0 Then
                    ' The backslash-ufffd sequence is taken to end the URL, so the text from its
                    ' first occurrence onward is cut.
                    If sShortURL(iShortURLCount).IndexOf(Chr(92) & "ufffd") > 0 Then
                        sShortURL(iShortURLCount) = sShortURL(iShortURLCount).Substring(0, sShortURL(iShortURLCount).IndexOf(Chr(92) & "ufffd"))
                    End If
                End If

                ' Only one trailing non-alphanumeric character is removed from a t.co link longer
                ' than 20 characters.
                If sShortURL(iShortURLCount).Length > 20 Then
                    If sShortURL(iShortURLCount).IndexOf("http://t.co") >= 0 Then
                        Select Case sShortURL(iShortURLCount).Substring(sShortURL(iShortURLCount).Length - 1, 1)
                            Case "a" To "z", "A" To "Z", "0" To "9"
                            Case Else
                                sShortURL(iShortURLCount) = sShortURL(iShortURLCount).Substring(0, sShortURL(iShortURLCount).Length - 1)
                        End Select
                    End If
                End If
                'all the occurrences of this format are in the list, so go to next
                'format
                iStart = sLine.IndexOf(sShortURLFormatList(iFormat), iStart + 1)
            End While
        Next

    End Sub

    Public Function s_ExpandShortURLs(ByRef sInputFileName As String, ByRef sShortURLFormats As String, ByVal iMillisecsDelay As Integer, ByVal iService As Integer, ByRef sResultsFileName As String, ByRef sFailFileName As String, ByRef frmSearch As Search) As String
        'This subroutine looks for short URLs in the file sInputFileName and tries to expand those that match the formats in sShortURLFormats.
        'The sShortURLFormats is a list each of which is separated by pipes
        'Each Short URL is sent to the short URL service identified by iService using the speed determined by the delay iMillisecsDelay
        'If a URL is successfully expanded then the expanded URL and the source line are written to sResultsFileName
        'if the URL is not successfully expanded then it is written to sFailFileName
        Dim iMaxLinesToCheck As Integer, iMaxURLPerLine As Integer
        iMaxLinesToCheck = i_CountLinesInFile(sInputFileName, False)
        System.Windows.Forms.Application.DoEvents()


        Dim srOut As System.IO.StreamWriter, srFail As System.IO.StreamWriter
        srOut = New IO.StreamWriter(sResultsFileName)
        srFail = New System.IO.StreamWriter(sFailFileName)
        System.Windows.Forms.Application.DoEvents()


        Dim srIn As System.IO.StreamReader, sLine As String
        ' Short URLs are stored from index 1, so one line can yield at most 1000 of them.
        Dim iURL As Integer, asShortURL(1000) As String, sExpandedURL As String
        Dim iLine As Integer, iShortURLCount As Integer, iURLsNotConverted As Integer, iURLsConverted As Integer
        Dim sURLPatterns() As String
        srIn = New System.IO.StreamReader(sInputFileName)
        'Get all the short url patterns to look for
        sURLPatterns = sShortURLFormats.Split("|")
        sLine = srIn.ReadLine
        If Not sLine Is Nothing Then
            If sLine.IndexOf("http://") < 0 Then
                'presume that this is the header
                srOut.WriteLine("UnshortendedURL" & vbTab & sLine)
                sLine = srIn.ReadLine
            End If
        End If
        While Not sLine Is Nothing
            If sLine <> "" Then
                iLine = iLine + 1
                frmSearch.Text = iLine & "/" & iMaxLinesToCheck & " lines processed, " & iURLsConverted & " URLs converted and " & iURLsNotConverted & " URLs not converted or lines with no URLs"
                System.Windows.Forms.Application.DoEvents()
                'get all the short URLs - nb in most cases wil be just 1
                GetShortURLsFromText(sLine, sURLPatterns, asShortURL, iMaxURLPerLine)
                For iURL = 1 To iMaxURLPerLine
                    'expand the URL
                    sExpandedURL = FileDownload.s_ConvertShortURL(asShortURL(iURL), iMillisecsDelay, iService, frmSearch)
                    ' An empty expansion counts as a failure. The short URL and the whole source
                    ' line go to the fail file.
                    If sExpandedURL <> "" Then
                        srOut.WriteLine(sExpandedURL & vbTab & sLine)
                        iURLsConverted = iURLsConverted + 1
                    Else
                        srFail.WriteLine(asShortURL(iURL) & vbTab & sLine)
                        iURLsNotConverted = iURLsNotConverted + 1
                    End If
                Next
                ' Lines with no short URL go to the fail file with "0 URLs" in the URL column.
                ' They add to the same not-converted count as failed expansions.
                If iMaxURLPerLine = 0 Then
                    srFail.WriteLine("0 URLs" & vbTab & sLine)
                    iURLsNotConverted = iURLsNotConverted + 1
                End If
            End If
            sLine = srIn.ReadLine
        End While

        srIn.Close()
        srOut.Close()
        srFail.Close()

        Return iURLsConverted & " URLs converted and " & iURLsNotConverted & " not converted"

    End Function

    ''' <summary>
    ''' Column i of each input row counts citations for year 1976 + i, so the first count column
    ''' (index 4) is 1980. Each count goes to slot cite year - talk year + 40. For example, a 2006
    ''' talk cited in 2010 lands in slot 44. Cite year minus talk year must stay between -39 and 40,
    ''' or the array index falls outside 0 to 80.
    ''' </summary>
    Public Sub AnalyseTEDCitationsTimeSeries(ByRef sTEDCitationsFile As String, ByRef sResultsFile As String)
        'this code analyses the citations of TED talks over time
        'It attempts to find for each TED talk, the peak years of citationsn
        'For each TED Talk it writes a list of the years since publication from -40 to +40 and for each year finds the proportion of total citations 
        'for that TED Talk in that year
        'It also includes the number of years sinecen talk was published as a field in the output file
        Dim iYears(80) As Single 'because talks after 2008 cant be cited after 10 years+ 40 years before then (1888)
        Dim iYear As Integer, iTotalCites As Integer
        Dim sLine As String, i As Integer, iTalkYear As Integer, iCiteYear As Integer
        Dim sHeaders() As String, sSplit() As String
        Dim srIn As New IO.StreamReader(sTEDCitationsFile)
        Dim srOut As New IO.StreamWriter(sResultsFile)
        'headers
        srOut.Write("CiteID" & vbTab & "label" & vbTab & "Year" & vbTab & "TotCites")
        For iYear = -40 To 40
            srOut.Write(vbTab & CStr(iYear))
        Next
        srOut.WriteLine()
        For i = 0 To 80
            iYears(i) = -1
        Next

        ' The file must start with a header line. That line is read before the loop and is not
        ' treated as data.
        sLine = srIn.ReadLine
        sHeaders = sLine.Split(vbTab)
        'get the first line
        sLine = srIn.ReadLine
        While Not sLine Is Nothing
            If sLine <> "" Then
                sSplit = sLine.Split(vbTab)
                'write output line
                srOut.Write(sSplit(0) & vbTab & sSplit(1) & vbTab & sSplit(2) & vbTab & sSplit(3))
                ' A total of zero does not raise an error here. Val returns a Double, so the
                ' division gives a non-finite proportion.
                iTotalCites = CInt(sSplit(3))
                iTalkYear = CInt(sSplit(2))
                For i = 4 To UBound(sSplit)
                    iCiteYear = 1976 + i
                    If sSplit(i) = "" Then
                        iYears(iCiteYear - iTalkYear + 40) = 0
                    Else
                        'if you get a missing value (-1) it may be because we are looking at values
                        'for a year less than 10 years after the talk
                        'so always try and move this back into an unknown value
                        iYears(iCiteYear - iTalkYear + 40) = Val(sSplit(i)) / iTotalCites
                    End If
                    ' -1 marks an unknown year. A zero that directly follows an unknown slot is
                    ' turned into unknown too, so a run of -1 carries forward through zeros until
                    ' the first nonzero proportion.
                    If iYears(iCiteYear - iTalkYear + 40) = 0 AndAlso iYears(iCiteYear - iTalkYear + 39) = -1 Then
                        iYears(iCiteYear - iTalkYear + 40) = -1
                    End If
                Next
                'write output line
                For i = 0 To 80
                    srOut.Write(vbTab & Format(iYears(i), "0.000"))
                Next
                srOut.WriteLine()
                ' Resetting after each row means every later row starts with all 81 slots unknown.
                ' Slots its columns do not reach are written as -1.000.
                For i = 0 To 80
                    iYears(i) = -1
                Next
            End If
            sLine = srIn.ReadLine
        End While

        srIn.Close()
        srOut.Close()
    End Sub

    Public Sub SplitLongResultsFileByDomainNamesInFile(ByRef sInFile As String, _
    ByRef sDomainsFile As String, ByRef sNoMatchOutFile As String, ByRef sMatchOutFile As String)
        'This takes each line of the Long Search Results data in sInFile and checks if the first field in that
        'line matches any of the list of domain names given in sDomainsList.  If there is no match then the line is
        'written to sNoMatchOutFile and if there is a match, then the line is written to sMatchOutFile.
        '
        'NB This version of the routine gets the list from a file
        'Example
        'sInFile       a Long Search Results File e.g., c:\a\results.lsf
        'sDomainsFile  a file containing a list of domain names to delete, each on a separate line
        '                 e.g., c:\myfiles\domains.txt
        'sNoMatchOutFile e.g., c:\a\resultsnodomains.lsf
        'sMatchOutFile    e.g., c:\a\resultsonlydomains.lsf
        '
        Dim sDomain(1000) As String, iMaxDomain As Integer
        Dim sDomain1 As String
        Dim sr As New System.IO.StreamReader(sDomainsFile)
        sDomain1 = sr.ReadLine
        While Not sDomain1 Is Nothing
            sDomain1 = sDomain1.Trim
            If sDomain1 <> "" Then
                iMaxDomain = iMaxDomain + 1
                ' Slots 1 to 1000 hold the domains, so the file may list at most 1000 non-blank
                ' lines.
                sDomain(iMaxDomain) = sDomain1
            End If
            sDomain1 = sr.ReadLine
        End While
        sr.Close()
        SplitLongResultsFileByDomainNames(sInFile, sDomain, 1, iMaxDomain, sNoMatchOutFile, sMatchOutFile)
    End Sub

    Public Sub SplitLongResultsFileByDomainNamesInList(ByRef sInFile As String, _
    ByRef sDomainsList As String, ByRef sNoMatchOutFile As String, ByRef sMatchOutFile As String)
        'This takes each line of the Long Search Results data in sInFile and checks if the first field in that
        'line matches any of the list of domain names given in sDomainsList.  If there is no match then the line is
        'written to sNoMatchOutFile and if there is a match, then the line is written to sMatchOutFile.
        '
        'NB This version of the routine gets the list from a list of domains separated by pipe characters ("|")  (a list sDomainList
        'Example
        'sInFile       a Long Search Results File e.g., c:\a\results.lsf
        'sDomainsList  alist of domain names to delete, separated by pipes e.g.,  student.example|lib.example|stud.example 
        'sNoMatchOutFile e.g., c:\a\resultsnodomains.lsf
        'sMatchOutFile    e.g., c:\a\resultsonlydomains.lsf
        '
        Dim sDomain() As String
        ' The parts are not trimmed. An empty part, from an empty list or a stray pipe, matches
        ' every line because IndexOf("") is 0.
        sDomain = sDomainsList.Split("|")
        SplitLongResultsFileByDomainNames(sInFile, sDomain, 0, UBound(sDomain), sNoMatchOutFile, sMatchOutFile)
    End Sub

    Private Sub SplitLongResultsFileByDomainNames(ByRef sInFile As String, _
    ByRef sDomain() As String, ByVal iFirstDomain As Integer, ByVal iLastDomain As Integer, ByRef sNoMatchOutFile As String, ByRef sMatchOutFile As String)
        'This takes each line of the Long Search Results data in sInFile and checks if the first field in that
        'line matches any of the list of domain names given in sDomain().  If there is no match then the line is
        'written to sNoMatchOutFile and if there is a match, then the line is written to sMatchOutFile.
        'the list of domain name in sDomain() start at item iFirstDomain and end at item iLasetDomain
        'Example
        'sInFile       a Long Search Results File e.g., c:\a\results.lsf
        'sNoMatchOutFile e.g., c:\a\resultsnodomains.lsf
        'sMatchOutFile    e.g., c:\a\resultsonlydomains.lsf
        '
        Dim sr As IO.StreamReader, sMatchOut As IO.StreamWriter, sNonMatchOut As IO.StreamWriter
        Dim sLine As String, asSplit() As String, i As Integer, iSlash As Integer

        sr = New System.IO.StreamReader(sInFile)
        ' Encoding.UTF8 writes a byte order mark at the start of both output files.
        sMatchOut = New System.IO.StreamWriter(sMatchOutFile, False, System.Text.Encoding.UTF8)
        sNonMatchOut = New System.IO.StreamWriter(sNoMatchOutFile, False, System.Text.Encoding.UTF8)

        sLine = sr.ReadLine
        While Not sLine Is Nothing
            If sLine <> "" Then
                asSplit = sLine.Split(vbTab)
                'remove directories but not in cae of a double domain
                If asSplit(0).Length > 10 Then
                    iSlash = asSplit(0).IndexOf("/", 10)
                    If iSlash > 0 Then asSplit(0) = asSplit(0).Substring(0, iSlash)
                End If
                asSplit(0) = asSplit(0).ToLower
                For i = iFirstDomain To iLastDomain
                    ' The test is a substring match against the lowercased field, scheme included.
                    ' Domains must be lower case to match, and lib.example also matches
                    ' mylib.example.org.
                    If asSplit(0).IndexOf(sDomain(i)) >= 0 Then Exit For
                Next
                ' A loop without Exit For leaves i at iLastDomain + 1, which marks no match. With
                ' no domains the loop body never runs, so every line goes to the no-match file.
                If i = iLastDomain + 1 Then
                    'none of the domain names matched
                    sNonMatchOut.WriteLine(sLine)
                Else
                    sMatchOut.WriteLine(sLine)
                End If
            End If
            sLine = sr.ReadLine
        End While

        sr.Close()
        sMatchOut.Close()
        sNonMatchOut.Close()

    End Sub

    Public Sub ModifyLSFToHelpIdentifyLinkTypes(ByRef sSourceLSF As String, ByRef sPipePattern As String, ByRef sTargetFile As String)
        'a quick and dirty one to get around the load as a Window problem in teh new PelneRel IC
        'This searches for pages in sSourceLSF that include two items in sPipepatterNsince the page will be assigned to the
        'single file links object as there is no explicit file name in the URL.  If the target is the SLF the EXPLICIT FILES OBJECT and another
        'Object from loadas > HTML page then these lines will be assigned to multiple Objects in the IC.
        'and the windows in the IC that load segments, this can cause grief.
        'I created this sub to prevent this.  It takes sPipePattern which is a list of strings separated by the vertical bar
        'e.g., twitter.com|jstor.or. It checks that there are 2 components in sPipePattern so stops if different.
        'then it goes through sSourceFile line by line.  Whenever it finds a line that STARTS with a tab, that indicates a URL to be loaded
        'from an HTML page in the LSF file.  If that tab-starting line contains both of the components of sPipePattern, then it is assumed to
        'be a file multimedia file or PDF   (indicated by a dot within the lat 5 characters)
        'In this case a ".pdf" is automatically added the end of the line. e.g.,
        'http://www.twitter.com/dave/status/id  becomes http://www.twitter.com/dave/status/id.pdf
        'This is because even though there are two different groups in the LinksSegments object
        'these are linked to text importers.
        'sPipePattern contains a pipe when the Window object in IC is expecting a pdf or a multimedia file.  If the pdf or multimedia
        'file is loaded as a webpage then teh efore in teh window object it doesn't matter
        'the filename has ".pdf" so it is assigned to the pdf or multimedia import object starts with a pipe character "|"
        Dim asComponents() As String
        asComponents = sPipePattern.ToLower.Split("|")
        Dim sSource As String, sLower As String, iPatternCount As Integer, iPagesChanged As Integer
        Dim bChangedLastPage As Boolean = False
        ' The pattern must split into exactly three parts, that is two pipes. Only the first two
        ' parts are tested against each line.
        If UBound(asComponents) <> 2 Then
            MsgBox("Fatal error! 2 pipes expected in pattern:" & sPipePattern)
            Exit Sub
        End If
        Dim sw As StreamWriter, sr As StreamReader
        sr = New StreamReader(sSourceLSF)
        sw = New StreamWriter(sTargetFile)
        sSource = sr.ReadLine
        While Not sSource Is Nothing
            If sSource <> "" Then
                ' A line starting with a tab is a URL line under the preceding page line. It is
                ' compared in lower case, but the suffix is appended to the original text.
                If sSource.IndexOf(vbTab) = 0 Then

                    sLower = sSource.ToLower
                    If sLower.IndexOf(asComponents(0)) >= 0 AndAlso sLower.IndexOf(asComponents(1)) >= 0 Then
                        sSource = sSource & ".pdf"
                        iPatternCount = iPatternCount + 1
                        bChangedLastPage = True

                    End If

                Else
                    ' A non-tab line closes the previous page. Pages are counted once, however
                    ' many of their URL lines changed.
                    If bChangedLastPage Then
                        iPagesChanged = iPagesChanged + 1
                        bChangedLastPage = False
                    End If
                End If
            End If
            ' Every line, blank or not, is written back, so the output keeps the input's line
            ' count.
            sw.WriteLine(sSource)
            sSource = sr.ReadLine
        End While
        If bChangedLastPage Then iPagesChanged = iPagesChanged + 1
        sr.Close()
        sw.Close()
        MsgBox(iPatternCount & " changes made in " & iPagesChanged & " pages")
    End Sub

    ''' <summary>
    ''' swOut is owned by the caller and is left open here.
    ''' </summary>
    Public Sub SaveURLsInSegmentToFile(ByRef sSegment As String, ByRef sLabel As String, ByRef swOut As System.IO.StreamWriter)
        'take a text string stored in sSegment. search it for items with a dot in the text
        'i.e.,look for http addresses.  If those items look like  uRLs then extract them (valid URLs can be in the form
        'http://www.zanran.org/a.pdf  or in the form www.zanran.org/a.pdf if in the later form then
        'append http:// when saving the url
        'save these as a list of urls in a file with the label sLabel.  The file is already open and is
        'indicated by swout as a stream writer.  Don't close this file because swOut contains the url and the source file they were extracted from
        Dim asSegment() As String
        Dim sLocalSegment As String = ""
        asSegment = sSegment.Split(" ")
        Dim i As Integer, iDot As Integer
        For i = 0 To UBound(asSegment)
            If asSegment(i).Length > 3 Then
                'strip out extraneous items
                'strip . from the beginning of the string
                Select Case asSegment(i).Substring(0, 1)
                    Case ".", """", ",", "'", "-"
                        asSegment(i) = asSegment(i).Substring(1, asSegment(i).Length - 1)
                End Select
                'strip quotes, dot etc from the beginning of the string
                Select Case asSegment(i).Substring(0, 1)
                    Case ".", """", ",", "'", "-"
                        asSegment(i) = asSegment(i).Substring(1, asSegment(i).Length - 1)
                End Select
                'strip quotes, dot etc from the beginning of the string
                Select Case asSegment(i).Substring(0, 1)
                    Case ".", """", ",", "'", "-"
                        asSegment(i) = asSegment(i).Substring(1, asSegment(i).Length - 1)
                End Select
                'look for http:// or https:// at the start
                If asSegment(i).Length > 10 AndAlso (asSegment(i).IndexOf("http://") = 0 OrElse asSegment(i).IndexOf("https://") = 0) Then
                    sLocalSegment = asSegment(i)
                Else
                    ' Tokens containing @ are taken only when they start with a scheme.
                    If asSegment(i).IndexOf("@") < 0 Then
                        ' Added this because email addresses looked too much like a noraml URL without an http so it was picking them up as URLs
                        If i_CountMatchingCharsInString(asSegment(i), ".") > 0 Then
                            iDot = asSegment(i).LastIndexOf(".")
                            'if the final dot is nt the end of the string
                            If iDot < asSegment(i).Length - 2 Then
                                'found a url so add http:// to it unless it is an email address
                                sLocalSegment = "http://" & asSegment(i)
                            End If
                        End If
                    End If
                End If

                If sLocalSegment <> "" Then
                    Select Case sLocalSegment.Substring(sLocalSegment.Length - 1, 1)
                        Case """", "'"
                            sLocalSegment = sLocalSegment.Substring(0, sLocalSegment.Length - 1)
                    End Select

                    Select Case sLocalSegment.Substring(sLocalSegment.Length - 1, 1)
                        Case """", "'"
                            sLocalSegment = sLocalSegment.Substring(0, sLocalSegment.Length - 1)
                    End Select
                    If sLocalSegment.IndexOf("://") < 0 Then
                        swOut.WriteLine("http://" & sLocalSegment & vbTab & sLabel)
                    Else
                        swOut.WriteLine(sLocalSegment & vbTab & sLabel)
                    End If

                    ' Cleared so the next token is not written with this URL.
                    sLocalSegment = ""

                End If
            End If
        Next
    End Sub

    Public Sub ExtractAllUrlsFromAllColsOfFile(ByRef sInFile As String, ByVal iMinCol As Integer, ByRef sSaveFile As String)
        'loads every cell of every line of sInfile into memory from column iMinCol ont the last column
        'passes this string to SaveURLsInSegmentToFile, which looks for all strings in the string which have http or www in them
        'then saves them to a file.  The file path of sinfile and the iline number of this line in this file are also written out
        'The label assigned to each output url in sSaveFile takes the form sInFile & vbTab & CStr(iLine)      
        'headers
        'set up writer
        Dim swOut As New System.IO.StreamWriter(sSaveFile, True)
        Dim srIn As IO.StreamReader
        srIn = New IO.StreamReader(sInFile)
        Dim sLine As String
        sLine = srIn.ReadLine
        ' iMinCol is 1-based on entry. Values below 1 start from column 1.
        iMinCol = iMinCol - 1
        If iMinCol < 0 Then iMinCol = 0
        Dim sSplit() As String, i As Integer, iLine As Integer
        While Not sLine Is Nothing
            sSplit = sLine.Split(vbTab)
            iLine = iLine + 1
            For i = iMinCol To UBound(sSplit)
                If sSplit(i).Length > 3 AndAlso sSplit(i).IndexOf(".") > 0 Then
                    SaveURLsInSegmentToFile(sSplit(i), sInFile & vbTab & CStr(iLine), swOut)
                End If

            Next

            sLine = srIn.ReadLine
        End While
        swOut.Close()
        srIn.Close()
        System.Windows.Forms.Application.DoEvents()


    End Sub

    Public Sub CheckListOfURLsOrDomainsForErrorsOrInconsistencies(ByRef sInputFileName As String, ByVal bWarnThatOnlyDomainsWillBeUsed As Boolean, ByRef bUseLinkSearchIfNotDomainName As Boolean)
        'goes through a file of urls or file names.   It checks if there are a maix of 
        'just domain names some other items
        'If the parameter bWarnThatOnlyDomainsWillBeUsed = True, then this is asumed to apply
        'to Domain Outlink searches in whic ehteh forllowing applies
        'This application searches for outlinks of a particular DOMAIN so it only uses the domain names listed at the beginning of each
        'URL
        'so the subdirectory and file name are SKIPPED
        'If all the urls include directories and file names then all the filenames are skipped
        'If a mixtuer of just domains and other URLs then this causes problems as initially on the system just the domain is taken- this
        'could easily be wrong.
        'When the search is complete so yiou don't know if there are any problems with domains and other URLs,
        'So if the bWarnThatOnlyDomainsWillBeUsed is True THEN
        'Ask the user if the  is OK with you just using DOMAIN names in Domain Outlinks searches with just the domain name
        'This parameter does NOT apply to Node Doain Outlinkd searches (or indeed to nodes text searvhes and so on), so OK with either
        'If answer no then EndApp (which shuts down the whole program- maybe not a good idea and the problem detected later to allow the program
        'to carry on BUT its only looking for just domains which may be different =
        'maybe the programmer decide dthat just obmains were being used originally as perhaps sample mixed indicating this was a mistake
        'If the parameter bWArnThatOnlyDomainsWillBeUsed = FAlse, then this appluies to things like node link seaohres or Site or domain page text searches
        'IV THis is FAlse - maybe - er this parameter is not used often cses and the user aksed to choose in other cases
        'IF the user wnats to search with the directories and files IGNORE BC PROBABLY A MISTAKE then
        'WAIT not if SSearch is searceOUtlinksineachURL then just domain}but if its seacno uotlinks in eacH Site then it can be URL and so mixed domain
        'and URL not ok so ask the uSER WITH THE DEFAULT BEING OK-  to use just domains if the uSER WANTS THAT- OTHERWISE ASK SAMPLE 
        'IF THEY WANT TO PROCEED BUT THEN AUTOMATICALLY CONVERT ALL THESE URLS INTO DOMAIN NAMES so i ignore ALL FILE NAMES and ONLY USE DOMAIN NAMES
        'IN EITHER DOMAIN OUTLINK OR SITE OUTUNK SEARCHES
        'IF THy say no then thr is some strange mixtuer of stuf ffig filename and domain names like twitter and thigh so wiaqrn the uaer- this is potessilly OK
        'but AN OPTION TO CONVERT ALL if the user wants that to simplify life and so warn the user that all the domo=ais will be untuily cenverted in Domain outlink searches
        'to dlllll NOTE IN either case so as well as these warnings - DO NOT FORGET MESSAGES
        Dim sr As IO.StreamReader
        Dim sLine As String
        Dim sCleanLine As String, sCleanDomain As String, sExampleFile As String, sExampleDomain As String
        Dim iDomainOnly As Integer, iFilename As Integer
        sr = New System.IO.StreamReader(sInputFileName)
        sLine = sr.ReadLine
        While Not sLine Is Nothing
            If sLine <> "" Then
                If sLine.IndexOf("http://") >= 0 Then
                    sCleanLine = sLine.Substring(7)
                Else
                    sCleanLine = sLine
                End If
                sCleanDomain = s_DomainNameOfURL(sCleanLine, False, False)
                ' More than one character beyond the domain returned for it counts as a path.
                ' example.org/ counts as domain only, while example.org/a counts as having a path.
                If sCleanLine.Length > sCleanDomain.Length + 1 Then
                    iFilename = iFilename + 1
                    If iFilename = 1 Then sExampleFile = sLine
                Else
                    iDomainOnly = iDomainOnly + 1
                    If iDomainOnly = 1 Then sExampleDomain = sLine

                End If
            End If
            sLine = sr.ReadLine
        End While
        sr.Close()

        If bWarnThatOnlyDomainsWillBeUsed = True Then
            bUseLinkSearchIfNotDomainName = False
            If iFilename > 0 Then
                ' Any answer but Yes runs End, which stops the whole application at once. In this
                ' branch the flag is always returned as False.
                If MsgBox("Warning! Some of your URLs" & " [" & CStr(iFilename) & " out of " & CStr(iDomainOnly + iFilename) & "] " & "have paths and/or file names in addition to the domain name." & VB.vbCrLf & "For example the following URL has a path and/or file after the domain name" & VB.vbCrLf & "     " & sExampleFile & VB.vbCrLf & VB.vbCrLf & "This is a warning that all paths will be ignored and just the domain names used. Do you wish to continue?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Exclamation) = MsgBoxResult.Yes Then
                Else
                    End
                End If
            Else
                ' all is ok
            End If
        Else
            ' When every line is domain only, the flag is left as the caller passed it.
            If iDomainOnly = 0 Then
                If MsgBox("Warning! All your URLs have paths and/or file names in addition to the domain name." & VB.vbCrLf & "For example the following URL has a path and/or file after the domain name" & VB.vbCrLf & "     " & sExampleFile & VB.vbCrLf & VB.vbCrLf & "Would you like PelneRel to IGNORE all the file names and paths and just use the domain names?", MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton1) = MsgBoxResult.Yes Then
                    bUseLinkSearchIfNotDomainName = False
                Else
                    bUseLinkSearchIfNotDomainName = True
                End If
            Else
                If iFilename > 0 And iDomainOnly > 0 Then
                    If MsgBox("Warning! You seem to have some domain names and some URLs with paths and or file names." & VB.vbCrLf & "For example the following URL just has a domain name" & VB.vbCrLf & "     " & sExampleDomain & VB.vbCrLf & VB.vbCrLf & "And the following URL has a path and/or file name after the domain name" & VB.vbCrLf & "     " & sExampleFile & VB.vbCrLf & vbCrLf & "This potentially causes problems because different searches can be used on the two types of URL" & vbCrLf & vbCrLf & "It is strongly recommended that you edit the text file so that all URLs are in the same style before clicking on the OK button to continue." & vbCrLf & vbCrLf & "Would you like PelneRel to convert all these to just domain names (i.e., ignore file names and paths)?", MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton1) = MsgBoxResult.Yes Then
                        bUseLinkSearchIfNotDomainName = False
                    Else
                        bUseLinkSearchIfNotDomainName = True
                    End If
                End If
            End If
        End If

    End Sub

    Public Sub MakeDomainOutlinkSearches(ByRef sInputFileName As String, ByVal sOutputFileName As String, Optional ByVal bUseSiteInsteadOfDomain As Boolean = False)
        'This takes a list of domain names and creates the MSN searches to find outlinks to the domains.
        'If bUseSiteInsteadOfDomain=True then it uses the variatnce of the search qwhich includes the complete site address,
        'otherwise (the default value), the domain name given is just the domain not the sub-directories or subfile name
        Dim sr As System.IO.StreamReader, sw As System.IO.StreamWriter, sDomain As String
        Dim bUseLinkSearchIfNotDomainName As Boolean   ' dummy variable for 2nd sub below
        sr = New System.IO.StreamReader(sInputFileName)
        sw = New System.IO.StreamWriter(sOutputFileName)
        'Before starting - check that there are no problems with the input data  - see sub below
        CheckListOfURLsOrDomainsForErrorsOrInconsistencies(sInputFileName, True, bUseLinkSearchIfNotDomainName)

        'start creating searches
        sDomain = sr.ReadLine
        While Not sDomain Is Nothing
            If sDomain <> "" Then
                If bUseSiteInsteadOfDomain Then
                    ' One search is written per non-blank input line, in input order.
                    sw.WriteLine(BingSearch.s_MSNSiteOutlinkSearch(sDomain))
                Else
                    sw.WriteLine(BingSearch.s_MSNDomainOutlinkSearch(sDomain))
                End If
            End If

            sDomain = sr.ReadLine
        End While
        sr.Close()
        sw.Close()
    End Sub


End Module
