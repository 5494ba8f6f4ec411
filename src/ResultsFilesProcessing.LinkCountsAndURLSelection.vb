Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.IO
Partial Module ResultsFilesProcessing



    Private Sub CountDomainsInFile(ByRef sFileName As String, ByRef sFileTitle As String, ByRef iFile As Integer, ByRef iFileListCount As Integer, ByRef sDomainList() As String, ByRef iDomainListLessPtr() As Integer, ByRef iDomainListMorePtr() As Integer, ByRef iTotalDomains As Integer, ByRef iMaxDomains As Integer, ByRef iDomainCount(,) As Integer)
        'NEW 25/02/06
        'used in CreateWordCloudFromMultipleFiles
        'counts Domains in link file and adds them to the merged domain lists, expanding as necessary


        Dim srFile As System.IO.StreamReader
        Dim sLine, sParts() As String
        Dim iDef, i As Integer

        srFile = New System.IO.StreamReader(sFileName)
        sLine = srFile.ReadLine

        If Not (sLine Is Nothing) Then
            sParts = Split(sLine, vbTab)
            ' The title is taken only from a two-field header line and drops the first
            ' space-separated word: "12 Some Title" becomes "Some Title".
            If UBound(sParts) = 1 Then
                If InStr(sParts(1), " ") > 0 Then
                    sFileTitle = Mid(sParts(1), InStr(sParts(1), " ") + 1)
                Else
                    sFileTitle = sParts(1)
                End If
            End If
        End If

        sLine = srFile.ReadLine
        Do Until sLine Is Nothing
            ' The arrays grow before each line is read, so there is always a free slot for one new
            ' domain. iMaxDomains must start above zero, or doubling leaves it at zero.
            If iTotalDomains = iMaxDomains Then
                iMaxDomains = iMaxDomains * 2
                ReDim Preserve sDomainList(0 To iMaxDomains)
                ReDim Preserve iDomainListLessPtr(0 To iMaxDomains)
                ReDim Preserve iDomainListMorePtr(0 To iMaxDomains)
                ' ReDim Preserve may only change the last dimension, so the first bound must stay
                ' the iFileListCount the caller first sized it with.
                ReDim Preserve iDomainCount(0 To iFileListCount, 0 To iMaxDomains)
            End If

            sParts = Split(sLine, vbTab)
            If UBound(sParts) > 0 Then
                iDef = i_GetTriePositionForString(sParts(0), sDomainList, iDomainListLessPtr, iDomainListMorePtr, iTotalDomains, False)
                ' This assigns rather than adds, so a domain listed twice in one file keeps its
                ' later count. Val gives 0 for a count that does not start with a number.
                iDomainCount(iFile, iDef) = Val(sParts(1))
            End If

            sLine = srFile.ReadLine
        Loop
        srFile.Close()
    End Sub

    Public Sub MakePajekMatrixFromLongResultsFile(ByRef sLongResultsInlinkOrInterlinkFile As String, ByRef sInitialSearchesFile As String, ByRef sPajekMatrix As String)
        'NEW 22/06/06
        'based on CreateMatrixOrPajekLinkStage1of2 and Stage2of2
        'reads long-results file of inlinks or interlinks into arrays
        Dim sDomainURLList() As String
        Dim iDomainURLListLessPtr(), iDomainURLListMorePtr() As Integer
        Dim iTotalURLDomains As Integer
        ReadDomainsOrURLsFromLinkQueries(sLongResultsInlinkOrInterlinkFile, sInitialSearchesFile, sDomainURLList, iDomainURLListLessPtr, iDomainURLListMorePtr, iTotalURLDomains)


        'now get total for each link
        Dim iLinkCountFromTo(,) As Integer
        ' Bounds are 0 to n, and nodes use 1 to n, matching the 1-based domain list.
        ReDim iLinkCountFromTo(iTotalURLDomains, iTotalURLDomains)
        CountLinksFromSearchResults(sLongResultsInlinkOrInterlinkFile, sDomainURLList, iDomainURLListLessPtr, iDomainURLListMorePtr, iTotalURLDomains, iLinkCountFromTo)


        'make dummy sizes
        Dim iDomainSize() As Integer
        Dim iDom As Integer
        ReDim iDomainSize(iTotalURLDomains)
        ' Every node gets size 1 because the results file holds no size data.
        For iDom = 1 To iTotalURLDomains
            iDomainSize(iDom) = 1
        Next iDom

        'save to Pajek matrix file 
        SaveMatrixToPajekFile2("links", sDomainURLList, iDomainSize, iLinkCountFromTo, iTotalURLDomains, sPajekMatrix, False, True, True, False, True)
    End Sub

    Public Sub CountLinksFromSearchResults(ByRef sLongResultsInlinkOrInterlinkFile As String, ByRef sDomainURLList() As String, ByRef iDomainURLListLessPtr() As Integer, ByRef iDomainURLListMorePtr() As Integer, ByRef iTotalURLDomains As Integer, ByRef iLinkCountFromTo(,) As Integer)
        'NEW 27/03/06
        'use link structure results file
        'builds tries of TO URLs/domains as nodes and FROM URLs/domains as troibutaries and counts links
        Dim sTempString, sLine, sParts() As String
        Dim iFrom, iTo As Integer
        Dim srLongResults As StreamReader
        Dim swFileWithLinkQueriesUsed As StreamWriter
        Dim swIssues As StreamWriter
        Dim sFromURL, sFromDom, sToDomOrURL, sToDom As String


        srLongResults = New System.IO.StreamReader(sLongResultsInlinkOrInterlinkFile)


        swFileWithLinkQueriesUsed = New System.IO.StreamWriter(s_ChopFileNameExtension(sLongResultsInlinkOrInterlinkFile) & ".used.txt", False)
        swIssues = New System.IO.StreamWriter(s_ChopFileNameExtension(sLongResultsInlinkOrInterlinkFile) & ".issue-log.txt", False)

        sLine = srLongResults.ReadLine
        Do Until sLine Is Nothing
            sParts = Split(sLine, vbTab)
            ' A usable result line needs at least three tab fields: field 0 is the from-URL and
            ' field 2 is the link query.
            If UBound(sParts) > 1 Then
                If sParts(0).IndexOf("://") > 0 Then
                    sFromURL = sParts(0).Substring(sParts(0).IndexOf("://") + 3).ToLower
                    If sFromURL <> "" Then
                        If sFromURL.Substring(sFromURL.Length - 1) = "/" Then sFromURL = sFromURL.Substring(0, sFromURL.Length - 1)
                    End If

                    For iFrom = 1 To iTotalURLDomains
                        ' Every list entry is tried in turn and matched as a substring of the
                        ' whole from-URL, path included. The first entry that passes the domain
                        ' checks counts the link and ends the loop, so one result line adds at
                        ' most one link. The issue log may still get several no-match lines for
                        ' it.
                        If sFromURL.IndexOf(sDomainURLList(iFrom)) >= 0 Then 'test for from URLs to see if they match links
                            sTempString = s_GetIdentifyingDomainOrURLFromLinkSearch(sParts(2)).ToLower
                            ' The query target is looked up, not inserted. A result of 0 means the
                            ' query names nothing in the list, and the line is logged instead of
                            ' counted.
                            iTo = i_GetTriePositionForString(sTempString, sDomainURLList, iDomainURLListLessPtr, iDomainURLListMorePtr, iTotalURLDomains, True)
                            If iTo > 0 Then
                                'JUST USE DOMAIN!!
                                sFromDom = s_DomainNameOfURL(sFromURL, False, False)
                                'may need to chop off any tail from the to domain
                                If sDomainURLList(iFrom).IndexOf("/") > 0 Then
                                    'this is a URL so any to should be an exact match
                                    sToDom = s_DomainNameOfURL(sDomainURLList(iFrom), False, False)
                                    If sFromDom.IndexOf(sToDom) >= 0 Then
                                        If sFromDom = sToDom OrElse sFromDom.EndsWith("." & sToDom, StringComparison.Ordinal) Then
                                            'chop has only removed the base domain name, not part of a larger domain name
                                            swFileWithLinkQueriesUsed.WriteLine(sLine)
                                            swIssues.WriteLine(sFromURL & vbTab & " matches/ " & vbTab & sDomainURLList(iFrom))
                                            ' The matrix is indexed (from, to), both 1-based
                                            ' positions in sDomainURLList. Each counted result
                                            ' line adds exactly 1.
                                            iLinkCountFromTo(iFrom, iTo) += 1
                                            Exit For
                                        Else
                                            swIssues.WriteLine(sFromURL & vbTab & " nomatch1/ " & vbTab & sDomainURLList(iFrom))
                                        End If
                                    Else
                                        swIssues.WriteLine(sFromURL & vbTab & " nomatch2/ " & vbTab & sDomainURLList(iFrom))
                                    End If

                                Else
                                    'this is a domain so chop the from domain name to be sure any from is to full domain or subdoamin of it
                                    If sFromDom.IndexOf(sDomainURLList(iFrom)) >= 0 Then
                                        'the two cut off parts are the Same, matches subdomain, or matches full domain name which is a suffix of from
                                        'check that match is not only an end segment of a larger domain name
                                        If sFromDom = sDomainURLList(iFrom) OrElse sFromDom.EndsWith("." & sDomainURLList(iFrom), StringComparison.Ordinal) Then
                                            'chop has only removed the base domain name, not part of a larger domain name
                                            swFileWithLinkQueriesUsed.WriteLine(sLine)
                                            If sFromDom = sDomainURLList(iFrom) Then
                                                swIssues.WriteLine(sFromURL & vbTab & "matches" & vbTab & sDomainURLList(iFrom))
                                            Else
                                                swIssues.WriteLine(sFromURL & vbTab & "matches[not=]" & vbTab & sDomainURLList(iFrom))
                                            End If

                                            iLinkCountFromTo(iFrom, iTo) += 1
                                            Exit For
                                        Else
                                            swIssues.WriteLine(sFromURL & vbTab & "no-match1" & vbTab & sDomainURLList(iFrom))
                                        End If
                                    Else
                                        swIssues.WriteLine(sFromURL & vbTab & "no-match2" & vbTab & sDomainURLList(iFrom))
                                    End If
                                End If

                            Else
                                swIssues.WriteLine("!!Cant identify search TO in QUERY" & vbTab & sLine)
                            End If
                        End If
                    Next iFrom
                Else
                    'link URL does not have :// so is not a proper referrer
                End If

            Else
                'short search line in search result file so should be ignored
            End If

            sLine = srLongResults.ReadLine
        Loop
        srLongResults.Close()
        swFileWithLinkQueriesUsed.Close()
        swIssues.Close()

    End Sub

    Public Sub ReadDomainsOrURLsFromLinkQueries(ByRef sLongResultsFile As String, ByRef sInitialSearchesFile As String, ByRef sDomainURLList() As String, ByRef iDomainURLListLessPtr() As Integer, ByRef iDomainURLListMorePtr() As Integer, ByRef iTotalURLDomains As Integer)
        'used in CreateWordCloudFromSubsetsOfResults to get list of domains
        Dim sParts() As String
        Dim sLine, sTempString As String
        Dim i, iSearchIndex As Integer
        Dim sr As System.IO.StreamReader
        Dim sLastSearch As String
        'NEW 06/02/07 to allow inital SEARCHES file to control order
        'prepare lines, initialise variables
        If sInitialSearchesFile <> "" Then
            i = i_CountLinesInFile(sInitialSearchesFile, False)
            iSearchIndex = 0
            sr = New System.IO.StreamReader(sInitialSearchesFile)
        Else
            i = i_CountSearchesInLongResultsFile(sLongResultsFile)
            iSearchIndex = 2
            sr = New System.IO.StreamReader(sLongResultsFile)
        End If
        ReDim sDomainURLList(i)
        ReDim iDomainURLListLessPtr(i)
        ReDim iDomainURLListMorePtr(i)
        iTotalURLDomains = 0


        'collect domains from searches file
        sLine = sr.ReadLine
        Do Until sLine Is Nothing
            If iSearchIndex > 0 Then
                sParts = Split(sLine, vbTab)
                If UBound(sParts) >= iSearchIndex Then
                    ' sLastSearch starts as Nothing, which VB compares as "", so a leading empty
                    ' query field is skipped. Only consecutive repeats are skipped, the same rule
                    ' i_CountSearchesInLongResultsFile uses to size the arrays.
                    If sLastSearch <> sParts(iSearchIndex) Then
                        sLastSearch = sParts(iSearchIndex)
                        i = i_GetTriePositionForString(s_GetIdentifyingDomainOrURLFromLinkSearch(sLastSearch).ToLower, sDomainURLList, iDomainURLListLessPtr, iDomainURLListMorePtr, iTotalURLDomains, False)

                    End If
                End If

            Else
                If sLine <> "" Then
                    'insert into Trie
                    i = i_GetTriePositionForString(s_GetIdentifyingDomainOrURLFromLinkSearch(sLine).ToLower, sDomainURLList, iDomainURLListLessPtr, iDomainURLListMorePtr, iTotalURLDomains, False)
                End If
            End If


            sLine = sr.ReadLine
        Loop
        sr.Close()
    End Sub

    Public Function s_GetIdentifyingDomainOrURLFromLinkSearch(ByVal sLinkSearch As String) As String
        'used in functions where search terms may contain LINKDOMAIN:, LINK:HTTP:// or LINK: strings
        'removes web search tail parts too
        'ADDED 22/03/06
        'ENH 06/02/07 to knock off tail of web searhc parameters
        Dim iPosn As Integer

        ' Web-search tails are cut only when they follow other text: "linkdomain:a.org
        ' -site:a.org" becomes "linkdomain:a.org", then "a.org".
        If sLinkSearch.IndexOf(" [") > 0 Then sLinkSearch = sLinkSearch.Substring(0, sLinkSearch.IndexOf(" ["))
        If sLinkSearch.IndexOf(" -site:") > 0 Then sLinkSearch = sLinkSearch.Substring(0, sLinkSearch.IndexOf(" -site:"))
        If sLinkSearch.IndexOf(" site:") > 0 Then sLinkSearch = sLinkSearch.Substring(0, sLinkSearch.IndexOf(" site:"))


        If sLinkSearch.IndexOf("linkdomain:") = 0 Then
            Return sLinkSearch.Substring(11)
        ElseIf sLinkSearch.IndexOf("link:http://") = 0 Then
            Return sLinkSearch.Substring(12)
        ElseIf sLinkSearch.IndexOf("link:") = 0 Then
            Return sLinkSearch.Substring(5)

        Else
            ' An unrecognised query gives "" after the message box, and callers still use that
            ' value.
            MsgBox("Error! with " & sLinkSearch, , "s_GetIdentifyingDomainOrURLFromLinkSearch")
            Return ""
        End If
    End Function

    Public Function i_CountSearchesInLongResultsFile(ByRef sLongResultsFile As String) As Integer
        'NEW 06/02/07
        Dim sParts() As String
        Dim sLine, sCurrent As String
        Dim iCount As Integer
        Dim sr As System.IO.StreamReader

        sr = New System.IO.StreamReader(sLongResultsFile)
        sLine = sr.ReadLine
        Do Until sLine Is Nothing
            sParts = Split(sLine, vbTab)
            If UBound(sParts) >= 2 Then
                ' This counts runs of equal queries, not distinct ones: queries A, A, B, A give 3.
                If sCurrent <> sParts(2) Then
                    iCount += 1
                    sCurrent = sParts(2)
                End If
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()

        Return iCount
    End Function
    Public Sub SplitLongResultsFileIntoUNAndOtherURLs(ByRef sSourceFile As String, ByRef sMatchFile As String, ByRef sNoMatchFile As String)
        'NEW 17/04/07 stage prep for ALA USEFUL SITE EXCLUSIONS
        'reads big file and creates SLD file of domain names which match those in uni list
        'and adds(as separate file) other domain names
        'may be slow as it goes through UNs EVERY line of .txt
        'checks whole domain name, not suffixes, so "MIT" won't occur in domain name of "smith.com"
        'list of domains in table-like array in this module
        'CHANGED 27/04/07 to exclude spam domains from either

        Dim srSource As System.IO.StreamReader
        Dim swMatch, swNoMatch As System.IO.StreamWriter
        Dim sExt, sDomain As String
        Dim iUN As Integer
        Dim sParts() As String
        Dim bFound, bSpam As Boolean
        Dim sSpamList() As String
        Dim sUNList() As String

        sUNList = sgUNSites.Split(New Char() {"|"c})
        sSpamList = sgSpamDomainsList.Split(New Char() {"|"c})

        'load files into arrays
        Try
            srSource = New System.IO.StreamReader(sSourceFile)
            swMatch = New System.IO.StreamWriter(sMatchFile)
            swNoMatch = New System.IO.StreamWriter(sNoMatchFile)
        Catch excError As Exception
            MsgBox("Error opening files!" & vbCrLf & excError.Message)
            If Not srSource Is Nothing Then srSource.Close()
            If Not swMatch Is Nothing Then swMatch.Close()
            Exit Sub
        End Try

        'for each line in .txt
        'sParts(0) is URL
        sExt = srSource.ReadLine
        Do Until sExt Is Nothing
            If sExt <> "" Then
                'calc current URL domain name and split into parts
                bFound = False
                sParts = Split(sExt, vbTab)
                sDomain = s_DomainNameOfURL(sParts(0), False, False).ToLower  'NEW 22/05/06 do not include subdomains
                'for each UN record
                For iUN = 0 To UBound(sUNList)
                    If sDomain.IndexOf(sUNList(iUN)) >= 0 Then
                        'not dispute clusters (e.g cantabria)
                        If sDomain = sUNList(iUN) Then
                            bFound = True
                            Exit For
                        ElseIf sDomain.IndexOf("." & sUNList(iUN)) > 0 Then
                            bFound = True
                            Exit For
                        End If
                    End If
                Next iUN
                'NEW 27/04/07 check spam list
                bSpam = False
                For iUN = 0 To UBound(sSpamList)
                    ' Spam entries match anywhere in the domain. An empty entry, from a doubled or
                    ' trailing "|", matches every domain because IndexOf("") is 0.
                    If sDomain.IndexOf(sSpamList(iUN)) >= 0 Then
                        bSpam = True
                        Exit For
                    End If
                Next iUN

                ' Spam lines are written to neither file. Blank lines are also dropped from both.
                If Not bSpam Then
                    If bFound Then
                        'write line to _sld file
                        swMatch.WriteLine(sExt)
                    Else
                        'write line to _other file
                        swNoMatch.WriteLine(sExt)
                    End If
                End If

            Else
                'found blank line!
            End If
            sExt = srSource.ReadLine
        Loop
        srSource.Close()
        swMatch.Close()
        swNoMatch.Close()
    End Sub

    Public Sub SplitLongResultsFileIntoAcademicAndOtherURLs(ByRef sSourceFile As String, ByRef sMatchFile As String, ByRef sNoMatchFile As String)
        'NEW 17/04/07 stage prep for ALA USEFUL SITE EXCLUSIONS
        'reads big file and creates SLD file of domain names which match those in uni list
        'and adds(as separate file) other domain names
        'list of publication domains in table-like array in this module
        'CHANGED 27/04/07 to exclude spam domains from either

        Dim srSource As System.IO.StreamReader
        Dim swMatch, swNoMatch As System.IO.StreamWriter
        Dim sExt, sDomain, sTLD, sSLD As String
        Dim iPub As Integer
        Dim sParts() As String
        Dim bFound, bSpam As Boolean
        Dim sSpamList() As String
        Dim sPublisherList() As String

        ' The two lists are joined with "|". If either is empty, the joined list holds an ""
        ' entry, which matches every domain.
        sPublisherList = (sgPublisherDomainParts & "|" & sgRepositoryDomainPartsMain).Split(New Char() {"|"c})
        sSpamList = sgSpamDomainsList.Split(New Char() {"|"c})

        'load files into arrays
        Try
            srSource = New System.IO.StreamReader(sSourceFile)
            swMatch = New System.IO.StreamWriter(sMatchFile)
            swNoMatch = New System.IO.StreamWriter(sNoMatchFile)
        Catch excError As Exception
            MsgBox("Error opening files!" & vbCrLf & excError.Message)
            If Not srSource Is Nothing Then srSource.Close()
            If Not swMatch Is Nothing Then swMatch.Close()
            Exit Sub
        End Try

        'for each line in .txt
        'sParts(0) is URL
        sExt = srSource.ReadLine
        Do Until sExt Is Nothing
            If sExt <> "" Then
                'calc current URL domain name and split into parts
                bFound = False
                sParts = Split(sExt, vbTab)
                sDomain = s_DomainNameOfURL(sParts(0), False, False).ToLower  'NEW 22/05/06 do not include subdomains
                'NEW 03/12/07 check if ac or edu if a little slow but no SLD list....
                sTLD = s_TLDofURL(sParts(0)).ToLower
                ' A TLD of "edu" or an SLD of "edu" or "ac" marks the line academic before any
                ' publisher or repository entry is checked.
                If sTLD = "edu" Then
                    bFound = True
                Else
                    sSLD = s_SLDPartofURL(sParts(0)).ToLower
                    If sSLD = "edu" Or sSLD = "ac" Then
                        bFound = True
                    Else
                        'for each publications record
                        For iPub = 0 To UBound(sPublisherList)
                            If sDomain.IndexOf(sPublisherList(iPub)) >= 0 Then
                                bFound = True
                                Exit For
                            End If
                        Next iPub
                    End If
                End If

                'check if is on spam domain list and if so, ignore it
                bSpam = False
                For iPub = 0 To UBound(sSpamList)
                    If sDomain.IndexOf(sSpamList(iPub)) >= 0 Then
                        bSpam = True
                        Exit For
                    End If
                Next iPub

                If Not bSpam Then
                    If bFound Then
                        'write line to _sld file
                        swMatch.WriteLine(sExt)
                    Else
                        'write line to _other file
                        swNoMatch.WriteLine(sExt)
                    End If
                End If

            Else
                'found blank line!
            End If
            sExt = srSource.ReadLine
        Loop
        srSource.Close()
        swMatch.Close()
        swNoMatch.Close()
    End Sub

    Public Sub FilterLongResultsFileByStringMatchOfURLs(ByRef sSourceFile As String, ByRef sMatchFile As String, ByRef sNoMatchFile As String, ByRef sPatterns() As String)
        'NEW 27/03/07
        'for each line in file, searches for string patterns in URL field and splits rows accordingly
        Dim srSource As System.IO.StreamReader
        Dim swMatch, swNoMatch As System.IO.StreamWriter
        Dim sExt As String
        Dim iPattern As Integer
        Dim sParts() As String
        Dim bFound As Boolean

        Dim iUBoundPatterns As Integer

        'load files 
        Try
            srSource = New System.IO.StreamReader(sSourceFile)
            swMatch = New System.IO.StreamWriter(sMatchFile)
            swNoMatch = New System.IO.StreamWriter(sNoMatchFile)
        Catch excError As Exception
            MsgBox("Error opening files!" & vbCrLf & excError.Message)
            If Not srSource Is Nothing Then srSource.Close()
            If Not swMatch Is Nothing Then swMatch.Close()
            Exit Sub
        End Try
        iUBoundPatterns = UBound(sPatterns)


        'for each line in .txt
        'sParts(0) is URL
        sExt = srSource.ReadLine
        Do Until sExt Is Nothing
            If sExt <> "" Then
                bFound = False
                sParts = Split(sExt, vbTab)
                'go thru each pattern looking for match (case sensitive)
                For iPattern = 0 To iUBoundPatterns
                    ' Empty patterns are skipped. Otherwise InStr would return 1 and every line
                    ' would match.
                    If sPatterns(iPattern) <> "" Then
                        ' This is case-sensitive under the default Option Compare Binary.
                        If InStr(sParts(0), sPatterns(iPattern)) > 0 Then
                            bFound = True
                            Exit For
                        End If
                    End If
                Next iPattern
                If bFound Then
                    swMatch.WriteLine(sExt)
                Else
                    swNoMatch.WriteLine(sExt)
                End If
            Else
                'found blank line!
            End If
            sExt = srSource.ReadLine
        Loop
        srSource.Close()
        swMatch.Close()
        swNoMatch.Close()
    End Sub

    'ENH 15/12/11 new pattern matching
    Public Sub SplitLinkStructureFileByURLTargetPattern(ByVal sLinkStructureFile As String, sPattern As String, sLinkStructureMatching As String, sLinkStructureNotMatching As String)
        'NEW 12/12/11
        'compares to-pages of each link structure set of links with pattern and splits accordingly
        Dim sLine As String
        Dim swTo As StreamWriter
        Dim srLinkStructure As StreamReader
        Dim swMatching As StreamWriter
        Dim swNotMatching As StreamWriter
        ' This holds up to 100000 link lines for one source page, at indexes 1 to 100000.
        Dim sSourceAndLinks(100000) As String
        Dim iPosn As Integer
        Dim iLine As Integer = 0
        Dim bFound As Boolean = False

        sPattern = LCase(sPattern)

        srLinkStructure = New StreamReader(sLinkStructureFile)
        swMatching = New StreamWriter(sLinkStructureMatching)
        swNotMatching = New StreamWriter(sLinkStructureNotMatching)

        sLine = srLinkStructure.ReadLine
        Do Until sLine Is Nothing
            If sLine <> "" Then
                ' Link lines start with a tab. Each group of link lines is closed by the non-tab
                ' source line that follows it, the layout
                ' DownloadSelectedURLsAndSaveLinksToLinkStructureFile writes.
                If sLine.IndexOf(vbTab) = 0 Then
                    'link line so add to array
                    iLine = iLine + 1
                    ' Both sides are lowercased, so matching ignores case. An empty pattern
                    ' matches any group that has at least one link.
                    If LCase(sLine).IndexOf(sPattern) >= 0 Then
                        bFound = True
                    End If
                    sSourceAndLinks(iLine) = sLine
                Else
                    'found a new source page. dump old one using bFound to decide which file to use
                    If bFound Then
                        ' One matching link is enough to send the whole group, links and source
                        ' line, to the matching file.
                        swTo = swMatching
                        bFound = False
                    Else
                        swTo = swNotMatching
                    End If
                    For iPosn = 1 To iLine
                        swTo.WriteLine(sSourceAndLinks(iPosn))
                    Next iPosn
                    ' The source line goes after its links, so the output keeps the input layout.
                    swTo.WriteLine(sLine)
                    iLine = 0
                End If

            End If
            sLine = srLinkStructure.ReadLine
        Loop
        ' Link lines after the last source line are never written to either file.
        srLinkStructure.Close()
        swMatching.Close()
        swNotMatching.Close()
    End Sub

    Public Sub SelectRandomURLsByDomainFromList(ByRef sURLList() As String, ByRef sTitle() As String, ByRef sSnippet() As String, ByRef iURLLessPtr() As Integer, ByRef iURLMorePtr() As Integer, ByVal iURLCount As Integer, ByVal iNumberToSelect As Integer, ByRef sHTMLStart As String, ByRef sOutputFileName As String, ByVal bIncludePageTitles As Boolean, ByVal bIncludeSnippets As Boolean)
        'NEW 01/08/06
        'for each domain in URL list randomly selects (without replacement) one URL
        'sorts random selection as list of combined indexes for which item in each domain group

        Dim sDomain(iURLCount) As String 'cant use resDomains as it has fewer than all links
        Dim iPtr(), iDomainFrom(), iDomainTo(), iDomainCount As Integer
        Dim sDomainList() As String
        Dim i, j, k, iSave, iThisDomainStart, iPrevDomainPtr, iDomainPtr, iSelected As Integer
        Dim swOutputFile As StreamWriter
        Dim iDomainSelectionList() As Integer

        'record domains of links
        For i = 1 To iURLCount
            sDomain(i) = s_DomainNameOfURL(sURLList(i), False, False)
        Next i

        'make and fill pointer array in domain order so we can analyse each domain 
        ReDim iPtr(iURLCount)
        For i = 1 To iURLCount
            iPtr(i) = i
        Next i
        ' After sorting, iPtr lists URL indexes in domain order, so each domain's URLs form one
        ' run of positions.
        QuickSortStringsViaIndex(sDomain, iPtr, 1, iURLCount)


        'analyse domain pointer array and get identifiers/list of domains
        ReDim sDomainList(iURLCount)
        ReDim iDomainFrom(iURLCount)
        ReDim iDomainTo(iURLCount)
        iDomainCount = 1
        ' At least one URL is required, since iPtr(1) is read unguarded.
        iThisDomainStart = iPtr(1)
        sDomainList(iDomainCount) = sDomain(iThisDomainStart)
        iDomainFrom(iDomainCount) = 1
        iPrevDomainPtr = iThisDomainStart
        ' Runs are recorded as positions in iPtr: sorted domains a, a, b give domain 1 from 1 to 2
        ' and domain 2 from 3 to 3.
        For i = 2 To iURLCount
            iDomainPtr = iPtr(i)
            If sDomain(iDomainPtr) <> sDomain(iPrevDomainPtr) Then  'if not then new domain
                'set end of last domain
                iDomainTo(iDomainCount) = (i - 1)
                'set start of next domain
                iDomainCount += 1
                sDomainList(iDomainCount) = sDomain(iDomainPtr)
                iDomainFrom(iDomainCount) = i
                iPrevDomainPtr = iDomainPtr
            End If
            'domain must be same so just go to next part of loop
        Next i
        iDomainTo(iDomainCount) = iURLCount

        ' At most one URL per domain is picked, so more picks than domains are cut down.
        If iNumberToSelect > iDomainCount Then iNumberToSelect = iDomainCount


        'open file
        swOutputFile = New StreamWriter(sOutputFileName)
        ' sHTMLStart is written raw and must already be valid HTML up to <body>.
        swOutputFile.WriteLine(sHTMLStart)
        swOutputFile.WriteLine("<table  border=""1"" cellpadding=""1"" cellspacing=""0"" >")
        swOutputFile.WriteLine("<tr bgcolor=""#D8D4D2""><th>No.</th><th>Domain</th><th>URL</th></tr>")

        'ENH 02/04/10 random non-rep selection
        Randomize()
        ' Entries 1 to iNumberToSelect of this list choose which domains appear.
        Call MakeRandomOrderedListOfNumbers(iDomainSelectionList, iDomainCount)

        'for each domain selection list entry, take next (random) domain to select
        For iSelected = 1 To iNumberToSelect
            iDomainPtr = iDomainSelectionList(iSelected)
            j = iDomainTo(iDomainPtr) - iDomainFrom(iDomainPtr) + 1
            ' Rnd is below 1, so Int(Rnd() * j) is 0 to j - 1: for a run of 3 the offset is 0, 1
            ' or 2.
            If j = 1 Then
                'only one so select it
                i = iDomainFrom(iDomainPtr)
            Else
                'select at random from sequence
                i = iDomainFrom(iDomainPtr) + Int(Rnd() * j)
            End If
            swOutputFile.Write("<tr>" & _
                               "<td>" & iSelected.ToString & "</td>" & _
                               "<td>" & System.Net.WebUtility.HtmlEncode(sDomainList(iDomainPtr)) & "</td>" & _
                               "<td><a href=""" & System.Net.WebUtility.HtmlEncode(sURLList(iPtr(i))) & """>" & System.Net.WebUtility.HtmlEncode(sURLList(iPtr(i))) & "</a>")
            ' Domain and URL are HTML-encoded above. Titles and snippets go through
            ' s_CleanTextToGoInHTMLQuotes instead.
            If bIncludePageTitles Then swOutputFile.Write(" <b>" & s_CleanTextToGoInHTMLQuotes(sTitle(iPtr(i))) & "</b>")
            If bIncludeSnippets Then swOutputFile.Write(" " & s_CleanTextToGoInHTMLQuotes(sSnippet(iPtr(i))))
            swOutputFile.WriteLine("</td></tr>")
        Next iSelected

        swOutputFile.WriteLine("</table>" & sgBingBottomPageDisclaimer & "</body></html>")
        swOutputFile.Close()
    End Sub

    Public Sub SelectRandomURLsFromList(ByRef sURLList() As String, ByRef iURLCount As Integer, ByRef bOneURLPerDomain As Boolean, ByRef iMaxToSelect As Integer, ByRef bSelected() As Boolean)
        'NEW 03/10/14
        'takes list of URLs either one per link result record, or combined and randomly selects one AND returns in bSelected the location of those selected
        'CHANGED 07/10/14 to include random selection of all if iMaxToSelect > number in list (so can use this DLL function for all solutions
        Dim sDomain() As String
        Dim iPtr(), iDomainFrom(), iDomainTo(), iDomainCount As Integer
        Dim sDomainList() As String
        Dim i, j, k, iSave, iThisDomainStart, iPrevDomainPtr, iDomainPtr, iSelected As Integer
        Dim iDomainSelectionList() As Integer

        ' With no URLs, bSelected is left as the caller passed it.
        If iURLCount < 1 Then Exit Sub


        ' bSelected starts all False and is indexed 1 to iURLCount by the URL's position in
        ' sURLList.
        ReDim bSelected(iURLCount)

        If bOneURLPerDomain Then
            'record domains of links
            ReDim sDomain(iURLCount)
            For i = 1 To iURLCount
                sDomain(i) = s_DomainNameOfURL(sURLList(i), False, False)
            Next i

            'make and fill pointer array in domain order so we can analyse each domain 
            ReDim iPtr(iURLCount)
            For i = 1 To iURLCount
                iPtr(i) = i
            Next i
            QuickSortStringsViaIndex(sDomain, iPtr, 1, iURLCount)


            'analyse domain pointer array and get identifiers/list of domains
            ReDim sDomainList(iURLCount)
            ReDim iDomainFrom(iURLCount)
            ReDim iDomainTo(iURLCount)
            iDomainCount = 1
            iThisDomainStart = iPtr(1)
            sDomainList(iDomainCount) = sDomain(iThisDomainStart)
            iDomainFrom(iDomainCount) = 1
            iPrevDomainPtr = iThisDomainStart
            For i = 2 To iURLCount
                iDomainPtr = iPtr(i)
                If sDomain(iDomainPtr) <> sDomain(iPrevDomainPtr) Then  'if not then new domain
                    'set end of last domain
                    iDomainTo(iDomainCount) = (i - 1)
                    'set start of next domain
                    iDomainCount += 1
                    sDomainList(iDomainCount) = sDomain(iDomainPtr)
                    iDomainFrom(iDomainCount) = i
                    iPrevDomainPtr = iDomainPtr
                End If
                'domain must be same so just go to next part of loop
            Next i
            iDomainTo(iDomainCount) = iURLCount

            ' iMaxToSelect is ByRef, so the caller sees it changed to the domain count when it was
            ' out of range. Below 1 means one URL from every domain.
            If iMaxToSelect > iDomainCount OrElse iMaxToSelect < 1 Then iMaxToSelect = iDomainCount

            'random non-rep selection
            Randomize()
            MakeRandomOrderedListOfNumbers(iDomainSelectionList, iDomainCount)

            'for each domain selection list entry, take next (random) domain to select
            For iSelected = 1 To iMaxToSelect
                iDomainPtr = iDomainSelectionList(iSelected)
                j = iDomainTo(iDomainPtr) - iDomainFrom(iDomainPtr) + 1
                If j = 1 Then
                    'only one so select it
                    i = iDomainFrom(iDomainPtr)
                Else
                    'select at random from sequence
                    i = iDomainFrom(iDomainPtr) + Int(Rnd() * j)
                End If
                ' iPtr maps the sorted position back to the original URL index.
                bSelected(iPtr(i)) = True
            Next iSelected


        Else
            ' Below 1 or above the list size selects every URL without randomising, and
            ' iMaxToSelect is left unchanged.
            If iMaxToSelect > iURLCount OrElse iMaxToSelect < 1 Then
                'all so select them all
                For iSelected = 1 To iURLCount
                    bSelected(iSelected) = True
                Next iSelected
            Else
                'random non-rep selection
                Randomize()
                MakeRandomOrderedListOfNumbers(iDomainSelectionList, iURLCount)
                For iSelected = 1 To iMaxToSelect
                    bSelected(iDomainSelectionList(iSelected)) = True
                Next iSelected
            End If
        End If
    End Sub

    Public Sub SelectRandomURLsFromFileByDomain(ByRef sInputFileName As String, ByVal iNumberToSelect As Integer, ByVal iSearchType As Integer, ByRef sOutputFileName As String, ByVal bIncludePageTitles As Boolean, ByVal bIncludeSnippet As Boolean)
        'NEW 01/08/06
        'parses LongResults file and calls selectrandomURLsbydomainfromlist
        Dim sURLList(), sTitle(), sSnippet() As String
        Dim iLess(), iMore(), iPtr() As Integer
        Dim iCount, iIndex, iPrevDomainPtr, iDomainPtr, iThisDomainStart, iDomainCount, iDupeCount, iMergeCount As Integer
        Dim sHTMLStart As String
        Dim i As Integer

        ExtractURLsFromLongResultsFileForNextIndividualSearch(sInputFileName, iSearchType, sURLList, sTitle, sSnippet, iLess, iMore, iCount, iIndex, "Dummy", bIncludePageTitles, bIncludeSnippet)
        ' With zero URLs, no output file is created.
        If iCount = 0 Then
            MsgBox("Sorry, no URLs found.")
        Else

            'then call the sort out bit
            sHTMLStart = sgStandardHTMLStartUpToTitleLine & "   <title>Random results from " & System.Net.WebUtility.HtmlEncode(sInputFileName) & "</title>" & vbCrLf & _
                         "   <meta name=""robots"" content=""index"">" & vbCrLf & _
                         "</head>" & vbCrLf & _
                         "<body>" & vbCrLf & _
                         "<h1>" & iNumberToSelect.ToString & " Random Domains/URLs</h1>" & vbCrLf & _
                         "<p>A selection of " & iNumberToSelect.ToString & " domains at random (without replacement) from the list of domains of the URLs in " & _
                         "<pre>" & System.Net.WebUtility.HtmlEncode(sInputFileName) & "</pre>" & _
                         " For each randomly selected domain, an URL associated with the domain is also randomly selected.</p>" & vbCrLf


            ' The heading above shows the requested iNumberToSelect, while the number of rows is
            ' capped at the domain count.
            SelectRandomURLsByDomainFromList(sURLList, sTitle, sSnippet, iLess, iMore, iCount, iNumberToSelect, sHTMLStart, sOutputFileName, bIncludePageTitles, bIncludeSnippet)

            'read the rest of the file as one search, which closes it (type 2 closed it already)
            If iSearchType <> 2 Then
                Call ExtractURLsFromLongResultsFileForNextIndividualSearch(sInputFileName, 2, sURLList, sTitle, sSnippet, iLess, iMore, iCount, iIndex, "Dummy", False, False)
            End If
        End If

    End Sub

    Public Sub DownloadSelectedURLsAndSaveLinksToLinkStructureFile(ByRef sURLList() As String, ByRef iIndex() As Integer, ByRef iURLCount As Integer, ByRef bSelected() As Boolean, ByRef sTargetLinkStructureFile As String, ByRef fClassicInterfaceForm As Search)
        'NEW 03/10/14
        'one at a time (to avoid overload?) downloads seledtewd from list MAP GET LINKS AND SAVES TO LINK STRUCTURE FILE


        'PROGRESS BAR
        Dim i, iIndexNo, iLink As Integer
        Dim e As Exception
        Dim sSearchTitle As String
        Dim swLinkStructureFile As StreamWriter
        Dim bProgessBarState As Boolean

        'open link structure file
        Try
            ' False overwrites any existing link structure file.
            swLinkStructureFile = New StreamWriter(sTargetLinkStructureFile, False)
        Catch e
            MsgBox("Error! Can't open file to save links in " & sTargetLinkStructureFile, , "DownloadSelectedURLsAndSaveLinksToLinkStructureFile")
            Exit Sub
        End Try

        'progressbar maximum = # of pages to process (equal to number of rows in combo list at the end of the stage 1 analysis)
        fClassicInterfaceForm.progSearchProgressBar.Maximum = iURLCount
        ' The bar's visibility is saved so it can be restored at the end. Maximum is iURLCount, so
        ' Value = i stays in range.
        bProgessBarState = fClassicInterfaceForm.progSearchProgressBar.Visible
        fClassicInterfaceForm.progSearchProgressBar.Visible = True

        'for each row in list
        For i = 1 To iURLCount
            'go thru each row processing each page by number using an array for index no
            iIndexNo = iIndex(i)
            'find the entity in search list by getting an index from the iIndex array
            If bSelected(iIndexNo) Then
                'get details from search list including for displaying on Search Form
                sSearchTitle = sURLList(iIndexNo)

                'set line for searches to do when processing URLs: Search list # total & search title, enhancement = with # of URLs found so far
                If sSearchTitle.IndexOf("://") < 1 Then
                    sSearchTitle = s_GetFullURL(sSearchTitle)
                End If


                fClassicInterfaceForm.Text = i.ToString & "/" & iURLCount.ToString & " " & sSearchTitle
                'progressbar value = no of rows processed so far (which by definition is the row we are currently processing)
                fClassicInterfaceForm.progSearchProgressBar.Value = i

                ' This lets the form repaint its title and progress bar between blocking
                ' downloads.
                Application.DoEvents()   'CHANGED 10/12/04

                'code for download and processing goes here 
                Call Download(sSearchTitle)

                'parse HTML
                'parse links in HTML into link array
                Call ListLinks(httpClass.sgHTML, sSearchTitle)

                'save the links to the link structure file
                For iLink = 1 To WebDownload.LinkCount
                    swLinkStructureFile.WriteLine(vbTab & s_PartialURL(WebDownload.sgLink(iLink)))
                Next iLink
                swLinkStructureFile.WriteLine(s_PartialURL(sSearchTitle) & vbTab & "1")

            End If
        Next i
        swLinkStructureFile.Close()
        fClassicInterfaceForm.progSearchProgressBar.Visible = bProgessBarState
    End Sub

End Module
