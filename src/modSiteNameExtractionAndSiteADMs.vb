' Parses host names and URLs into domains, sites, second-level endings (SLDs) and top-level
' endings (TLDs) using a fixed table of country endings, and uses those parsers to rewrite
' tab-separated link structure files and to build frequency summaries. In a link structure file
' each link line is a tab followed by the target, and each block of links is closed by its source
' page line, written as the page, a tab and 1; every reader and writer here keeps that links-first
' order. The larger routines read such files in two or more passes: the first numbers pages or
' sites and stores keys through the Trie helpers (a string array, less and more pointer arrays and
' a running count), and later passes reuse those positions as indices. Many routines open VB file
' numbers 1, 2 and 3 themselves and close them before returning, so they must not be called while
' a caller holds those numbers open. Other helpers cut paths and URLs, build search strings and
' match URL lists against directory categories.
Option Strict Off
Option Explicit On

Module modSiteNameExtractionAndSiteADMs

    ''' <summary>
    ''' Indices into the four-slot heading arrays that LoadFrequencyFile fills and
    ''' MakeComparativeFrequencySummaryFile reads: slot 0 holds the label column heading, slot 1 the
    ''' count heading and slot 3 the weight heading, which stays empty for two-column files; slot 2
    ''' is never written.
    ''' </summary>
    Private Const TLD_NAME As Short = 0
    Private Const COUNT_NAME As Short = 1
    Private Const WEIGHT_NAME As Short = 3

    Public Const vbLinkUnknown As Short = 0
    Public Const vbWithHashEmptyUnrecognised As Short = 1
    Public Const vbCreateNew As Short = 0
    Public Const vbDontCreateNew As Short = 1

    ''' <summary>
    ''' Finds up to three dots scanning from the right, then decides from the final label how many
    ''' labels make up the site. Endings that fall to Case Else keep two labels; the country endings
    ''' in the first group keep three; at and be keep three only for ac.at and ac.be, and br, mx and
    ''' pk keep three only when the label before is com, gov or org. With fewer than two dots the
    ''' name is already a site and is returned whole, so example.com stays example.com.
    ''' </summary>
    Public Function s_GetSiteNameFromDomainName(ByRef sDomainName As String, Optional ByVal bUseFullDomainNamesForSites As Boolean = False) As String
        'Amended 1 August 2013 for mx and be
        'Amended 16 February 2014 to account for PK otherwise parsing e.g. SITE1USER.PK produces SITE1USER instead of SITE1
        'Amended 21 May 2014 to include ge (Georgia, but the sovereign nation not the state)
        '**********************************************************************************************************************************
        'sDomainName is a full domain name without http:// e.g. www.bbc.co.uk
        'With bUseFullDomainNamesForSites = True the full domain name is used as the site name
        '**********************************************************************************************************************************

        Dim Dot As Integer
        Dim Character As Integer, Length As Integer
        Dim SeperatorLocations(3) As Integer
        Dim sSubstring As String

        If bUseFullDomainNamesForSites Then
            s_GetSiteNameFromDomainName = sDomainName
        Else
            Length = Len(sDomainName)
            For Character = Length To 1 Step -1
                If Mid(sDomainName, Character, 1) = "." Then
                    Dot = Dot + 1

                    SeperatorLocations(Dot) = Character

                    If Dot = 3 Then Exit For
                End If
            Next

            ' At least two dots are needed before any rule applies. Only the final label is
            ' lowercased for the table; the later ac.at, ac.be and com./gov./org. tests compare
            ' the text exactly as it was passed in.
            If Dot > 1 Then
                sSubstring = LCase(Mid(sDomainName, SeperatorLocations(1) + 1))

                ' Each ending jumps to one of the labelled blocks below, and every block ends with
                ' Exit Function, so control never runs from one label into the next.
                Select Case sSubstring
                    Case "uk" : GoTo L0
                    Case "au" : GoTo L0
                    Case "sg" : GoTo L0
                    Case "nz" : GoTo L0
                    Case "us" : GoTo L0
                    Case "tw" : GoTo L0
                    Case "cn" : GoTo L0
                    Case "ph" : GoTo L0
                    Case "jp" : GoTo L0
                    Case "za" : GoTo L0
                    Case "kr" : GoTo L0
                    Case "vn" : GoTo L0
                    Case "cr" : GoTo L0
                    Case "zw" : GoTo L0
                    Case "ge" : GoTo L0
                    Case "my" : GoTo L0
                    Case "ar" : GoTo L0
                    Case "il" : GoTo L0
                    Case "at" : GoTo L1
                    Case "br" : GoTo L2
                    Case "mx" : GoTo L2
                    Case "pk" : GoTo L2
                    Case "be" : GoTo L3
                    Case Else : GoTo L4
                End Select

L0:             If Dot >= 3 Then
                    s_GetSiteNameFromDomainName = Mid(sDomainName, SeperatorLocations(3) + 1)
                Else
                    s_GetSiteNameFromDomainName = sDomainName
                End If
                Exit Function

L1:             If Dot >= 2 Then
                    If Mid(sDomainName, SeperatorLocations(2) + 1) = "ac.at" Then
                        If Dot >= 3 Then
                            s_GetSiteNameFromDomainName = Mid(sDomainName, SeperatorLocations(3) + 1)
                        Else
                            s_GetSiteNameFromDomainName = sDomainName
                        End If
                    Else
                        s_GetSiteNameFromDomainName = Mid(sDomainName, SeperatorLocations(2) + 1)
                    End If
                Else
                    s_GetSiteNameFromDomainName = sDomainName
                End If
                Exit Function

L2:             If Dot >= 2 Then
                    sSubstring = Mid(sDomainName, SeperatorLocations(2) + 1, 4)
                    If sSubstring = "com." Or sSubstring = "gov." Or sSubstring = "org." Then
                        If Dot >= 3 Then
                            s_GetSiteNameFromDomainName = Mid(sDomainName, SeperatorLocations(3) + 1)
                        Else
                            s_GetSiteNameFromDomainName = sDomainName
                        End If
                    Else
                        s_GetSiteNameFromDomainName = Mid(sDomainName, SeperatorLocations(2) + 1)
                    End If
                Else
                    s_GetSiteNameFromDomainName = sDomainName
                End If
                Exit Function

' Same rule as the at block, applied to the exact ending ac.be.
L3:             If Dot >= 2 Then
                    If Mid(sDomainName, SeperatorLocations(2) + 1) = "ac.be" Then
                        If Dot >= 3 Then
                            s_GetSiteNameFromDomainName = Mid(sDomainName, SeperatorLocations(3) + 1)
                        Else
                            s_GetSiteNameFromDomainName = sDomainName
                        End If
                    Else
                        s_GetSiteNameFromDomainName = Mid(sDomainName, SeperatorLocations(2) + 1)
                    End If
                Else
                    s_GetSiteNameFromDomainName = sDomainName
                End If
                Exit Function

L4:             s_GetSiteNameFromDomainName = Mid(sDomainName, SeperatorLocations(2) + 1)
                Exit Function
            Else
                s_GetSiteNameFromDomainName = sDomainName
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the registry-level ending of a host: for the country endings in the first group, and
    ''' for ac.at, ac.be, com.br, org.mx and the like, it is the last two labels (co.uk); for
    ''' everything else only the final label (com). A name whose last character is a digit gives 0,
    ''' so numeric addresses are grouped under one value instead of being split into labels.
    ''' </summary>
    Public Function s_GetSLDFromDomainName(ByRef sDomainName As String) As String
        Dim Dot As Integer
        Dim Character As Integer, Length As Integer
        Dim SeperatorLocations(2) As Integer
        Dim sSubstring, sLastCharacter As String

        ' This check runs before any dot is counted, so a dotted numeric address never reaches the
        ' ending table; an empty name skips it and falls through to return itself.
        If Len(sDomainName) > 0 Then
            sLastCharacter = Right(sDomainName, 1)
            If sLastCharacter >= "0" And sLastCharacter <= "9" Then
                s_GetSLDFromDomainName = "0"
                Exit Function
            End If
        End If

        Length = Len(sDomainName)
        For Character = Length To 1 Step -1
            If Mid(sDomainName, Character, 1) = "." Then
                Dot = Dot + 1

                SeperatorLocations(Dot) = Character

                If Dot = 2 Then Exit For
            End If
        Next

        If Dot >= 1 Then
            sSubstring = LCase(Mid(sDomainName, SeperatorLocations(1) + 1))

            Select Case sSubstring
                Case "uk" : GoTo L0
                Case "au" : GoTo L0
                Case "sg" : GoTo L0
                Case "nz" : GoTo L0
                Case "us" : GoTo L0
                Case "tw" : GoTo L0
                Case "cn" : GoTo L0
                Case "ph" : GoTo L0
                Case "jp" : GoTo L0
                Case "za" : GoTo L0
                Case "kr" : GoTo L0
                Case "vn" : GoTo L0
                Case "cr" : GoTo L0
                Case "zw" : GoTo L0
                Case "ge" : GoTo L0
                Case "my" : GoTo L0
                Case "ar" : GoTo L0
                Case "il" : GoTo L0
                Case "at" : GoTo L1
                Case "br" : GoTo L2
                Case "mx" : GoTo L2
                Case "be" : GoTo L3
                Case Else : GoTo L4
            End Select

L0:         If Dot >= 2 Then
                s_GetSLDFromDomainName = Mid(sDomainName, SeperatorLocations(2) + 1)
            Else
                s_GetSLDFromDomainName = sDomainName
            End If
            Exit Function

' The exact ending ac.at is returned as it stands; any other name in at, even with one dot, gives
' just at.
L1:         If Dot >= 2 Then
                If Mid(sDomainName, SeperatorLocations(2) + 1) = "ac.at" Then
                    s_GetSLDFromDomainName = Mid(sDomainName, SeperatorLocations(2) + 1)
                Else
                    s_GetSLDFromDomainName = Mid(sDomainName, SeperatorLocations(1) + 1)
                End If
            Else
                s_GetSLDFromDomainName = Mid(sDomainName, SeperatorLocations(1) + 1)
            End If
            Exit Function

L2:         If Dot >= 2 Then
                sSubstring = Mid(sDomainName, SeperatorLocations(2) + 1, 4)
                If sSubstring = "com." Or sSubstring = "org." Or sSubstring = "gov." Then
                    s_GetSLDFromDomainName = Mid(sDomainName, SeperatorLocations(2) + 1)
                Else
                    s_GetSLDFromDomainName = Mid(sDomainName, SeperatorLocations(1) + 1)
                End If
            Else
                s_GetSLDFromDomainName = sDomainName
            End If
            Exit Function

L3:         If Dot >= 2 Then
                If Mid(sDomainName, SeperatorLocations(2) + 1) = "ac.be" Then
                    s_GetSLDFromDomainName = Mid(sDomainName, SeperatorLocations(2) + 1)
                Else
                    s_GetSLDFromDomainName = Mid(sDomainName, SeperatorLocations(1) + 1)
                End If
            Else
                s_GetSLDFromDomainName = Mid(sDomainName, SeperatorLocations(1) + 1)
            End If
            Exit Function

L4:         s_GetSLDFromDomainName = Mid(sDomainName, SeperatorLocations(1) + 1)
            Exit Function
        Else
            ' With no dot at all, such as localhost, the name itself is the result.
            s_GetSLDFromDomainName = sDomainName
        End If

    End Function

    ''' <summary>
    ''' Takes the ending from s_GetSLDFromDomainName and returns the label before its last dot. A
    ''' one-label ending such as com, or the 0 returned for numeric hosts, contains no dot and gives
    ''' an empty string.
    ''' </summary>
    Public Function s_SLDPartofURL(ByRef sURL As String) As String
        'Given a full URL this gets the first part of its second level domain.
        'For example, http://www.bbc.co.uk/wales/mid would return co

        Dim sDomainName, sSLD As String
        Dim sDomainNameParts() As String

        sDomainName = s_DomainNameOfURL(sURL)
        sSLD = s_GetSLDFromDomainName(sDomainName)

        If sSLD Is Nothing Then
            s_SLDPartofURL = ""
        ElseIf sSLD.IndexOf(".") < 0 Then
            s_SLDPartofURL = ""
        Else
            sDomainNameParts = sSLD.Split(CChar("."))
            ' For co.uk the split gives co and uk, and UBound minus 1 picks co; for com.br it
            ' picks com.
            s_SLDPartofURL = sDomainNameParts(UBound(sDomainNameParts) - 1)
        End If
    End Function
    Public Function s_STLDofURL(ByRef sURL As String) As String
        'Given a full URL this gets just the second level part of the Domain name.
        'For example, http://www.bbc.co.uk/wales/mid would return co.uk

        Dim sDomainName As String

        ' s_DomainNameOfURL first removes the protocol, path, user part and port, so the ending
        ' rules only ever see the host.
        sDomainName = s_DomainNameOfURL(sURL)
        s_STLDofURL = s_GetSLDFromDomainName(sDomainName)

    End Function
    Public Function s_TLDofURL(ByRef sURL As String) As String
        'Given a full URL this gets just the final part of the Domain name.
        'For example, http://www.bbc.co.uk/wales/mid would return uk

        Dim sDomainName As String

        sDomainName = s_DomainNameOfURL(sURL)
        s_TLDofURL = s_GetTLDFromDomainName(sDomainName)

    End Function
    ''' <summary>
    ''' The optional flag of s_GetSiteNameFromDomainName is left False, so the site rules apply
    ''' rather than returning the full host.
    ''' </summary>
    Public Function s_SiteofURL(ByRef sURL As String) As String
        'Given a full URL this returns just the Site name.
        'For example, http://www.bbc.co.uk/wales/mid would return bbc.co.uk

        Dim sDomainName As String

        sDomainName = s_DomainNameOfURL(sURL)
        s_SiteofURL = s_GetSiteNameFromDomainName(sDomainName)

    End Function

    Public Function s_GetTLDFromDomainName(ByRef sDomainName As String) As String
        Dim Character As Integer, Length As Integer
        Dim SeperatorLocations(2) As Integer
        Dim sLastCharacter As String

        If Len(sDomainName) > 0 Then
            sLastCharacter = Right(sDomainName, 1)
            If sLastCharacter >= "0" And sLastCharacter <= "9" Then
                s_GetTLDFromDomainName = "0"
                Exit Function
            End If
        End If


        Length = Len(sDomainName)
        For Character = Length To 1 Step -1
            If Mid(sDomainName, Character, 1) = "." Then
                s_GetTLDFromDomainName = Mid(sDomainName, Character + 1)
                Exit Function
            End If
        Next
        s_GetTLDFromDomainName = sDomainName 'No full stops found so just return whole domain
    End Function

    ''' <summary>
    ''' Scans back to the nearest of . / \ ? : ; and returns what follows, so the result is an
    ''' extension only when a dot is nearest: dir/file.pdf gives pdf, but dir/file gives file and
    ''' page?id=3 gives id=3. An empty result, from a name with none of these characters or one
    ''' ending in one of them, becomes unknown.
    ''' </summary>
    Public Function s_FileNameExtension(ByRef sFileName As String) As String
        Dim Character As Integer
        Dim Length As Integer
        Dim sChar As String

        s_FileNameExtension = ""
        Length = Len(sFileName)
        For Character = Length To 1 Step -1
            sChar = Mid(sFileName, Character, 1)
            If sChar = "." Or sChar = "/" Or sChar = "\" Or sChar = "?" Or sChar = ":" Or sChar = ";" Then
                s_FileNameExtension = Mid(sFileName, Character + 1)
                Exit For
            End If
        Next

        If s_FileNameExtension = "" Then s_FileNameExtension = "unknown"
    End Function

    ''' <summary>
    ''' Turns a page-level link structure file into a site-level one. The first pass maps each page
    ''' line to its site, stores every site once and chains all pages of a site into one list; the
    ''' second pass collects each page's links as site names, dropping empty ones and those equal to
    ''' the page's own site; the output then writes, site by site, the kept links of all its pages
    ''' followed by one site line. Repeated target sites are kept, so a site linked from several
    ''' pages appears several times.
    ''' </summary>
    Public Sub LoadAndSaveLinkStructureFileExcludingSiteSelfLinksSiteADM(ByRef sSourceFileNameAndPath As String, ByRef sTargetFileNameAndPath As String)
        'A Site-Site ADM does not record self links i.e. links from a site to itself.
        Dim Line As String
        Dim iTabLoc As Integer, iSavedPageCount As Integer, iPageNo As Integer, iLinkNo As Integer, iFileSourceLinkCount As Integer
        Dim iDimension As Integer = 10000
        ' Page-indexed arrays and site-indexed arrays share iDimension and grow together by
        ' doubling; a site index can never pass the page count, so growing on page count covers
        ' both.
        Dim iPageLinkPtr(iDimension) As Integer
        Dim sSourcePage(iDimension) As String
        Dim iLinkLessPtr(iDimension) As Integer, iLinkMorePtr(iDimension) As Integer, iLinkNoMorePtr(iDimension) As Integer
        Dim iLink() As Integer, iLinkEnd() As Integer
        Dim iListPtr As Integer, iPreviousSiteCount As Integer, iPosition As Integer, iSiteCount As Integer
        Dim iSourcePageNoLastPtr(iDimension) As Integer, iSourcePageNo As Integer
        Dim sPageSite As String
        Dim sFilePage() As String

        'Read the link structure file and count the unique sites.
        '========================================================
        FileOpen(1, sSourceFileNameAndPath, OpenMode.Input)
        Do Until EOF(1)
            Line = LineInput(1)
            If Len(Line) > 0 Then
                iTabLoc = InStr(Line, vbTab)
                If iTabLoc <> 1 Then
                    ' Only lines containing a tab followed by 1 are counted as page lines; the
                    ' second pass applies the same test, so both passes number the same pages.
                    ' Link lines start with a tab and are skipped here.
                    If InStr(Line, vbTab & "1") > 0 Then 'This line is a source page
                        iSourcePageNo = iSourcePageNo + 1
                        If iSourcePageNo > iDimension Then
                            iDimension = iDimension * 2
                            ReDim Preserve iPageLinkPtr(iDimension)
                            ReDim Preserve sSourcePage(iDimension)
                            ReDim Preserve iLinkLessPtr(iDimension)
                            ReDim Preserve iLinkMorePtr(iDimension)
                            ReDim Preserve iLinkNoMorePtr(iDimension)
                            ReDim Preserve iSourcePageNoLastPtr(iDimension)
                        End If
                        ' The page URL is cut to its host by s_FullDomain, then reduced to its
                        ' site and lowercased, so differently cased URLs fall under one site.
                        sPageSite = LCase(s_GetSiteNameFromDomainName(s_FullDomain(Left(Line, iTabLoc - 1))))
                        ' The count is saved because the code takes an unchanged count after the
                        ' trie call to mean the site was already stored, and a raised count to
                        ' mean a new site placed at index iSiteCount.
                        iPreviousSiteCount = iSiteCount
                        iPosition = Trie.i_GetTriePositionForString(sPageSite, sSourcePage, iLinkLessPtr, iLinkMorePtr, iSiteCount, False)
                        If iPreviousSiteCount = iSiteCount Then
                            ' For a known site, UpdatePtrList links this page into that site's
                            ' chain in iLinkNoMorePtr, using the head kept in
                            ' iSourcePageNoLastPtr; for a new site the chain starts with this page
                            ' alone.
                            UpdatePtrList(iLinkNoMorePtr, iSourcePageNoLastPtr(iPosition), iSourcePageNo)
                        Else
                            iSourcePageNoLastPtr(iSiteCount) = iSourcePageNo
                        End If
                        ' Each page remembers its site so the second pass can recognise links that
                        ' point back into the same site.
                        iPageLinkPtr(iSourcePageNo) = iPosition
                    End If
                End If
            End If
        Loop
        FileClose(1)

        ' One start and one end per page; the kept link sites go into sFilePage, which starts at
        ' 50000 entries and doubles when full.
        ReDim iLink(iSourcePageNo)
        ReDim iLinkEnd(iSourcePageNo)
        'Load the links of the Link Structure File back in. Remove all self links.
        '=========================================================================
        ReDim sFilePage(50000) 'Each page may have up to say 50 links
        iDimension = 50000

        ' Links come before their page line, so while iListPtr is k every link read belongs to
        ' page k; page 1's range therefore starts at link 1.
        iListPtr = 1
        iLink(1) = 1
        FileOpen(1, sSourceFileNameAndPath, OpenMode.Input)
        Do Until EOF(1)
            Line = LineInput(1)
            If Len(Line) > 0 Then
                iTabLoc = InStr(Line, vbTab)
                If iTabLoc <> 1 Then
                    If InStr(Line, vbTab & "1") > 0 Then
                        'Start a new link list
                        iLinkEnd(iListPtr) = iFileSourceLinkCount
                        ' The range just closed ends at the last kept link; a page with no kept
                        ' links gets an end one below its start, so the output loop writes nothing
                        ' for it. The guard on the next line stops a write past the last page when
                        ' the final page line is read.
                        iListPtr = iListPtr + 1
                        If iListPtr <= iSourcePageNo Then iLink(iListPtr) = iFileSourceLinkCount + 1
                    End If
                ElseIf iTabLoc = 1 Then 'This is a link.
                    ' Links are reduced to sites exactly as page lines are, so the self-link test
                    ' is plain string equality with the page's site. Links whose host yields an
                    ' empty site are dropped.
                    sPageSite = LCase(s_GetSiteNameFromDomainName(s_FullDomain(Mid(Line, 2))))
                    If sPageSite <> "" And sPageSite <> sSourcePage(iPageLinkPtr(iListPtr)) Then
                        iFileSourceLinkCount = iFileSourceLinkCount + 1
                        If iFileSourceLinkCount > iDimension Then
                            iDimension = iDimension * 2
                            ReDim Preserve sFilePage(iDimension)
                        End If
                        sFilePage(iFileSourceLinkCount) = sPageSite
                    End If
                End If
            End If
        Loop
        FileClose(1)

        ' After the last page line iListPtr should be one past the page count; otherwise the two
        ' passes numbered pages differently, a message box appears, and the output is still
        ' written.
        If iListPtr <> iSourcePageNo + 1 Then MsgBox("LoadAndSaveLinkStructureFileExcludingSiteSelfLinksSiteADM|PageCount Error!")

        FileOpen(2, sTargetFileNameAndPath, OpenMode.Output)

        ' Sites are written in the order they were first stored. For each, the chain is walked
        ' from iSourcePageNoLastPtr until it reaches 0, writing every kept link of every page of
        ' that site, then one site line ending in a tab and 1, which keeps the links-first layout.
        For iSavedPageCount = 1 To iSiteCount
            iPageNo = iSourcePageNoLastPtr(iSavedPageCount)
            Do
                For iLinkNo = iLink(iPageNo) To iLinkEnd(iPageNo)
                    PrintLine(2, vbTab & sFilePage(iLinkNo))
                Next iLinkNo
                iPageNo = iLinkNoMorePtr(iPageNo)
            Loop Until iPageNo = 0
            PrintLine(2, sSourcePage(iSavedPageCount) & vbTab & "1")
        Next iSavedPageCount
        FileClose(2)

    End Sub
    ''' <summary>
    ''' Copies a link structure file line by line, dropping link lines that contain any listed
    ''' domain and link lines repeated within one page's block. Page lines are always copied.
    ''' Repeats are found with a trie that is restarted at each page line, so the same link under
    ''' two different pages is kept under both.
    ''' </summary>
    Public Sub LoadAndSaveLinkStructureFileAfterRemovingDuplicates(ByRef sSourceFileNameAndPath As String, ByRef sTargetFileNameAndPath As String, ByRef sDomainsToIgnore() As String, ByRef iDomainsToIgnoreCount As Integer)
        Dim Line As String
        Dim iDimension As Integer = 10000
        Dim sLink(iDimension) As String
        Dim iLessPtr(iDimension) As Integer, iMorePtr(iDimension) As Integer
        Dim iListPtr As Integer, i As Integer, iSkip As Integer

        'Record each pages list of links in order to compare for duplicates.
        '===================================================================
        FileOpen(1, sSourceFileNameAndPath, OpenMode.Input)
        FileOpen(2, sTargetFileNameAndPath, OpenMode.Output)
        Do Until EOF(1)
            Line = LineInput(1)
            If Line <> "" Then
                If Left(Line, 1) = vbTab Then
                    'This Line is a link. Check that it does not contain a domain to ignore.
                    If iDomainsToIgnoreCount > 0 Then
                        iSkip = False
                        ' The listed strings are searched for anywhere in the line, tab included,
                        ' and entries are read from index 1 to the count. iSkip is an Integer
                        ' holding the Boolean values -1 and 0.
                        For i = 1 To iDomainsToIgnoreCount
                            If InStr(Line, sDomainsToIgnore(i)) > 0 Then
                                iSkip = True
                                Exit For
                            End If
                        Next i
                    End If
                    If Not iSkip Then
                        ' Growth happens before the insert so the trie always has room for one
                        ' more entry.
                        If iListPtr = iDimension Then
                            iDimension = iDimension * 2
                            ReDim Preserve sLink(iDimension)
                            ReDim Preserve iLessPtr(iDimension)
                            ReDim Preserve iMorePtr(iDimension)
                        End If
                        ' The count before the insert is saved; if the call raised it, the link
                        ' text was new for this page and the line is written.
                        i = iListPtr
                        ' Mid from position 2 drops the leading tab, so the stored key is the
                        ' target alone.
                        Trie.i_GetTriePositionForString(Mid(Line, 2), sLink, iLessPtr, iMorePtr, iListPtr, False)
                        If i <> iListPtr Then
                            PrintLine(2, Line)
                        End If
                    End If
                Else
                    'Line is a new page so simply save it - it cannot be a duplicate.
                    PrintLine(2, Line)
                    ' Setting the count back to zero starts a fresh set of seen links for the next
                    ' page, whose links follow this line.
                    iListPtr = 0
                End If
            End If
        Loop
        FileClose(1, 2)
    End Sub

    ''' <summary>
    ''' Writes three filtered copies of a link structure file against a list held in a trie: links
    ''' between listed pages, all links of listed pages, and links into listed entries together with
    ''' their page lines. A page counts as listed when the whole text before its tab equals an
    ''' entry, and a link when the text after its tab does, so entries must be in the same form as
    ''' the file's lines. The source is read four times: once to mark listed pages, then once per
    ''' output.
    ''' </summary>
    Public Sub LoadLinkStructureFileAndSaveOnlyListedSitesAndListedLinks(ByRef sSourceFileNameAndPath As String, ByRef sTargetTopSitesLinkStructureFileNameAndPath As String, ByRef sTargetTopSitesOutlinkStructureFileNameAndPath As String, ByRef sTargetTopSitesInlinkStructureFileNameAndPath As String, ByRef sSitesToUse() As String, ByRef iSiteCount As Integer)
        On Error GoTo L0
        Dim Line As String
        Dim iTabLoc As Integer, i As Integer, iPageCountPtr As Integer, iPage As Integer, iInternal As Integer
        ' Arrays are sized one past the list size so every entry fits at indices 1 to iSiteCount.
        Dim sTopSite(iSiteCount + 1) As String
        Dim iLessPtr(iSiteCount + 1) As Integer, iMorePtr(iSiteCount + 1) As Integer, iPageUsed() As Integer, iPageCount As Integer
        Dim iFirstTime As Integer

        'Load Best Sites into trie
        For i = 1 To iSiteCount
            Debug.WriteLine(sSitesToUse(i) & " top 50 site")
            ' iPageCountPtr is the trie's count; once all entries are loaded it equals iSiteCount
            ' unless some were repeats, which are stored only once.
            Trie.i_GetTriePositionForString(sSitesToUse(i), sTopSite, iLessPtr, iMorePtr, iPageCountPtr, False)
        Next i
        If iSiteCount <> iPageCountPtr Then
            MsgBox("LoadLinkStructureFileAndSaveOnlyListedSitesAndListedLinks Error! Duplicate sites in selected list!" & vbNewLine & Str(iPageCountPtr) & " instead of" & Str(iSiteCount))
        End If

        'Identify all pages that need to be loaded.
        iFirstTime = 1
        ReDim iPageUsed(50000)
        iPageCount = 50000

        'Identify all the source pages that are in the best site list.
        FileOpen(1, sSourceFileNameAndPath, OpenMode.Input)
        Do Until EOF(1)
            Line = LineInput(1)
            If Line <> "" Then
                iTabLoc = InStr(Line, vbTab)
                ' Page lines are numbered in file order in iInternal; each later pass rebuilds the
                ' same numbering, so iPageUsed(k) always refers to the k-th page line. The lookups
                ' in this routine all pass True and treat a positive or nonzero result as a match.
                If iTabLoc > 1 Then
                    iInternal = iInternal + 1
                    If iInternal > iPageCount Then
                        iPageCount = iPageCount * 2
                        ReDim Preserve iPageUsed(iPageCount)
                    End If
                    ' -1 marks a listed page. Entries default to 0, so iPageUsed acts as a
                    ' per-page boolean.
                    If Trie.i_GetTriePositionForString(Left(Line, iTabLoc - 1), sTopSite, iLessPtr, iMorePtr, iPageCountPtr, True) > 0 Then
                        iPageUsed(iInternal) = -1
                        Debug.WriteLine("[" & Left(Line, iTabLoc - 1) & "] in list of top 50 targets")
                    Else
                        Debug.WriteLine("[" & Left(Line, iTabLoc - 1) & "] not in list of top 50 targets")
                    End If
                End If
            End If
        Loop
        FileClose(1)

        iFirstTime = 2

        'Print out ONLY Links between the best sites.
        '============================================
        FileOpen(1, sSourceFileNameAndPath, OpenMode.Input)
        FileOpen(2, sTargetTopSitesLinkStructureFileNameAndPath, OpenMode.Output)
        ' Starting at 1 works because links precede their page line: the links read before the
        ' k-th page line belong to page k, which is the current value of iInternal.
        iInternal = 1
        Do Until EOF(1)
            Line = LineInput(1)
            If Line <> "" Then
                iTabLoc = InStr(Line, vbTab)
                If iTabLoc > 1 Then
                    ' iPageUsed holds -1 or 0, so it serves directly as the condition.
                    If iPageUsed(iInternal) Then PrintLine(2, Line)
                    iInternal = iInternal + 1
                Else
                    'Only save links from listed source pages if they link to listed sites.
                    If iPageUsed(iInternal) Then
                        ' A link is kept only when both its page is listed and its own target is a
                        ' list entry.
                        If Trie.i_GetTriePositionForString(Mid(Line, 2), sTopSite, iLessPtr, iMorePtr, iPageCountPtr, True) Then
                            PrintLine(2, Line)
                        End If
                    End If
                End If
            End If
        Loop
        FileClose(1, 2)

        iFirstTime = 3

        'Print out ONLY Outlinks from the best sites.
        '============================================

        FileOpen(1, sSourceFileNameAndPath, OpenMode.Input)
        FileOpen(2, sTargetTopSitesOutlinkStructureFileNameAndPath, OpenMode.Output)
        iInternal = 1
        Do Until EOF(1)
            Line = LineInput(1)
            If Line <> "" Then
                iTabLoc = InStr(Line, vbTab)
                If iTabLoc > 1 Then
                    ' Every link of a listed page is written here, whether or not its target is
                    ' listed.
                    If iPageUsed(iInternal) Then PrintLine(2, Line)
                    iInternal = iInternal + 1
                Else
                    If iPageUsed(iInternal) Then
                        PrintLine(2, Line)
                    End If
                End If
            End If
        Loop
        FileClose(1, 2)

        iFirstTime = 4

        'Print out ONLY Inlinks to the best sites.
        '=========================================

        FileOpen(1, sSourceFileNameAndPath, OpenMode.Input)
        FileOpen(2, sTargetTopSitesInlinkStructureFileNameAndPath, OpenMode.Output)
        iInternal = 1
        Do Until EOF(1)
            Line = LineInput(1)
            If Line <> "" Then
                iTabLoc = InStr(Line, vbTab)
                If iTabLoc > 1 Then
                    ' iPage records whether any link just before this page line matched the list;
                    ' if so the page line is written once to close that block and the flag is
                    ' cleared. Links that do not match are not written, so each block holds only
                    ' links into listed entries, from any source page.
                    If iPage Then
                        PrintLine(2, Line)
                        iPage = 0
                    End If
                Else
                    If Trie.i_GetTriePositionForString(Mid(Line, 2), sTopSite, iLessPtr, iMorePtr, iPageCountPtr, True) Then
                        PrintLine(2, Line)
                        iPage = -1
                    End If
                End If
            End If
        Loop
        FileClose(1, 2)
        Exit Sub
' Any runtime error in the four passes lands here: the message shows the error text and both file
' numbers are closed, leaving the outputs as far as they were written.
L0:     MsgBox("[LoadLinkStructureFileAndSaveOnlyListedSitesAndListedLinks] Error!" & vbNewLine & Err.Description)
        FileClose(1, 2)
    End Sub

    ''' <summary>
    ''' Fills sArray from index 1 with field iField, counted from 1, of each non-blank line,
    ''' stopping after iArraySize lines; if the file runs out first, iArraySize is lowered to the
    ''' number read. The caller must size sArray to at least iArraySize, and every non-blank line
    ''' needs at least iField tab-separated fields. A nonzero iIgnoreFirstLine discards a heading
    ''' line first.
    ''' </summary>
    Public Sub LoadFileIntoArray(ByRef sFileName As String, ByRef sArray() As String, ByRef iArraySize As Integer, ByRef iField As Integer, Optional ByRef iIgnoreFirstLine As Integer = 0)
        Dim Line As String, iLine As Integer, TabArray() As String

        FileOpen(1, sFileName, OpenMode.Input)
        If iIgnoreFirstLine Then Line = LineInput(1)

        Do While Not EOF(1) And iLine < iArraySize
            Line = LineInput(1)
            If Line <> "" Then
                TabArray = Split(Line, vbTab)
                iLine = iLine + 1
                sArray(iLine) = TabArray(iField - 1)
            End If
        Loop
        FileClose(1)
        If iLine < iArraySize Then iArraySize = iLine
    End Sub

    ''' <summary>
    ''' Builds five summary files from a URL list, one per level: .pages.txt, .domains.txt,
    ''' .sites.txt, .SLDs.txt and .TLDs.txt, each with a comment line and a heading line and then
    ''' reordered by its first column. One set of trie arrays serves every level: after each file is
    ''' printed its rows are cleared and iSites is set back to zero. Domain and site rows take
    ''' all-URL counts from the raw list and unique-page counts from .pages.txt, while SLD and TLD
    ''' rows are summed from the rows of .sites.txt.
    ''' </summary>
    Public Sub SummariseSitesAndTLDFrequenciesFromURLList(ByRef sUrlListFileName As String, Optional ByRef sTargetBaseFileName As String = "", Optional ByRef sHeadingCaption As String = "", Optional ByRef sDataDescription As String = "")
        Dim iDimension As Integer = 10000
        Dim Line As String, TabPtr As Integer, TabPtr2 As Integer, TabPtr3 As Integer, URL As String
        Dim sSite(iDimension) As String
        Dim iCount(iDimension) As Integer, iPageCount(iDimension) As Integer, iDomainCount(iDimension) As Integer, iSiteCount(iDimension) As Integer
        Dim iPageLess(iDimension) As Integer, iPageMore(iDimension) As Integer
        Dim iPages As Integer, iSites As Integer, iSite As Integer

        ' Defaults fill in a missing base name and description; a nonempty caption or description
        ' gets a leading space so it joins the fixed heading text.
        If sTargetBaseFileName = "" Then sTargetBaseFileName = sUrlListFileName
        If sHeadingCaption <> "" Then sHeadingCaption = " " & sHeadingCaption
        If sDataDescription = "" Then
            sDataDescription = " URL or link list (if the original list contained multiple identical URLs, then these are all counted)"
        Else
            sDataDescription = " " & sDataDescription
        End If

        'Counting pages using the full URL
        '=================================
        FileOpen(1, sUrlListFileName, OpenMode.Input)
        Do While Not EOF(1)
            Line = LineInput(1)
            ' Only the text before the first tab is the URL, and within it only the text before a
            ' double quote.
            If InStr(Line, vbTab) > 0 Then
                Line = Left(Line, InStr(Line, vbTab) - 1)
                If InStr(Line, """") > 0 Then
                    Line = Left(Line, InStr(Line, """") - 1)
                End If
            End If
            If Line <> "" Then
                iPages = iPages + 1
                ' Recording 1 per line makes iCount the number of times each URL appears in the
                ' list.
                Trie.i_GetTriePositionForStringAndRecordCount(Line, 1, sSite, iCount, iPageLess, iPageMore, iSites)
                ' Only this stage grows the arrays; the later stages rely on there being no more
                ' distinct domains, sites, SLDs or TLDs than distinct URLs. iDomainCount and
                ' iSiteCount are still all zero at this point, so they are resized without
                ' Preserve.
                If iSites = iDimension Then
                    iDimension = iDimension * 2
                    ReDim Preserve sSite(iDimension), iCount(iDimension), iPageCount(iDimension)
                    ReDim iDomainCount(iDimension), iSiteCount(iDimension)
                    ReDim Preserve iPageLess(iDimension), iPageMore(iDimension)
                End If
            End If
        Loop
        FileClose(1)

        FileOpen(2, sTargetBaseFileName & ".pages.txt", OpenMode.Output)
        PrintLine(2, "This lists the frequency of each URL in the" & sDataDescription & ". This is useful when the list contains multiple identical URLs.")
        PrintLine(2, "All Pages (URLs)" & sHeadingCaption & vbTab & "Unique Pages" & sHeadingCaption)
        For iSite = 1 To iSites
            ' Format with an empty pattern writes the plain number. Each row is cleared as it is
            ' printed so the arrays start empty for the domain stage.
            PrintLine(2, Format(iCount(iSite), "") & vbTab & sSite(iSite))
            iCount(iSite) = 0
            sSite(iSite) = ""
        Next iSite
        FileClose(2)
        ' The two header lines stay in place while the data rows are reordered by their first
        ' column.
        ReorderFileByFirstColumnNumber(sTargetBaseFileName & ".pages.txt", 2)

        iSites = 0
        Application.DoEvents()

        'Counting all pages (URLs) in each domain
        '========================================
        FileOpen(1, sUrlListFileName, OpenMode.Input)
        Do While Not EOF(1)
            Line = LineInput(1)
            If InStr(Line, vbTab) > 0 Then Line = Left(Line, InStr(Line, vbTab) - 1)
            If Line <> "" Then
                ' Each URL is cut to its host, so iCount becomes the number of URLs, repeats
                ' included, in each domain.
                Line = s_FullDomain(Line)
                Trie.i_GetTriePositionForStringAndRecordCount(Line, 1, sSite, iCount, iPageLess, iPageMore, iSites)
            End If
        Loop
        FileClose(1)

        'Counting unique pages in each domain from the pages file
        '========================================================
        FileOpen(1, sTargetBaseFileName & ".pages.txt", OpenMode.Input)
        Line = LineInput(1) 'Remove the comment line
        Line = LineInput(1) 'Remove the headings
        Do While Not EOF(1)
            Line = LineInput(1)
            ' The URL is the text after the last tab of each sorted row; since .pages.txt holds
            ' each distinct URL once, each row adds one unique page to its domain. The same trie
            ' is still in use, so a domain seen in the previous loop keeps its position and both
            ' counts line up.
            TabPtr = InStrRev(Line, vbTab)
            If TabPtr > 0 Then Line = Mid(Line, TabPtr + 1)
            If Line <> "" Then
                iPages = iPages + 1
                Line = s_FullDomain(Line)
                Trie.i_GetTriePositionForStringAndRecordCount(Line, 1, sSite, iPageCount, iPageLess, iPageMore, iSites)
            End If
        Loop
        FileClose(1)

        FileOpen(2, sTargetBaseFileName & ".domains.txt", OpenMode.Output)
        PrintLine(2, "This lists the frequency of each domain in the" & sDataDescription & ".")
        PrintLine(2, "All pages (URLs)" & sHeadingCaption & vbTab & "Unique pages" & sHeadingCaption & vbTab & "Domain")

        'Print to domains file
        '---------------------
        For iSite = 1 To iSites
            PrintLine(2, Format(iCount(iSite), "") & vbTab & Format(iPageCount(iSite), "") & vbTab & sSite(iSite))
            iCount(iSite) = 0
            iPageCount(iSite) = 0
            sSite(iSite) = ""
        Next iSite
        FileClose(2)
        iSites = 0
        Application.DoEvents()
        ReorderFileByFirstColumnNumber(sTargetBaseFileName & ".domains.txt", 2)

        'Counting sites
        '==============
        FileOpen(1, sTargetBaseFileName & ".domains.txt", OpenMode.Input)
        Line = LineInput(1) 'Remove the comment line
        Line = LineInput(1) 'Remove the headings
        Do While Not EOF(1)
            Line = LineInput(1)
            TabPtr = InStrRev(Line, vbTab)
            If TabPtr > 0 Then
                Line = Mid(Line, TabPtr + 1)
                Line = s_GetSiteNameFromDomainName(Line)
                Trie.i_GetTriePositionForStringAndRecordCount(Line, 1, sSite, iDomainCount, iPageLess, iPageMore, iSites)
            End If
        Loop
        FileClose(1)

        ' The raw list is read again, now mapped to sites, for the all-URLs column of .sites.txt.
        FileOpen(1, sUrlListFileName, OpenMode.Input)
        Do While Not EOF(1)
            Line = LineInput(1)
            TabPtr = InStr(Line, vbTab)
            If TabPtr > 0 Then Line = Left(Line, TabPtr - 1)
            If Line <> "" Then
                iPages = iPages + 1
                Line = s_GetSiteNameFromDomainName(s_FullDomain(Line))
                Trie.i_GetTriePositionForStringAndRecordCount(Line, 1, sSite, iCount, iPageLess, iPageMore, iSites)
            End If
        Loop
        FileClose(1)

        ' .pages.txt mapped to sites gives the unique-pages column.
        FileOpen(1, sTargetBaseFileName & ".pages.txt", OpenMode.Input)
        Line = LineInput(1) 'Remove the comment line
        Line = LineInput(1) 'Remove the headings
        Do While Not EOF(1)
            Line = LineInput(1)
            TabPtr = InStrRev(Line, vbTab)
            If TabPtr > 0 Then Line = Mid(Line, TabPtr + 1)
            If Line <> "" Then
                iPages = iPages + 1
                Line = s_GetSiteNameFromDomainName(s_FullDomain(Line))
                Trie.i_GetTriePositionForStringAndRecordCount(Line, 1, sSite, iPageCount, iPageLess, iPageMore, iSites)
            End If
        Loop
        FileClose(1)

        FileOpen(2, sTargetBaseFileName & ".sites.txt", OpenMode.Output)
        PrintLine(2, "This lists the frequency of each site in the" & sDataDescription & ". The count is in terms of (a) the number of all (not necessarily unique) URLs, (b) unique pages and (c) unique domains.")
        PrintLine(2, "All Pages (URLs)" & sHeadingCaption & vbTab & "Unique Pages" & sHeadingCaption & vbTab & "Domains" & sHeadingCaption & vbTab & "Site")

        For iSite = 1 To iSites
            PrintLine(2, Format(iCount(iSite), "") & vbTab & Format(iPageCount(iSite), "") & vbTab _
                & Format(iDomainCount(iSite), "") & vbTab & sSite(iSite))
            iCount(iSite) = 0
            iPageCount(iSite) = 0
            iDomainCount(iSite) = 0
            sSite(iSite) = ""
        Next iSite
        FileClose(2)
        iSites = 0
        Application.DoEvents()
        ReorderFileByFirstColumnNumber(sTargetBaseFileName & ".sites.txt", 2)

        'Counting SLDs
        '=============
        FileOpen(1, sTargetBaseFileName & ".sites.txt", OpenMode.Input)
        Line = LineInput(1) 'Remove the comment line
        Line = LineInput(1) 'Remove the headings
        Do While Not EOF(1)
            Line = LineInput(1)
            ' Each .sites.txt row holds all URLs, unique pages, domains and the site, separated by
            ' three tabs. The SLD of the site gains one in iSiteCount, giving sites per SLD, and
            ' the three numbers are added at the position the trie returns: sites a.co.uk with 5,
            ' 3, 2 and b.co.uk with 1, 1, 1 give co.uk with 6, 4, 3 and 2 sites.
            TabPtr = InStr(Line, vbTab)
            If TabPtr > 0 Then
                TabPtr2 = InStr(TabPtr + 1, Line, vbTab)
                If TabPtr2 > 0 Then
                    TabPtr3 = InStr(TabPtr2 + 1, Line, vbTab)
                    If TabPtr3 > 0 Then
                        URL = Mid(Line, TabPtr3 + 1)
                        URL = s_GetSLDFromDomainName(s_FullDomain(URL))
                        iSite = Trie.i_GetTriePositionForStringAndRecordCount(URL, 1, sSite, iSiteCount, iPageLess, iPageMore, iSites)
                        iCount(iSite) = iCount(iSite) + Val(Left(Line, TabPtr - 1))
                        iPageCount(iSite) = iPageCount(iSite) + Val(Mid(Line, TabPtr + 1, TabPtr2 - TabPtr - 1))
                        iDomainCount(iSite) = iDomainCount(iSite) + Val(Mid(Line, TabPtr2 + 1, TabPtr3 - TabPtr2 - 1))
                    End If
                End If
            End If
        Loop
        FileClose(1)

        FileOpen(2, sTargetBaseFileName & ".SLDs.txt", OpenMode.Output)
        PrintLine(2, "This lists the frequency of each SLD" & sDataDescription & ". The count is in terms of (a) the number of all (not necessarily unique) URLs, (b) the number of unique pages, (c) unique domains and (d) unique sites.")
        PrintLine(2, "All Pages (URLs)" & sHeadingCaption & vbTab & "Unique Pages" & sHeadingCaption & vbTab & "Domains" & sHeadingCaption & vbTab & "Sites" & sHeadingCaption & vbTab & "SLD")

        For iSite = 1 To iSites
            PrintLine(2, Format(iCount(iSite), "") & vbTab & Format(iPageCount(iSite), "") & vbTab _
                & Format(iDomainCount(iSite), "") & vbTab & Format(iSiteCount(iSite), "") & vbTab & sSite(iSite))
            iCount(iSite) = 0
            iPageCount(iSite) = 0
            iDomainCount(iSite) = 0
            iSiteCount(iSite) = 0
            sSite(iSite) = ""
        Next iSite
        FileClose(2)
        iSites = 0
        Application.DoEvents()
        ReorderFileByFirstColumnNumber(sTargetBaseFileName & ".SLDs.txt", 2)

        'Counting TLDs
        '=============
        FileOpen(1, sTargetBaseFileName & ".sites.txt", OpenMode.Input)
        Line = LineInput(1) 'Remove the comment line
        Line = LineInput(1) 'Remove the headings
        Do While Not EOF(1)
            Line = LineInput(1)
            ' Same as the SLD stage but grouped by the final label of each site, and read again
            ' from .sites.txt rather than from .SLDs.txt.
            TabPtr = InStr(Line, vbTab)
            If TabPtr > 0 Then
                TabPtr2 = InStr(TabPtr + 1, Line, vbTab)
                If TabPtr2 > 0 Then
                    TabPtr3 = InStr(TabPtr2 + 1, Line, vbTab)
                    If TabPtr3 > 0 Then
                        URL = Mid(Line, TabPtr3 + 1)
                        URL = s_GetTLDFromDomainName(s_FullDomain(URL))
                        iSite = Trie.i_GetTriePositionForStringAndRecordCount(URL, 1, sSite, iSiteCount, iPageLess, iPageMore, iSites)
                        iCount(iSite) = iCount(iSite) + Val(Left(Line, TabPtr - 1))
                        iPageCount(iSite) = iPageCount(iSite) + Val(Mid(Line, TabPtr + 1, TabPtr2 - TabPtr - 1))
                        iDomainCount(iSite) = iDomainCount(iSite) + Val(Mid(Line, TabPtr2 + 1, TabPtr3 - TabPtr2 - 1))
                    End If
                End If
            End If
        Loop
        FileClose(1)

        FileOpen(2, sTargetBaseFileName & ".TLDs.txt", OpenMode.Output)
        PrintLine(2, "This lists the frequency of each TLD" & sDataDescription & ". The count is in terms of (a) the number of all (not necessarily unique) URLs, (b) the number of unique pages, (c) unique domains and (d) unique sites.")
        PrintLine(2, "All Pages (URLs)" & sHeadingCaption & vbTab & "Unique Pages" & sHeadingCaption & vbTab & "Domains" & sHeadingCaption & vbTab & "Sites" & sHeadingCaption & vbTab & "TLD")

        For iSite = 1 To iSites
            PrintLine(2, Format(iCount(iSite), "") & vbTab & Format(iPageCount(iSite), "") & vbTab _
                & Format(iDomainCount(iSite), "") & vbTab & Format(iSiteCount(iSite), "") & vbTab & sSite(iSite))
            iCount(iSite) = 0
            iPageCount(iSite) = 0
            iDomainCount(iSite) = 0
            iSiteCount(iSite) = 0
            sSite(iSite) = ""
        Next iSite
        FileClose(2)
        iSites = 0
        Application.DoEvents()
        ReorderFileByFirstColumnNumber(sTargetBaseFileName & ".TLDs.txt", 2)
    End Sub

    ''' <summary>
    ''' Relies on s_ChopFileNameExtension, so only three- and four-character extensions are removed:
    ''' data.txt with -v2 gives data-v2.
    ''' </summary>
    Public Function s_FilenameNewEnd(ByRef sFileName As String, ByRef sNewEnd As String) As String
        'sNewEnd should start with the "." if required and not include file extension.
        'This subroutine strips the file extension before appending the new ending to the basic file name
        s_FilenameNewEnd = s_ChopFileNameExtension(sFileName) & sNewEnd
    End Function

    Public Function s_FilenameNewEnding(ByRef sFileName As String, ByRef sNewEnding As String) As String
        'sNewEnding includes "." and file extension.
        s_FilenameNewEnding = s_ChopFileNameExtension(sFileName) & sNewEnding
    End Function

    ''' <summary>
    ''' Same as the string overload, taking the name chosen in an open-file dialog.
    ''' </summary>
    Public Function s_FilenameNewEnding(ByRef ofdOpenFile As OpenFileDialog, ByRef sNewEnding As String) As String
        'sNewEnding includes "." and file extension.
        s_FilenameNewEnding = s_ChopFileNameExtension(ofdOpenFile.FileName) & sNewEnding
    End Function

    ''' <summary>
    ''' Looks for a dot exactly four or five characters from the end: data.txt, dot at 5 of 8, gives
    ''' data, and page.html, dot at 5 of 9, gives page. Names shorter than five characters and
    ''' extensions of other lengths, such as file.gz, are returned unchanged.
    ''' </summary>
    Public Function s_ChopFileNameExtension(ByRef sFileName As String) As String
        'This strips a .xyz file extension.
        'It also strips a .wxyz file extension.
        If Len(sFileName) < 5 Then
            s_ChopFileNameExtension = sFileName
        Else
            If Mid(sFileName, Len(sFileName) - 3, 1) = "." Then
                s_ChopFileNameExtension = Left(sFileName, Len(sFileName) - 4)
            ElseIf Mid(sFileName, Len(sFileName) - 4, 1) = "." Then
                s_ChopFileNameExtension = Left(sFileName, Len(sFileName) - 5)
            Else
                s_ChopFileNameExtension = sFileName
            End If
        End If
    End Function
    Public Function s_ChopFileNameExtensionAndWorld(ByRef sFileName As String) As String
        'This strips a .xyz file extension.
        'It also strips a .wxyz file extension.
        If Len(sFileName) < 5 Then
            s_ChopFileNameExtensionAndWorld = sFileName
        Else
            ' The -world.txt suffix is tested first; cutting nine characters keeps its hyphen, so
            ' report-world.txt gives report-. Otherwise the three- and four-character rule
            ' applies.
            If Len(sFileName) > 10 AndAlso sFileName.Substring(sFileName.Length - 10) = "-world.txt" Then
                s_ChopFileNameExtensionAndWorld = Left(sFileName, Len(sFileName) - 9)
            ElseIf Mid(sFileName, Len(sFileName) - 3, 1) = "." Then
                s_ChopFileNameExtensionAndWorld = Left(sFileName, Len(sFileName) - 4)
            ElseIf Mid(sFileName, Len(sFileName) - 4, 1) = "." Then
                s_ChopFileNameExtensionAndWorld = Left(sFileName, Len(sFileName) - 5)
            Else
                s_ChopFileNameExtensionAndWorld = sFileName
            End If
        End If
    End Function
    ''' <summary>
    ''' Writes a side-by-side table of two frequency files matched by label. First-file rows come in
    ''' rank order, each followed by the matching second-file values when its label exists there;
    ''' second-file rows never matched come after, with the first-file columns empty. A row is
    ''' written when either of its counts reaches iMinFrequencyToReport, and each share is a count
    ''' divided by its own file's total. The finished file is then re-sorted by
    ''' ReorderCumulativeSummaryFileByCumulativePercent.
    ''' </summary>
    Public Sub MakeComparativeFrequencySummaryFile(ByRef sSummaryFile1 As String, ByRef sSummaryFile2 As String, ByRef sTargetFile As String, Optional ByRef iMinFrequencyToReport As Integer = 0)
        Dim iF1(3), iF2(3) As String
        Dim iF1LabelsX() As String, iF2LabelsX() As String
        Dim iF1FrequencyX() As Integer, iF2FrequencyX() As Integer, iF1Total As Integer, iF2Total As Integer
        Dim iF1Ptr As Integer, iF2Ptr As Integer, iPrint As Integer
        Dim iF1WeightX() As Single, iF2WeightX() As Single
        Dim iF1DataRows As Integer, iF2DataRows As Integer

        Call LoadFrequencyFile(sSummaryFile1, iF1, iF1LabelsX, iF1FrequencyX, iF1WeightX, iF1DataRows)
        Call LoadFrequencyFile(sSummaryFile2, iF2, iF2LabelsX, iF2FrequencyX, iF2WeightX, iF2DataRows)

        'Identify the rank of each file
        '==============================
        Dim iF1WeightRankX(), iF2WeightRankX() As Single

        ' Ranks come from the counts only; weights, when a file has them, are printed but play no
        ' part in ordering.
        Call Sort.AssignRanksToListOfNumbers(iF1FrequencyX, iF1WeightRankX, 1, iF1DataRows)
        Call Sort.AssignRanksToListOfNumbers(iF2FrequencyX, iF2WeightRankX, 1, iF2DataRows)

        'Sort by rank
        '============
        Dim iF1IndexX() As Integer, iF2IndexX() As Integer, iF2StringIndex() As Integer
        ' Both rank indexes start as the identity so the sorts can reorder positions without
        ' moving the data; the totals used for the share columns are summed in the same loops.
        ReDim iF1IndexX(iF1DataRows)
        ReDim iF2IndexX(iF2DataRows)
        ' iF2StringIndex is sorted by label so that each first-file label can be looked up in the
        ' second file. A lookup result of -1 is no match.
        ReDim iF2StringIndex(iF2DataRows)
        For iF1Ptr = 1 To iF1DataRows
            iF1IndexX(iF1Ptr) = iF1Ptr
            iF1Total = iF1Total + iF1FrequencyX(iF1Ptr)
        Next iF1Ptr
        For iF2Ptr = 1 To iF2DataRows
            iF2IndexX(iF2Ptr) = iF2Ptr
            iF2Total = iF2Total + iF2FrequencyX(iF2Ptr)
            iF2StringIndex(iF2Ptr) = iF2Ptr
        Next iF2Ptr

        Call Sort.QuickSortSingleViaIndex(iF1WeightRankX, iF1IndexX, 1, iF1DataRows)
        Call Sort.QuickSortSingleViaIndex(iF2WeightRankX, iF2IndexX, 1, iF2DataRows)
        Call Sort.QuickSortStringsViaIndex(iF2LabelsX, iF2StringIndex, 1, iF2DataRows)

        FileOpen(2, sTargetFile, OpenMode.Output)

        ' Header: rank, label, count and share for the first file, its weight heading only if it
        ' has one, then rank, count, share and optional weight for the second. Every data row pads
        ' with tabs to this same layout.
        Print(2, "Rank1" & vbTab & iF1(TLD_NAME) & vbTab & iF1(COUNT_NAME) & vbTab & "%" & vbTab)
        If iF1(WEIGHT_NAME) <> "" Then Print(2, iF1(WEIGHT_NAME) & vbTab)

        'Merge the data from the two sources
        '===================================
        If iF2(WEIGHT_NAME) <> "" Then
            PrintLine(2, "Rank2" & vbTab & iF2(COUNT_NAME) & vbTab & "%" & vbTab & iF2(WEIGHT_NAME))
        Else
            PrintLine(2, "Rank2" & vbTab & iF2(COUNT_NAME) & vbTab & "%")
        End If

        For iF1Ptr = 1 To iF1DataRows
            iF2Ptr = Sort.i_FastFindStringInIndexSortedList(iF1LabelsX(iF1IndexX(iF1Ptr)), iF2LabelsX, iF2StringIndex, 1, iF2DataRows)

            ' A row qualifies on the first file's count alone, or failing that on the matched
            ' second-file count.
            iPrint = 0
            If iF1FrequencyX(iF1IndexX(iF1Ptr)) >= iMinFrequencyToReport Then
                iPrint = -1
            ElseIf iF2Ptr > 0 Then
                If iF2FrequencyX(iF2StringIndex(iF2Ptr)) >= iMinFrequencyToReport Then iPrint = -1
            End If

            If iPrint Then
                Print(2, Format(iF1WeightRankX(iF1IndexX(iF1Ptr)), "#.000") & vbTab & iF1LabelsX(iF1IndexX(iF1Ptr)) & vbTab & Format(iF1FrequencyX(iF1IndexX(iF1Ptr)), "") & vbTab & Format(iF1FrequencyX(iF1IndexX(iF1Ptr)) / iF1Total, "0.000000") & vbTab)
                If iF1(WEIGHT_NAME) <> "" Then Print(2, Format(iF1WeightX(iF1IndexX(iF1Ptr)), "#.0") & vbTab)

                If iF2Ptr < 1 Then
                    If iF2(WEIGHT_NAME) <> "" Then
                        PrintLine(2, vbTab & vbTab & vbTab)
                    Else
                        PrintLine(2, vbTab & vbTab)
                    End If
                Else
                    Print(2, Format(iF2WeightRankX(iF2StringIndex(iF2Ptr)), "#.000") & vbTab & Format(iF2FrequencyX(iF2StringIndex(iF2Ptr)), "") & vbTab _
                            & Format(iF2FrequencyX(iF2StringIndex(iF2Ptr)) / iF2Total, "0.000000"))
                    If iF2(WEIGHT_NAME) <> "" Then
                        PrintLine(2, vbTab & Format(iF2WeightX(iF2StringIndex(iF2Ptr)), "#.0"))
                    Else
                        PrintLine(2)
                    End If
                    ' Setting the matched count to -1 keeps the row out of the later loop for
                    ' unmatched rows, since -1 is below any threshold of zero or more. A matched
                    ' pair that was not printed had both counts below the threshold, so leaving it
                    ' unmarked changes nothing.
                    iF2FrequencyX(iF2StringIndex(iF2Ptr)) = -1
                End If
            End If
        Next iF1Ptr

        'Add in the data from the second file that was not matched with the first file
        '==============================================================================
        For iF2Ptr = 1 To iF2DataRows
            ' Second-file rows in rank order; the label goes in the second column and the empty
            ' tabs leave the first file's rank, count, share and optional weight blank.
            If iF2FrequencyX(iF2IndexX(iF2Ptr)) >= iMinFrequencyToReport Then
                Print(2, vbTab & iF2LabelsX(iF2IndexX(iF2Ptr)) & vbTab & vbTab & vbTab)
                If iF1(WEIGHT_NAME) <> "" Then Print(2, vbTab)

                Print(2, Format(iF2WeightRankX(iF2IndexX(iF2Ptr)), "#.000") & vbTab & Format(iF2FrequencyX(iF2IndexX(iF2Ptr)), "") & vbTab _
                        & Format(iF2FrequencyX(iF2IndexX(iF2Ptr)) / iF2Total, "0.000000"))
                If iF2(WEIGHT_NAME) <> "" Then
                    PrintLine(2, vbTab & Format(iF2WeightX(iF2IndexX(iF2Ptr)), "#.0"))
                Else
                    PrintLine(2)
                End If
            End If
        Next iF2Ptr
        FileClose(2)

        Call ReorderCumulativeSummaryFileByCumulativePercent(sTargetFile)
    End Sub
    ''' <summary>
    ''' Reads a frequency file whose heading has either two columns, count and label, or three,
    ''' count, weight and label, sizing arrays from the line count minus the heading and filling
    ''' rows from 1; blank lines are skipped without taking a row. A heading with any other number
    ''' of columns sets only the count heading and reads no rows, though iDataRows still reports the
    ''' line count. On an error a message box appears and Resume Next carries on at the next
    ''' statement.
    ''' </summary>
    Private Sub LoadFrequencyFile(ByRef sSummaryFile As String, ByRef sHeadings() As String, ByRef sName() As String, ByRef iCount() As Integer, ByRef fWeightedCount() As Single, ByRef iDataRows As Integer)
        Dim sFrequencyLine As String, sFrequencyLabels() As String
        Dim iLine As Integer
        On Error GoTo L0
        iDataRows = i_CountLinesInFile(sSummaryFile, False) - 1

        ReDim iCount(iDataRows)
        ReDim sName(iDataRows)
        ReDim fWeightedCount(iDataRows)

        FileOpen(1, sSummaryFile, OpenMode.Input)
        sFrequencyLine = LineInput(1)
        sFrequencyLabels = Split(sFrequencyLine, vbTab)
        sHeadings(COUNT_NAME) = sFrequencyLabels(0)

        'Only read in the two columns of interest
        If UBound(sFrequencyLabels) = 1 Then
            ' In the two-column layout the second heading names the labels and no weight heading
            ' is set, which later tests treat as having no weight column.
            sHeadings(TLD_NAME) = sFrequencyLabels(1)
            Do Until EOF(1)
                sFrequencyLine = LineInput(1)
                If sFrequencyLine <> "" Then
                    iLine = iLine + 1
                    sFrequencyLabels = Split(sFrequencyLine, vbTab)
                    iCount(iLine) = Val(sFrequencyLabels(0))
                    sName(iLine) = sFrequencyLabels(1)
                End If
            Loop
        ElseIf UBound(sFrequencyLabels) = 2 Then
            'Read in frequency and weight and name
            sHeadings(WEIGHT_NAME) = sFrequencyLabels(1)
            sHeadings(TLD_NAME) = sFrequencyLabels(2)
            Do Until EOF(1)
                sFrequencyLine = LineInput(1)
                If sFrequencyLine <> "" Then
                    iLine = iLine + 1
                    sFrequencyLabels = Split(sFrequencyLine, vbTab)
                    iCount(iLine) = Val(sFrequencyLabels(0))
                    fWeightedCount(iLine) = Val(sFrequencyLabels(1))
                    sName(iLine) = sFrequencyLabels(2)
                End If
            Loop
        End If

        FileClose(1)
        Exit Sub
L0:     MsgBox("Fatal Error in LoadFrequencyFile! Cannot open or load all of " & sSummaryFile)
        Resume Next
    End Sub
    ''' <summary>
    ''' Counts every non-blank line that does not start with a tab. If anything fails, the message
    ''' names the file and the function returns 0.
    ''' </summary>
    Public Function i_CountSourcePagesInLinkStructureFile(ByRef sFileName As String) As Integer
        'Counts the source page lines (those not starting with a tab) in a link structure file
        On Error GoTo L0
        Dim sLine As String, iPages As Integer

        FileOpen(1, sFileName, OpenMode.Input)
        Do Until EOF(1)
            sLine = LineInput(1)
            If Len(sLine) > 0 Then
                If Left(sLine, 1) <> vbTab Then
                    iPages = iPages + 1
                End If
            End If
        Loop
        FileClose(1)
        i_CountSourcePagesInLinkStructureFile = iPages

        Exit Function
L0:     MsgBox("File not found! " & sFileName)
    End Function
    Public Function b_IsSiteOrDomainSelfLink(ByRef sLinkPartialURL As String, ByRef sSourcePageDomainName As String, ByRef iCalculateBySite As Integer) As Integer
        'This function identifies a self link either by site or by domain.
        'iCalculateBySite <> 0 compares the link domain with the site of the source page; otherwise with its full domain name.

        If iCalculateBySite Then
            If InStr(s_DomainNameOfURL(sLinkPartialURL), s_GetSiteNameFromDomainName(sSourcePageDomainName)) > 0 Then
                b_IsSiteOrDomainSelfLink = True
            End If
        Else
            If InStr(s_DomainNameOfURL(sLinkPartialURL), sSourcePageDomainName) > 0 Then
                b_IsSiteOrDomainSelfLink = True
            End If
        End If

    End Function
    ''' <summary>
    ''' Uses the same two-pass site grouping as
    ''' LoadAndSaveLinkStructureFileExcludingSiteSelfLinksSiteADM but keeps every nonempty link,
    ''' self links included, and writes two outputs at once: file 2 with each link reduced to its
    ''' lowercased site and file 3 with each link lowercased in full. Both list the same sites in
    ''' the same order, each block closed by the site, a tab and 1.
    ''' </summary>
    Public Sub LoadAndSaveLinkStructureFileSiteSiteADMandSitePageADMWithDuplicates(ByRef sSourceFileNameAndPath As String, ByRef sTargetSiteSiteFileNameAndPath As String, ByRef sTargetSitePageFileNameAndPath As String)
        'Save files twice - once as a site-site ADM and once as a site-page ADM
        'Save site-page ADM links as:
        '<tab>linkedpage
        'Save site-site ADM links as:
        '<tab>linkedsite
        Dim Line As String, sPageSite As String
        Dim sPageStruct() As String
        Dim iLinkNo As Integer, iLinkCount As Integer, iTabLoc As Integer, iPage As Integer, iSourcePageNo As Integer, iListPtr As Integer
        Dim iDimension As Integer = 10000
        Dim iPageLinkPtr(iDimension) As Integer
        Dim sTotalPage(iDimension) As String
        Dim iLessPtr(iDimension) As Integer, iMorePtr(iDimension) As Integer, iPageListLink(iDimension) As Integer
        Dim iLinkStart() As Integer, iLinkEnd() As Integer
        Dim iPageCountPtr As Integer, iPosition As Integer, iSiteCount As Integer, iSourceSiteCount As Integer
        Dim iPageNoLastPtr(iDimension) As Integer

        'Read the link structure file and count the unique sites.
        '========================================================
        FileOpen(1, sSourceFileNameAndPath, OpenMode.Input)
        Do Until EOF(1)
            Line = LineInput(1)
            If Len(Line) > 0 Then
                iTabLoc = InStr(Line, vbTab)
                If iTabLoc <> 1 Then
                    If InStr(Line, vbTab & "1") > 0 Then
                        iSourcePageNo = iSourcePageNo + 1
                        If iSourcePageNo > iDimension Then
                            iDimension = iDimension * 2
                            ReDim Preserve sTotalPage(iDimension)
                            ReDim Preserve iLessPtr(iDimension)
                            ReDim Preserve iMorePtr(iDimension)
                            ReDim Preserve iPageListLink(iDimension)
                            ReDim Preserve iPageNoLastPtr(iDimension)
                            ReDim Preserve iPageLinkPtr(iDimension)
                        End If
                        sPageSite = LCase(s_GetSiteNameFromDomainName(s_FullDomain(Left(Line, iTabLoc - 1))))
                        iPageCountPtr = iSiteCount
                        iPosition = Trie.i_GetTriePositionForString(sPageSite, sTotalPage, iLessPtr, iMorePtr, iSiteCount, False)
                        If iPageCountPtr = iSiteCount Then
                            'Old list
                            UpdatePtrList(iPageListLink, iPageNoLastPtr(iPosition), iSourcePageNo)
                        Else
                            'New list
                            iPageNoLastPtr(iSiteCount) = iSourcePageNo
                        End If
                        iPageLinkPtr(iSourcePageNo) = iPosition
                    End If
                End If
            End If
        Loop
        FileClose(1)

        'Load the links of the Link Structure File back in. Keep all Links.
        '==================================================================
        ReDim iLinkStart(iSourcePageNo)
        ReDim iLinkEnd(iSourcePageNo)
        ReDim sPageStruct(50000) 'Each page may have up to say 50 links
        iDimension = 50000

        iListPtr = 1
        iLinkStart(1) = 1
        FileOpen(1, sSourceFileNameAndPath, OpenMode.Input)
        Do Until EOF(1)
            Line = LineInput(1)
            If Len(Line) > 0 Then
                iTabLoc = InStr(Line, vbTab)
                If iTabLoc <> 1 Then
                    If InStr(Line, vbTab & "1") > 0 Then
                        'Start a new link list
                        iLinkEnd(iListPtr) = iLinkCount
                        ' As in the single-output version, the range of the page just closed ends
                        ' at the last stored link and the guard stops a write past the final page.
                        iListPtr = iListPtr + 1
                        If iListPtr <= iSourcePageNo Then iLinkStart(iListPtr) = iLinkCount + 1
                    End If
                ElseIf iTabLoc = 1 Then
                    iLinkCount = iLinkCount + 1
                    If iLinkCount > iDimension Then
                        iDimension = iDimension * 2
                        ReDim Preserve sPageStruct(iDimension)
                    End If
                    sPageStruct(iLinkCount) = Mid(Line, 2)
                    ' Stepping the count back lets the next link overwrite the slot, so empty link
                    ' text never enters a range.
                    If sPageStruct(iLinkCount) = "" Then iLinkCount = iLinkCount - 1
                End If
            End If
        Loop
        FileClose(1)

        If iListPtr <> iSourcePageNo + 1 Then MsgBox("LoadAndSaveLinkStructureFileExcludingSiteSelfLinksSiteADM|PageCount Error!")

        'Create the two new files - one as a site-site ADM and one as a site-page ADM
        FileOpen(2, sTargetSiteSiteFileNameAndPath, OpenMode.Output)
        FileOpen(3, sTargetSitePageFileNameAndPath, OpenMode.Output)

        For iSourceSiteCount = 1 To iSiteCount
            iPage = iPageNoLastPtr(iSourceSiteCount)
            Do
                For iLinkNo = iLinkStart(iPage) To iLinkEnd(iPage)
                    sPageSite = LCase(s_GetSiteNameFromDomainName(s_FullDomain(sPageStruct(iLinkNo))))
                    ' A link whose host yields an empty site is left out of the site file only;
                    ' the page file still lists it.
                    If sPageSite <> "" Then PrintLine(2, vbTab & sPageSite)
                    PrintLine(3, vbTab & LCase(sPageStruct(iLinkNo)))
                Next iLinkNo
                iPage = iPageListLink(iPage)
            Loop Until iPage = 0
            PrintLine(2, sTotalPage(iSourceSiteCount) & vbTab & "1")
            PrintLine(3, sTotalPage(iSourceSiteCount) & vbTab & "1")
        Next iSourceSiteCount
        FileClose(2, 3)

    End Sub
    ''' <summary>
    ''' Three steps share the arrays: page lines become source values in the source ADM, in file
    ''' order; each link becomes a source, tab, target pair with the target in the target ADM and is
    ''' stored once in a trie; the pairs are written back grouped by source. The codes the helpers
    ''' accept are 0 URL, 1 domain, 2 site, 3 STLD, 4 TLD and 5 directory. Because pairs are stored
    ''' once, two pages of the same site both linking to another site give a single link when saving
    ''' site to site.
    ''' </summary>
    Public Sub LoadLinkStructureFileAndSaveAsDifferentADM(ByRef sSourceLinkStructureFileNameAndPath As String, _
        iLinkSourceADM As Integer, ByVal iLinkTargetADM As Integer, _
        ByVal bConvertSourceToLowerCase As Boolean, _
        ByVal bConvertTargetToLowerCase As Boolean, ByRef sTargetLinkStructureFileNameAndPath As String)
        'Loads a link structure file and saves it as a different ADM

        Dim sLink() As String, iLinkLessPtr() As Integer, iLinkMorePtr() As Integer, iLinkCount As Integer
        Dim iMaxLinks As Integer = 50000
        Dim asPage() As String, iPageCount As Integer, iMaxPages As Integer = 10000

        Call LoadPagesIntoArray(sSourceLinkStructureFileNameAndPath, iLinkSourceADM, bConvertSourceToLowerCase, asPage, iPageCount, iMaxPages)

        Call LoadLinksIntoLinkArray(sSourceLinkStructureFileNameAndPath, iLinkTargetADM, bConvertTargetToLowerCase, _
            asPage, iPageCount, sLink, iLinkLessPtr, iLinkMorePtr, iLinkCount, iMaxLinks)

        Call PrintLinkArrayToLinkStructureFile(sLink, iLinkCount, sTargetLinkStructureFileNameAndPath)
    End Sub

    ''' <summary>
    ''' The source is first renamed to its name without extension plus _unpruned.txt; if that move
    ''' fails, for example because that file already exists, the routine returns without changing
    ''' anything. The kept lines are then written under the original name.
    ''' </summary>
    Public Sub PruneSpamLinkTargets(ByRef sSourceLinkStructureFileNameAndPath As String, ByRef sListOfBadSites As String)
        'Removes from a link structure file all links that contain any of the listed spam sites.
        'The original file is kept with the ending _unpruned.txt.

        Dim sUnprunedLinkStructureFileNameAndPath As String = s_ChopFileNameExtension(sSourceLinkStructureFileNameAndPath) & "_unpruned.txt"
        Dim Line As String, i As Integer, bSaveLine As Boolean
        ' An empty entry, as from two bars in a row, never matches: IndexOf of an empty string is
        ' 0, and the test below needs a position above 0.
        Dim sBadSite() As String = sListOfBadSites.Split(CChar("|"))

        Try 'Move the source file to the unpruned file name.
            System.IO.File.Move(sSourceLinkStructureFileNameAndPath, sUnprunedLinkStructureFileNameAndPath)
            Application.DoEvents()
        Catch ex As Exception
            Exit Sub
        End Try

        Dim sr As New System.IO.StreamReader(sUnprunedLinkStructureFileNameAndPath)
        Dim sw As New System.IO.StreamWriter(sSourceLinkStructureFileNameAndPath)

        Line = sr.ReadLine()
        Do While Line IsNot Nothing
            'Check if the link contains a spam site and remove it from the save file.
            bSaveLine = True
            If Line.Length > 2 Then
                ' Only link lines longer than two characters are tested; page lines and shorter
                ' lines are always kept. The leading tab puts any real match at position 1 or
                ' later.
                If Line.IndexOf(vbTab) = 0 Then 'This is a link line
                    For i = 0 To UBound(sBadSite)
                        If Line.IndexOf(sBadSite(i)) > 0 Then
                            bSaveLine = False
                            Exit For
                        End If
                    Next
                End If
            End If
            If bSaveLine Then sw.WriteLine(Line)
            Line = sr.ReadLine()
        Loop

        sr.Close()
        sw.Close()
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Each entry is a source, a tab and a target. After the index sort, equal sources sit
    ''' together; targets are written as link lines and, whenever the source changes and after the
    ''' last entry, the source is written with a tab and 1. Entries b-x, a-y and a-z give the lines
    ''' tab y, tab z, a tab 1, tab x, b tab 1. With no entries an empty file is created.
    ''' </summary>
    Public Sub PrintLinkArrayToLinkStructureFile(ByRef sLink() As String, iLinkCount As Integer, sTargetLinkStructureFileNameAndPath As String)
        Dim iPageLink(iLinkCount) As Integer, sSourcePage As String, sSourcePageAndLink() As String, iSource As Integer
        Dim bMatchInstruction As Boolean = False
        Dim swOutFile As System.IO.StreamWriter

        'The iPageLink is simply used to sort the link structure file so that it is arranged by source page
        'rather than the target page, the sorted file order being essential for the pages to be read in in the ensuing analyses.
        For iSource = 1 To iLinkCount
            iPageLink(iSource) = iSource
        Next iSource
        Sort.QuickSortStringsViaIndex(sLink, iPageLink, 1, iLinkCount)

        swOutFile = New System.IO.StreamWriter(sTargetLinkStructureFileNameAndPath)

        If iLinkCount >= 1 Then
            ' The first entry's target is written before any comparison, and sSourcePage then
            ' tracks the block being written.
            sSourcePageAndLink = Split(sLink(iPageLink(1)), vbTab)
            swOutFile.WriteLine(vbTab & sSourcePageAndLink(1))
            sSourcePage = sSourcePageAndLink(0)

            For iSource = 2 To iLinkCount
                sSourcePageAndLink = Split(sLink(iPageLink(iSource)), vbTab)

                If sSourcePageAndLink(0) <> sSourcePage Then
                    swOutFile.WriteLine(sSourcePage & vbTab & "1")
                    sSourcePage = sSourcePageAndLink(0)
                End If
                swOutFile.WriteLine(vbTab & sSourcePageAndLink(1))
            Next iSource
            swOutFile.WriteLine(sSourcePage & vbTab & "1")
        End If

        swOutFile.Close()
    End Sub

    ''' <summary>
    ''' iPage starts at 1 and moves on at each page line, so it always names the page that the
    ''' following links belong to, matching the numbering of LoadPagesIntoArray. Each link is stored
    ''' as the converted page, a tab and the link converted to iTargetADM, once per distinct pair,
    ''' so iLinkCount counts distinct pairs. iLinkCount is not reset here and must start at 0; a
    ''' code outside 0 to 5 stores the line as read, leading tab included.
    ''' </summary>
    Public Sub LoadLinksIntoLinkArray(ByRef sSourceLinkStructureFileNameAndPath As String, ByVal iTargetADM As Integer, ByVal bConvertTargetToLowerCase As Boolean, _
                                      ByRef sPageArray() As String, ByRef iPageCount As Integer, ByRef sLinkArray() As String, ByRef iLinkLessPtr() As Integer, ByRef iLinkMorePtr() As Integer, ByRef iLinkCount As Integer, _
                                      ByRef iMaxLinks As Integer)
        'The sPageArray() and iPageCount have been filled by the subroutine LoadPagesIntoArray before calling this sub.
        ReDim sLinkArray(iMaxLinks)
        ReDim iLinkLessPtr(iMaxLinks)
        ReDim iLinkMorePtr(iMaxLinks)

        Dim swLSF As New System.IO.StreamReader(sSourceLinkStructureFileNameAndPath)
        Dim Line As String = swLSF.ReadLine()
        Dim iPage As Integer = 1 'This is the page currently in the sPageArray.

        Do While Line IsNot Nothing
            If Line <> "" Then
                If Line.Substring(0, 1) <> vbTab Then
                    iPage += 1
                Else
                    'A link line
                    If iLinkCount = iMaxLinks Then
                        iMaxLinks = iMaxLinks * 2
                        ReDim Preserve sLinkArray(iMaxLinks)
                        ReDim Preserve iLinkLessPtr(iMaxLinks)
                        ReDim Preserve iLinkMorePtr(iMaxLinks)
                    End If

                    ' Lowercasing here touches only the link; the page part was already converted
                    ' by LoadPagesIntoArray under its own flag.
                    If bConvertTargetToLowerCase Then Line = Line.ToLower
                    Select Case iTargetADM
                        Case 0 'URL
                            Line = sPageArray(iPage) & vbTab & Line.Substring(1)
                        Case 5 'Directory
                            Line = sPageArray(iPage) & vbTab & s_GetDirectoryFromURL(Line.Substring(1), True, False)
                        Case 1 'Domain
                            Line = sPageArray(iPage) & vbTab & s_DomainNameOfURL(Line.Substring(1), True, False)
                        Case 2 'Site
                            Line = sPageArray(iPage) & vbTab & s_SiteofURL(Line.Substring(1))
                        Case 3 'STLD
                            Line = sPageArray(iPage) & vbTab & s_STLDofURL(Line.Substring(1))
                        Case 4 'TLD
                            Line = sPageArray(iPage) & vbTab & s_TLDofURL(Line.Substring(1))
                    End Select

                    Call Trie.i_GetTriePositionForString(Line, sLinkArray, iLinkLessPtr, iLinkMorePtr, iLinkCount, False)
                End If
            End If
            Line = swLSF.ReadLine()
        Loop
        swLSF.Close()

    End Sub
    ''' <summary>
    ''' Stores one entry per page line, numbered from 1 in file order and reduced to the chosen ADM.
    ''' Every page line must contain a tab, since the text before it is the page. iPageCount must
    ''' start at 0, and a code outside 0 to 5 leaves the entry empty.
    ''' </summary>
    Public Sub LoadPagesIntoArray(ByRef sSourceLinkStructureFileNameAndPath As String, ByVal iADM As Integer, ByVal bConvertToLowerCase As Boolean, ByRef sPageArray() As String, ByRef iPageCount As Integer, ByRef iMaxPages As Integer)
        ReDim sPageArray(iMaxPages)

        Dim swLSF As New System.IO.StreamReader(sSourceLinkStructureFileNameAndPath)
        Dim Line As String = swLSF.ReadLine()

        Do While Line IsNot Nothing
            If Line <> "" Then
                If Line.Substring(0, 1) <> vbTab Then
                    iPageCount = iPageCount + 1
                    If iPageCount > iMaxPages Then
                        iMaxPages = iMaxPages * 2
                        ReDim Preserve sPageArray(iMaxPages)
                    End If
                    If bConvertToLowerCase Then Line = Line.ToLower
                    Select Case iADM
                        Case 0 'URL
                            sPageArray(iPageCount) = Line.Substring(0, Line.IndexOf(vbTab))
                        Case 5 'Directory
                            sPageArray(iPageCount) = s_GetDirectoryFromURL(Line.Substring(0, Line.IndexOf(vbTab)), True, False)
                        Case 1 'Domain
                            sPageArray(iPageCount) = s_DomainNameOfURL(Line.Substring(0, Line.IndexOf(vbTab)), True, False)
                        Case 2 'Site
                            sPageArray(iPageCount) = s_SiteofURL(Line.Substring(0, Line.IndexOf(vbTab)))
                        Case 3 'STLD
                            sPageArray(iPageCount) = s_STLDofURL(Line.Substring(0, Line.IndexOf(vbTab)))
                        Case 4 'TLD
                            sPageArray(iPageCount) = s_TLDofURL(Line.Substring(0, Line.IndexOf(vbTab)))
                    End Select
                End If
            End If
            Line = swLSF.ReadLine()
        Loop
        swLSF.Close()
    End Sub

    ''' <summary>
    ''' Reads the first eight tab-separated columns of each data row and writes those eight back in
    ''' the same order and formats, so only row order changes and empty cells come back as zeros.
    ''' The key adds the fourth and eighth columns, which in the layout
    ''' MakeComparativeFrequencySummaryFile writes when the first file has a weight column are the
    ''' two share columns: 0.2 and 0.1 give 0.3. The file is rewritten through a temporary copy
    ''' named with temp appended.
    ''' </summary>
    Public Sub ReorderCumulativeSummaryFileByCumulativePercent(ByRef sCumulativeSummaryFile As String)
        'This opens a cumulative file, sorts it by the sum of its two percentage columns and saves it again

        Dim iDataRows As Integer = i_CountLinesInFile(sCumulativeSummaryFile, False) - 1

        Dim iPtr As Integer, iDataToPrint As Integer

        Dim iValue(iDataRows) As Integer, iPercent(iDataRows) As Integer
        Dim iCumulativePercent(iDataRows) As Single, iWeight(iDataRows) As Single, iCumulativeWeight(iDataRows) As Single
        Dim fWeightedPercent(iDataRows) As Single, fSortValue(iDataRows) As Single, iPercentWeight(iDataRows) As Single
        Dim sLabel(iDataRows) As String, iIndexX(iDataRows) As Integer
        Dim sFrequencyLine As String, sFrequencyLabels() As String

        Rename(sCumulativeSummaryFile, sCumulativeSummaryFile & "temp")
        FileOpen(1, sCumulativeSummaryFile & "temp", OpenMode.Input)
        FileOpen(2, sCumulativeSummaryFile, OpenMode.Output)

        sFrequencyLine = LineInput(1)
        PrintLine(2, sFrequencyLine)

        Do Until EOF(1)
            sFrequencyLine = LineInput(1)

            If sFrequencyLine <> "" Then
                iPtr = iPtr + 1
                sFrequencyLabels = Split(sFrequencyLine, vbTab)
                iCumulativePercent(iPtr) = Val(sFrequencyLabels(0))
                sLabel(iPtr) = sFrequencyLabels(1)
                iValue(iPtr) = Val(sFrequencyLabels(2))
                iCumulativeWeight(iPtr) = Val(sFrequencyLabels(3))
                iPercentWeight(iPtr) = Val(sFrequencyLabels(4))
                iWeight(iPtr) = Val(sFrequencyLabels(5))
                iPercent(iPtr) = Val(sFrequencyLabels(6))
                fWeightedPercent(iPtr) = Val(sFrequencyLabels(7))
                ' A share missing from an unmatched row reads as 0, so such rows sort by their one
                ' share alone.
                fSortValue(iPtr) = iCumulativeWeight(iPtr) + fWeightedPercent(iPtr)
                iIndexX(iPtr) = iPtr
            End If
        Loop

        FileClose(1)

        Sort.QuickSortSingleViaIndex(fSortValue, iIndexX, 1, iPtr)

        ' Writing from the last sorted position back to the first reverses the order the sort
        ' leaves.
        For iDataToPrint = iPtr To 1 Step -1
            PrintLine(2, Format(iCumulativePercent(iIndexX(iDataToPrint)), "#.000") & vbTab & sLabel(iIndexX(iDataToPrint)) & vbTab _
            & Format(iValue(iIndexX(iDataToPrint)), "") & vbTab & Format(iCumulativeWeight(iIndexX(iDataToPrint)), "0.000000") & vbTab _
            & Format(iPercentWeight(iIndexX(iDataToPrint)), "#.0") & vbTab & Format(iWeight(iIndexX(iDataToPrint)), "#.000") & vbTab & Format(iPercent(iIndexX(iDataToPrint)), "") & vbTab _
            & Format(fWeightedPercent(iIndexX(iDataToPrint)), "0.000000"))
        Next iDataToPrint

        FileClose(2)
        Kill(sCumulativeSummaryFile & "temp")
    End Sub
    ''' <summary>
    ''' Copies every line that contains sMatchText; with iMatchAtEndOnly set, only when the first
    ''' occurrence ends right at the first tab, so the first field must end with the text.
    ''' </summary>
    Public Sub CopyLinesInFileContainingText(ByRef sInputFileName As String, ByRef sOutputFileName As String, ByRef sMatchText As String, ByRef iMatchAtEndOnly As Integer)
        Dim sLine As String

        FileOpen(1, sInputFileName, OpenMode.Input)
        FileOpen(2, sOutputFileName, OpenMode.Output)

        Do Until EOF(1)
            sLine = LineInput(1)
            If InStr(sLine, sMatchText) > 0 Then
                If iMatchAtEndOnly Then
                    If InStr(sLine, sMatchText) + Len(sMatchText) = InStr(sLine, vbTab) Then
                        PrintLine(2, sLine)
                    End If
                Else
                    PrintLine(2, sLine)
                End If
            End If
        Loop
        FileClose(2)
        FileClose(1)
    End Sub
    ''' <summary>
    ''' Splits on carriage return plus line feed and drops a single empty final piece: a, newline,
    ''' b, newline splits into a, b and an empty piece, so iArrayDim becomes 2 with sArray(1) a and
    ''' sArray(2) b. Empty text sets the count to 0 and leaves sArray as it was.
    ''' </summary>
    Public Sub LoadMultiLineTextIntoArray(ByRef sText As String, ByRef sArray() As String, ByRef iArrayDim As Integer)
        'The first line of the list is put into sArray(1)
        If sText = "" Then
            iArrayDim = 0
        Else
            Dim sLine() As String, i As Integer
            sLine = Split(sText, vbNewLine)
            iArrayDim = UBound(sLine) + 1
            'Avoids counting an empty final line
            If sLine(iArrayDim - 1) = "" Then iArrayDim = iArrayDim - 1
            ReDim sArray(iArrayDim)
            For i = 0 To (iArrayDim - 1)
                sArray(i + 1) = sLine(i)
            Next
        End If
    End Sub
    Public Function i_URLContainsAtLeastOneStringFromArray(ByRef sURL As String, ByRef sArray() As String, ByRef iArrayDim As Integer) As Integer
        Dim i As Integer
        For i = 1 To iArrayDim
            ' InStr with an empty search string reports a match at position 1, so empty entries
            ' would match every URL; the inner test skips them. The result is -1 on the first real
            ' match, otherwise the default 0.
            If InStr(sURL, sArray(i)) > 0 Then
                If sArray(i) <> "" Then
                    i_URLContainsAtLeastOneStringFromArray = -1
                    Exit For
                End If
            End If
        Next i
    End Function
    ''' <summary>
    ''' Keeps the first iHeaderRowCount lines in place and rewrites the data rows ordered by the
    ''' whole number at the start of each, writing from the last sorted position to the first. Rows
    ''' without a tab are dropped, and a missing file is left alone. The rewrite goes through a
    ''' temporary copy named with temp appended, which is deleted afterwards.
    ''' </summary>
    Public Sub ReorderFileByFirstColumnNumber(ByRef sFileName As String, ByRef iHeaderRowCount As Integer)
        'Sorts the data rows of a file in descending order of the number in their first column.
        Dim iPosition() As Integer, sLine() As String
        If Dir(sFileName) = "" Then Exit Sub

        Dim iDataRows As Integer = i_CountLinesInFile(sFileName, False) - iHeaderRowCount
        Dim i As Integer, k As Integer
        Dim sHeadings As String

        ReDim sLine(iDataRows)
        ReDim iPosition(iDataRows)
        Dim iSortValue(iDataRows) As Integer
        'The iPosition is the row that needs to be sorted.
        'iSortValue() is the number that the rows are sorted by.

        Rename(sFileName, sFileName & "temp")
        FileOpen(1, sFileName & "temp", OpenMode.Input)
        FileOpen(2, sFileName, OpenMode.Output)

        For i = 1 To iHeaderRowCount
            sHeadings = LineInput(1)
            PrintLine(2, sHeadings)
        Next

        iDataRows = 0
        Do Until EOF(1)
            sHeadings = LineInput(1)

            k = InStr(sHeadings, vbTab)
            If k > 0 Then
                iDataRows = iDataRows + 1
                sLine(iDataRows) = sHeadings
                ' Val reads the leading number of the first column, so a non-numeric first column
                ' sorts as 0 and a decimal part is rounded into the Integer key.
                iSortValue(iDataRows) = Val(Left(sHeadings, k - 1))
                iPosition(iDataRows) = iDataRows
            End If
        Loop
        FileClose(1)

        Call Sort.QuickSortNumbersViaIndex(iSortValue, iPosition, 1, iDataRows)

        For k = iDataRows To 1 Step -1
            PrintLine(2, sLine(iPosition(k)))
        Next

        FileClose(2)

        Kill(sFileName & "temp")
    End Sub
    ''' <summary>
    ''' Same procedure keyed on column iLongColumnToSort, counted from 1. Blank rows are dropped,
    ''' and a row with too few columns raises a message box and is dropped as well.
    ''' </summary>
    Public Sub ReorderFileByColumnNumber(ByRef sFileName As String, ByRef iHeaderRowCount As Integer, ByRef iLongColumnToSort As Integer)
        'Sorts the data rows of a file in descending order of the number in column iLongColumnToSort (the first column is 1).
        Dim iPosition() As Integer, sLine() As String
        If Dir(sFileName) = "" Then Exit Sub

        Dim iDataRows As Integer = i_CountLinesInFile(sFileName, False) - iHeaderRowCount
        Dim i As Integer, k As Integer
        Dim sHeadings As String, sh() As String
        ReDim sLine(iDataRows)
        ReDim iPosition(iDataRows)
        Dim iSortValue(iDataRows) As Integer
        'The iPosition is the row that needs to be sorted.
        'iSortValue() is the number that the rows are sorted by.

        Rename(sFileName, sFileName & "temp")
        FileOpen(1, sFileName & "temp", OpenMode.Input)
        FileOpen(2, sFileName, OpenMode.Output)

        For i = 1 To iHeaderRowCount
            sHeadings = LineInput(1)
            PrintLine(2, sHeadings)
        Next

        iDataRows = 0
        Do Until EOF(1)
            sHeadings = LineInput(1)

            k = InStr(sHeadings, vbTab)

            If sHeadings <> "" Then
                sh = Split(sHeadings, vbTab)
                ' The split has UBound plus 1 columns, so asking for column 4 needs at least four
                ' fields.
                If iLongColumnToSort > UBound(sh) + 1 Then
                    MsgBox("ReorderFileByColumnNumber System error trying to sort" & sFileName & "! Trying to sort on column that is incomplete or does not exist: " & Format(iLongColumnToSort, ""))
                Else
                    iDataRows = iDataRows + 1
                    iSortValue(iDataRows) = Val(sh(iLongColumnToSort - 1))
                    sLine(iDataRows) = sHeadings
                    iPosition(iDataRows) = iDataRows
                End If
            End If
        Loop
        FileClose(1)

        Call Sort.QuickSortNumbersViaIndex(iSortValue, iPosition, 1, iDataRows)

        For k = iDataRows To 1 Step -1
            PrintLine(2, sLine(iPosition(k)))
        Next

        FileClose(2)

        Kill(sFileName & "temp")
    End Sub
    ''' <summary>
    ''' Returns everything up to and including the last backslash: c:\data\f.txt gives c:\data\. A
    ''' name with no backslash gives an empty string, and forward slashes are not separators here.
    ''' </summary>
    Public Function s_CutFileNameToDirectoryWithSlash(ByRef sFileName As String) As String
        Dim i As Integer
        s_CutFileNameToDirectoryWithSlash = ""
        For i = Len(sFileName) To 1 Step -1
            If Mid(sFileName, i, 1) = "\" Then
                s_CutFileNameToDirectoryWithSlash = Left(sFileName, i)
                Exit For
            End If
        Next
    End Function
    Public Function s_GetDirectoryFromURL(ByRef sURL As String, Optional ByVal bRemoveInitialDot As Boolean = False, Optional ByVal bChopWWW As Boolean = False) As String
        'Gets the directory name from a URL. Optionally removes the initial dot.
        'Used to replace s_SiteOfUrl as it returned just the domain name of a URL and not its directory
        Dim iPos As Integer
        Dim sDomainName As String
        Dim iSlash As Integer

        iPos = InStr(sURL, "//")
        ' A // beyond the eighth character is not taken as a protocol marker and is left in place.
        If iPos > 0 AndAlso iPos <= 8 Then
            sDomainName = Mid(sURL, iPos + 2)
        Else
            sDomainName = sURL
        End If

        iSlash = sDomainName.LastIndexOf("/")
        ' LastIndexOf is 0-based, so a slash at the very start is not treated as a path separator.
        If iSlash > 0 Then
            'Remove a final file name, a query or a trailing slash
            If sDomainName.LastIndexOf(".") > iSlash OrElse sDomainName.LastIndexOf("?") > iSlash OrElse sDomainName.LastIndexOf("&") > iSlash _
                OrElse (sDomainName.Length - 1) = iSlash Then
                sDomainName = sDomainName.Substring(0, iSlash)
            End If
        End If

        iPos = InStr(sDomainName, "@")
        If iPos > 0 Then sDomainName = Mid(sDomainName, iPos + 1)

        iPos = InStr(sDomainName, ":")
        If iPos > 0 Then sDomainName = Left(sDomainName, iPos - 1)

        If bRemoveInitialDot AndAlso sDomainName.IndexOf(".") = 0 Then
            s_GetDirectoryFromURL = sDomainName.Substring(1)
        ElseIf bChopWWW AndAlso sDomainName.IndexOf("www.") = 0 Then
            s_GetDirectoryFromURL = sDomainName.Substring(4)
        Else
            s_GetDirectoryFromURL = sDomainName
        End If
    End Function
    ''' <summary>
    ''' Because the parameter is ByRef, the trimmed name is written back to the caller's variable.
    ''' Names shorter than four characters, such as c:\, and names with no separator give an empty
    ''' string.
    ''' </summary>
    Public Function s_FolderParent(ByRef sFoldername As String) As String
        'Returns the parent folder from a full directory name with each folder in the directory separated by "\" or "/"
        'When no parent exists, it returns an empty string
        'It removes any trailing "\".
        Dim i As Integer
        If sFoldername Is Nothing OrElse sFoldername.Length < 4 Then Return ""

        ' TrimEnd drops trailing backslashes, keeping a leading one: c:\windows\system\ gives c:\windows.
        sFoldername = sFoldername.TrimEnd(CChar("\"))
        i = sFoldername.LastIndexOfAny({"\"c, "/"c})
        If i < 0 Then
            Return ""
        Else
            Return sFoldername.Substring(0, i)
        End If
    End Function
    ''' <summary>
    ''' Returns the text before the last forward or back slash, without that slash: c:\data\f.txt
    ''' gives c:\data. Names shorter than four characters or with no separator give an empty string.
    ''' </summary>
    Public Function s_FolderOfFile(ByRef sFilename As String) As String
        'Given a FilenameAndPath, this gets the folder in which the file is located.
        'Does not check whether the filename is actually a filename and not a folder.
        Dim i As Integer
        If sFilename Is Nothing OrElse sFilename.Length < 4 Then Return ""

        i = sFilename.LastIndexOfAny({"\"c, "/"c})
        If i < 0 Then
            Return ""
        Else
            Return sFilename.Substring(0, i)
        End If
    End Function
    ''' <summary>
    ''' Slashes are unified to backslashes and trimmed from both ends before the search, so
    ''' c:/windows/system/ gives system, while folder\ trims to folder, has no separator and gives
    ''' an empty string.
    ''' </summary>
    Public Function s_FolderFinalOfDirectory(ByVal sFilenameAndPath As String) As String
        'Given a directory name, returns its final folder after removing any trailing "\"
        'Therefore both c:\windows\system and c:\windows\system\ return system.
        Dim i As Integer
        If sFilenameAndPath Is Nothing OrElse sFilenameAndPath.Length < 4 Then Return ""
        sFilenameAndPath = sFilenameAndPath.Replace("/", "\").Trim(CChar("\"))

        i = sFilenameAndPath.LastIndexOf("\")
        If i < 0 Then
            Return ""
        Else
            Return sFilenameAndPath.Substring(i + 1)
        End If
    End Function
    ''' <summary>
    ''' For c:\windows\system the last backslash is at 10 and the one before it at 2, so the seven
    ''' characters between give windows. With only one separator, as in c:\windows, the result is
    ''' empty.
    ''' </summary>
    Public Function s_FolderPenultimateOfDirectory(ByVal sFilenameAndPath As String) As String
        'Given a directory name, returns the folder before the final folder after removing any trailing "\"
        'Therefore c:\windows\system\ would return windows.
        Dim i As Integer, j As Integer
        If sFilenameAndPath Is Nothing OrElse sFilenameAndPath.Length < 4 Then Return ""
        sFilenameAndPath = sFilenameAndPath.Replace("/", "\").Trim(CChar("\"))

        i = sFilenameAndPath.LastIndexOf("\")
        If i < 0 Then
            Return ""
        Else
            j = sFilenameAndPath.LastIndexOf("\", i - 1)
            If j < 0 Then
                Return ""
            Else
                Return sFilenameAndPath.Substring(j + 1, i - j - 1)
            End If
        End If
    End Function
    ''' <summary>
    ''' c:\data\f.txt gives data. With only one separator, as in data\f.txt, the whole remaining
    ''' directory data is returned.
    ''' </summary>
    Public Function s_FolderFinalOfFile(ByRef sFilename As String) As String
        'This returns the name of the folder that holds the file in sFilename.
        'Does not check whether sFilename is actually a file in a folder.
        Dim i As Integer, sDirectory As String
        If sFilename Is Nothing OrElse sFilename.Length < 4 Then Return ""

        i = sFilename.LastIndexOfAny({"\"c, "/"c})
        If i < 0 Then
            Return ""
        Else
            sDirectory = sFilename.Substring(0, i)
            i = sDirectory.LastIndexOfAny({"\"c, "/"c})
            If i < 0 Then
                Return sDirectory
            Else
                Return sDirectory.Substring(i + 1)
            End If
        End If
    End Function
    Public Function s_DomainNameOfURL(ByRef sURL As String, Optional ByVal bRemoveInitialDot As Boolean = False, Optional ByVal bChopWWW As Boolean = False) As String
        'Gets a Domain Name from a URL. Optionally removes the initial dot.
        Dim iPos As Integer
        Dim DomainName As String

        iPos = InStr(sURL, "//")
        If iPos > 0 Then
            ' A // found after the eighth character belongs to a path or query, so the text is
            ' kept whole and the slash cut below does the work.
            If iPos > 8 Then
                DomainName = sURL
            Else
                DomainName = Mid(sURL, iPos + 2)
            End If
        Else
            DomainName = sURL
        End If

        ' Only the first slash matters, so everything from the path on is dropped.
        iPos = InStr(DomainName, "/")
        If iPos > 0 Then DomainName = Left(DomainName, iPos - 1)

        iPos = InStr(DomainName, "@")
        If iPos > 0 Then DomainName = Mid(DomainName, iPos + 1)

        iPos = InStr(DomainName, ":")
        If iPos > 0 Then DomainName = Left(DomainName, iPos - 1)

        If bRemoveInitialDot AndAlso DomainName.IndexOf(".") = 0 Then
            s_DomainNameOfURL = DomainName.Substring(1)
        ElseIf bChopWWW AndAlso DomainName.IndexOf("www.") = 0 Then
            s_DomainNameOfURL = DomainName.Substring(4)
        Else
            s_DomainNameOfURL = DomainName
        End If

    End Function
    Public Function s_GetProtocolFromURL(ByRef sURL As String) As String
        'This gets the protocol including :// from a URL
        Dim Result As Integer = sURL.IndexOf("://")
        If Result > 0 Then
            s_GetProtocolFromURL = sURL.Substring(0, Result + 3)
        Else
            s_GetProtocolFromURL = ""
        End If
    End Function
    Public Function s_StripHTTPIfExists(ByRef sDomainNameOrURL As String) As String
        If sDomainNameOrURL.Length > 8 AndAlso sDomainNameOrURL.Substring(0, 7).ToLower = "http://" Then
            s_StripHTTPIfExists = sDomainNameOrURL.Substring(7)
        ElseIf sDomainNameOrURL.Length > 8 AndAlso sDomainNameOrURL.Substring(0, 8).ToLower = "https://" Then
            s_StripHTTPIfExists = sDomainNameOrURL.Substring(8)
        ElseIf sDomainNameOrURL.Length > 8 AndAlso sDomainNameOrURL.Substring(0, 6).ToLower = "ftp://" Then
            s_StripHTTPIfExists = sDomainNameOrURL.Substring(6)
        Else
            s_StripHTTPIfExists = sDomainNameOrURL
        End If
    End Function
    Public Function s_GetFullURLFromShortURL(ByRef sShortURL As String) As String
        If Left(sShortURL, 1) = "." Then
            s_GetFullURLFromShortURL = "http://www" & sShortURL
        Else
            s_GetFullURLFromShortURL = "http://" & sShortURL
        End If
    End Function
    ''' <summary>
    ''' Unlike s_StripHTTPIfExists the protocol test here is case-sensitive. After the slash cut
    ''' only the host part remains, and the colon rule below then chooses between a port and a
    ''' prefix.
    ''' </summary>
    Public Function s_FullDomain(ByRef sPartialURL As String) As String
        'This strips out http://, https:// and any trailing content after a "/" and fixes site:domain:IP
        s_FullDomain = sPartialURL

        'Strip protocols
        If Len(sPartialURL) > 7 AndAlso Left(sPartialURL, 7) = "http://" Then
            s_FullDomain = Mid(sPartialURL, 8)
        ElseIf Len(sPartialURL) > 8 AndAlso Left(sPartialURL, 8) = "https://" Then
            s_FullDomain = Mid(sPartialURL, 9)
        End If

        'Strips everything following the first forward slash
        If InStr(s_FullDomain, "/") > 0 Then
            s_FullDomain = Left(s_FullDomain, InStr(s_FullDomain, "/") - 1)
        End If

        'Handle a colon: a short port number is removed, otherwise the text before the colon is removed.
        If InStr(s_FullDomain, ":") > 0 Then
            If InStr(s_FullDomain, ":") < Len(s_FullDomain) - 4 Then
                s_FullDomain = Mid(s_FullDomain, InStr(s_FullDomain, ":") + 1)
            Else
                'IP:port is used in the domain name portion.
                s_FullDomain = Left(s_FullDomain, InStr(s_FullDomain, ":") - 1)
            End If
        End If

    End Function
    Public Function s_ChopFileName(ByRef sPartialURLOrFileName As String) As String
        'This function cuts off the file name but not the directory from a filename or www.site.com/dir1/dir2/file.xyz
        'It can change a local full pathname to a full directory or a partial URL to its directory

        Dim i As Integer
        i = InStr(sPartialURLOrFileName, "/")
        If i = 0 Then
            If InStr(sPartialURLOrFileName, "\") = 0 Then
                s_ChopFileName = sPartialURLOrFileName
                Exit Function
            End If
        End If

        ' The loop stops at the first forward slash, which is itself a separator, so the scan
        ' always ends inside the loop when one exists.
        For i = Len(sPartialURLOrFileName) To InStr(sPartialURLOrFileName, "/") Step -1
            Select Case Mid(sPartialURLOrFileName, i, 1)
                Case "\", "/"
                    s_ChopFileName = Left(sPartialURLOrFileName, i - 1)
                    Exit Function
            End Select

        Next
        s_ChopFileName = Left(sPartialURLOrFileName, InStr(sPartialURLOrFileName, "/") - 1)

    End Function
    Public Function i_ValidateDomain(ByRef sDomain As String) As Integer
        'Returns 4 if the domain name is invalid, 1 if it starts with a "." and 0 otherwise.
        Dim DotInsertionPoint As Integer, Character As Integer, IsFirst As Integer
        Dim atEmail As Integer, atPort As Integer
        If Len(sDomain) < 4 Then
            i_ValidateDomain = 4
            Exit Function
        ElseIf Left(sDomain, 1) = "." Then
            IsFirst = 1
        End If


        For Character = 1 To Len(sDomain)
            Select Case Mid(sDomain, Character, 1)
                ' Only letters, digits, hyphen, colon, at sign and dot are allowed; any other
                ' character, such as an underscore or a slash, ends the check at once with 4.
                Case "0" To "9", "a" To "z", "A" To "Z", "-"
                    DotInsertionPoint = 0
                Case ":" 'Take account of www.bbc.co.uk:81 where 81 is an unusual HTTP port.
                    DotInsertionPoint = 0
                    atPort = atPort + 1
                    If Character = 1 Then IsFirst = 4
                    If Character = Len(sDomain) Then IsFirst = 4
                Case "@" 'Take account of info@bbc.co.uk
                    DotInsertionPoint = 0
                    atEmail = atEmail + 1
                    If Character = 1 Then IsFirst = 4
                    If Character = Len(sDomain) Then IsFirst = 4
                Case "." 'Two dots in a row make the name invalid.
                    If DotInsertionPoint = 1 Then
                        i_ValidateDomain = 4
                        Exit Function
                    Else
                        DotInsertionPoint = 1
                    End If
                Case Else
                    i_ValidateDomain = 4
                    Exit Function
            End Select
        Next

        'It handles info@bbc.co.uk:8081 or info@bbc.co.uk but not info@bbc.co.uk:45@421
        If atEmail > 1 Then
            i_ValidateDomain = 4
            Exit Function
        ElseIf atEmail = 1 And atPort = 0 Then
            i_ValidateDomain = 4
            Exit Function
        ElseIf atPort > 2 Then
            i_ValidateDomain = 4
            Exit Function
        ElseIf atPort = 2 And atEmail = 0 Then
            i_ValidateDomain = 4
            Exit Function
        ElseIf Left(sDomain, 1) = "-" Then
            i_ValidateDomain = 4
            Exit Function
        ElseIf Right(sDomain, 1) = "." Then
            i_ValidateDomain = 4
            Exit Function
        ElseIf Right(sDomain, 1) = "-" Then
            i_ValidateDomain = 4
            Exit Function
        Else
            i_ValidateDomain = IsFirst
        End If
    End Function
    Public Function i_DotCount(ByRef sDomain As String) As Integer
        Dim i As Integer
        For i = 1 To Len(sDomain)
            If Mid(sDomain, i, 1) = "." Then i_DotCount = i_DotCount + 1
        Next
    End Function
    ''' <summary>
    ''' Removes only space characters, one at a time from either end, and changes the caller's
    ''' variable; tabs are left in place.
    ''' </summary>
    Public Sub StripLeadingAndTrailingSpaces(ByRef sLine As String)
        Do While Len(sLine) > 0
            If Right(sLine, 1) = " " Then
                sLine = Left(sLine, Len(sLine) - 1)
            ElseIf Left(sLine, 1) = " " Then
                sLine = Mid(sLine, 2)
            Else
                Exit Do
            End If
        Loop
    End Sub
    Public Sub RemoveSelfLinksFromLinkStructureFilePageByPage(ByRef sSourceLinkStructureFile As String, ByRef sTargetLinkStructureFile As String, ByVal bRemoveSiteSelfLinksToo As Boolean)
        'This finds the self links by comparing each link with the Page from which it comes.
        Dim sLine, sSelf As String, i As Integer, iLinkArraySize As Integer = 100000
        Dim sLinkArray(iLinkArraySize) As String, iSourceLinkCount As Integer
        Dim sr As New System.IO.StreamReader(sSourceLinkStructureFile)
        Dim sw As New System.IO.StreamWriter(sTargetLinkStructureFile, False) 'False do not append

        sLine = sr.ReadLine

        Do While sLine IsNot Nothing
            ' Links are held until their page line arrives, then the kept ones are written before
            ' it, so the links-first layout is kept. Every other non-blank line is taken as a page
            ' line and must contain a tab; blank lines are skipped.
            If sLine.IndexOf(vbTab) = 0 Then
                iSourceLinkCount += 1
                If iSourceLinkCount = iLinkArraySize Then
                    iLinkArraySize = iLinkArraySize * 2
                    ReDim Preserve sLinkArray(iLinkArraySize)
                End If
                sLinkArray(iSourceLinkCount) = sLine.Substring(1)
            ElseIf sLine <> "" Then
                ' The page's own value is computed once per block and compared with every held
                ' link.
                If bRemoveSiteSelfLinksToo Then
                    sSelf = s_SiteofURL(sLine.Substring(0, sLine.IndexOf(vbTab)))
                    For i = 1 To iSourceLinkCount
                        If s_SiteofURL(sLinkArray(i)) <> sSelf Then
                            sw.WriteLine(vbTab & sLinkArray(i))
                        End If
                    Next i
                Else
                    sSelf = s_DomainNameOfURL(sLine.Substring(0, sLine.IndexOf(vbTab)))
                    For i = 1 To iSourceLinkCount
                        If s_DomainNameOfURL(sLinkArray(i)) <> sSelf Then
                            sw.WriteLine(vbTab & sLinkArray(i))
                        End If
                    Next i
                End If
                sw.WriteLine(sLine)
                iSourceLinkCount = 0
            End If

            sLine = sr.ReadLine
        Loop
        sr.Close()
        sw.Close()

    End Sub
    ''' <summary>
    ''' Counts how often each link target occurs and how often each source page line occurs, each
    ''' with its own trie, then writes both lists under a Freq heading in the order the index sort
    ''' leaves them, first to last. A source's count is the number of its page lines, not its number
    ''' of links. Every non-blank line not starting with a tab must contain a tab.
    ''' </summary>
    Public Sub CountSourcesAndTargetsOfLinksFromLinkStructureFile(ByRef sSourceFileName As String, ByRef sSourcesFileName As String, ByRef sTargetsFileName As String)
        'Counts the link sources and link targets in a link structure file.
        Dim Line As String, sSourcePage As String
        Dim iSourcePagesTotal As Integer, iTargetPagesTotal As Integer
        Dim iSourceDimension As Integer = 10000, iTargetDimension As Integer = 100000
        Dim sSourcePages(iSourceDimension) As String, iSourceLessPtr(iSourceDimension) As Integer, iSourceMorePtr(iSourceDimension) As Integer
        Dim iSourceFreq(iSourceDimension) As Integer, iSourceOrderPtr() As Integer, i As Integer
        Dim sTargetPages(iTargetDimension) As String, iTargetLessPtr(iTargetDimension) As Integer, iTargetMorePtr(iTargetDimension) As Integer
        Dim iTargetFreq(iTargetDimension) As Integer, iTargetOrderPtr() As Integer

        Dim sr As New System.IO.StreamReader(sSourceFileName)
        Line = sr.ReadLine
        Do While Line IsNot Nothing
            ' Lines starting with a tab are targets; after the substring the tab is gone, so the
            ' key is the target alone.
            If Line.IndexOf(vbTab) = 0 Then
                'A link line: count the link target
                If iTargetPagesTotal = iTargetDimension Then
                    iTargetDimension = iTargetDimension * 2
                    ReDim Preserve sTargetPages(iTargetDimension), iTargetLessPtr(iTargetDimension), iTargetMorePtr(iTargetDimension)
                    ReDim Preserve iTargetFreq(iTargetDimension)
                End If
                sSourcePage = Line.Substring(1)
                Trie.i_GetTriePositionForStringAndRecordCount(sSourcePage, 1, sTargetPages, iTargetFreq, iTargetLessPtr, iTargetMorePtr, iTargetPagesTotal)
            ElseIf Line <> "" Then
                If iSourcePagesTotal = iSourceDimension Then
                    iSourceDimension = iSourceDimension * 2
                    ReDim Preserve sSourcePages(iSourceDimension), iSourceLessPtr(iSourceDimension), iSourceMorePtr(iSourceDimension)
                    ReDim Preserve iSourceFreq(iSourceDimension)
                End If
                'Count the Link sources in a link structure file using a Trie.
                '=============================================================
                sSourcePage = Line.Substring(0, Line.IndexOf(vbTab))
                ' Recording 1 per line makes each frequency an occurrence count.
                Trie.i_GetTriePositionForStringAndRecordCount(sSourcePage, 1, sSourcePages, iSourceFreq, iSourceLessPtr, iSourceMorePtr, iSourcePagesTotal)
            End If
            Line = sr.ReadLine
        Loop
        sr.Close()

        ReDim iSourceOrderPtr(iSourcePagesTotal)
        For i = 1 To iSourcePagesTotal
            iSourceOrderPtr(i) = i
        Next i
        ' The frequencies are sorted through the index, so sSourcePages and iSourceFreq stay
        ' aligned and are read through iSourceOrderPtr.
        Call Sort.QuickSortNumbersViaIndex(iSourceFreq, iSourceOrderPtr, 1, iSourcePagesTotal)

        Dim sw As New System.IO.StreamWriter(sSourcesFileName)
        sw.WriteLine("Freq" & vbTab & "Link Source")
        For i = 1 To iSourcePagesTotal
            sw.WriteLine(iSourceFreq(iSourceOrderPtr(i)).ToString() + vbTab + sSourcePages(iSourceOrderPtr(i)))
        Next i
        sw.Close()

        Erase iSourceOrderPtr
        ReDim iTargetOrderPtr(iTargetPagesTotal)
        For i = 1 To iTargetPagesTotal
            iTargetOrderPtr(i) = i
        Next i
        Call Sort.QuickSortNumbersViaIndex(iTargetFreq, iTargetOrderPtr, 1, iTargetPagesTotal)

        sw = New System.IO.StreamWriter(sTargetsFileName)
        sw.WriteLine("Freq" & vbTab & "Link target")
        For i = 1 To iTargetPagesTotal
            sw.WriteLine(iTargetFreq(iTargetOrderPtr(i)).ToString() + vbTab + sTargetPages(iTargetOrderPtr(i)))
        Next i
        sw.Close()

    End Sub
    'The next two functions are used to convert sets of searches for individual sub sites into searches for links to sets of domains.
    Public Sub SelectDomainAtRandomForEachSearchAndMakeDomainInlinkSearch(ByVal sLongResultsFilename As String)
        ' The searches go next to the input file, named as the input without its extension plus
        ' searches.txt.
        Dim srInputFile As New System.IO.StreamReader(sLongResultsFilename)
        Dim swOutputFile As New System.IO.StreamWriter(s_ChopFileNameExtension(sLongResultsFilename) & " searches.txt")
        SelectDomainAtRandomForEachSearchAndMakeDomainInlinkSearch(srInputFile, swOutputFile)
        srInputFile.Close()
        swOutputFile.Close()
    End Sub
    Public Sub SelectDomainAtRandomForEachSearchAndMakeDomainInlinkSearchAllFiles(ByVal sLongResultsFilename As String)
        'Selects all the .txt results files in the folder of the given results file.
        Dim sResultsFolder As String = sLongResultsFilename.Substring(0, sLongResultsFilename.LastIndexOf("\"))
        Dim aFilesInFolder() As String = System.IO.Directory.GetFiles(sResultsFolder, "*.txt")
        Dim sResultsFile As String, srInputFile As System.IO.StreamReader
        Dim swOutputFile As New System.IO.StreamWriter(sResultsFolder & "\" & "searches.txt")

        For Each sResultsFile In aFilesInFolder
            ' The folder was listed before searches.txt was opened for writing, and any
            ' searches.txt already present is skipped by a case-insensitive name test, so the
            ' output is never read as input. Each input file is grouped on its own, so a group
            ' never spans two files.
            If String.Compare(System.IO.Path.GetFileName(sResultsFile), "searches.txt", True) <> 0 Then
                srInputFile = New System.IO.StreamReader(sResultsFile)
                SelectDomainAtRandomForEachSearchAndMakeDomainInlinkSearch(srInputFile, swOutputFile)
                srInputFile.Close()
            End If
        Next
        swOutputFile.Close()
    End Sub
    ''' <summary>
    ''' Groups consecutive lines by their third column, the search, and for each group writes one
    ''' domain-inlink search built from the first column of a randomly chosen line, then a tab and
    ''' the search text. Lines with fewer than three columns are ignored. Groups are runs of equal
    ''' searches, so the same search in two separate places produces two output lines.
    ''' </summary>
    Private Sub SelectDomainAtRandomForEachSearchAndMakeDomainInlinkSearch(ByRef srInputLongResultsFile As System.IO.StreamReader, ByRef swOutputSearchFile As System.IO.StreamWriter)
        Dim iPageArraySize As Integer = 10000
        Dim sRawPageList(iPageArraySize) As String
        Dim iRawPages As Integer 'Number of URLs in the array
        Dim iPage As Integer 'Random number so random pages are selected for link searches
        Dim sLine As String = srInputLongResultsFile.ReadLine()
        Dim sSearchInformation() As String, sSearch As String
        Do While sLine IsNot Nothing
            If sLine <> "" Then
                ' Organization and Size|Sub-sites|Results File Name|Search|Additional search term|Engine|yyyyMMdd hh:mm:ss
                If iRawPages = iPageArraySize Then
                    iPageArraySize = iPageArraySize * 2
                    ReDim Preserve sRawPageList(iPageArraySize)
                End If
                sSearchInformation = sLine.Split(CChar(vbTab))
                ' A new search value closes the previous group before the current line is added to
                ' the next one.
                If UBound(sSearchInformation) >= 2 Then
                    If iRawPages = 0 AndAlso sSearch = "" Then
                        'First line of the set of searches
                        sSearch = sSearchInformation(2)
                    ElseIf sSearch <> sSearchInformation(2) Then
                        'Send the complete search to the file
                        iPage = 1 + Int(Rnd() * iRawPages)
                        ' Int of Rnd times n is 0 to n minus 1, so the chosen index is 1 to n:
                        ' with four pages, Rnd values of 0.3 and 0.9 pick pages 2 and 4.
                        swOutputSearchFile.WriteLine(BingSearch.s_MSNDomainInlinkSearch(sRawPageList(iPage), False) & vbTab & sSearch)
                        sSearch = sSearchInformation(2)
                        iRawPages = 0
                    End If
                    'Add the page to the array that will be searched for links - one for each search line
                    iRawPages = iRawPages + 1
                    sRawPageList(iRawPages) = sSearchInformation(0)
                End If
            End If
            sLine = srInputLongResultsFile.ReadLine()
        Loop
        ' The last group has no following line to close it, so it is written here.
        If iRawPages > 0 Then
            'Write the last search to file
            iPage = 1 + Int(Rnd() * iRawPages)
            swOutputSearchFile.WriteLine(BingSearch.s_MSNDomainInlinkSearch(sRawPageList(iPage), False) & vbTab & sSearch)
        End If
    End Sub

    ''' <summary>
    ''' Reads the URL list into a trie of sites or paths, finds a category and a world category for
    ''' each from the RDF dump, and writes one row per stored site. Progress goes into the form's
    ''' title, with DoEvents so the title repaints during long reads.
    ''' </summary>
    Public Sub DmozMatchUrlsWithCategories(ByRef sURLList As String, ByRef sDmozRdf As String, ByRef sLimitingFile As String, ByRef sSaveFile As String, ByRef frmSearch As Search)

        Dim sSiteTree() As String, iSiteLessPtr() As Integer, iSiteMorePtr() As Integer, iSiteCount As Integer
        Dim sDmozCat() As String, sDmozCatWorld() As String

        frmSearch.Text = "Reading URLs..."
        Application.DoEvents()
        Call ReadAndStandardiseURLsToSite(sURLList, sSiteTree, iSiteLessPtr, iSiteMorePtr, iSiteCount)

        ' The category arrays are sized one past the site count so trie positions 1 to iSiteCount
        ' index them directly.
        ReDim sDmozCat(iSiteCount + 1)
        ReDim sDmozCatWorld(iSiteCount + 1)
        frmSearch.Text = "Matching " & iSiteCount & " URLs with Dmoz..."
        Application.DoEvents()
        Call MatchSitesWithDmozCategories(sDmozRdf, sLimitingFile, sSiteTree, iSiteLessPtr, iSiteMorePtr, sDmozCat, sDmozCatWorld, iSiteCount, frmSearch)


        Dim swOut As New System.IO.StreamWriter(sSaveFile)
        Dim i As Integer
        frmSearch.Text = "Saving " & iSiteCount & " Dmoz results"
        Application.DoEvents()
        swOut.WriteLine("Site" & vbTab & "A Category" & vbTab & "A World Category")
        For i = 1 To iSiteCount
            swOut.WriteLine(sSiteTree(i) & vbTab & sDmozCat(i) & vbTab & sDmozCatWorld(i))
        Next i
        swOut.Close()

    End Sub
    ''' <summary>
    ''' Reads the RDF line by line, taking the URL from the about attribute on an ExternalPage line
    ''' and the text inside the topic tags, and acts when the closing ExternalPage tag arrives. URLs
    ''' are reduced with URLtoSiteOrPath exactly as the site list was, so a lookup passing True can
    ''' find them. A later match for the same site overwrites the earlier category, so the last one
    ''' in the file is kept.
    ''' </summary>
    Public Sub MatchSitesWithDmozCategories(ByRef sDmozRdf As String, ByRef sLimitingFile As String, ByRef sSite() As String, ByRef iSiteLessPtr() As Integer, ByRef iSiteMorePtr() As Integer, ByRef sSiteCategory() As String, ByRef sSiteCategoryWorld() As String, ByRef iSiteCount As Integer, ByRef frmSearch As Search)
        Dim iDmozCatMax As Integer = 100000, iNew As Integer, iCand As Integer, iMatch As Integer, iSearchSiteCount As Integer
        Dim sDmozCat(iDmozCatMax) As String, iDmozCatCount As Integer, bSelectCategory As Boolean = True
        If sLimitingFile <> "" Then Call LoadSelectedDmozCategories(sLimitingFile, sDmozCat, iDmozCatCount, iDmozCatMax)

        'Could later use i_BinarySearchForStringInSortedArray but this is quick anyway.
        Dim sDmozUrl As String, sDmozTopic As String
        Dim sLine As String, iStart As Integer, iEnd As Integer
        Dim srRdfFromDmoz As New System.IO.StreamReader(sDmozRdf)
        sLine = srRdfFromDmoz.ReadLine
        Do While sLine IsNot Nothing
            If sLine.IndexOf("<ExternalPage ") >= 0 Then
                iStart = sLine.IndexOf("about=""")
                If iStart > 0 Then
                    iStart = iStart + 7
                    iEnd = sLine.IndexOf(""">")
                    If iEnd > 0 Then
                        ' iStart is moved past about= and its opening quote, seven characters, and
                        ' the URL runs up to the first quote followed by >.
                        sDmozUrl = sLine.Substring(iStart, iEnd - iStart).ToLower
                        Call URLtoSiteOrPath(sDmozUrl)
                    End If
                End If
            ElseIf sLine.IndexOf("<topic>") >= 0 Then
                iStart = sLine.IndexOf("<topic>")
                If iStart > 0 Then
                    iStart = iStart + 7
                    iEnd = sLine.IndexOf("</topic>")
                    If iEnd > 0 Then
                        sDmozTopic = sLine.Substring(iStart, iEnd - iStart)
                    End If
                End If
            ElseIf sLine.IndexOf("</ExternalPage>") >= 0 Then
                If sDmozTopic <> "" OrElse sDmozUrl <> "" Then
                    'This is the end of the category record and it holds either a URL or category or both
                    iCand = iCand + 1
                    ' The Top/ prefix is removed so topics compare equal to the entries of the
                    ' limiting list.
                    If sDmozTopic.Length > 5 Then
                        If sDmozTopic.Substring(0, 4) = "Top/" Then sDmozTopic = sDmozTopic.Substring(4)
                    End If

                    ' With a limiting list loaded, each topic must be found in it; without one
                    ' bSelectCategory keeps its initial True.
                    If iDmozCatCount > 0 Then
                        'Only use topics that are in the limiting file
                        If i_FindStringPositionInSortedArray(sDmozTopic, sDmozCat, 1, iDmozCatCount) > 0 Then
                            bSelectCategory = True
                        Else
                            bSelectCategory = False
                        End If
                    End If

                    If bSelectCategory Then
                        ' A positive result is taken as the stored site's position, which also
                        ' indexes the two category arrays.
                        iNew = Trie.i_GetTriePositionForString(sDmozUrl, sSite, iSiteLessPtr, iSiteMorePtr, iSiteCount, True)
                        iMatch = iMatch + 1
                        If iNew > 0 Then
                            'The URL is in the list of sites
                            If ("/" & sDmozTopic).IndexOf("/World/") >= 0 Then
                                ' Prefixing a slash before the search lets a topic that begins
                                ' with World/ match /World/ as well.
                                sSiteCategoryWorld(iNew) = sDmozTopic
                            Else
                                sSiteCategory(iNew) = sDmozTopic
                            End If
                            sDmozTopic = ""
                            sDmozUrl = ""
                            'Only deal with new URLs when they can be matched
                            iSearchSiteCount = iSearchSiteCount + 1
                            frmSearch.Text = iSearchSiteCount & " matches found out of " & iMatch & " valid url/cats and " & iCand & "total URLs"
                            Application.DoEvents()
                        End If
                    End If
                End If
            End If

            sLine = srRdfFromDmoz.ReadLine
        Loop
        srRdfFromDmoz.Close()
    End Sub
    ''' <summary>
    ''' Takes the second column of each line, when longer than 21 characters, drops its first 20
    ''' characters and any slashes at either end, and sorts the list so MatchSitesWithDmozCategories
    ''' can search it.
    ''' </summary>
    Private Sub LoadSelectedDmozCategories(ByRef sLimitingFile As String, ByRef sDmozCat() As String, ByRef iDmozCatCount As Integer, ByRef iDmozCatMax As Integer)
        'Used to only capture the relevant categories in dmoz.
        Dim sLine As String, sSearchNameCategoryUrl() As String
        Dim swIn As New System.IO.StreamReader(sLimitingFile)
        sLine = swIn.ReadLine()
        Do While sLine IsNot Nothing
            sSearchNameCategoryUrl = sLine.Split(CChar(vbTab))

            If UBound(sSearchNameCategoryUrl) >= 1 Then
                If sSearchNameCategoryUrl(1).Length > 21 Then
                    If iDmozCatCount = iDmozCatMax Then
                        iDmozCatMax = iDmozCatMax * 2
                        ReDim Preserve sDmozCat(iDmozCatMax)
                    End If
                    iDmozCatCount = iDmozCatCount + 1
                    ' Trimming slashes at both ends gives the same form as a topic after its Top/
                    ' prefix is removed.
                    sDmozCat(iDmozCatCount) = sSearchNameCategoryUrl(1).Substring(20).Trim(CChar("/"))
                End If
            End If

            sLine = swIn.ReadLine()
        Loop
        swIn.Close()
        Call Sort.QuickSortStrings(sDmozCat, 1, iDmozCatCount, 0)
    End Sub
    ''' <summary>
    ''' Arrays are sized from the line count plus one, enough for every line to be a distinct entry.
    ''' Only text before a tab is used, lowercased, reduced by URLtoSiteOrPath and stored once in
    ''' the trie; lines without a dot are ignored.
    ''' </summary>
    Public Sub ReadAndStandardiseURLsToSite(ByRef sURLList As String, ByRef sSite() As String, ByRef iSiteLessPtr() As Integer, ByRef iSiteMorePtr() As Integer, ByRef iSiteCount As Integer)
        'Reads a list of URLs, reduces each to its site or path and loads them into a Trie.

        Dim iDimension As Integer = i_CountLinesInFile(sURLList, False) + 1, i As Integer, sLine As String
        ReDim sSite(iDimension)
        ReDim iSiteLessPtr(iDimension)
        ReDim iSiteMorePtr(iDimension)
        iSiteCount = 0

        Dim sr As New System.IO.StreamReader(sURLList)
        sLine = sr.ReadLine()
        ' A first line with no dot is taken as a heading and replaced by the next line.
        If sLine IsNot Nothing AndAlso sLine.IndexOf(".") < 0 Then sLine = sr.ReadLine.ToLower
        Do While sLine IsNot Nothing
            If sLine <> "" AndAlso sLine.IndexOf(".") >= 0 Then
                i = sLine.IndexOf(vbTab)
                If i > 0 Then
                    sLine = sLine.Substring(0, i).ToLower
                Else
                    sLine = sLine.ToLower
                End If
                Call URLtoSiteOrPath(sLine)
                If sLine <> "" Then _
                    Call Trie.i_GetTriePositionForString(sLine, sSite, iSiteLessPtr, iSiteMorePtr, iSiteCount, False)

            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()
    End Sub
    Private Sub URLtoSite1(ByRef sURL As String)
        Dim i As Integer
        i = sURL.IndexOf("://")
        If i >= 0 Then sURL = sURL.Substring(i + 3) 'Remove the protocol
        i = sURL.IndexOf("/")
        If i >= 0 Then sURL = sURL.Substring(0, i) 'Remove the path
        i = sURL.IndexOf("www.")
        If i = 0 Then sURL = sURL.Substring(4) 'www. removed
    End Sub
    Private Sub URLtoSiteOrPath(ByRef sURL As String)
        Dim i As Integer
        i = sURL.IndexOf("://")
        If i >= 0 Then sURL = sURL.Substring(i + 3) 'Remove the protocol
        i = sURL.IndexOf("/")
        ' The trim runs only when a slash appears after position 0, so text beginning with a slash
        ' is left as it is.
        If i > 0 Then sURL = sURL.Trim("/"c) 'Remove leading and trailing slashes
        i = sURL.IndexOf("www.")
        If i = 0 Then sURL = sURL.Substring(4) 'www. removed
    End Sub

    ''' <summary>
    ''' Expects one results line per pair of listed domains, in the order
    ''' MakeColinkSearchFileFromLinkList writes them: pairs (1,2), (1,3), (1,4), (2,3), (2,4), (3,4)
    ''' for four domains. Each line must contain both domains and starts with the colink count.
    ''' Lines after the pairs, such as results of the site: searches, are not read.
    ''' </summary>
    Public Sub CalculateColinkResults(sURLListFileName As String, sColinkSearchListResultsFileName As String)
        'This calculates the number of colinked web sites that are listed for each pair of web sites.

        Dim sURLList(10000) As String
        Dim iURLListCount As Integer
        Dim sLongResultsLine As String, iResultFile As Integer, iColink As Integer

        ' The list array is sized 10000, the limit ReadListOfDomainNamesFromFile enforces.
        Call ReadListOfDomainNamesFromFile(sURLListFileName, sURLList, iURLListCount)

        ' The matrix is sized from 0 but only rows and columns 1 to the count are used.
        Dim iWork(iURLListCount, iURLListCount) As Integer, i As Integer, j As Integer

        iResultFile = FreeFile()
        FileOpen(iResultFile, sColinkSearchListResultsFileName, OpenMode.Input)
        For i = 1 To iURLListCount
            ' Starting j at i plus 1 visits each pair once and leaves the diagonal at 0.
            For j = i + 1 To iURLListCount ' must exclude the diagonal of self-linkages
                If EOF(iResultFile) Then
                    MsgBox("Colink matrices not calculated - search results incomplete")
                    FileClose(iResultFile)
                    Exit Sub
                Else
                    'Check that the line is for the expected pair of domains
                    sLongResultsLine = LineInput(iResultFile)
                    If InStr(sLongResultsLine, sURLList(i)) < 1 Or InStr(sLongResultsLine, sURLList(j)) < 1 Then
                        MsgBox("Colink matrices not calculated - unexpected data in search results file." & vbNewLine & vbNewLine _
                               & "Cant find " & sURLList(i) & " and/or " & sURLList(j) & " in line:" & vbNewLine & sLongResultsLine)
                        FileClose(iResultFile)
                        Exit Sub
                    End If
                End If
                ' The count is the text up to and including the first tab; Val ignores the tab,
                ' and a line with no tab gives an empty string and so 0.
                iColink = Val(Mid(sLongResultsLine, 1, InStr(sLongResultsLine, vbTab)))
                iWork(i, j) = iColink
                iWork(j, i) = iColink
            Next j
        Next i
        FileClose(iResultFile)

        ' The matrix is written symmetric, tab-separated, in list order and with no labels; the
        ' same file number is reused for the output.
        FileOpen(iResultFile, sURLListFileName & ".colinkmatrix.txt", OpenMode.Output)
        For i = 1 To iURLListCount
            Print(iResultFile, Format(iWork(i, 1), ""))
            For j = 2 To iURLListCount
                Print(iResultFile, vbTab & Format(iWork(i, j), ""))
            Next j
            PrintLine(iResultFile)
        Next i
        FileClose(iResultFile)
    End Sub

    Public Sub ReadListOfDomainNamesFromFile(sURLListFileName As String, ByRef sURLList() As String, ByRef iURLListCount As Integer)

        Dim sInLine As String, iSlash As Integer, iInFile As Integer
        iInFile = FreeFile()
        ' Read list of domains into array
        FileOpen(iInFile, sURLListFileName, OpenMode.Input)
        Do Until EOF(iInFile)
            sInLine = LineInput(iInFile)
            If Len(sInLine) > 7 Then If Mid(sInLine, 1, 7) = "http://" Then sInLine = Mid(sInLine, 8)
            iSlash = InStr(sInLine, "/")
            If iSlash > 0 Then
                If iSlash = Len(sInLine) Then
                    sInLine = Left(sInLine, Len(sInLine) - 1)
                Else
                    If MsgBox("Error in " & sInLine & "! Slash found before end of URL! This pogram only processes domain names and will ignore this URL. Do you wish to exit?", vbYesNo) = vbYes Then End
                    sInLine = ""
                End If
            End If
            If sInLine <> "" Then
                ' The count is tested before adding, so the 10000th entry is stored and only a
                ' further line triggers the message.
                If iURLListCount = 10000 Then
                    MsgBox("Too many URLs! The first 10000 will be used.")
                    Exit Do
                Else
                    iURLListCount = iURLListCount + 1
                    sURLList(iURLListCount) = sInLine
                End If
            End If
        Loop
        FileClose(iInFile)
    End Sub

    ''' <summary>
    ''' Writes one search per pair i less than j, in the order CalculateColinkResults expects, then
    ''' one site: search per domain. n domains give n(n-1)/2 pair lines, so 4 domains give 6.
    ''' </summary>
    Public Sub MakeColinkSearchFileFromLinkList(sURLListFileName As String, sColinkSearchListFileName As String)
        'This makes a colink search file from any list of domain names.

        Dim sURLList(10000) As String
        Dim iURLListCount As Integer

        Call ReadListOfDomainNamesFromFile(sURLListFileName, sURLList, iURLListCount)

        ' Save searches as linkdomain:url1 linkdomain:url2 -site:url1 -site:url2 to exclude the site links.
        Dim iOut As Integer, i As Integer, j As Integer
        iOut = FreeFile()
        FileOpen(iOut, sColinkSearchListFileName, OpenMode.Output)
        ' Each pair search names both domains as link targets and excludes pages on either of
        ' them.
        For i = 1 To iURLListCount
            For j = i + 1 To iURLListCount ' must exclude the diagonal of self-linkages
                PrintLine(iOut, "linkdomain:" & sURLList(i) & " linkdomain:" & sURLList(j) _
                               & " -site:" & sURLList(i) & " -site:" & sURLList(j))
            Next j
        Next i
        For i = 1 To iURLListCount
            PrintLine(iOut, "site:" & sURLList(i))
        Next i
        FileClose(iOut)
    End Sub
    Public Sub ReadURLsDomainsAndSitesFromFile(ByRef sInputURLListFile As String, bChopWWW As Boolean, ByRef sURLNoHTTP() As String, ByRef sDomain() As String, _
                                               ByRef sSite() As String, ByRef iURLCount As Integer)
        'Reads a list of URLs and records each URL without http://, its domain name and its site.
        Dim Line As String, sTab() As String

        iURLCount = i_CountLinesInFile(sInputURLListFile, False)
        ReDim sURLNoHTTP(iURLCount)
        ReDim sDomain(iURLCount)
        ReDim sSite(iURLCount)
        iURLCount = 0

        Dim sr As New System.IO.StreamReader(sInputURLListFile)
        Line = sr.ReadLine()
        Do While Line IsNot Nothing
            If Line <> "" Then
                'The first column holds the URL and an optional second column holds its site
                sTab = Split(Line, vbTab)
                sTab(0) = sTab(0).Trim
                If sTab(0).Length > 1 Then
                    iURLCount = iURLCount + 1
                    ' The length minimums ensure something follows the protocol; the test is
                    ' case-sensitive.
                    If sTab(0).Length > 8 AndAlso sTab(0).IndexOf("http://") = 0 Then
                        sURLNoHTTP(iURLCount) = sTab(0).Substring(7)
                    ElseIf sTab(0).Length > 9 AndAlso sTab(0).IndexOf("https://") = 0 Then
                        sURLNoHTTP(iURLCount) = sTab(0).Substring(8)
                    Else
                        sURLNoHTTP(iURLCount) = sTab(0)
                    End If
                    sDomain(iURLCount) = s_DomainNameOfURL(sTab(0), False, bChopWWW)
                    If UBound(sTab) > 0 Then
                        If InStr(sDomain(iURLCount), sTab(1)) > 0 Then sSite(iURLCount) = sTab(1)
                    End If
                    If sSite(iURLCount) = "" Then sSite(iURLCount) = s_GetSiteNameFromDomainName(sDomain(iURLCount))
                End If
            End If
            Line = sr.ReadLine
        Loop
        sr.Close()

    End Sub

    ''' <summary>
    ''' Reads rows of a URL and a frequency after one heading line, converts each URL to the chosen
    ''' ADM with ResultsFilesProcessing.s_UrlADM and records the row's frequency against it in a
    ''' trie, so rows whose URLs map to the same value end in one entry. Output is the same heading
    ''' followed by each value, a tab and its count, in the order values were first seen.
    ''' </summary>
    Public Sub ConvertURLFrequenciesIntoADMFrequencies(ByRef sSourceFile As String, ByVal iADM As Integer, ByRef sTargetFile As String)
        'Reads in a URL frequency file, converts to the ADM and saves to disk
        'This is needed to analyse a URL list as an ADM
        Dim i As Integer, iDimension As Integer = i_CountLinesInFile(sSourceFile, False) + 1
        Dim sPage() As String, iPageLess() As Integer, iPageMore() As Integer, iCount() As Integer, iNext As Integer, iFrequency As Integer
        ReDim sPage(iDimension)
        ReDim iPageLess(iDimension)
        ReDim iPageMore(iDimension)
        ReDim iCount(iDimension)

        Dim sr As New System.IO.StreamReader(sSourceFile)
        Dim sHeadings As String = sr.ReadLine
        Dim sLine As String = sr.ReadLine
        Dim sTab() As String
        Do While sLine IsNot Nothing
            If sLine <> "" Then
                sTab = sLine.Split(CChar(vbTab))
                If UBound(sTab) > 0 Then
                    ' Val of a non-numeric frequency gives 0; rows with only one column are
                    ' skipped.
                    iFrequency = Val(sTab(1))
                    If iNext = iDimension Then
                        iDimension = iDimension * 2
                        ReDim Preserve sPage(iDimension)
                        ReDim Preserve iPageLess(iDimension)
                        ReDim Preserve iPageMore(iDimension)
                        ReDim Preserve iCount(iDimension)
                    End If
                    'Converts the page into the ADM and counts the frequency
                    Call Trie.i_GetTriePositionForStringAndRecordCount(ResultsFilesProcessing.s_UrlADM(sTab(0), iADM), iFrequency, sPage, iCount, iPageLess, iPageMore, iNext)
                End If
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()

        Application.DoEvents()

        Dim sw As New System.IO.StreamWriter(sTargetFile)
        sw.WriteLine(sHeadings)
        ' Positions 1 to iNext hold the stored values in the order they were first met.
        For i = 1 To iNext
            sw.WriteLine(sPage(i) & vbTab & iCount(i))
        Next i
        sw.Close()
    End Sub

    ''' <summary>
    ''' Each non-blank line is copied with a tab and the path length of its first column appended.
    ''' </summary>
    Public Sub RecordURLStatsFromList(ByVal sURLList As String, ByVal sURLListStats As String)
        'Adds the length of the path of each URL to the list
        Dim sr As New System.IO.StreamReader(sURLList)
        Dim sw As New System.IO.StreamWriter(sURLListStats)
        Dim sLine As String = sr.ReadLine()
        Dim sSplit() As String
        Do While sLine IsNot Nothing
            If sLine <> "" Then
                sSplit = sLine.Split(CChar(vbTab))
                sw.WriteLine(sLine & vbTab & s_URLStats(sSplit(0)))
            End If
            sLine = sr.ReadLine()
        Loop
        sr.Close()
        sw.Close()
    End Sub

    Private Function s_URLStats(ByRef sURL As String) As String
        Dim iUrlBoundary As Integer = sURL.IndexOf("://")
        Dim iPathStart As Integer, iPathLength As Integer
        If iUrlBoundary < 0 Then
            iUrlBoundary = 0
        Else
            iUrlBoundary += 3
        End If
        ' With no protocol the search starts at 0, so the first slash anywhere begins the path.
        iPathStart = sURL.IndexOf("/", iUrlBoundary)
        If iPathStart > 0 Then
            iPathLength = sURL.Length - iPathStart - 1
        End If
        Return iPathLength
    End Function

    ''' <summary>
    ''' For each line, takes the text before a tab, splits it on bars and pairs every part with
    ''' every file type, joining the results with bars: a|b with pdf|doc gives a filetype:pdf|a
    ''' filetype:doc|b filetype:pdf|b filetype:doc.
    ''' </summary>
    Public Sub ConvertSearchesToDocumentSearches(ByVal sInputFile As String, ByRef sFileTypeList As String, ByVal sOutputFile As String)
        Dim sLine As String, sSearchFiletypes() As String = sFileTypeList.Split(CChar("|")), sSplitLine() As String
        Dim sBase As String, i As Integer, j As Integer
        Dim sr As New System.IO.StreamReader(sInputFile)
        Dim sw As New System.IO.StreamWriter(sOutputFile)
        sLine = sr.ReadLine
        Do While sLine IsNot Nothing
            If sLine <> "" Then
                Try
                    If sLine.IndexOf(vbTab) >= 0 Then sLine = sLine.Substring(0, sLine.IndexOf(vbTab))
                Catch ex As Exception
                End Try
                ' The final bar added by the loop is removed when the line is written.
                sSplitLine = sLine.Split(CChar("|"))
                sBase = ""
                For i = 0 To UBound(sSplitLine)
                    For j = 0 To UBound(sSearchFiletypes)
                        sBase = sBase & sSplitLine(i) & " filetype:" & sSearchFiletypes(j) & "|"
                    Next j
                Next i
                sw.WriteLine(sBase.Substring(0, sBase.Length - 1))
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()
        sw.Close()
    End Sub
    ''' <summary>
    ''' Appends the same text to every non-blank line; blank lines are not copied.
    ''' </summary>
    Public Sub AddTextToEndOfEverySearchInFile(ByRef sInputFile As String, ByVal sExtraText As String, ByRef sOutputFile As String)
        'Use this to add text to the end of every search line in a file of searches.
        'The most likely use is to add filetype: to the end of every search.
        'NOTE: This is NOT for more than one domain per line.
        Dim sLine As String

        ' Spaces at both ends of the extra text are replaced by exactly one leading space, so it
        ' always joins the search with a single space.
        sExtraText = " " & sExtraText.Trim(CChar(" "))
        Dim sr As New System.IO.StreamReader(sInputFile)
        Dim sw As New System.IO.StreamWriter(sOutputFile)
        sLine = sr.ReadLine
        Do While sLine IsNot Nothing
            If sLine <> "" Then
                sw.WriteLine(sLine & sExtraText)
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()
        sw.Close()
    End Sub
    Public Sub ExtractTLDsAndSTLDsFromURLsOrDomains(ByVal sInputFile As String, ByVal sOutputFile As String)
        'This takes the input file from a URL list or domain list and extracts the TLDs and STLDs.

        Dim sLine As String, sTLD As String, sSTLD As String
        Dim sr As New System.IO.StreamReader(sInputFile)
        Dim sw As New System.IO.StreamWriter(sOutputFile)
        sLine = sr.ReadLine
        Do While sLine IsNot Nothing
            If sLine <> "" Then
                sTLD = s_TLDofURL(sLine)
                sSTLD = s_STLDofURL(sLine)
                sw.WriteLine(sLine & vbTab & sTLD & vbTab & sSTLD)
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()
        sw.Close()
    End Sub
    ''' <summary>
    ''' Copies each results line whose host in column iCol1 matches a listed domain to the results
    ''' file with that domain's site appended, trying an exact match, then a dot-bounded suffix,
    ''' then the middle strings; lines matching nothing go to the no-results file. Lines with too
    ''' few columns go to neither file. The title shows progress every 100 lines.
    ''' </summary>
    Public Sub CopyLongResultsWhenMatchDomainNames(ByRef sLongResults As String, ByRef sDomainNamesFile As String, iCol1 As Integer, _
                                                   iCol2 As Integer, bCopyDomainNameLine As String, _
                                                   ByRef sResultsFile As String, ByRef sNoResultsFile As String, ByRef frmSearch As Search)

        'iCol1 and iCol2 are both 0 or 1
        Dim sSubset(), sSite(), sFullStructureSite(), FullStructureMiddle() As String
        Dim iSubsetLessPtr(), iSubsetMorePtr(), iLinkListCount, i, j, iFullStructureMiddleCount As Integer
        Dim iLinksProcessed, iLinksToProcess As Integer
        iLinksToProcess = i_CountLinesInFile(sLongResults, False)

        'Call subroutine to read the domain names needed to match with into a Trie
        Call ReadFileAndIndexDomainNames(sDomainNamesFile, iCol2, sSubset, sSite, iSubsetLessPtr, iSubsetMorePtr, iLinkListCount, True)
        ' The middle array is sized from the count of indexed domains.
        ReDim FullStructureMiddle(iLinkListCount)
        Call ReadDomainNameMiddles(sDomainNamesFile, iCol2, FullStructureMiddle, sFullStructureSite, iFullStructureMiddleCount, True)

        'Read sLongResults and copy each line with the site that matches the domain in column iCol1
        Dim sLine As String, sRes() As String, iTab As Integer, iPosition As Integer
        Dim sr As New System.IO.StreamReader(sLongResults)
        Dim swResults As New System.IO.StreamWriter(sResultsFile)
        Dim swNoResults As New System.IO.StreamWriter(sNoResultsFile)
        sLine = sr.ReadLine()
        Do While sLine IsNot Nothing
            sRes = sLine.Split(CChar(vbTab))
            iLinksProcessed = iLinksProcessed + 1
            ' Only the chosen column is lowercased and reduced to its host before matching; the
            ' line is written out unchanged.
            If UBound(sRes) >= iCol1 Then
                sRes(iCol1) = sRes(iCol1).ToLower
                Try
                    ' A :// at position 0 is not removed, and a slash at position 0 leaves the
                    ' text uncut.
                    iTab = sRes(iCol1).IndexOf("://")
                    If iTab > 0 Then sRes(iCol1) = sRes(iCol1).Substring(iTab + 3)
                    iTab = sRes(iCol1).IndexOf("/")
                    If iTab > 0 Then sRes(iCol1) = sRes(iCol1).Substring(0, iTab)
                Catch ex As Exception
                End Try
                ' Passing True looks the host up, and a positive result is used as the position of
                ' its site.
                iPosition = Trie.i_GetTriePositionForString(sRes(iCol1), sSubset, iSubsetLessPtr, iSubsetMorePtr, iLinkListCount, True)
                If iPosition > 0 Then
                    swResults.WriteLine(sLine & vbTab & sSite(iPosition))
                Else
                    ' A listed domain matches when it ends the host and is either the whole host
                    ' or preceded by a dot: in news.example.ac.uk, example.ac.uk starts at 5, 5
                    ' plus 13 equals the length 18, and the character at 4 is a dot; ample.ac.uk
                    ' fails because x precedes it.
                    For j = 1 To iLinkListCount
                        i = sRes(iCol1).LastIndexOf(sSubset(j))
                        If i >= 0 AndAlso i + Len(sSubset(j)) = Len(sRes(iCol1)) Then
                            If i = 0 OrElse sRes(iCol1).Substring(i - 1, 1) = "." Then
                                swResults.WriteLine(sLine & vbTab & sSite(j))
                                Exit For
                            End If
                        End If
                    Next j
                    ' A For loop that ends without Exit For leaves j at its limit plus 1, which is
                    ' how the no-match case is detected here and again below.
                    If j = iLinkListCount + 1 Then
                        For j = 1 To iFullStructureMiddleCount
                            If sRes(iCol1).LastIndexOf(FullStructureMiddle(j)) >= 0 Then
                                swResults.WriteLine(sLine & vbTab & sFullStructureSite(j))
                                Exit For
                            End If
                        Next j
                        If j = iFullStructureMiddleCount + 1 Then
                            swNoResults.WriteLine(sLine)
                        End If
                    End If
                End If
            End If
            sLine = sr.ReadLine()
            ' Progress is updated every 100 lines with DoEvents so the form repaints.
            If iLinksProcessed Mod 100 = 0 Then
                frmSearch.Text = iLinksProcessed & "/" & iLinksToProcess
                Application.DoEvents()
            End If
        Loop
        sr.Close() : swResults.Close() : swNoResults.Close()
    End Sub

    ''' <summary>
    ''' Splits a search into the query without its filetype term and the file type, turning doc into
    ''' msword. For cats filetype:pdf dogs the term starts at 5, the space after it is at 17, the
    ''' type is the three characters pdf and the query becomes cats dogs after trimming and closing
    ''' the double space.
    ''' </summary>
    Public Sub GetQueryAndExtension(ByRef sFullQuery As String, ByRef sNoFiletypeQuery As String, ByRef sYahooDocFormatCode As String)
        'This extracts the query and its filetype from a search in a saved file
        'sNoFiletypeQuery is the query without the filetype: command and sYahooDocFormatCode is the file type (doc becomes msword)

        Dim iFiletype As Integer, iEnd As Integer

        ' A search with no filetype term shows a message and ends the whole program.
        iFiletype = sFullQuery.IndexOf("filetype:")
        If iFiletype < 0 Then
            MsgBox("GetQueryAndExtension System error! " & sFullQuery)
            End
        End If
        ' The search starts at the colon of filetype:, the ninth character of the term, so the
        ' first space found is the one after the type.
        iEnd = sFullQuery.IndexOf(" ", iFiletype + 8)
        If iEnd < 0 Then
            Try
                sYahooDocFormatCode = sFullQuery.Substring(iFiletype + 9)
            Catch ex As Exception
                MsgBox("Query error! No file type specified in search line " & sFullQuery)
                End
            End Try
            Try
                sNoFiletypeQuery = sFullQuery.Substring(0, iFiletype)
            Catch ex As Exception
                MsgBox("Query error! Query cannot just contain a 'filetype' command: " & sFullQuery)
                End
            End Try
        Else 'There is a query which has a filetype and is not just a filetype:.
            ' The type lies between the end of filetype: and the space; the query joins the text
            ' before the term to the text from that space on.
            sYahooDocFormatCode = sFullQuery.Substring(iFiletype + 9, iEnd - iFiletype - 9)
            sNoFiletypeQuery = sFullQuery.Substring(0, iFiletype)
            If iEnd < sFullQuery.Length Then sNoFiletypeQuery = sNoFiletypeQuery & sFullQuery.Substring(iEnd)
        End If

        sNoFiletypeQuery = sNoFiletypeQuery.Trim(CChar(" "))
        ' Replace closes every double space left where the term was removed.
        If sNoFiletypeQuery.IndexOf("  ") > 0 Then sNoFiletypeQuery = sNoFiletypeQuery.Replace("  ", " ")
        If sYahooDocFormatCode = "doc" Then sYahooDocFormatCode = "msword"
    End Sub

    ''' <summary>
    ''' Moves the results file to a _raw.log name, backing up any earlier raw file to .bak and
    ''' replacing an older .bak, then splits the raw file into a file under the original name and a
    ''' _spam.log file. If the moves fail, a message appears and the program ends.
    ''' </summary>
    Public Sub RemoveSpamFromLongResultsFile(ByRef sBaseInputFileName As String, ByRef sLongResultsFileName As String)

        Dim sRawLongResults As String = s_ChopFileNameExtension(sLongResultsFileName) & "_raw.log"
        Dim sSpamLongResults As String = s_ChopFileNameExtension(sLongResultsFileName) & "_spam.log"

        ' Deleting the old .bak first lets the following Move succeed.
        Try
            If System.IO.File.Exists(sRawLongResults) Then
                If System.IO.File.Exists(sRawLongResults & ".bak") Then _
                    System.IO.File.Delete(sRawLongResults & ".bak")
                System.IO.File.Move(sRawLongResults, sRawLongResults & ".bak")
            End If
            System.IO.File.Move(sLongResultsFileName, sRawLongResults)
        Catch ex As Exception
            MsgBox("Searches finished and attempting to remove spam, but error found." & vbNewLine & sLongResultsFileName & _
                       vbNewLine & ex.Message, , "RemoveSpamFromLongResultsFile")
            End
        End Try

        ' A file named from sBaseInputFileName plus spam.txt supplies the domains when present;
        ' otherwise a fixed built-in list separated by bars is used.
        If System.IO.File.Exists(sBaseInputFileName & "spam.txt") Then
            ResultsFilesProcessing.SplitLongResultsFileByDomainNamesInFile(sRawLongResults, (sBaseInputFileName & "spam.txt"), sLongResultsFileName, sSpamLongResults)
        Else
            ResultsFilesProcessing.SplitLongResultsFileByDomainNamesInList(sRawLongResults, ".123people.|pipl.com|123helpme.com|linguee.", sLongResultsFileName, sSpamLongResults)
        End If


    End Sub
End Module
