Option Explicit On

Imports PelneRel.modBasicFileOperations
Imports System.IO
Imports PelneRel.modSiteNameExtractionAndSiteADMs

''' <summary>
''' Arrays in this module count from 1, and element 0 is normally unused.
''' </summary>
Module Matrices
#Region "Constants and global variables"

    ''' <summary>
    ''' These query types from IdentifySearchType index the iSearchTypeCount arrays of size 10, so
    ''' values must stay between 0 and 10.
    ''' </summary>
    Private Const SEARCH_INLINKS As Integer = 1
    Private Const SEARCH_COINLINKS As Integer = 2
    Private Const SEARCH_COUTLINKS As Integer = 3
    Private Const SEARCH_SITESIZE As Integer = 4
    Private Const SEARCH_LINK As Integer = 5
    Private Const SEARCH_OTHER As Integer = 0

    ''' <summary>
    ''' The largest node size and link width. All other sizes are scaled against these, and every
    ''' Pajek writer here reads them.
    ''' </summary>
    Public igMaxPajekVertexSize As Integer = 10      ' Maximum node diameter 
    Public igMaxPajekArrowWidth As Integer = 10      ' Width of arrow between largest nodes

#End Region

#Region "Conversion of short results"

    Function s_ConvertLinkColinkShortResultsFileIntoPajekMatrix(ByVal sShortResultsFile As String, ByVal bSaveLogData As Boolean, ByVal bUseActualNumbers As Boolean, bCondensedMatrix As Boolean, ByRef bUseHitCountEstimate As Boolean) As String
        ' Used by the single search code
        Dim sPajekFileName As String                       ' The full, unabbreviated filename for the pajek file.
        Dim sMatrixType As String                          ' Only including coinlink type results in outputs; if not available, then outlinks, and then inlinks.
        Dim sSiteLabels As String()                        ' The Pajek matrix file site labels.
        Dim iSiteLabelsLessPtr As Integer()                ' The less branch of the Trie data structure for the site labels.
        Dim iSiteLabelsMorePtr As Integer()                ' The more branch of the Trie data structure.
        Dim iSiteSize As Integer()                         ' Size of each site.
        Dim iSiteInlinks As Integer()                      ' The number of inlinks to each site.
        Dim iSiteOutlinks As Integer()                     ' The number of outlinks to each site.
        Dim iLinkCount As Integer(,)                       ' The total number of links between two sites.
        Dim iSites As Integer                              ' The number of sites in the matrix.
        Dim iMaxSites As Integer                           ' The maximum size of the matrix.

        ' Load the matrix
        LoadMatrixFromShortResultsFile(sShortResultsFile, bUseHitCountEstimate, sMatrixType, sSiteLabels, _
                         iSiteLabelsLessPtr, iSiteLabelsMorePtr, iSiteSize, iSiteInlinks, _
                         iSiteOutlinks, iLinkCount, iSites, iMaxSites)

        ' --- Save the matrix in a Pajek file ---
        If bSaveLogData Then
            ' Save the logged form of the matrix:
            sPajekFileName = s_ChopFileNameExtension(sShortResultsFile) & sMatrixType & "_log.net"
        Else
            ' The log suffix takes priority over actual numbers. The matrix type is always part of
            ' the file name.
            If bUseActualNumbers Then
                ' Save the normal form of the matrix:
                sPajekFileName = s_ChopFileNameExtension(sShortResultsFile) & sMatrixType & "_actual.net"
            Else
                sPajekFileName = s_ChopFileNameExtension(sShortResultsFile) & sMatrixType & ".net"
            End If
        End If
        ' A condensed list written in file order, with node names only.
        SaveMatrixToPajekFile2(sMatrixType, sSiteLabels, iSiteSize, iLinkCount, iSites, sPajekFileName, bSaveLogData, bUseActualNumbers, bCondensedMatrix, False, True)
        Return sPajekFileName
    End Function

#End Region


#Region "Pajek Generator - Nodes (sites and users) and links (links and emails)"

    ' ************************************************ SaveMatrixToPajekFile ***
    ' Generate a Pajek file to represent the matrix
    ' ****************************************************** 27th March 2006 ***
    Sub SaveMatrixToPajekFile2(ByRef sMatrixType As String, ByRef sSiteLabels() As String, ByRef iSiteSize() As Integer, ByRef iLinkCount(,) As Integer, ByRef iSites As Integer, _
                               ByRef sPajekFileName As String, Optional ByVal bLogFile As Boolean = False, Optional ByVal bUseActualNumbers As Boolean = False, _
                               Optional bCondensedMatrix As Boolean = True, Optional bAlphabeticalSort As Boolean = False, Optional bNodeNamesOnly As Boolean = True)

        Dim fMaxSiteSize As Single           ' The size of the largest site.
        Dim fMaxLinkValue As Single          ' The width of the largest link.
        Dim iSite As Integer                 ' Used for loops to improve efficiency.
        Dim sw As StreamWriter               ' The file to save the results into.
        Dim iIndices() As Integer            ' The order of the sites - changes order of vertex list and matrix in Pajek.

        ' --- Find the diameters of the largest site (node) and link (arc) ---
        fMaxSiteSize = f_MaxEntryInVector(iSiteSize, iSites, bLogFile)
        ' Both maxima are on the same scale as the sizes written later, log or raw. The largest
        ' node and link then come out at igMaxPajekVertexSize and igMaxPajekArrowWidth.
        fMaxLinkValue = f_MaxEntryInMatrix(iLinkCount, iSites, bLogFile)
        ' --- Avoid divide by zero errors when fMaxLinkValue = 0 ---
        If fMaxLinkValue = 0 Then
            ' With no links every entry is 0, so dividing by 1 keeps all widths at 0 instead of
            ' 0/0. The site maximum needs no such guard, because the node writers test it before
            ' dividing.
            fMaxLinkValue = 1
        End If
        ' Append is False, so an existing file is overwritten.
        sw = New StreamWriter(sPajekFileName, False)

        ' One site needs no sorting. The indexed writers print in iIndices order but write each
        ' site's own number, so vertex numbers and link numbers still match.
        If bAlphabeticalSort AndAlso iSites > 1 Then
            'Alphabetically sort the sites
            ReDim iIndices(0 To iSites)
            ' Element 0 is unused. Positions 1 to iSites start in the identity order before the
            ' sort.
            For iSite = 1 To iSites
                iIndices(iSite) = iSite
            Next iSite
            QuickSortStringsViaIndex(sSiteLabels, iIndices, 1, iSites)

            ' --- Write the vertices (nodes) to the Pajek file ---
            WriteNodesIndexed(sSiteLabels, iSiteSize, iIndices, iSites, fMaxSiteSize, bLogFile, bNodeNamesOnly, sw)

            ' --- Write the links between sites (site-site links) to the Pajek file ---
            If bCondensedMatrix Then
                WritePajekCondensedMatrixIndexed(sMatrixType, iLinkCount, iIndices, iSites, fMaxLinkValue, bLogFile, bUseActualNumbers, sw)
            Else
                WritePajekMatrixIndexed(iLinkCount, iIndices, iSites, fMaxLinkValue, bLogFile, bUseActualNumbers, sw)
            End If
        Else
            ' --- Write the vertices (nodes) to the Pajek file ---
            WriteNodes(sSiteLabels, iSiteSize, iSites, fMaxSiteSize, bLogFile, bNodeNamesOnly, sw)

            ' --- Write the links between sites (site-site links) to the Pajek file ---
            If bCondensedMatrix Then
                WritePajekCondensedMatrix(sMatrixType, iLinkCount, iSites, fMaxLinkValue, bLogFile, bUseActualNumbers, sw)
            Else
                WritePajekMatrix(iLinkCount, iSites, fMaxLinkValue, bLogFile, bUseActualNumbers, sw)
            End If
        End If
        sw.Close()
    End Sub

    ' ******************************************** SaveLinkListToPajekFile ***
    ' Take the given arrays and save as a Pajek file (based on SaveMatrixToPajekFile in modMatrices)
    ' Code copied across rather than redesigned, so the code could be
    '  tidied up a lot, but it works and complexity is worth elimination 
    '  only if there is an (immediate) benefit to doing so.
    ' Need to sort the node lists and links list first!
    ' ****************************************************** 26th Aug 2007 *****
    Sub SaveLinkListToPajekFile2(ByRef sMatrixType As String, ByRef sSiteLabels() As String, ByRef iSiteSize() As Integer, ByRef iSites As Integer, ByRef iLinkSource() As Integer, _
                               ByRef iLinkTarget() As Integer, ByRef iLinkCount As Integer, ByRef sPajekFileName As String, Optional ByVal bLogFile As Boolean = False, _
                               Optional ByVal bUseActualNumbers As Boolean = False, Optional bPrintNodeLabelsOnly As Boolean = False)

        Dim fMaxSiteSize As Single           ' The size of the largest site.
        Dim fMaxLinkValue As Single          ' The width of the largest link.
        Dim sw As StreamWriter               ' The file to save the results into.

        ' Sort the arrays
        QuickSortNumbersWithNumbers(iLinkSource, iLinkTarget, 1, iLinkCount)

        ' --- Find the diameters of the largest site (node) and link (arc) ---
        fMaxSiteSize = f_MaxEntryInVector(iSiteSize, iSites, bLogFile)
        fMaxLinkValue = f_MaxLinkCountInSortedLinkedList(iLinkSource, iLinkTarget, iLinkCount, bLogFile)
        ' --- Avoid divide by zero errors when fMaxLinkValue = 0 ---
        If fMaxLinkValue = 0 Then
            fMaxLinkValue = 1
        End If
        ' Encoding.UTF8 writes a byte order mark at the start of the file. The writer in
        ' SaveMatrixToPajekFile2 uses the default encoding, which does not.
        sw = New StreamWriter(sPajekFileName, False, System.Text.Encoding.UTF8)
        ' --- Write the vertices (nodes) to the Pajek file ---
        WriteNodes(sSiteLabels, iSiteSize, iSites, fMaxSiteSize, bLogFile, bPrintNodeLabelsOnly, sw)

        ' --- Write the links between sites (site-site links) to the Pajek file ---
        WritePajekSortedLinkList(sMatrixType, iLinkSource, iLinkTarget, iLinkCount, fMaxLinkValue, bLogFile, bUseActualNumbers, sw)
        sw.Close()
    End Sub

    ' ********************************************* WritePajekSortedLinkList ***
    ' Take the sorted link list and write it as links in the Pajek file.
    ' The source site is displayed first, as per the Pajek standard.
    ' bUseActualNumbers = Use actual integer connection numbers, not relative width
    ' ****************************************************** 26th Aug 2007 *****
    Private Sub WritePajekSortedLinkList(ByRef sMatrixType As String, ByRef iLinkSource() As Integer, ByRef iLinkTarget() As Integer, ByRef iLinkCount As Integer, _
                ByVal fMaxLinkCount As Single, ByVal bLogFile As Boolean, ByVal bUseActualNumbers As Boolean, ByVal swOut As StreamWriter)

        Dim iFrom As Integer, iTo As Integer                  ' The site numbers for the address being considered
        Dim iCount As Integer                                 ' The total number of links found in the linked list
        Dim iLinkedListPtr As Integer                         ' Pointer to which element of the list is being considered

        ' Co-occurrence types are undirected and get *Edges. Link types are directed and get an
        ' arcs header. "none" and any other value write no section header.
        Select Case sMatrixType
            Case "coinlinks", "cooutlinks", "colinks", "comention", "symmetric", "undirected"
                swOut.WriteLine("*Edges")
            Case "links", "directed", "asymmetric"
                swOut.WriteLine("*arcs")
            Case "none"
        End Select

        ' At least one link is needed here. ConvertSourceTargetListColsToPajek only gets this far
        ' when the link count is above zero.
        iFrom = iLinkSource(1)  ' The first address in the linked list
        iTo = iLinkTarget(1)    ' The first address in the linked list
        ' Follow the link list - each entry is the next link - find adjacent entries
        iCount = 1
        ' This is a run-length count, so equal source-target pairs must be adjacent, which is why
        ' SaveLinkListToPajekFile2 sorts first. Example: (1,2), (1,2), (1,3) writes 1 2 with count
        ' 2, then 1 3 with count 1.
        For iLinkedListPtr = 2 To iLinkCount
            If iFrom = iLinkSource(iLinkedListPtr) AndAlso iTo = iLinkTarget(iLinkedListPtr) Then
                iCount = iCount + 1
            Else
                WritePajekSourceTargetCountLink(iFrom, iTo, iCount, fMaxLinkCount, bLogFile, bUseActualNumbers, swOut)
                iFrom = iLinkSource(iLinkedListPtr)
                iTo = iLinkTarget(iLinkedListPtr)
                iCount = 1
            End If
        Next iLinkedListPtr
        ' Flushes the last run. The count is always at least 1 at this point.
        If iCount > 0 Then
            WritePajekSourceTargetCountLink(iFrom, iTo, iCount, fMaxLinkCount, bLogFile, bUseActualNumbers, swOut)
        End If
    End Sub

    ' ********************************************* WritePajekSourceTargetCountLink **
    ' Write the link to the 2D matrix Pajek file.
    ' ****************************************************** 8 June 2006 ***
    Private Sub WritePajekSourceTargetCountLink(ByVal iFrom As Integer, ByVal iTo As Integer, _
                                 ByVal iLinkCount As Integer, ByVal fMaxLinkCount As Single, _
                                 ByVal bLogFile As Boolean, ByVal bUseActualNumbers As Boolean, ByRef swOut As StreamWriter)
        Dim fLinkWidth As Single           ' The width of the link in presentation units.

        If bUseActualNumbers Then
            ' Only positive counts are written as actual numbers. Zero and negative counts are
            ' left out.
            If iLinkCount > 0 Then
                ' Str puts a leading space before a non-negative number, so each link line starts
                ' with a space.
                swOut.WriteLine(Str(iFrom) & " " & _
                                Format(iTo, "") & " " & _
                                Format(iLinkCount, "0") & _
                                " ic Black")
            End If
        Else
            If bLogFile Then
                ' ln(1 + |count|) is scaled against the largest such value, so fMaxLinkCount must
                ' already be on this log scale, and a count of 0 gives 0. Example: count 9 against
                ' a maximum of ln 100 gives 2.30 / 4.61 * 10 = 5.0.
                fLinkWidth = (System.Math.Log(1 + System.Math.Abs(iLinkCount))) / fMaxLinkCount * igMaxPajekArrowWidth
            Else
                ' Example: count 3 against a maximum of 60 gives 3 / 60 * 10 = 0.5.
                fLinkWidth = (iLinkCount / fMaxLinkCount) * igMaxPajekArrowWidth
            End If
            ' Widths under 0.05 would print as 0.0 with the "0.0" format, so those links are left
            ' out. Example: count 1 against a maximum of 500 gives 0.02 and is dropped.
            If fLinkWidth >= 0.05 Then
                swOut.WriteLine(Str(iFrom) & " " & _
                                Format(iTo, "") & " " & _
                                Format(fLinkWidth, "0.0") & _
                                " ic Black")
            End If
        End If
    End Sub

    ' ****************************************** f_MaxLinkCountInSortedLinkedList ***
    ' Find the largest number of mentions for a source-target pair in the lists
    '   provided.
    ' *** Output, not tested, 7th December 2006 ***
    Private Function f_MaxLinkCountInSortedLinkedList(ByRef iLinkSource() As Integer, ByRef iLinkTarget() As Integer, ByRef iLinkCount As Integer, ByVal bLogFile As Boolean) As Single
        Dim iMaxLinkCount As Integer                     ' The largest number of mentions for a source target pair.
        Dim iFrom As Integer, iTo As Integer             ' The site numbers for the address being considered
        Dim iCount As Integer                            ' The total number of links found in the linked list
        Dim iLinkedListPtr As Integer                    ' Pointer to which element of the list is being considered

        ' --- Handle special case of no links
        If iLinkCount = 0 Then
            f_MaxLinkCountInSortedLinkedList = 0
            Exit Function
        End If
        iFrom = iLinkSource(1)           ' The first address in the linked list
        iTo = iLinkTarget(1)
        ' Follow the link list - each entry is the next link - find adjacent entries
        iCount = 1
        For iLinkedListPtr = 2 To iLinkCount
            If iFrom = iLinkSource(iLinkedListPtr) AndAlso iTo = iLinkTarget(iLinkedListPtr) Then
                iCount = iCount + 1
            Else
                If iCount > iMaxLinkCount Then
                    iMaxLinkCount = iCount
                End If
                iFrom = iLinkSource(iLinkedListPtr)
                iTo = iLinkTarget(iLinkedListPtr)
                iCount = 1
            End If
        Next iLinkedListPtr
        If iCount > iMaxLinkCount Then
            iMaxLinkCount = iCount
        End If

        If iMaxLinkCount = 0 Then
            f_MaxLinkCountInSortedLinkedList = 0
            Exit Function
        End If
        ' On the log scale the maximum is ln(1 + count), as WritePajekSourceTargetCountLink scales
        ' each link's ln(1 + count) against it. Otherwise it is the count itself.
        If bLogFile Then
            f_MaxLinkCountInSortedLinkedList = CSng(System.Math.Log(1 + iMaxLinkCount))
        Else
            f_MaxLinkCountInSortedLinkedList = iMaxLinkCount
        End If

    End Function

    ' ************************************** WritePajekCondensedMatrix ***
    ' Take the matrix and write it as links in the Pajek file (condensed format).
    ' The source site is displayed first, as per the Pajek standard.
    ' bUseActualNumbers = Use actual integer connection numbers, not relative width
    ' ****************************************************** 26th Aug 2007 *****
    Private Sub WritePajekCondensedMatrix(ByRef sMatrixType As String, ByRef iLinkCount(,) As Integer, _
                ByVal iSites As Integer, ByVal fMaxLinkCount As Single, ByVal bLogFile As Boolean, _
                ByVal bUseActualNumbers As Boolean, ByVal swOut As StreamWriter)
        Dim iFromSite As Integer                       ' Used in loops.
        Dim iToSite As Integer                         ' Used in loops.

        Select Case sMatrixType
            Case "coinlinks", "cooutlinks", "colinks", "comention", "symmetric", "undirected"
                swOut.WriteLine("*Edges")
            Case "links", "directed", "asymmetric"
                swOut.WriteLine("*Arcs")
            Case "none"
        End Select
        For iFromSite = 1 To iSites
            For iToSite = 1 To iSites
                ' Zero cells are never written, so the list holds only existing links.
                If iLinkCount(iFromSite, iToSite) <> 0 Then
                    WritePajekSourceTargetCountLink(iFromSite, iToSite, iLinkCount(iFromSite, iToSite), fMaxLinkCount, bLogFile, bUseActualNumbers, swOut)
                End If
            Next iToSite
        Next iFromSite
    End Sub

    ' *************************************************** WritePajekCondensedMatrixIndexed ***
    ' Take the matrix and write it as links in the Pajek file (condensed format).
    ' The source site is displayed first, as per the Pajek standard.
    ' *** Listed in alphabetical order ***
    ' bUseActualNumbers = Use actual integer connection numbers, not relative width
    ' ****************************************************** 26th Aug 2007 *****
    Private Sub WritePajekCondensedMatrixIndexed(ByRef sMatrixType As String, ByRef iLinkCount(,) As Integer, ByRef iIndex() As Integer, _
                       ByVal iSites As Integer, ByVal fMaxLinkCount As Single, ByVal bLogFile As Boolean, ByVal bUseActualNumbers As Boolean, ByVal swOut As StreamWriter)
        Dim iFromIndex As Integer                       ' Index of the from site in the matrix.
        Dim iToIndex As Integer                         ' Index of the to site in the matrix. 
        Dim iFromSite As Integer                        ' Location of the from site in the matrix.
        Dim iToSite As Integer                          ' Location of the to site in the matrix.

        Select Case sMatrixType
            Case "coinlinks", "cooutlinks", "colinks", "comention", "symmetric", "undirected"
                swOut.WriteLine("*Edges")
            Case "links", "directed", "asymmetric"
                swOut.WriteLine("*Arcs")
            Case "none"
        End Select
        For iFromIndex = 1 To iSites
            iFromSite = iIndex(iFromIndex)
            For iToIndex = 1 To iSites
                iToSite = iIndex(iToIndex)
                If iLinkCount(iFromSite, iToSite) <> 0 Then
                    WritePajekSourceTargetCountLink(iFromSite, iToSite, iLinkCount(iFromSite, iToSite), fMaxLinkCount, bLogFile, bUseActualNumbers, swOut)
                End If
            Next iToIndex
        Next iFromIndex
    End Sub

    ' *************************************************** WritePajekMatrix ***
    ' Take the matrix and write it as a full matrix in the Pajek file.
    ' The source site is displayed first, as per the Pajek standard.
    ' bUseActualNumbers = Use actual integer connection numbers, not relative width
    ' ****************************************************** 26th Aug 2007 *****
    Private Sub WritePajekMatrix(ByRef iLinkCount(,) As Integer, ByVal iSites As Integer, _
                   ByVal fMaxLinkCount As Single, ByVal bLogFile As Boolean, ByVal bUseActualNumbers As Boolean, ByVal swOut As StreamWriter, _
                   Optional bIgnoreUnlinkedNetworks As Boolean = False)
        Dim iFromSite As Integer             ' Used in loops.
        Dim iToSite As Integer               ' Used in loops.

        ' Draw the matrix itself
        swOut.WriteLine("*Matrix")
        For iFromSite = 1 To iSites
            For iToSite = 1 To iSites
                ' bLogFile is tested before bUseActualNumbers here. Every cell is written, zeros
                ' included, one matrix row per line.
                If bLogFile Then
                    swOut.Write(" " & Format((System.Math.Log(1 + System.Math.Abs(iLinkCount(iFromSite, iToSite)))) / fMaxLinkCount * igMaxPajekArrowWidth, "0.0"))
                Else
                    If bUseActualNumbers Then
                        swOut.Write(" " & Format(iLinkCount(iFromSite, iToSite), "0"))
                    Else
                        swOut.Write(" " & Format((iLinkCount(iFromSite, iToSite) / fMaxLinkCount) * igMaxPajekArrowWidth, "0.0"))
                    End If
                End If
            Next iToSite
            swOut.WriteLine()
        Next iFromSite
    End Sub


    ' *************************************************** WritePajekMatrixIndexed ***
    ' Take the matrix and write it as a full matrix in the Pajek file
    ' The source site is displayed first, as per the Pajek standard.
    ' *** Listed in alphabetical order ***
    ' bUseActualNumbers = Use actual integer connection numbers, not relative width
    ' ****************************************************** 26th Aug 2007 *****
    Private Sub WritePajekMatrixIndexed(ByRef iLinkCount(,) As Integer, ByRef iIndex() As Integer, ByVal iSites As Integer, _
                   ByVal fMaxLinkCount As Single, ByVal bLogFile As Boolean, ByVal bUseActualNumbers As Boolean, ByVal swOut As StreamWriter, _
                   Optional bIgnoreUnlinkedNetworks As Boolean = False)
        Dim iFromIndex As Integer                       ' Index of the from site in the matrix.
        Dim iToIndex As Integer                         ' Index of the to site in the matrix. 
        Dim iFromSite As Integer                        ' Location of the from site in the matrix.
        Dim iToSite As Integer                          ' Location of the to site in the matrix.

        ' --- Draw the matrix itself
        swOut.WriteLine("*Matrix")
        For iFromIndex = 1 To iSites
            iFromSite = iIndex(iFromIndex)
            For iToIndex = 1 To iSites
                iToSite = iIndex(iToIndex)
                If bLogFile Then
                    swOut.Write(" " & Format((System.Math.Log(1 + System.Math.Abs(iLinkCount(iFromSite, iToSite)))) / fMaxLinkCount * igMaxPajekArrowWidth, "0.0"))
                Else
                    If bUseActualNumbers Then
                        swOut.Write(" " & Format(iLinkCount(iFromSite, iToSite), "0"))
                    Else
                        swOut.Write(" " & Format((iLinkCount(iFromSite, iToSite) / fMaxLinkCount) * igMaxPajekArrowWidth, "0.0"))
                    End If
                End If
            Next iToIndex
            swOut.WriteLine()
        Next iFromIndex
    End Sub

    ' ************************************************* WriteNodes ***
    ' Write the labels and sizes of the nodes in the Pajek file
    ' *** Tested, 26th March 2006 ***
    Private Sub WriteNodes(ByRef sSiteLabels() As String, ByRef iSiteSize() As Integer, _
        ByVal iSites As Integer, ByVal fMaxSiteSize As Single, ByVal bLogFile As Boolean, _
        ByVal bNodeNamesOnly As Boolean, ByVal swOut As StreamWriter)

        Dim iSite As Integer                 ' Used for loops to improve efficiency.

        ' Str adds the leading space, so this gives "*Vertices 12".
        ' RemoveUnconnectedNodesFromPajek reads the count from character 10 of that line.
        swOut.WriteLine("*Vertices" & Str(iSites))
        If bNodeNamesOnly Then
            ' Print node names and indwx number only
            For iSite = 1 To iSites
                swOut.WriteLine(Str(iSite) & " " & Chr(34) & sSiteLabels(iSite) & Chr(34))
            Next iSite
        Else
            For iSite = 1 To iSites
                ' --- Mention standard number format as otherwise problems with . vs , numbers ---
                If fMaxSiteSize > 0 Then
                    If bLogFile Then
                        ' Example: size 99 against a largest size of 999 gives ln 100 / ln 1000 *
                        ' 10 = 4.61 / 6.91 * 10 = 6.7.
                        swOut.WriteLine(Str(iSite) & " " & _
                            Chr(34) & sSiteLabels(iSite) & Chr(34) & _
                            " ellipse ic red x_fact " & _
                          Format((System.Math.Log(1 + System.Math.Abs(iSiteSize(iSite)))) / fMaxSiteSize * igMaxPajekVertexSize, "0.0") & _
                            " y_fact " & Format((System.Math.Log(1 + System.Math.Abs(iSiteSize(iSite)))) / fMaxSiteSize * igMaxPajekVertexSize, "0.0"))
                    Else
                        ' Example: size 50 against a largest size of 200 gives 50 / 200 * 10 =
                        ' 2.5.
                        swOut.WriteLine(Str(iSite) & " " & _
                            Chr(34) & sSiteLabels(iSite) & Chr(34) & _
                            " ellipse ic red x_fact " & _
                          Format((iSiteSize(iSite) / fMaxSiteSize) * igMaxPajekVertexSize, "0.0") & _
                            " y_fact " & Format((iSiteSize(iSite) / fMaxSiteSize) * igMaxPajekVertexSize, "0.0"))
                    End If
                Else
                    swOut.WriteLine(Str(iSite) & " " & _
                        Chr(34) & sSiteLabels(iSite) & Chr(34) & _
                        " ellipse ic red")
                End If
            Next iSite
        End If
    End Sub

    ' ************************************************* WriteNodesIndexed ***
    ' Write the labels and sizes of the nodes in the Pajek file
    ' *** Listed in alphabetical order ***
    ' *** Tested, 7th December 2006 ***
    Private Sub WriteNodesIndexed(ByRef sSiteLabels() As String, ByRef iSiteSize() As Integer, ByRef iIndex() As Integer, _
        ByVal iSites As Integer, ByVal fMaxSiteSize As Single, ByVal bLogFile As Boolean, ByVal bNodeNamesOnly As Boolean, ByVal swOut As StreamWriter)

        Dim iIndexEntry As Integer                           ' Used for loops to improve efficiency.
        Dim iSite As Integer                                 ' The location of the site in the matrix.

        ' --- Mention standard number format as otherwise problems with . vs , numbers ---
        swOut.WriteLine("*Vertices" & Str(iSites))
        If bNodeNamesOnly Then
            For iIndexEntry = 1 To iSites
                iSite = iIndex(iIndexEntry)
                ' The site's own number is written, not its place in the sorted order, so link
                ' lines need no renumbering.
                swOut.WriteLine(Str(iSite) & " " & Chr(34) & sSiteLabels(iSite) & Chr(34))
            Next iIndexEntry
        Else
            For iIndexEntry = 1 To iSites
                iSite = iIndex(iIndexEntry)
                If fMaxSiteSize > 0 Then
                    If bLogFile Then
                        swOut.WriteLine(Str(iSite) & " " & _
                            Chr(34) & sSiteLabels(iSite) & Chr(34) & _
                            " ellipse ic red x_fact " & _
                          Format((System.Math.Log(1 + System.Math.Abs(iSiteSize(iSite)))) / fMaxSiteSize * igMaxPajekVertexSize, "0.0") & _
                            " y_fact " & Format((System.Math.Log(1 + System.Math.Abs(iSiteSize(iSite)))) / fMaxSiteSize * igMaxPajekVertexSize, "0.0"))
                    Else
                        swOut.WriteLine(Str(iSite) & " " & _
                            Chr(34) & sSiteLabels(iSite) & Chr(34) & _
                            " ellipse ic red x_fact " & _
                          Format((iSiteSize(iSite) / fMaxSiteSize) * igMaxPajekVertexSize, "0.0") & _
                            " y_fact " & Format((iSiteSize(iSite) / fMaxSiteSize) * igMaxPajekVertexSize, "0.0"))
                    End If
                Else
                    swOut.WriteLine(Str(iSite) & " " & _
                        Chr(34) & sSiteLabels(iSite) & Chr(34) & _
                        " ellipse ic red")
                End If
            Next iIndexEntry
        End If
    End Sub


    ' ******************************************************** iMaxEntryInVector ***
    ' Find the maximum value of any entry in the vector.
    ' *** Tested, 26th March 2006 ***
    Public Function f_MaxEntryInVector(ByRef iSiteSize() As Integer, ByVal iSites As Integer, _
                                        ByVal bLogFile As Boolean) As Single
        Dim fMaxEntryInVector As Single      ' The maximum entry in the vector.
        Dim fSitePtr As Single               ' Used for loops to improve efficiency.

        ' The maximum starts at 0, so negative sizes never raise it, and an empty or all-negative
        ' vector gives 0.
        For fSitePtr = 1 To iSites
            If bLogFile Then
                If (System.Math.Log(1 + System.Math.Abs(iSiteSize(fSitePtr)))) > fMaxEntryInVector Then
                    fMaxEntryInVector = System.Math.Log(1 + System.Math.Abs(iSiteSize(fSitePtr)))
                End If
            Else
                If iSiteSize(fSitePtr) > fMaxEntryInVector Then
                    fMaxEntryInVector = iSiteSize(fSitePtr)
                End If
            End If
        Next fSitePtr
        f_MaxEntryInVector = fMaxEntryInVector
    End Function

    ' ******************************************************** iMaxEntryInMatrix ***
    ' Find the maximum value of any entry in the matrix.
    ' *** Tested, 26th March 2006 ***
    Public Function f_MaxEntryInMatrix(ByRef iMatrix(,) As Integer, ByVal iDimension As Integer, _
                                      ByVal bLogFile As Boolean) As Single
        Dim iFromSite As Integer                     ' Used in loops.
        Dim iToSite As Integer                       ' Used in loops.
        Dim fMaxEntryInMatrix As Single              ' The maximum entry in the matrix.

        For iFromSite = 1 To iDimension
            For iToSite = 1 To iDimension
                If bLogFile Then
                    If (System.Math.Log(1 + System.Math.Abs(iMatrix(iFromSite, iToSite)))) > fMaxEntryInMatrix Then
                        fMaxEntryInMatrix = System.Math.Log(1 + System.Math.Abs(iMatrix(iFromSite, iToSite)))
                    End If
                Else
                    ' Absolute values are used here, unlike in the vector version, so a large
                    ' negative entry also sets the scale. iDimension 0 gives 0.
                    If System.Math.Abs(iMatrix(iFromSite, iToSite)) > fMaxEntryInMatrix Then
                        fMaxEntryInMatrix = Math.Abs(iMatrix(iFromSite, iToSite))
                    End If
                End If
            Next iToSite
        Next iFromSite
        f_MaxEntryInMatrix = fMaxEntryInMatrix
    End Function



#End Region

#Region "Read matrix from a matrix file and saving matrices in matrix files"
    Public Sub LoadMatrixFromMatrixFile(ByRef sMatrixFile As String, _
                    ByRef sColLabels() As String, _
                    ByRef fMatrix(,) As Double, ByRef iColCount As Integer)
        ' Now load back whatever was saved/produced.
        '   A header line contains column lavels copled by a tab at the start and end of the line
        '   Other lines contain row labels followed by a tab and then values separated by tabs
        ' with a similar header line for column labels.
        Dim sLine As String, saryLine() As String
        Dim iCol As Integer, iRow As Integer

        ' Find size and initialise arrays
        iColCount = i_CountLinesInFile(sMatrixFile, False) - 1
        ' One header line, then one row per site, so the line count less one is the matrix size.
        ' Fewer than one row gives 0 and leaves the arrays untouched.
        If iColCount < 1 Then
            iColCount = 0
            Exit Sub
        End If
        ' Index 0 of each dimension is unused. Rows and columns run from 1.
        ReDim fMatrix(0 To iColCount, 0 To iColCount)
        ReDim sColLabels(0 To iColCount)

        ' Now load in the data - first the column headers
        Dim fIn As StreamReader
        fIn = New StreamReader(sMatrixFile)
        sLine = fIn.ReadLine()
        saryLine = sLine.Split(Chr(9))
        ' The header starts with a tab, so element 0 is empty and labels start at element 1, the
        ' form SaveMatrixToMatrixFile writes.
        For iCol = 1 To UBound(saryLine)
            sColLabels(iCol) = saryLine(iCol)
        Next iCol
        ' Now the more complicated business of reading the main matrix.
        ' A general problem with input listings is excess empty lines
        '   at the end because they are never cropped. The following
        '   code simply skips completely empty lines until it comes
        '   to the end of the file.
        sLine = fIn.ReadLine()
        iRow = 0
        While Not sLine Is Nothing
            ' Blank lines do not move iRow on. The row label in element 0 is not read, so rows
            ' must be in the same order as the columns.
            If sLine <> "" Then
                iRow = iRow + 1
                saryLine = sLine.Split(Chr(9))
                For iCol = 1 To UBound(saryLine)
                    ' Val reads the leading number with a full stop as decimal point and gives 0
                    ' for text.
                    fMatrix(iRow, iCol) = Val(saryLine(iCol))
                Next iCol
            End If
            sLine = fIn.ReadLine()
        End While
        fIn.Close()
    End Sub

    Public Sub LoadMatrixFromMatrixFile(ByRef sMatrixFile As String, _
                ByRef sColLabels() As String, _
                ByRef iMatrix(,) As Integer, ByRef iColCount As Integer)
        ' Now load back whatever was saved/produced.
        '   A header line contains column lavels copled by a tab at the start and end of the line
        '   Other lines contain row labels followed by a tab and then values separated by tabs
        ' with a similar header line for column labels.
        Dim sLine As String, saryLine() As String
        Dim iCol As Integer, iRow As Integer

        ' Find size and initialise arrays
        iColCount = i_CountLinesInFile(sMatrixFile, False) - 1
        If iColCount < 1 Then
            iColCount = 0
            Exit Sub
        End If
        ReDim iMatrix(0 To iColCount, 0 To iColCount)
        ReDim sColLabels(0 To iColCount)

        ' Now load in the data - first the column headers
        Dim fIn As StreamReader
        fIn = New StreamReader(sMatrixFile)
        sLine = fIn.ReadLine()
        saryLine = sLine.Split(Chr(9))
        For iCol = 1 To UBound(saryLine)
            sColLabels(iCol) = saryLine(iCol)
        Next iCol
        ' Now the more complicated business of reading the main matrix.
        ' A general problem with input listings is excess empty lines
        '   at the end because they are never cropped. The following
        '   code simply skips completely empty lines until it comes
        '   to the end of the file.
        sLine = fIn.ReadLine()
        iRow = 0
        While Not sLine Is Nothing
            If sLine <> "" Then
                iRow = iRow + 1
                saryLine = sLine.Split(Chr(9))
                For iCol = 1 To UBound(saryLine)
                    ' CInt rounds to the nearest integer, with halves going to the even one: 2.5
                    ' gives 2 and 3.5 gives 4.
                    iMatrix(iRow, iCol) = CInt(Val(saryLine(iCol)))
                Next iCol
            End If
            sLine = fIn.ReadLine()
        End While
        fIn.Close()
    End Sub

    ' *************************************************** SaveMatrixToMatrixFile ***
    ' Output labels and values along with row and column labels
    ' Tab separated
    ' *** Tested 20th June 2006 Line continuation chars not previously needed for over three parameter lines, so method not need testing after code moved to FileOperations module. ***
    Public Sub SaveMatrixToMatrixFile(ByRef sColLabels() As String, _
                               ByRef fMatrix(,) As Double, ByRef iColCount As Integer, ByRef sMatrixFile As String)
        Dim sw As StreamWriter
        Dim iCol As Integer, iRow As Integer

        sw = New StreamWriter(sMatrixFile)

        ' First make the headings
        For iCol = 1 To iColCount
            ' A tab comes before each label, leaving the top-left cell empty above the row labels.
            sw.Write(Chr(9) & sColLabels(iCol))
        Next iCol
        sw.WriteLine()
        For iRow = 1 To iColCount
            sw.Write(sColLabels(iRow))
            For iCol = 1 To iColCount
                ' Three decimal places are kept: 0.33333 is saved as 0.333.
                sw.Write(Chr(9) & Format(fMatrix(iRow, iCol), "0.000"))
            Next iCol
            sw.WriteLine()
        Next iRow
        sw.Close()
    End Sub

    Public Sub SaveMatrixToMatrixFile(ByRef sColLabels() As String, _
                       ByRef iMatrix(,) As Integer, ByRef iColCount As Integer, ByRef sMatrixFile As String)
        Dim sw As StreamWriter
        Dim iCol As Integer, iRow As Integer

        sw = New StreamWriter(sMatrixFile)

        ' First make the headings
        For iCol = 1 To iColCount
            sw.Write(Chr(9) & sColLabels(iCol))
        Next iCol
        sw.WriteLine()
        For iRow = 1 To iColCount
            sw.Write(sColLabels(iRow))
            For iCol = 1 To iColCount
                sw.Write(Chr(9) & iMatrix(iRow, iCol))
            Next iCol
            sw.WriteLine()
        Next iRow
        sw.Close()
    End Sub

#End Region

#Region "Matrices: normalise network matrices Similarity and ADMs (convert through Jaccard coefficient to distances)"

    ' ************************************** CalculateJaccardSimilarityFromOverlapMatrix ***
    ' Convert overlap matrix into similarity (Jaccard) matrix
    ' New function, based on existing code
    ' *** Tested 26th May 2006 ***
    ' Type any bug here into both the old and new code.
    Public Sub CalculateJaccardSimilarityFromOverlapMatrix( _
    ByRef fOverlapMatrix(,) As Double, ByRef iColCount As Integer, ByRef fJaccardMatrix(,) As Double)
        ' Convert overlap matrix into Jaccard (similarity) matrix AND/OR
        '   Jaccard distance matrix
        Dim fDenominator As Double, iCol As Integer, iRow As Integer

        ' A negative size leaves fJaccardMatrix unchanged. Size 0 gives a 1 by 1 matrix with
        ' nothing set.
        If iColCount < 0 Then
            Exit Sub
        End If
        ReDim fJaccardMatrix(0 To iColCount, 0 To iColCount)
        For iRow = 1 To iColCount
            ' The diagonal is set to 1 whatever the item's own count, even 0.
            fJaccardMatrix(iRow, iRow) = 1.0
            For iCol = iRow + 1 To iColCount
                ' Diagonal entries hold each item's own count, so this is |A| + |B| - |A∩B|.
                ' Example: sizes 10 and 6 with overlap 4 give 4 / 12 = 0.333.
                fDenominator = fOverlapMatrix(iRow, iRow) + fOverlapMatrix(iCol, iCol) - fOverlapMatrix(iRow, iCol)
                If fDenominator > 0 Then
                    fJaccardMatrix(iRow, iCol) = fOverlapMatrix(iRow, iCol) / fDenominator
                Else
                    ' An empty union gives 0 rather than dividing by zero.
                    fJaccardMatrix(iRow, iCol) = 0
                End If
                ' Only the upper triangle is worked out and then mirrored, so the lower triangle
                ' of fOverlapMatrix is never read.
                fJaccardMatrix(iCol, iRow) = fJaccardMatrix(iRow, iCol)
            Next iCol
        Next iRow
    End Sub

    ' *********************** CalculateJaccardDistanceFromOverlapMatrix ***
    ' Make Jaccard distance matrix from the overlap matrix
    '   (Wrapper for CalculateJaccardSimilarityFromOverlapMatrix)
    ' *** Untested ***
    Public Sub CalculateJaccardDistanceFromOverlapMatrix(ByRef fOverlapMatrix(,) As Double, ByRef iColCount As Integer, ByRef fJaccardMatrix(,) As Double)
        Dim iCol As Integer, iRow As Integer

        Call CalculateJaccardSimilarityFromOverlapMatrix(fOverlapMatrix, iColCount, fJaccardMatrix)

        ' Convert to distance
        If iColCount < 1 Then
            Exit Sub
        End If
        For iRow = 1 To iColCount
            For iCol = 1 To iColCount
                ' Distance is 1 minus similarity, so the diagonal becomes 0 and 0.333 becomes
                ' 0.667.
                fJaccardMatrix(iRow, iCol) = 1 - fJaccardMatrix(iRow, iCol)
            Next iCol
        Next iRow
    End Sub

#End Region

#Region "Matrices: Loading link information from long results files (in the format produced by the Extractor)"

    ' Load the matrix from a long results file: each line holds the hit count and then the query.
    Public Sub LoadMatrixFromLongResultsFile(ByRef sLongResultsFile As String, ByRef sMatrixType As String, ByRef sSiteLabels() As String, _
                ByRef iSiteLabelsLessPtr() As Integer, ByRef iSiteLabelsMorePtr() As Integer, ByRef iSiteSize() As Integer, _
                ByRef iSiteInlinks() As Integer, ByRef iSiteOutlinks() As Integer, ByRef iLinkCount(,) As Integer, _
                ByRef iSites As Integer, ByRef iMaxSites As Integer)
        Dim saryLine() As String                  ' The elements of the line
        Dim sFrom As String, sTo As String         ' The sites in the query
        Dim sLine As String                        ' Line from the file
        Dim iFile As Integer = FreeFile()          ' The file number
        Dim iSearchType As Integer                 ' The type of the query
        Dim iSearchTypeCount(10) As Integer        ' The number of queries of each type

        ' Starts at room for 1000 sites. AddDataToMatrixAndLabels doubles the arrays as needed.
        iMaxSites = 1000
        ReDim sSiteLabels(0 To iMaxSites)
        ReDim iSiteLabelsLessPtr(0 To iMaxSites)
        ReDim iSiteLabelsMorePtr(0 To iMaxSites)
        ReDim iSiteSize(0 To iMaxSites)
        ReDim iSiteInlinks(0 To iMaxSites)
        ReDim iSiteOutlinks(0 To iMaxSites)
        ReDim iLinkCount(0 To iMaxSites, 0 To iMaxSites)

        FileOpen(iFile, sLongResultsFile, OpenMode.Input)
        Do While Not EOF(iFile)
            sLine = LineInput(iFile)
            If sLine <> "" Then
                saryLine = Split(sLine, vbTab)
                ' The line needs the count in column 0 and the query in column 1.
                If UBound(saryLine) > 0 Then
                    IdentifySearchType(saryLine(1), iSearchType, sFrom, sTo)
                    iSearchTypeCount(iSearchType) += 1
                    AddDataToMatrixAndLabels(iSearchType, sFrom, sTo, CInt(Val(saryLine(0))), sSiteLabels, iSiteLabelsLessPtr, iSiteLabelsMorePtr, _
                                             iSiteSize, iSiteInlinks, iSiteOutlinks, iLinkCount, iSites, iMaxSites)
                End If
            End If
        Loop
        FileClose(iFile)

        ' Only including coinlink type results in outputs; if not available, then cooutlinks, and then links.
        If iSearchTypeCount(SEARCH_COINLINKS) > 0 Then
            sMatrixType = "coinlinks"
        Else
            If iSearchTypeCount(SEARCH_COUTLINKS) > 0 Then
                sMatrixType = "cooutlinks"
            Else
                If iSearchTypeCount(SEARCH_LINK) > 0 Then
                    sMatrixType = "links"
                Else
                    sMatrixType = "none"
                End If
            End If
        End If
    End Sub

    ' Load the matrix from a short results file: each line holds the hit count estimate, the query and the number of results.
    Public Sub LoadMatrixFromShortResultsFile(ByRef sShortResultsFile As String, ByRef bUseHitCountEstimate As Boolean, ByRef sMatrixType As String, _
                ByRef sSiteLabels() As String, ByRef iSiteLabelsLessPtr() As Integer, ByRef iSiteLabelsMorePtr() As Integer, _
                ByRef iSiteSize() As Integer, ByRef iSiteInlinks() As Integer, ByRef iSiteOutlinks() As Integer, _
                ByRef iLinkCount(,) As Integer, ByRef iSites As Integer, ByRef iMaxSites As Integer)
        Dim iFile As Integer = FreeFile()          ' The file number
        Dim sLine As String                        ' Line from the file
        Dim saryLine() As String                   ' The elements of the line
        Dim sFrom As String, sTo As String         ' The sites in the query
        Dim iSearchType As Integer                 ' The type of the query
        Dim iSearchTypeCount(10) As Integer        ' The number of queries of each type

        iMaxSites = 1000
        ReDim sSiteLabels(0 To iMaxSites)
        ReDim iSiteLabelsLessPtr(0 To iMaxSites)
        ReDim iSiteLabelsMorePtr(0 To iMaxSites)
        ReDim iSiteSize(0 To iMaxSites)
        ReDim iSiteInlinks(0 To iMaxSites)
        ReDim iSiteOutlinks(0 To iMaxSites)
        ReDim iLinkCount(0 To iMaxSites, 0 To iMaxSites)

        FileOpen(iFile, sShortResultsFile, OpenMode.Input)
        Do While Not EOF(iFile)
            sLine = LineInput(iFile)
            If sLine <> "" Then
                saryLine = Split(sLine, vbTab)
                ' The line needs three columns: the estimate, the query and the number of results.
                If UBound(saryLine) > 1 Then
                    IdentifySearchType(saryLine(1), iSearchType, sFrom, sTo)
                    iSearchTypeCount(iSearchType) += 1
                    Dim iResult As Integer
                    If bUseHitCountEstimate Then
                        iResult = CInt(Val(saryLine(0)))
                    Else
                        iResult = CInt(Val(saryLine(2)))
                    End If
                    AddDataToMatrixAndLabels(iSearchType, sFrom, sTo, iResult, sSiteLabels, iSiteLabelsLessPtr, iSiteLabelsMorePtr, _
                                             iSiteSize, iSiteInlinks, iSiteOutlinks, iLinkCount, iSites, iMaxSites)
                End If
            End If
        Loop
        FileClose(iFile)

        ' Only including coinlink type results in outputs; if not available, then cooutlinks, and then links.
        If iSearchTypeCount(SEARCH_COINLINKS) > 0 Then
            sMatrixType = "coinlinks"
        Else
            If iSearchTypeCount(SEARCH_COUTLINKS) > 0 Then
                sMatrixType = "cooutlinks"
            Else
                If iSearchTypeCount(SEARCH_LINK) > 0 Then
                    sMatrixType = "links"
                Else
                    sMatrixType = "none"
                End If
            End If
        End If
    End Sub

    ' Add the result of one query to the matrix, enlarging the arrays when needed.
    Public Sub AddDataToMatrixAndLabels(ByVal iSearchType As Integer, ByVal sFrom As String, ByVal sTo As String, ByVal iSearchResult As Integer, _
                ByRef sSiteLabels() As String, ByRef iSiteLabelsLessPtr() As Integer, ByRef iSiteLabelsMorePtr() As Integer, _
                ByRef iSiteSize() As Integer, ByRef iSiteInlinks() As Integer, ByRef iSiteOutlinks() As Integer, _
                ByRef iLinkCount(,) As Integer, ByRef iSites As Integer, ByRef iMaxSites As Integer)
        Dim iFromSite As Integer, iToSite As Integer

        ' Grow while at least two free slots remain, because one call can add both a from site and
        ' a to site. The arrays double each time: 1000 becomes 2000, then 4000.
        If iSites >= iMaxSites - 1 Then
            iMaxSites = iMaxSites * 2
            ReDim Preserve sSiteLabels(0 To iMaxSites)
            ReDim Preserve iSiteLabelsLessPtr(0 To iMaxSites)
            ReDim Preserve iSiteLabelsMorePtr(0 To iMaxSites)
            ReDim Preserve iSiteSize(0 To iMaxSites)
            ReDim Preserve iSiteInlinks(0 To iMaxSites)
            ReDim Preserve iSiteOutlinks(0 To iMaxSites)
            ' Copy the link counts into a larger matrix
            Dim iNewLinkCount(0 To iMaxSites, 0 To iMaxSites) As Integer
            ' ReDim Preserve can only change the last dimension of a multi-dimensional array, so
            ' the square link matrix is copied cell by cell into the larger one made above.
            If iLinkCount IsNot Nothing Then
                For iFromSite = 0 To UBound(iLinkCount, 1)
                    For iToSite = 0 To UBound(iLinkCount, 2)
                        iNewLinkCount(iFromSite, iToSite) = iLinkCount(iFromSite, iToSite)
                    Next iToSite
                Next iFromSite
            End If
            iLinkCount = iNewLinkCount
        End If

        Select Case iSearchType
            Case SEARCH_INLINKS
                iToSite = i_GetTriePositionForString(sTo, sSiteLabels, iSiteLabelsLessPtr, iSiteLabelsMorePtr, iSites, False)
                iSiteInlinks(iToSite) = iSearchResult
                ' A label is only filled when empty, so the first spelling seen for a site is
                ' kept.
                If sSiteLabels(iToSite) = "" Then sSiteLabels(iToSite) = sTo
            Case SEARCH_COINLINKS, SEARCH_COUTLINKS, SEARCH_LINK
                iToSite = i_GetTriePositionForString(sTo, sSiteLabels, iSiteLabelsLessPtr, iSiteLabelsMorePtr, iSites, False)
                iFromSite = i_GetTriePositionForString(sFrom, sSiteLabels, iSiteLabelsLessPtr, iSiteLabelsMorePtr, iSites, False)
                ' A repeated query overwrites rather than adds, so the last result for a pair
                ' wins.
                iLinkCount(iFromSite, iToSite) = iSearchResult
                If sSiteLabels(iToSite) = "" Then sSiteLabels(iToSite) = sTo
                If sSiteLabels(iFromSite) = "" Then sSiteLabels(iFromSite) = sFrom
                ' Co-links are symmetric
                If iSearchType <> SEARCH_LINK Then iLinkCount(iToSite, iFromSite) = iSearchResult
            Case SEARCH_SITESIZE
                iFromSite = i_GetTriePositionForString(sFrom, sSiteLabels, iSiteLabelsLessPtr, iSiteLabelsMorePtr, iSites, False)
                iSiteSize(iFromSite) = iSearchResult
                If sSiteLabels(iFromSite) = "" Then sSiteLabels(iFromSite) = sFrom
        End Select
    End Sub

    ' Work out the type of the query and the sites that it mentions.
    Private Sub IdentifySearchType(ByVal sQuery As String, ByRef iSearchType As Integer, ByRef sFrom As String, ByRef sTo As String)
        Dim iSiteCount As Integer, iLinkDomainCount As Integer, iLinkFromDomainCount As Integer, iNotSiteCount As Integer
        ' Each operator can appear at most 10 times in a query. Element 0 is unused.
        Dim sSite(10) As String
        Dim sLinkDomain(10) As String
        Dim sLinkFromDomain(10) As String
        Dim sNotSite(10) As String

        ' Remove anything in square brackets at the end of the query
        If sQuery.IndexOf("[") > 0 Then sQuery = sQuery.Substring(0, sQuery.IndexOf("["))
        If sQuery <> "" Then
            Dim sTerms() As String = Split(sQuery, " ")
            Dim iTerm As Integer, iColonPos As Integer
            Dim sParts() As String
            For iTerm = 0 To UBound(sTerms)
                iColonPos = InStr(sTerms(iTerm), ":")
                If iColonPos > 0 Then
                    sParts = Split(sTerms(iTerm), ":")
                    If UBound(sParts) > 0 Then
                        ' Slashes at either end are trimmed, so "example.com/" becomes
                        ' "example.com".
                        If sParts(1).LastIndexOf("/") >= 0 Then sParts(1) = sParts(1).Trim("/"c)
                        Select Case sParts(0)
                            Case "-site"
                                iNotSiteCount += 1
                                sNotSite(iNotSiteCount) = sParts(1)
                            Case "site"
                                iSiteCount += 1
                                sSite(iSiteCount) = sParts(1)
                            Case "linkdomain"
                                iLinkDomainCount += 1
                                sLinkDomain(iLinkDomainCount) = sParts(1)
                            ' A link: term is counted as a linkdomain: term.
                            Case "link"
                                iLinkDomainCount += 1
                                If sParts(1) = "http" Then
                                    sLinkDomain(iLinkDomainCount) = sParts(2).Substring(2)
                                Else
                                    sLinkDomain(iLinkDomainCount) = sParts(1)
                                End If
                            Case "linkfromdomain"
                                iLinkFromDomainCount += 1
                                sLinkFromDomain(iLinkFromDomainCount) = sParts(1)
                        End Select
                    End If
                End If
            Next iTerm
        End If

        ' One or more -site: with one linkdomain: is inlinks. Two -site: with two linkdomain: is
        ' co-inlinks, and two -site: with two linkfromdomain: is co-outlinks. One site: alone is
        ' site size, and one site: with one linkdomain: is a link from that site to the domain.
        If iNotSiteCount >= 1 And iSiteCount = 0 And iLinkDomainCount = 1 And iLinkFromDomainCount = 0 Then
            iSearchType = SEARCH_INLINKS
            sTo = sLinkDomain(1)
        ElseIf iNotSiteCount = 2 And iSiteCount = 0 And iLinkDomainCount = 2 And iLinkFromDomainCount = 0 Then
            ' The first domain becomes the to site and the second the from site.
            ' AddDataToMatrixAndLabels stores co-link results in both directions.
            iSearchType = SEARCH_COINLINKS
            sTo = sLinkDomain(1)
            sFrom = sLinkDomain(2)
        ElseIf iNotSiteCount = 2 And iSiteCount = 0 And iLinkDomainCount = 0 And iLinkFromDomainCount = 2 Then
            iSearchType = SEARCH_COUTLINKS
            sTo = sLinkFromDomain(1)
            sFrom = sLinkFromDomain(2)
        ElseIf iNotSiteCount = 0 And iSiteCount = 1 And iLinkDomainCount = 0 And iLinkFromDomainCount = 0 Then
            iSearchType = SEARCH_SITESIZE
            sFrom = sSite(1)
        ElseIf iNotSiteCount = 0 And iSiteCount = 1 And iLinkDomainCount = 1 And iLinkFromDomainCount = 0 Then
            iSearchType = SEARCH_LINK
            sFrom = sSite(1)
            sTo = sLinkDomain(1)
        Else
            iSearchType = SEARCH_OTHER
            Debug.Write("Error finding command matching " & sQuery)
        End If
    End Sub

#End Region

    ' Largest value in the array from element 1 to iArrayLast
    Public Function i_MaxArray(ByVal iArray() As Integer, ByVal iArrayLast As Integer) As Integer
        Dim i As Integer, iMax As Integer

        ' An empty range gives 0. Otherwise the result is the real maximum, even when every value
        ' is negative.
        If iArrayLast = 0 Then Return 0
        iMax = iArray(1)
        For i = 2 To iArrayLast
            If iArray(i) > iMax Then iMax = iArray(i)
        Next i
        Return iMax
    End Function

    ' Largest value in the square array from element 1,1 to iArrayTotal,iArrayTotal
    Public Function i_MaxDoubleArray(ByVal iArray(,) As Integer, ByVal iArrayTotal As Integer) As Integer
        Dim i As Integer, j As Integer, iMax As Integer

        ' Size 0 gives 0. Otherwise the maximum starts from cell (1,1), so an all-negative matrix
        ' still gives its real maximum.
        If iArrayTotal = 0 Then Return 0
        iMax = iArray(1, 1)
        For i = 1 To iArrayTotal
            For j = 1 To iArrayTotal
                If iArray(i, j) > iMax Then iMax = iArray(i, j)
            Next j
        Next i
        Return iMax
    End Function

    ' Convert a file of source, target and value columns into Pajek networks (normal, actual numbers and logged)
    Public Sub ConvertColumnsToPajek(ByRef sSourceTextFileName As String, ByVal iCol As Integer, ByRef sTargetFileName As String, ByVal bSkipFirstLine As Boolean)
        Dim sSiteLabels() As String
        Dim iSiteLabelsLessPtr() As Integer, iSiteLabelsMorePtr() As Integer, iSiteSize() As Integer
        Dim iLinkCount(,) As Integer
        Dim iSites As Integer, iMaxSites As Integer

        LoadMatrixFromShortResultsFileOr3Columns(sSourceTextFileName, iCol, sSiteLabels, iSiteLabelsLessPtr, iSiteLabelsMorePtr, iSiteSize, iLinkCount, iSites, iMaxSites, bSkipFirstLine)
        Dim sActualNumbersFile As String, sLogNumbersFile As String
        ' Three files come from one matrix: scaled widths, actual counts (_actualnumbers) and
        ' logged widths (_lognumbers). The type "links" makes all three *Arcs lists, with nodes
        ' written as names only.
        SaveMatrixToPajekFile2("links", sSiteLabels, iSiteSize, iLinkCount, iSites, sTargetFileName, False, False, True, False, True)
        sActualNumbersFile = s_ChopFileNameExtension(sTargetFileName) & "_actualnumbers.net"
        SaveMatrixToPajekFile2("links", sSiteLabels, iSiteSize, iLinkCount, iSites, sActualNumbersFile, False, True, True, False, True)
        sLogNumbersFile = s_ChopFileNameExtension(sTargetFileName) & "_lognumbers.net"
        SaveMatrixToPajekFile2("links", sSiteLabels, iSiteSize, iLinkCount, iSites, sLogNumbersFile, True, False, True, False, True)
    End Sub

    ' Convert a file of nodes on the same line (tab separated) into a symmetric Pajek network
    Public Sub ConvertSourceTargetListColsToPajek(ByRef sNodeListFile As String, ByRef sMustBeInNodeName As String, ByRef sOutputPajekFile As String, ByRef sMsg As String)
        Dim sNodeList() As String
        Dim iNodeLessPtr() As Integer, iNodeMorePtr() As Integer, iNodeFrequency() As Integer
        Dim iNodeCount As Integer, iLinkCount As Integer

        ReadSourceTargetListColsForNodes(sNodeListFile, sMustBeInNodeName, sNodeList, iNodeLessPtr, iNodeMorePtr, iNodeFrequency, iNodeCount, iLinkCount)
        Dim iLinkListSource() As Integer, iLinkListTarget() As Integer
        If iLinkCount = 0 Then
            MsgBox("No links - can't create network!")
        Else
            ' Sized from the first pass's pair count. The second pass never stores more links than
            ' that.
            ReDim iLinkListSource(0 To iLinkCount)
            ReDim iLinkListTarget(0 To iLinkCount)
            ' Reset because the second pass counts only the links it actually stores.
            iLinkCount = 0
            ReadSourceTargetListColsForSymmetricLinkList(sNodeListFile, sMustBeInNodeName, sNodeList, iNodeLessPtr, iNodeMorePtr, iNodeCount, iLinkListSource, iLinkListTarget, iLinkCount)
            SaveLinkListToPajekFile2("symmetric", sNodeList, iNodeFrequency, iNodeCount, iLinkListSource, iLinkListTarget, iLinkCount, sOutputPajekFile, False, True, True)
            sMsg = iNodeCount & " nodes and " & iLinkCount & " links (including duplicate links)"
        End If
    End Sub

    ' Read the nodes and their frequencies from the file and count the maximum number of links
    Public Sub ReadSourceTargetListColsForNodes(ByRef sNodeListFile As String, ByRef sMustBeInNodeName As String, ByRef sNodeList() As String, _
                ByRef iNodeLessPtr() As Integer, ByRef iNodeMorePtr() As Integer, ByRef iNodeFrequency() As Integer, ByRef iNodeCount As Integer, ByRef iLinkCount As Integer)
        Dim iMaxNodes As Integer = 40000
        iNodeCount = 0
        iLinkCount = 0
        ReDim sNodeList(0 To iMaxNodes)
        ReDim iNodeLessPtr(0 To iMaxNodes)
        ReDim iNodeMorePtr(0 To iMaxNodes)
        ReDim iNodeFrequency(0 To iMaxNodes)

        Dim sLine As String, saryLine() As String
        Dim iCol As Integer, iNodesOnLine As Integer
        Dim srIn As New StreamReader(sNodeListFile)
        sLine = srIn.ReadLine()
        While Not sLine Is Nothing
            saryLine = sLine.Split(Chr(9))
            ' n qualifying cells on a line give n(n-1)/2 pairs, e.g. 4 cells give 6. This is an
            ' upper bound, because the second pass skips pairs of the same node.
            iNodesOnLine = 0
            For iCol = 0 To UBound(saryLine)
                saryLine(iCol) = saryLine(iCol).Trim(Chr(34))
                If saryLine(iCol) <> "" AndAlso (sMustBeInNodeName = "" OrElse saryLine(iCol).IndexOf(sMustBeInNodeName) >= 0) Then
                    iNodesOnLine += 1
                    If iNodeCount = iMaxNodes Then
                        iMaxNodes = iMaxNodes * 2
                        ReDim Preserve sNodeList(0 To iMaxNodes)
                        ReDim Preserve iNodeLessPtr(0 To iMaxNodes)
                        ReDim Preserve iNodeMorePtr(0 To iMaxNodes)
                        ReDim Preserve iNodeFrequency(0 To iMaxNodes)
                    End If
                    i_GetTriePositionForStringAndRecordCount(saryLine(iCol), 1, sNodeList, iNodeFrequency, iNodeLessPtr, iNodeMorePtr, iNodeCount)
                End If
            Next iCol
            ' Every pair of nodes on the line is a link
            If iNodesOnLine > 1 Then iLinkCount = CInt(iLinkCount + iNodesOnLine * (iNodesOnLine - 1) / 2)
            sLine = srIn.ReadLine()
        End While
        srIn.Close()
    End Sub

    ' Read the links between all pairs of different nodes on each line, smaller node number first
    Public Sub ReadSourceTargetListColsForSymmetricLinkList(ByRef sNodeListFile As String, ByRef sMustBeInNodeName As String, ByRef sNodeList() As String, _
                ByRef iNodeLessPtr() As Integer, ByRef iNodeMorePtr() As Integer, ByRef iNodeCount As Integer, _
                ByRef iLinkListSource() As Integer, ByRef iLinkListTarget() As Integer, ByRef iLinkCount As Integer)
        iLinkCount = 0
        Dim sLine As String, saryLine() As String
        Dim iCol1 As Integer, iCol2 As Integer
        Dim srIn As New StreamReader(sNodeListFile)
        ' Holds the node numbers of one line from position 1. A line can have at most 10000
        ' qualifying cells.
        Dim iNodeOnLine(10000) As Integer
        sLine = srIn.ReadLine()
        Dim iNodesOnLine As Integer
        While Not sLine Is Nothing
            saryLine = sLine.Split(Chr(9))
            ' A single-column line cannot form a pair, so it is skipped.
            If UBound(saryLine) > 0 Then
                For iCol1 = 0 To UBound(saryLine)
                    saryLine(iCol1) = saryLine(iCol1).Trim(Chr(34))
                    If saryLine(iCol1) <> "" AndAlso (sMustBeInNodeName = "" OrElse saryLine(iCol1).IndexOf(sMustBeInNodeName) >= 0) Then
                        iNodesOnLine += 1
                        iNodeOnLine(iNodesOnLine) = i_GetTriePositionForString(saryLine(iCol1), sNodeList, iNodeLessPtr, iNodeMorePtr, iNodeCount, False)
                    End If
                Next iCol1
            End If
            If iNodesOnLine > 1 Then
                For iCol1 = 1 To iNodesOnLine - 1
                    For iCol2 = iCol1 + 1 To iNodesOnLine
                        ' The smaller node number always goes first, so the same pair from
                        ' different lines becomes identical entries that are merged into one
                        ' counted link when written. A node repeated on a line has equal numbers
                        ' and gives no link.
                        If iNodeOnLine(iCol1) < iNodeOnLine(iCol2) Then
                            iLinkCount += 1
                            iLinkListSource(iLinkCount) = iNodeOnLine(iCol1)
                            iLinkListTarget(iLinkCount) = iNodeOnLine(iCol2)
                        ElseIf iNodeOnLine(iCol1) > iNodeOnLine(iCol2) Then
                            iLinkCount += 1
                            iLinkListSource(iLinkCount) = iNodeOnLine(iCol2)
                            iLinkListTarget(iLinkCount) = iNodeOnLine(iCol1)
                        End If
                    Next iCol2
                Next iCol1
            End If
            iNodesOnLine = 0
            sLine = srIn.ReadLine()
        End While
        srIn.Close()
    End Sub

    ' Add the reverse links to each link so that the matrix becomes symmetric
    Public Sub ConvertMatrixToSymmetric(ByRef iLinks(,) As Integer, ByVal iNodeCount As Integer)
        Dim iRow As Integer, iCol As Integer

        For iRow = 1 To iNodeCount
            For iCol = iRow + 1 To iNodeCount
                ' Both cells become the sum. Example: (1,2) = 3 and (2,1) = 2 both become 5. The
                ' diagonal is unchanged.
                iLinks(iRow, iCol) += iLinks(iCol, iRow)
                iLinks(iCol, iRow) = iLinks(iRow, iCol)
            Next iCol
        Next iRow
    End Sub

    ' Read links from the first node on each line to every other node on the line
    Public Sub ReadSourceTargetListColsForConnections(ByRef sNodeListFile As String, ByRef sNodeList() As String, ByRef iNodeLessPtr() As Integer, _
                ByRef iNodeMorePtr() As Integer, ByRef iLinks(,) As Integer, ByRef iNodeCount As Integer)
        ' iLinks must already be large enough for every node number the trie can return.
        Dim sLine As String, saryLine() As String
        Dim iCol As Integer, iSource As Integer, iTarget As Integer
        Dim srIn As New StreamReader(sNodeListFile)
        sLine = srIn.ReadLine()
        While Not sLine Is Nothing
            saryLine = sLine.Split(Chr(9))
            If UBound(saryLine) > 0 Then
                ' The first column is the source. Every other non-empty cell adds one link from
                ' it, so a target listed twice on a line counts twice.
                iSource = i_GetTriePositionForString(saryLine(0).Trim(Chr(34)), sNodeList, iNodeLessPtr, iNodeMorePtr, iNodeCount, False)
                For iCol = 1 To UBound(saryLine)
                    If saryLine(iCol) <> "" Then
                        iTarget = i_GetTriePositionForString(saryLine(iCol).Trim(Chr(34)), sNodeList, iNodeLessPtr, iNodeMorePtr, iNodeCount, False)
                        iLinks(iSource, iTarget) += 1
                    End If
                Next iCol
            End If
            sLine = srIn.ReadLine()
        End While
        srIn.Close()
    End Sub

    ' Load the matrix from a file of source, target and value columns (iCol = the value column)
    Public Sub LoadMatrixFromShortResultsFileOr3Columns(ByRef sSourceTextFileName As String, ByVal iCol As Integer, ByRef sSiteLabels() As String, _
                ByRef iSiteLabelsLessPtr() As Integer, ByRef iSiteLabelsMorePtr() As Integer, ByRef iSiteSize() As Integer, _
                ByRef iLinkCount(,) As Integer, ByRef iSites As Integer, ByRef iMaxSites As Integer, ByVal bSkipFirstLine As Boolean)
        Dim iFile As Integer = FreeFile()
        ' iCol counts from 1 for the caller, but the split line counts from 0. Columns 1 and 2 are
        ' always the source and the target.
        iCol -= 1
        iMaxSites = 1000
        ReDim sSiteLabels(0 To iMaxSites)
        ReDim iSiteLabelsLessPtr(0 To iMaxSites)
        ReDim iSiteLabelsMorePtr(0 To iMaxSites)
        ReDim iSiteSize(0 To iMaxSites)
        ReDim iLinkCount(0 To iMaxSites, 0 To iMaxSites)

        FileOpen(iFile, sSourceTextFileName, OpenMode.Input)
        Dim sLine As String
        If bSkipFirstLine Then sLine = LineInput(iFile)
        Dim saryLine() As String
        Dim iSiteInlinks() As Integer, iSiteOutlinks() As Integer
        Do While Not EOF(iFile)
            sLine = LineInput(iFile)
            If sLine <> "" Then
                saryLine = Split(sLine, vbTab)
                If UBound(saryLine) >= iCol Then
                    ' SEARCH_LINK never writes the inlink and outlink arrays, so they can stay
                    ' unset here.
                    AddDataToMatrixAndLabels(SEARCH_LINK, saryLine(0), saryLine(1), CInt(Val(saryLine(iCol))), sSiteLabels, iSiteLabelsLessPtr, iSiteLabelsMorePtr, _
                                             iSiteSize, iSiteInlinks, iSiteOutlinks, iLinkCount, iSites, iMaxSites)
                End If
            End If
        Loop
        FileClose(iFile)
    End Sub

    ' Make vectors of the connections of each node and save them with the cosine similarity matrix of the nodes
    Public Sub MakeCosineSimilarityMatrix(ByRef sInputColumnFile As String, ByVal iNodeColumn As Integer, ByVal iConnectionColumn As Integer, _
                ByVal bIgnore1stRow As Boolean, ByVal bCol3IsWeights As Boolean, ByRef sOutputNetworkFile As String, ByRef frmForm As Form)
        Dim sNodeNames(1000) As String
        Dim iNodeNamesLessPtr(1000) As Integer
        Dim iNodeNamesMorePtr(1000) As Integer
        Dim iNodeCount As Integer
        Dim iMaxNodes As Integer = 1000
        Dim sAttribute(1000) As String
        Dim iAttributeLessPtr(1000) As Integer
        Dim iAttributeMorePtr(1000) As Integer
        Dim iAttributeCount As Integer
        Dim iMaxAttribute As Integer = 1000

        ' Two passes first load the distinct node and connection names, so the vector matrix can
        ' be sized before counting.
        BuildLinkedListFromCol(sInputColumnFile, iNodeColumn, bIgnore1stRow, sNodeNames, iNodeNamesLessPtr, iNodeNamesMorePtr, iNodeCount, iMaxNodes)
        BuildLinkedListFromCol(sInputColumnFile, iConnectionColumn, bIgnore1stRow, sAttribute, iAttributeLessPtr, iAttributeMorePtr, iAttributeCount, iMaxAttribute)

        Dim srInput As New StreamReader(sInputColumnFile)
        iConnectionColumn -= 1
        iNodeColumn -= 1
        ' With weights on, the weight is always the third column (index 2), whatever the node and
        ' connection columns are.
        Dim iWeightCol As Integer = 2
        If Not bCol3IsWeights Then iWeightCol = -1
        Dim sLine As String, saryLine() As String
        ' A line is used only if it has every column read from it, including the weight column
        ' when weights are on.
        Dim iMaxCol As Integer = Math.Max(iConnectionColumn, iNodeColumn)
        iMaxCol = Math.Max(iMaxCol, iWeightCol)
        ' Rows are nodes and columns are connections. Index 0 of each is unused.
        Dim iVectors(iNodeCount, iAttributeCount) As Integer
        sLine = srInput.ReadLine()
        If sLine IsNot Nothing AndAlso bIgnore1stRow Then sLine = srInput.ReadLine()
        Dim iNode As Integer, iAttribute As Integer
        Dim sOutputFile As String
        While sLine IsNot Nothing
            If sLine <> "" Then
                saryLine = sLine.Split(Chr(9))
                If UBound(saryLine) >= iMaxCol AndAlso saryLine(iConnectionColumn) <> "" AndAlso saryLine(iNodeColumn) <> "" Then
                    iNode = i_GetTriePositionForString(saryLine(iNodeColumn), sNodeNames, iNodeNamesLessPtr, iNodeNamesMorePtr, iNodeCount, False)
                    iAttribute = i_GetTriePositionForString(saryLine(iConnectionColumn), sAttribute, iAttributeLessPtr, iAttributeMorePtr, iAttributeCount, False)
                    If iWeightCol >= 0 Then
                        iVectors(iNode, iAttribute) += Val(saryLine(iWeightCol))
                    Else
                        iVectors(iNode, iAttribute) += 1
                    End If
                End If
            End If
            sLine = srInput.ReadLine()
        End While
        srInput.Close()

        ' Two files: the raw vectors (_vectors.txt) and the cosine matrix (_.txt), both named
        ' after the network file.
        sOutputFile = s_ChopFileNameExtension(sOutputNetworkFile) & "_vectors.txt"
        SaveVectorsAndNames(sNodeNames, sAttribute, iVectors, iNodeCount, iAttributeCount, sOutputFile)
        sOutputFile = s_ChopFileNameExtension(sOutputNetworkFile) & "_.txt"
        SaveCosineSimilarityMatrix(sNodeNames, iVectors, iNodeCount, iAttributeCount, sOutputFile)
    End Sub

    ' Save the vectors with the node names as column headers and the attributes as row headers
    Private Sub SaveVectorsAndNames(ByRef sNodeNames() As String, ByRef sAttribute() As String, ByRef iVectors(,) As Integer, _
                ByVal iNodeCount As Integer, ByVal iAttributeCount As Integer, ByRef sOutputMatrix As String)
        Dim iNode As Integer, iAttribute As Integer
        Dim sw As New StreamWriter(sOutputMatrix)

        sw.Write("Term")
        For iNode = 1 To iNodeCount
            sw.Write(Chr(9) & sNodeNames(iNode))
        Next iNode
        sw.WriteLine()
        For iAttribute = 1 To iAttributeCount
            sw.Write(sAttribute(iAttribute))
            For iNode = 1 To iNodeCount
                sw.Write(Chr(9) & iVectors(iNode, iAttribute))
            Next iNode
            sw.WriteLine()
        Next iAttribute
        sw.Close()
    End Sub

    ' Save the cosine similarity between each pair of node vectors
    Private Sub SaveCosineSimilarityMatrix(ByRef sNodeNames() As String, ByRef iVectors(,) As Integer, ByVal iNodeCount As Integer, _
                ByVal iAttributeCount As Integer, ByRef sOutputMatrix As String)
        Dim iNode1 As Integer, iNode2 As Integer
        Dim sw As New StreamWriter(sOutputMatrix)

        For iNode1 = 1 To iNodeCount
            sw.Write(Chr(9) & sNodeNames(iNode1))
        Next iNode1
        sw.WriteLine()
        For iNode1 = 1 To iNodeCount
            sw.Write(sNodeNames(iNode1))
            For iNode2 = 1 To iNodeCount
                sw.Write(Chr(9) & Format(f_CosineSimilarity(iVectors, iNode1, iNode2, iAttributeCount), "0.000"))
            Next iNode2
            sw.WriteLine()
        Next iNode1
        sw.Close()
    End Sub

    ' Cosine similarity of two rows of the vector matrix
    Public Function f_CosineSimilarity(ByRef iVectors(,) As Integer, ByVal iCol1 As Integer, ByVal iCol2 As Integer, ByVal iVectorLen As Integer) As Double
        Dim i As Integer
        Dim fDotProduct As Double, fLen1 As Double, fLen2 As Double

        ' Example: rows (1, 2, 0) and (2, 0, 1) give a dot product of 2 and lengths √5 and √5, so
        ' 2 / 5 = 0.4.
        For i = 1 To iVectorLen
            fLen1 += iVectors(iCol1, i) ^ 2
            fLen2 += iVectors(iCol2, i) ^ 2
            fDotProduct += iVectors(iCol1, i) * iVectors(iCol2, i)
        Next i
        ' A row with no connections gives 0 rather than dividing by zero.
        If fLen1 <= 0 OrElse fLen2 <= 0 Then Return 0
        fLen1 = Math.Sqrt(fLen1)
        fLen2 = Math.Sqrt(fLen2)
        Return fDotProduct / (fLen1 * fLen2)
    End Function

    ' Cosine similarity of two vectors; the lengths are calculated unless both are given
    Public Function f_CosineSimilarity(ByRef fVector1() As Double, ByRef fVector2() As Double, ByVal iFirstElement As Integer, ByVal iLastElement As Integer, _
                Optional ByVal fLen1 As Double = 0, Optional ByVal fLen2 As Double = 0) As Double
        Dim i As Integer
        Dim fDotProduct As Double

        ' Lengths are worked out only if both are 0. If just one is given, the other stays 0 and
        ' the result is 0.
        If fLen1 = 0 AndAlso fLen2 = 0 Then
            For i = iFirstElement To iLastElement
                fLen1 += fVector1(i) ^ 2
                fLen2 += fVector2(i) ^ 2
                fDotProduct += fVector1(i) * fVector2(i)
            Next i
            fLen1 = Math.Sqrt(fLen1)
            fLen2 = Math.Sqrt(fLen2)
        Else
            For i = iFirstElement To iLastElement
                fDotProduct += fVector1(i) * fVector2(i)
            Next i
        End If
        If fLen1 <= 0 OrElse fLen2 <= 0 Then
            Return 0
        Else
            Return fDotProduct / (fLen1 * fLen2)
        End If
    End Function

    ' Weighted length of a sparse vector (positions and values)
    Public Function f_SparseVectorWeightedLength(ByRef iVectorPos() As Integer, ByRef fVectorValue() As Double, ByRef fNonsparseWeights() As Double, _
                ByVal iFirstElement As Integer, ByVal iLastElement As Integer) As Double
        Dim i As Integer
        Dim fSum As Double

        For i = iFirstElement To iLastElement
            ' iVectorPos maps each stored value to its place in the full weight vector. Example:
            ' value 3 with weight 2 adds 36 before the square root.
            If fVectorValue(i) <> 0 AndAlso fNonsparseWeights(iVectorPos(i)) <> 0 Then
                fSum += fVectorValue(i) ^ 2 * fNonsparseWeights(iVectorPos(i)) ^ 2
            End If
        Next i
        Return Math.Sqrt(fSum)
    End Function

    ' Weighted length of a vector
    Public Function f_VectorWeightedLength(ByRef fVector() As Double, ByRef fWeights() As Double, ByVal iFirstElement As Integer, ByVal iLastElement As Integer) As Double
        Dim i As Integer
        Dim fSum As Double

        For i = iFirstElement To iLastElement
            ' Zero values or zero weights add nothing, so they are skipped.
            If fVector(i) <> 0 AndAlso fWeights(i) <> 0 Then
                fSum += fVector(i) ^ 2 * fWeights(i) ^ 2
            End If
        Next i
        Return Math.Sqrt(fSum)
    End Function

    ' Length of a vector
    Public Function f_VectorLength(ByRef fVector() As Double, ByVal iFirstElement As Integer, ByVal iLastElement As Integer) As Double
        Dim i As Integer
        Dim fSum As Double

        For i = iFirstElement To iLastElement
            fSum += fVector(i) ^ 2
        Next i
        Return Math.Sqrt(fSum)
    End Function

    ' Largest value in a vector, NaN if the range is empty
    Public Function f_VectorMaxValue(ByRef fVector() As Double, ByVal iFirstElement As Integer, ByVal iLastElement As Integer) As Double
        Dim fMax As Double

        If iFirstElement > iLastElement Then Return Double.NaN
        fMax = fVector(iFirstElement)
        For i As Integer = iFirstElement + 1 To iLastElement
            If fVector(i) > fMax Then fMax = fVector(i)
        Next i
        Return fMax
    End Function

    ' Load the distinct names in the column into a trie
    Private Sub BuildLinkedListFromCol(ByRef sInputColumnFile As String, ByVal iColumn As Integer, ByVal bIgnore1stRow As Boolean, ByRef sAttribute() As String, _
                ByRef iAttributeLessPtr() As Integer, ByRef iAttributeMorePtr() As Integer, ByRef iAttributeCount As Integer, ByRef iMaxAttribute As Integer)
        iColumn -= 1
        Dim sLine As String, saryLine() As String
        Dim srInput As New StreamReader(sInputColumnFile)
        sLine = srInput.ReadLine()
        If sLine IsNot Nothing AndAlso bIgnore1stRow Then sLine = srInput.ReadLine()
        While sLine IsNot Nothing
            If sLine <> "" Then
                saryLine = sLine.Split(Chr(9))
                If UBound(saryLine) >= iColumn AndAlso saryLine(iColumn) <> "" Then
                    ' The arrays grow before the trie call, because one call can add at most one
                    ' name.
                    If iAttributeCount = iMaxAttribute Then
                        iMaxAttribute = iMaxAttribute * 2
                        ReDim Preserve sAttribute(0 To iMaxAttribute)
                        ReDim Preserve iAttributeLessPtr(0 To iMaxAttribute)
                        ReDim Preserve iAttributeMorePtr(0 To iMaxAttribute)
                    End If
                    i_GetTriePositionForString(saryLine(iColumn), sAttribute, iAttributeLessPtr, iAttributeMorePtr, iAttributeCount, False)
                End If
            End If
            sLine = srInput.ReadLine()
        End While
        srInput.Close()
        ' Lets the form redraw between the long file passes.
        Application.DoEvents()
    End Sub

    ' Make a Pajek network from two columns of a text file
    Public Sub MakeNetworkFromTextColumns(ByRef sInputColumnFile As String, ByVal iNodeColumn As Integer, ByVal iConnectionColumn As Integer, _
                ByVal bIgnore1stRow As Boolean, ByVal bDirectConnection As Boolean, ByVal bDirectLinksAreArrows As Boolean, ByVal bCol3IsWeights As Boolean, _
                ByRef sOutputNetworkFile As String, ByRef frmForm As Form, Optional ByRef sUser() As String = Nothing, _
                Optional ByRef iUserLessPtr() As Integer = Nothing, Optional ByRef iUserMorePtr() As Integer = Nothing, _
                Optional ByRef iUserComments() As Integer = Nothing, Optional ByRef sUserColour() As String = Nothing, _
                Optional ByRef sUserSubInfo() As String = Nothing, Optional ByVal iUserCount As Integer = 0)
        Dim sNodeNames(1000) As String
        Dim iNodeNamesLessPtr(1000) As Integer
        Dim iNodeNamesMorePtr(1000) As Integer
        Dim iNodeCount As Integer
        Dim iMaxNodes As Integer = 1000

        frmForm.Text = "Loading names..."
        Application.DoEvents()
        Dim iMatrix(,) As Integer
        Dim iWeightCol As Integer
        ' With direct links, both columns supply names to the same node list, and a user list, if
        ' given, limits which names are loaded.
        If bDirectConnection Then
            LoadNamesIntoArrayFromTextFile(sInputColumnFile, iNodeColumn, bIgnore1stRow, sUser, iUserLessPtr, iUserMorePtr, iUserCount, sNodeNames, iNodeNamesLessPtr, iNodeNamesMorePtr, iNodeCount, iMaxNodes)
            LoadNamesIntoArrayFromTextFile(sInputColumnFile, iConnectionColumn, bIgnore1stRow, sUser, iUserLessPtr, iUserMorePtr, iUserCount, sNodeNames, iNodeNamesLessPtr, iNodeNamesMorePtr, iNodeCount, iMaxNodes)
        Else
            LoadNamesIntoArrayFromTextFile(sInputColumnFile, iNodeColumn, bIgnore1stRow, Nothing, Nothing, Nothing, 0, sNodeNames, iNodeNamesLessPtr, iNodeNamesMorePtr, iNodeCount, iMaxNodes)
            LoadNamesIntoArrayFromTextFile(sInputColumnFile, iConnectionColumn, bIgnore1stRow, Nothing, Nothing, Nothing, 0, sNodeNames, iNodeNamesLessPtr, iNodeNamesMorePtr, iNodeCount, iMaxNodes)
        End If
        ' The n by n Integer matrix can exceed available memory. Example: 30,000 nodes need about
        ' 9 × 10^8 cells, or 3.6 GB.
        Try
            ReDim iMatrix(0 To iNodeCount, 0 To iNodeCount)
        Catch ex As Exception
            MsgBox("Failed to create matrix for network because it is too big, sorry. Size " & iNodeCount & " x " & iNodeCount & vbCrLf & "Too much data in the file: " & vbCrLf & sInputColumnFile, MsgBoxStyle.Critical, ex.Message)
            Exit Sub
        End Try
        frmForm.Text = "Making matrix..."
        Application.DoEvents()
        If bCol3IsWeights Then
            ' 3 is the third column counted from 1. The matrix builders subtract one.
            iWeightCol = 3
        Else
            iWeightCol = -1
        End If
        MakeNetworkMatrixFromTextFile(sInputColumnFile, iNodeColumn, iConnectionColumn, sNodeNames, iNodeNamesLessPtr, iNodeNamesMorePtr, iNodeCount, bIgnore1stRow, bDirectConnection, iWeightCol, iMatrix)
        frmForm.Text = "Saving Pajek file"
        Application.DoEvents()
        ' Arrows are written only for direct links when arrows are asked for. Everything else is
        ' written as *Edges.
        If bDirectConnection And Not bDirectLinksAreArrows Then bDirectConnection = False
        If iUserCount > 0 Then
            Dim fNodeSize(iNodeCount) As Single
            Dim sNodeColour(iNodeCount) As String
            CalculateNodeSizes(sNodeNames, sUser, iUserLessPtr, iUserMorePtr, iUserComments, iUserCount, sUserColour, sUserSubInfo, iNodeCount, fNodeSize, sNodeColour)
            ' The positional False and True give scaled link widths in a condensed list.
            SaveMatrixToPajekFileGenericWithNodeInfo(bDirectConnection, sNodeNames, fNodeSize, sNodeColour, iNodeCount, iMatrix, sOutputNetworkFile, False, True)
        Else
            SaveMatrixToPajekFileGenericNoNodeSizes(bDirectConnection, sNodeNames, iNodeCount, iMatrix, sOutputNetworkFile, False, True)
        End If
    End Sub

    ' Make a file listing, for each connected pair of nodes, the parameter values that they share
    Public Sub MakeArrowInfoFromTextColumns(ByRef sInputColumnFile As String, ByRef sInfoText As String, ByVal iNodeColumn As Integer, ByVal iConnectionColumn As Integer, _
                ByVal bIgnore1stRow As Boolean, ByVal bDirectConnection As Boolean, ByRef sOutputArrowInfoFile As String, ByRef frmForm As Form)
        Dim sNodeNames(1000) As String
        Dim iNodeNamesLessPtr(1000) As Integer
        Dim iNodeNamesMorePtr(1000) As Integer
        Dim iNodeCount As Integer
        Dim iMaxNodes As Integer = 1000
        Dim iMatrix(,) As Integer
        Dim i As Integer, j As Integer, iParam1 As Integer, iParam2 As Integer
        Dim sParameterList(10000) As String
        Dim iParameterListNodeID(10000) As Integer
        Dim iParameterListCount As Integer
        Dim iMaxParameters As Integer = 10000

        frmForm.Text = "Loading names..."
        Application.DoEvents()
        LoadNamesIntoArrayFromTextFileAndLoadParameters(sInputColumnFile, iNodeColumn, iNodeColumn + 1, bIgnore1stRow, sNodeNames, iNodeNamesLessPtr, iNodeNamesMorePtr, iNodeCount, iMaxNodes, sParameterList, iParameterListNodeID, iParameterListCount, iMaxParameters)
        ' Without nodes there is nothing to link, and the arrays indexed below would be empty.
        If iNodeCount = 0 Then Exit Sub
        Dim iParamIndex() As Integer, iNodeIndex() As Integer, iNodeFirstParam() As Integer, iNodeLastParam() As Integer
        Dim sw As StreamWriter
        Try
            ReDim iMatrix(0 To iNodeCount, 0 To iNodeCount)
        Catch ex As Exception
            MsgBox("Failed to create matrix of size " & iNodeCount & " x " & iNodeCount, MsgBoxStyle.Critical, ex.Message)
            Exit Sub
        End Try
        frmForm.Text = "Making matrix..."
        Application.DoEvents()
        MakeNetworkMatrixFromTextFile(sInputColumnFile, iNodeColumn, iConnectionColumn, sNodeNames, iNodeNamesLessPtr, iNodeNamesMorePtr, iNodeCount, bIgnore1stRow, bDirectConnection, -1, iMatrix)
        frmForm.Text = "Saving ArrowInfo file"
        Application.DoEvents()

        ' Sort the parameters alphabetically
        ReDim iParamIndex(0 To iParameterListCount)
        For i = 1 To iParameterListCount
            iParamIndex(i) = i
        Next i
        QuickSortStringsViaIndex(sParameterList, iParamIndex, 1, iParameterListCount)
        ' Remove parameters that occur only once
        For i = 2 To iParameterListCount - 2
            ' In sorted order, a value that differs from both neighbours occurs only once. It is
            ' blanked and given node ID 0, so it groups under slot 0, which no node uses.
            If sParameterList(iParamIndex(i)) <> sParameterList(iParamIndex(i - 1)) AndAlso sParameterList(iParamIndex(i)) <> sParameterList(iParamIndex(i + 1)) Then
                sParameterList(iParamIndex(i)) = ""
                iParameterListNodeID(iParamIndex(i)) = 0
            End If
        Next i

        ' Sort the parameters by node and find the first and last parameter of each node
        ReDim iNodeIndex(0 To iParameterListCount)
        ReDim iNodeFirstParam(0 To iNodeCount)
        ReDim iNodeLastParam(0 To iNodeCount)
        For i = 1 To iParameterListCount
            iNodeIndex(i) = i
        Next i
        QuickSortNumbersViaIndex(iParameterListNodeID, iNodeIndex, 1, iParameterListCount)
        For i = 1 To iNodeCount
            ' A last position of -1, with a first position of 0, makes the parameter loops below
            ' empty for nodes that have no parameters.
            iNodeLastParam(i) = -1
        Next i
        iNodeFirstParam(iParameterListNodeID(iNodeIndex(1))) = 1
        For i = 2 To iParameterListCount
            ' After sorting by node ID, each node's entries are contiguous. First and last are
            ' positions in iNodeIndex order, not original entry numbers.
            If iParameterListNodeID(iNodeIndex(i)) <> iParameterListNodeID(iNodeIndex(i - 1)) Then
                iNodeLastParam(iParameterListNodeID(iNodeIndex(i - 1))) = i - 1
                iNodeFirstParam(iParameterListNodeID(iNodeIndex(i))) = i
            End If
        Next i
        iNodeLastParam(iParameterListNodeID(iNodeIndex(iParameterListCount))) = iParameterListCount

        sw = New StreamWriter(sOutputArrowInfoFile)
        For i = 1 To iNodeCount
            For j = i + 1 To iNodeCount
                If i <> j Then
                    ' A link in either direction counts. j starts above i, so each pair is written
                    ' once.
                    If iMatrix(i, j) + iMatrix(j, i) > 0 Then
                        sw.Write(sNodeNames(i) & Chr(9) & sNodeNames(j) & Chr(9) & sInfoText)
                        For iParam1 = iNodeFirstParam(i) To iNodeLastParam(i)
                            For iParam2 = iNodeFirstParam(j) To iNodeLastParam(j)
                                ' Every matching pair of entries is written, so a value that
                                ' appears twice for each of the two nodes is written four times.
                                If sParameterList(iNodeIndex(iParam1)) = sParameterList(iNodeIndex(iParam2)) Then
                                    sw.Write(sParameterList(iNodeIndex(iParam2)) & " ")
                                End If
                            Next iParam2
                        Next iParam1
                        sw.WriteLine()
                    End If
                End If
            Next j
        Next i
        sw.Close()
    End Sub

    Private Sub TestPrintNodeListParameterList(ByRef iParameterListNodeID() As Integer, ByRef sParameterList() As String, ByRef iIndex() As Integer, ByRef iParameterListCount As Integer, ByRef sOutputFile As String)

        Dim ptr As Integer, swOut As New StreamWriter(sOutputFile)

        For ptr = 1 To iParameterListCount
            swOut.WriteLine(sParameterList(iIndex(ptr)) & Chr(9) & iParameterListNodeID(iIndex(ptr)) & Chr(9))
        Next ptr
        swOut.Close()
    End Sub

    Private Sub CalculateNodeSizes(ByRef sNodeName() As String, ByRef sListName() As String, ByRef iListLessPtr() As Integer, ByRef iListMorePtr() As Integer, ByRef iListSize() As Integer, ByVal iListCount As Integer, ByRef sListColour() As String, ByRef sListSubinfo() As String, ByVal iNodeCount As Integer, ByRef fNodeSize() As Single, ByRef sNodeColour() As String)
        'Calculate node sizes

        Dim ptr As Integer, ptrList As Integer, fMaxSize As Single
        ' Calculate node sizes from total size in list
        For ptr = 1 To iNodeCount
            ptrList = i_GetTriePositionForString(sNodeName(ptr), sListName, iListLessPtr, iListMorePtr, iListCount, True)
            If ptrList > 0 Then
                ' Nodes not in the list keep size 0 and no colour.
                fNodeSize(ptr) = iListSize(ptrList)
                If sNodeColour IsNot Nothing Then
                    sNodeColour(ptr) = sListColour(ptrList)
                End If
                If fMaxSize < fNodeSize(ptr) Then
                    fMaxSize = fNodeSize(ptr)
                End If
                If sListSubinfo IsNot Nothing Then
                    ' The sub-info is added in front of the label in place, with a tab, so the
                    ' caller's node names change.
                    sNodeName(ptr) = sListSubinfo(ptrList) & Chr(9) & sNodeName(ptr)
                End If
            End If
        Next ptr
        If fMaxSize > 0 Then
            For ptr = 1 To iNodeCount
                ' The largest node becomes 10. Example: 40 against a maximum of 80 gives 5.0.
                fNodeSize(ptr) = fNodeSize(ptr) / fMaxSize * igMaxPajekVertexSize
            Next ptr
        End If
    End Sub

    ' Notes from 4.3.8998.42757: TEsting showed that the code given links from L to R.
    Public Sub ConvertMatrixToPajekNetwork(ByRef sInputFile As String, ByRef sNormalisedPajekFile As String, ByRef sRawPajekFile As String)
        Dim sSiteLabels() As String  ' The site labels.
        Dim iLinkCount(,) As Integer  ' The total number of links between two sites - ASSUMED TO BE A SIMPLE CO-LINKS COUNT!
        Dim iSite1 As Integer, iSite2 As Integer   ' Used in the loop that creates the array of sites sizes
        Dim iSiteSize() As Integer    ' Size of each site (assumed to be auto links count)
        Dim iSites As Integer  ' The number of sites in the matrix.

        ' Load the matrix
        LoadMatrixFromMatrixFile(sInputFile, sSiteLabels, iLinkCount, iSites)

        ReDim iSiteSize(0 To iSites)
        For iSite1 = 1 To iSites
            For iSite2 = 1 To iSites
                ' Each cell adds to both its row site and its column site, so a diagonal cell
                ' counts twice. Example: cell (1,2) = 3 adds 3 to sites 1 and 2.
                iSiteSize(iSite1) += iLinkCount(iSite1, iSite2)
                iSiteSize(iSite2) += iLinkCount(iSite1, iSite2)
            Next iSite2
        Next iSite1
        ' The two files differ only in their link values: scaled widths first, then actual counts.
        SaveMatrixToPajekFile2("links", sSiteLabels, iSiteSize, iLinkCount, iSites, sNormalisedPajekFile, False, False, True, False, True)
        SaveMatrixToPajekFile2("links", sSiteLabels, iSiteSize, iLinkCount, iSites, sRawPajekFile, False, True, True, False, True)
    End Sub

    Private Sub MakeNetworkMatrixFromTextFile(ByRef sInputColumnFile As String, ByRef iNodeColumn As Integer, ByRef iConnectionColumn As Integer, _
                ByRef sNodeNames() As String, ByRef iNodeNamesLessPtr() As Integer, ByRef iNodeNamesMorePtr() As Integer, ByRef iNodeCount As Integer, ByVal bIgnore1stRow As Boolean, ByVal bDirectConnection As Boolean, ByVal iWeightCol As Integer, ByRef iMatrix(,) As Integer)
        ' Rewritten code, using StreamReader class
        Dim sLine As String, srInput As StreamReader, iLinesInFile As Integer
        ' Open files
        Try
            iLinesInFile = i_CountLinesInFile(sInputColumnFile, False)
            ' An empty file gives an empty 2 by 2 matrix and a node count of 0.
            If iLinesInFile = 0 Then
                ReDim iMatrix(0 To 1, 0 To 1)
                iNodeCount = 0
                Exit Sub
            End If
            srInput = New StreamReader(sInputColumnFile)
        Catch e As Exception
            MsgBox("Can't open " & sInputColumnFile, MsgBoxStyle.OkOnly, e.Message)
            Exit Sub
        End Try
        If bIgnore1stRow Then
            ' Ignore first line!
            sLine = srInput.ReadLine()
        End If
        ' In the current code, any change in matrix type requires a different code
        '   but not sure if this is necessary, so yet to be investigated.
        If bDirectConnection Then
            ' The column arguments are ByRef and both builders subtract one from them. After this
            ' call the caller's column variables hold 0-based values.
            MakeNetworkMatrixFromTextFile_DirectLinks(srInput, iNodeColumn, iConnectionColumn, iWeightCol, sNodeNames, iNodeNamesLessPtr, iNodeNamesMorePtr, iNodeCount, iMatrix)
        Else
            MakeNetworkMatrixFromTextFile_IndirectLinks(srInput, iNodeColumn, iConnectionColumn, iWeightCol, sNodeNames, iNodeNamesLessPtr, iNodeNamesMorePtr, iNodeCount, iLinesInFile, iMatrix)
            ' By now the matrix builder has taken one from iWeightCol through ByRef, so 3 has
            ' become 2 and -1 has become -2. Only a weight request passes this test.
            If iWeightCol > 0 Then
                MsgBox("Weights ignored in network, sorry")
            End If
        End If
        srInput.Close()
    End Sub

    ' *** Not tested 4th October 2006 *** UNLESS INCORRECT RESULTS GIVEN!
    Private Sub MakeNetworkMatrixFromTextFile_DirectLinks(ByRef srInput As StreamReader, ByRef iNodeColumn As Integer, ByRef iConnectionColumn As Integer, ByRef iWeightCol As Integer, ByRef sNodeNames() As String, ByRef iNodeNamesLessPtr() As Integer, ByRef iNodeNamesMorePtr() As Integer, ByRef iNodeCount As Integer, ByRef iMatrix(,) As Integer)

        Dim sLine As String                        ' Line from the file
        Dim sLineElement() As String               ' Element of the Line
        Dim iToNode As Integer                     ' Position in trie builder, node to left of link arrow
        Dim iFromNode As Integer                   ' Position in trie builder, node to right of link arrow
        Dim iWeight As Integer = 1                 ' Number of links to count (default is just 1)

        ' Ajust column parameters to take into account that numbering starts with 0
        iNodeColumn -= 1
        iConnectionColumn -= 1
        iWeightCol -= 1
        ' Get first line
        sLine = srInput.ReadLine()
        While Not sLine Is Nothing

            If sLine <> "" Then
                ' Decompose line using tab as seperator
                sLineElement = sLine.Split(Chr(9))
                ' Expected line format: Link TO this location, link FROM source location
                ' Find connection first
                If iConnectionColumn <= UBound(sLineElement) Then
                    ' --- Otherwise there are no fewer than iConnectionColumn-1 tab characters.
                    iToNode = i_GetTriePositionForString(sLineElement(iConnectionColumn), sNodeNames, iNodeNamesLessPtr, iNodeNamesMorePtr, iNodeCount, True)
                    ' A result of 0 means the name is not in the node list, for example because
                    ' the user list filtered it out, and the line is skipped.
                    If iToNode > 0 Then
                        ' --- Fewer than iNodeColumn-1 tab characters on this line
                        If iNodeColumn <= UBound(sLineElement) Then
                            iFromNode = i_GetTriePositionForString(sLineElement(iNodeColumn), sNodeNames, iNodeNamesLessPtr, iNodeNamesMorePtr, iNodeCount, True)
                            If iFromNode > 0 Then
                                If iWeightCol >= 0 Then
                                    If iWeightCol <= UBound(sLineElement) Then
                                        ' CInt throws for values beyond the Integer range. Such a
                                        ' weight counts as 1.
                                        Try
                                            iWeight = CInt(Val(sLineElement(iWeightCol)))
                                        Catch ex As Exception
                                            iWeight = 1
                                        End Try
                                    End If
                                End If
                                ' Rows come from the node column and columns from the connection
                                ' column, so a link runs from the node to the connection.
                                iMatrix(iFromNode, iToNode) += iWeight
                            End If
                        End If
                    End If
                End If
            End If
            ' Get next line
            sLine = srInput.ReadLine()
        End While
    End Sub

    ' Nodes that share a connection are linked to each other (in both directions).
    ' *** Tested Fine (in conjunctionn with Structural Equivalence code) 19 Nov 2006 ***
    Private Sub MakeNetworkMatrixFromTextFile_IndirectLinks(ByRef srInput As StreamReader, ByRef iNodeColumn As Integer, ByRef iConnectionColumn As Integer, ByRef iWeightCol As Integer, _
      ByRef sNodeNames() As String, ByRef iNodeNamesLessPtr() As Integer, ByRef iNodeNamesMorePtr() As Integer, ByRef iNodeCount As Integer, _
      ByRef iLinesInFile As Integer, ByRef iMatrix(,) As Integer)

        Dim sLine As String                        ' Line from the file
        Dim sLineElement() As String               ' Element of the Line
        Dim sConnectionNames() As String           ' The connection names from the lines of the file
        Dim iConnectionLessPtr() As Integer        ' The less branch of the connection trie
        Dim iConnectionMorePtr() As Integer        ' The more branch of the connection trie
        Dim iConnectionCount As Integer            ' The number of different connections
        Dim iNodeValue() As Integer                ' The node number of each line
        Dim iConnectionValue() As Integer          ' The connection number of each line
        Dim iValuesInList As Integer               ' Total number of lines read in
        Dim iNodePtr As Integer                    ' Used in loops to improve efficiency.
        Dim iListLeftPtr() As Integer              ' The lines in the order of their connection numbers
        Dim ptr As Integer

        ' Ajust column parameters to take into account that numbering starts with 0
        iNodeColumn -= 1
        iConnectionColumn -= 1
        iWeightCol -= 1

        ' Fewer than two lines cannot give a pair, so an empty 2 by 2 matrix and a node count of 0
        ' are returned.
        If Not iLinesInFile > 1 Then
            ReDim iMatrix(0 To 1, 0 To 1)
            iNodeCount = 0
            Exit Sub
        End If

        ' Foreach line
        ' -  Record the node and the connection of the line
        ' Sort the lines by connection
        '  All nodes with the same connection are linked to each other
        ReDim sConnectionNames(0 To iLinesInFile)
        ReDim iConnectionLessPtr(0 To iLinesInFile)
        ReDim iConnectionMorePtr(0 To iLinesInFile)
        ReDim iNodeValue(0 To iLinesInFile)
        ReDim iConnectionValue(0 To iLinesInFile)
        ' The node names and their trie are rebuilt here from the node column alone, replacing
        ' what the caller loaded. The matrix is sized again below from this count. Each line adds
        ' at most one node and one connection, so the line count is enough room.
        ReDim sNodeNames(0 To iLinesInFile)
        ReDim iNodeNamesLessPtr(0 To iLinesInFile)
        ReDim iNodeNamesMorePtr(0 To iLinesInFile)

        sLine = srInput.ReadLine()
        iNodeCount = 0

        While Not sLine Is Nothing
            If sLine <> "" Then
                ' Decompose line using tab as seperator
                sLineElement = sLine.Split(Chr(9))
                If UBound(sLineElement) >= iConnectionColumn And UBound(sLineElement) >= iNodeColumn Then
                    iValuesInList += 1
                    iNodeValue(iValuesInList) = i_GetTriePositionForString(sLineElement(iNodeColumn), sNodeNames, iNodeNamesLessPtr, iNodeNamesMorePtr, iNodeCount, False)
                    iConnectionValue(iValuesInList) = i_GetTriePositionForString(sLineElement(iConnectionColumn), sConnectionNames, iConnectionLessPtr, iConnectionMorePtr, iConnectionCount, False)
                End If
            End If
            sLine = srInput.ReadLine()
        End While
        ' Release the memory of the connection names
        sConnectionNames = Nothing
        iConnectionLessPtr = Nothing
        iConnectionMorePtr = Nothing

        ' Sort the lines by connection
        ReDim iListLeftPtr(0 To iValuesInList)
        For ptr = 1 To iValuesInList
            iListLeftPtr(ptr) = ptr
        Next ptr
        ' Sorting by connection number puts all lines with the same connection next to each other,
        ' so each group can be paired in one sweep.
        QuickSortNumbersViaIndex(iConnectionValue, iListLeftPtr, 1, iValuesInList)

        ' Add the full network by looping through 
        ' Assume no duplication in the original file
        ReDim iMatrix(0 To iNodeCount, 0 To iNodeCount)
        ' One node has no other node to link to, so the newly sized matrix stays all zero.
        If iNodeCount = 1 Then
            Exit Sub
        End If
        Dim i As Integer = 1, ii As Integer = 2
        While ii <= iValuesInList
            ' Has a new entity appeared?
            If iConnectionValue(iListLeftPtr(ii)) <> iConnectionValue(iListLeftPtr(i)) Then
                ' A group from i to ii - 1 needs at least two lines to form a pair. Example: lines
                ' for A, B and C that share one connection add 1 to each of the three pairs, in
                ' both directions.
                If ii - 1 - i > 0 Then
                    ' Place all entries from i through to ii-1 in the list
                    For iNodePtr = i To ii - 1
                        ' Place all combinations from i through to ii-1 in the list
                        For ptr = iNodePtr + 1 To ii - 1
                            ' Add additional links
                            iMatrix(iNodeValue(iListLeftPtr(iNodePtr)), iNodeValue(iListLeftPtr(ptr))) += 1
                            iMatrix(iNodeValue(iListLeftPtr(ptr)), iNodeValue(iListLeftPtr(iNodePtr))) += 1
                        Next ptr
                    Next iNodePtr
                End If
                i = ii
            End If
            ii += 1
        End While
        ' Don't miss the last one!
        If iValuesInList - i > 0 Then
            ' Place all entries from i through to ii-1 in the list
            For iNodePtr = i To iValuesInList
                ' Place all combinations from i through to ii-1 in the list
                For ptr = iNodePtr + 1 To iValuesInList
                    ' Add additional links
                    iMatrix(iNodeValue(iListLeftPtr(iNodePtr)), iNodeValue(iListLeftPtr(ptr))) += 1
                    iMatrix(iNodeValue(iListLeftPtr(ptr)), iNodeValue(iListLeftPtr(iNodePtr))) += 1
                Next ptr
            Next iNodePtr
        End If
    End Sub

    ' Get user names and parameter values from the text file (using the same names will produce as smaller network than not)
    Private Sub LoadNamesIntoArrayFromTextFileAndLoadParameters(ByRef sInputColumnFile As String, ByVal iNodeColumn As Integer, ByVal iParameterColumn As Integer, ByVal bIgnore1stRow As Boolean, ByRef sNodeNames() As String, ByRef iNodeNamesLessPtr() As Integer, ByRef iNodeNamesMorePtr() As Integer, ByRef iNodeCount As Integer, ByRef iMaxNodes As Integer, ByRef sParameterList() As String, ByRef iParameterListNodeID() As Integer, ByRef iParameterListCount As Integer, ByRef iMaxParameters As Integer)
        Dim sLine As String, sLineElement() As String, srInput As StreamReader, iNodeID As Integer
        ' Open files
        Try
            srInput = New StreamReader(sInputColumnFile)
        Catch e As Exception
            MsgBox("Can't open " & sInputColumnFile, MsgBoxStyle.OkOnly, e.Message)
            Exit Sub
        End Try
        sLine = srInput.ReadLine()
        If sLine IsNot Nothing And bIgnore1stRow Then
            sLine = srInput.ReadLine()
        End If
        While Not sLine Is Nothing
            ' Manage array
            If iNodeCount = iMaxNodes Then
                iMaxNodes = iMaxNodes * 2
                ReDim Preserve sNodeNames(0 To iMaxNodes)
                ReDim Preserve iNodeNamesLessPtr(0 To iMaxNodes)
                ReDim Preserve iNodeNamesMorePtr(0 To iMaxNodes)
            End If
            ' Extract name if line not blank and of sufficient length with tab separators
            If sLine <> "" Then
                ' Decompose line using tab as seperator
                sLineElement = sLine.Split(Chr(9))
                ' With the parameter column one after the node column, as
                ' MakeArrowInfoFromTextColumns passes it, this test makes sure both columns exist
                ' on the line.
                If UBound(sLineElement) >= iNodeColumn Then
                    ' Add to list
                    iNodeID = i_GetTriePositionForString(sLineElement(iNodeColumn - 1), sNodeNames, iNodeNamesLessPtr, iNodeNamesMorePtr, iNodeCount, False)
                    If iParameterListCount = iMaxParameters Then
                        iMaxParameters = iMaxParameters * 2
                        ReDim Preserve sParameterList(0 To iMaxParameters)
                        ReDim Preserve iParameterListNodeID(0 To iMaxParameters)
                    End If
                    ' Every qualifying line adds an entry, so a node's repeated parameter values
                    ' are all kept.
                    iParameterListCount += 1
                    sParameterList(iParameterListCount) = sLineElement(iParameterColumn - 1)
                    iParameterListNodeID(iParameterListCount) = iNodeID
                End If
            End If

            ' Get next line
            sLine = srInput.ReadLine()
        End While
        srInput.Close()
    End Sub

    ' *** Untested, 29th May 2006 ***
    ' This code ignores records with missing title fields and, if a user list is given, names not in it.
    Private Sub LoadNamesIntoArrayFromTextFile(ByRef sInputColumnFile As String, ByVal iNodeColumn As Integer, ByVal bIgnore1stRow As Boolean, ByRef sUser() As String, ByRef iUserLessPtr() As Integer, ByRef iUserMorePtr() As Integer, ByVal iUserCount As Integer, ByRef sNodeNames() As String, ByRef iNodeNamesLessPtr() As Integer, ByRef iNodeNamesMorePtr() As Integer, ByRef iNodeCount As Integer, ByRef iMaxNodes As Integer)
        Dim sLine As String, sLineElement() As String, srInput As StreamReader
        ' Open files
        Try
            srInput = New StreamReader(sInputColumnFile)
        Catch e As Exception
            MsgBox("Can't open " & sInputColumnFile, MsgBoxStyle.OkOnly, e.Message)
            Exit Sub
        End Try
        sLine = srInput.ReadLine()
        If sLine IsNot Nothing And bIgnore1stRow Then
            sLine = srInput.ReadLine()
        End If
        While Not sLine Is Nothing
            ' Manage array
            If iNodeCount = iMaxNodes Then
                iMaxNodes = iMaxNodes * 2
                ReDim Preserve sNodeNames(0 To iMaxNodes)
                ReDim Preserve iNodeNamesLessPtr(0 To iMaxNodes)
                ReDim Preserve iNodeNamesMorePtr(0 To iMaxNodes)
            End If
            ' Extract name if line not blank and of sufficient length with tab sep
            If sLine <> "" Then
                ' Decompose line using tab as seperator
                sLineElement = sLine.Split(Chr(9))
                If UBound(sLineElement) >= iNodeColumn - 1 Then
                    ' With a user list, only names found in it are loaded.
                    If sUser Is Nothing OrElse i_GetTriePositionForString(sLineElement(iNodeColumn - 1), sUser, iUserLessPtr, iUserMorePtr, iUserCount, True) <> 0 Then
                        ' Add to list
                        Call i_GetTriePositionForString(sLineElement(iNodeColumn - 1), sNodeNames, iNodeNamesLessPtr, iNodeNamesMorePtr, iNodeCount, False)
                    End If
                End If
            End If

            ' Get next line
            sLine = srInput.ReadLine()
        End While
        srInput.Close()
    End Sub

    Public Sub SaveMatrixToPajekFileGenericNoNodeSizes(ByVal bDirectLinks As Boolean, ByRef sNodeLabel() As String, ByRef iNodes As Integer, ByRef iMatrix(,) As Integer, ByRef sPajekFileName As String, Optional ByVal bUseActualNumbers As Boolean = False, Optional ByVal bCondensedMatrix As Boolean = True)
        Dim iFromNode As Integer, iToNode As Integer, iNodePtr As Integer, fLinkWidth As Double, fMaxEntryInMatrix As Double, sw As StreamWriter

        Try
            sw = New StreamWriter(sPajekFileName)
        Catch e As Exception
            MsgBox("Can't write pajek file " & sPajekFileName, MsgBoxStyle.OkOnly, e.Message)
            Exit Sub
        End Try

        sw.WriteLine("*Vertices" & Str(iNodes))

        For iNodePtr = 1 To iNodes
            sw.WriteLine(Str(iNodePtr) & " " & Chr(34) & sNodeLabel(iNodePtr) & Chr(34) & " ellipse ic red")
        Next iNodePtr
        ' This is only needed for scaled widths. In the list form, any non-zero cell makes this
        ' maximum positive because absolute values are used, so the division below never meets 0.
        If Not bUseActualNumbers Then fMaxEntryInMatrix = f_MaxEntryInMatrix(iMatrix, iNodes, False)
        If bCondensedMatrix Then
            If bDirectLinks Then
                sw.WriteLine("*Arcs")
            Else
                sw.WriteLine("*Edges")
            End If
            For iFromNode = 1 To iNodes
                For iToNode = 1 To iNodes
                    If iMatrix(iFromNode, iToNode) <> 0 Then
                        If bUseActualNumbers Then
                            If iMatrix(iFromNode, iToNode) > 0 Then
                                sw.WriteLine(Str(iFromNode) & " " & Format(iToNode, "") & " " & Format(iMatrix(iFromNode, iToNode), "0") & " ic Black")
                            End If
                        Else
                            ' Example: a cell of 4 against a maximum of 8 gives 4 / 8 * 10 = 5.0.
                            fLinkWidth = iMatrix(iFromNode, iToNode) / fMaxEntryInMatrix * igMaxPajekArrowWidth
                            If fLinkWidth >= 0.05 Then
                                sw.WriteLine(Str(iFromNode) & " " & Format(iToNode, "") & " " & Format(fLinkWidth, "0.0") & " ic Black")
                            End If
                        End If
                    End If
                Next iToNode
            Next iFromNode
        Else
            sw.WriteLine("*Matrix")
            For iFromNode = 1 To iNodes
                For iToNode = 1 To iNodes
                    If bUseActualNumbers Then
                        sw.Write(" " & Format(iMatrix(iFromNode, iToNode), "0"))
                    Else
                        sw.Write(" " & Format(iMatrix(iFromNode, iToNode) / fMaxEntryInMatrix * igMaxPajekArrowWidth, "0.0"))
                    End If
                Next iToNode
                sw.WriteLine()
            Next iFromNode
        End If
        sw.Close()
    End Sub


    Public Sub SaveMatrixToPajekFileGenericWithNodeInfo(ByVal bDirectLinks As Boolean, ByRef sNodeLabel() As String, ByRef fNodeSize() As Single, ByRef sNodeColour() As String, ByRef iNodes As Integer, ByRef iMatrix(,) As Integer, ByRef sPajekFileName As String, Optional ByVal bUseActualNumbers As Boolean = False, Optional ByVal bCondensedMatrix As Boolean = True)
        Dim iFromNode As Integer, iToNode As Integer, iNodePtr As Integer, fLinkWidth As Double, fMaxEntryInMatrix As Double, sw As StreamWriter, sColour As String

        Try
            sw = New StreamWriter(sPajekFileName)
        Catch e As Exception
            MsgBox("Can't write pajek file " & sPajekFileName, MsgBoxStyle.OkOnly, e.Message)
            Exit Sub
        End Try

        sw.WriteLine("*Vertices" & Str(iNodes))

        For iNodePtr = 1 To iNodes
            ' A missing or empty colour falls back to red.
            If sNodeColour IsNot Nothing AndAlso sNodeColour(iNodePtr) <> "" Then
                sColour = sNodeColour(iNodePtr)
            Else
                sColour = "red"
            End If
            sw.WriteLine(Str(iNodePtr) & " " & Chr(34) & sNodeLabel(iNodePtr) & Chr(34) & " ellipse ic " & sColour & " x_fact " & Format(fNodeSize(iNodePtr), "0.0") & "  y_fact " & Format(fNodeSize(iNodePtr), "0.0"))
        Next iNodePtr
        If Not bUseActualNumbers Then fMaxEntryInMatrix = f_MaxEntryInMatrix(iMatrix, iNodes, False)
        If bCondensedMatrix Then
            If bDirectLinks Then
                sw.WriteLine("*Arcs")
            Else
                sw.WriteLine("*Edges")
            End If
            For iFromNode = 1 To iNodes
                For iToNode = 1 To iNodes
                    If iMatrix(iFromNode, iToNode) <> 0 Then
                        If bUseActualNumbers Then
                            If iMatrix(iFromNode, iToNode) > 0 Then
                                sw.WriteLine(Str(iFromNode) & " " & Format(iToNode, "") & " " & Format(iMatrix(iFromNode, iToNode), "0") & " ic Black")
                            End If
                        Else
                            fLinkWidth = iMatrix(iFromNode, iToNode) / fMaxEntryInMatrix * igMaxPajekArrowWidth
                            If fLinkWidth >= 0.05 Then
                                sw.WriteLine(Str(iFromNode) & " " & Format(iToNode, "") & " " & Format(fLinkWidth, "0.0") & " ic Black")
                            End If
                        End If
                    End If
                Next iToNode
            Next iFromNode
        Else
            sw.WriteLine("*Matrix")
            For iFromNode = 1 To iNodes
                For iToNode = 1 To iNodes
                    If bUseActualNumbers Then
                        sw.Write(" " & Format(iMatrix(iFromNode, iToNode), "0"))
                    Else
                        sw.Write(" " & Format(iMatrix(iFromNode, iToNode) / fMaxEntryInMatrix * igMaxPajekArrowWidth, "0.0"))
                    End If
                Next iToNode
                sw.WriteLine()
            Next iFromNode
        End If
        sw.Close()
    End Sub

    ' Invert a 2x2 matrix (elements 1 to 2); returns False if the matrix is singular
    Public Function f_Calculate2x2MatrixInverse(ByRef fA(,) As Double, ByRef fAinv(,) As Double) As Boolean
        ' Example: [[4,7],[2,6]] has determinant 10, so the inverse is [[0.6,-0.7],[-0.2,0.4]].
        Dim fDeterminant As Double = fA(1, 1) * fA(2, 2) - fA(1, 2) * fA(2, 1)

        ' Only an exact zero determinant is rejected. Near-zero values give very large entries.
        If fDeterminant = 0 Then Return False
        fAinv(1, 1) = fA(2, 2) / fDeterminant
        fAinv(2, 1) = -fA(2, 1) / fDeterminant
        fAinv(1, 2) = -fA(1, 2) / fDeterminant
        fAinv(2, 2) = fA(1, 1) / fDeterminant
        Return True
    End Function

    ' Remove the nodes without any links from a Pajek file, renumbering the remaining nodes
    '   and listing the removed nodes in a separate file
    Public Sub RemoveUnconnectedNodesFromPajek(ByRef sInfile As String, ByRef sOutFile As String, ByRef sRemovedNodesList As String)
        Dim srIn As New StreamReader(sInfile)
        Dim sLine As String
        Dim iLinesInFile As Integer = i_CountLinesInFile(sInfile, False)

        ' First line: *Vertices n
        sLine = srIn.ReadLine()
        ' "*Vertices " is 10 characters, so the count starts at character 10. Example: "*Vertices
        ' 12" gives 12 and arrays of 13, indices 0 to 12.
        Dim iNodes As Integer = CInt(Val(sLine.Substring(10)))
        Dim iNode As Integer, iSpacePos As Integer, iSpacePos2 As Integer, iLink As Integer, iOldNode As Integer
        Dim sNodeLabel(iNodes) As String
        Dim iNodeDegree(iNodes) As Integer
        Dim iNewNodeID(iNodes) As Integer

        ' Read the vertices
        sLine = srIn.ReadLine()
        ' Vertex lines run up to the *Arcs or *Edges line. That header is kept and written back
        ' unchanged.
        While sLine IsNot Nothing AndAlso sLine.IndexOf("*Arcs") < 0 AndAlso sLine.IndexOf("*Edges") < 0
            sLine = sLine.Trim()
            iSpacePos = sLine.IndexOf(" ")
            If iSpacePos > 0 Then
                ' Node numbers are used directly as array indices, so they must lie within the
                ' vertex count.
                iNode = CInt(Val(sLine.Substring(0, iSpacePos)))
                ' The label keeps everything after the number, including the quotes and any shape,
                ' colour or size fields.
                sNodeLabel(iNode) = sLine.Substring(iSpacePos + 1)
            Else
                iSpacePos = CInt(Val(sLine))
            End If
            sLine = srIn.ReadLine()
        End While
        Dim sLinksHeader As String = sLine

        ' Read the links
        sLine = srIn.ReadLine()
        ' Each link takes one line, so the file's line count is enough room for the links.
        Dim sLinkRest(iLinesInFile) As String
        Dim iLinkSource(iLinesInFile) As Integer
        Dim iLinkTarget(iLinesInFile) As Integer
        Dim iLinks As Integer
        While sLine IsNot Nothing
            sLine = sLine.Trim()
            iSpacePos = sLine.IndexOf(" ")
            If iSpacePos > 0 Then
                iLinks += 1
                iLinkSource(iLinks) = CInt(Val(sLine.Substring(0, iSpacePos)))
                iSpacePos2 = sLine.IndexOf(" ", iSpacePos + 1)
                If iSpacePos2 > 0 Then
                    ' The length reaches the second space, and Val ignores that space.
                    iLinkTarget(iLinks) = CInt(Val(sLine.Substring(iSpacePos + 1, iSpacePos2 - iSpacePos)))
                    ' The rest, from the second space on, carries the link's value and attributes
                    ' across unchanged.
                    sLinkRest(iLinks) = sLine.Substring(iSpacePos2)
                Else
                    iLinkTarget(iLinks) = CInt(Val(sLine.Substring(iSpacePos + 1)))
                End If
            End If
            sLine = srIn.ReadLine()
        End While
        srIn.Close()

        Dim swOut As StreamWriter, swRemoved As StreamWriter
        ' Count the links of each node
        For iLink = 1 To iLinks
            iNodeDegree(iLinkSource(iLink)) += 1
            ' A node counts as linked if it is either end of any link. A self-link keeps its node.
            iNodeDegree(iLinkTarget(iLink)) += 1
        Next iLink
        ' Give new numbers to the linked nodes
        iNode = 0
        ' Linked nodes are numbered 1, 2, 3 in their old order. Example: with node 2 of 4
        ' unlinked, nodes 1, 3 and 4 become 1, 2 and 3.
        For iOldNode = 1 To iNodes
            If iNodeDegree(iOldNode) > 0 Then
                iNode += 1
                iNewNodeID(iOldNode) = iNode
            End If
        Next iOldNode

        swOut = New StreamWriter(sOutFile)
        swRemoved = New StreamWriter(sRemovedNodesList)
        ' The count written is the number of linked nodes.
        swOut.WriteLine("*Vertices " & iNode)
        For iOldNode = 1 To iNodes
            If iNewNodeID(iOldNode) > 0 Then
                swOut.WriteLine(iNewNodeID(iOldNode) & " " & sNodeLabel(iOldNode))
            Else
                swRemoved.WriteLine(sNodeLabel(iOldNode))
            End If
        Next iOldNode
        swRemoved.Close()
        swOut.WriteLine(sLinksHeader)
        For iLink = 1 To iLinks
            ' Every link end has a degree above 0, so it always has a new number.
            swOut.WriteLine(iNewNodeID(iLinkSource(iLink)) & " " & iNewNodeID(iLinkTarget(iLink)) & " " & sLinkRest(iLink))
        Next iLink
        swOut.Close()
        MsgBox("Finished! Warning - results not checked yet.")
    End Sub

End Module
