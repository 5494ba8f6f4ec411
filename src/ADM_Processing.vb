' Turns link structure files into co-inlink networks, search query lists and URL frequency tables.
' In these files a line starting with a tab is a target URL, and a block of such lines belongs to
' the next line without a leading tab, which names the source page. The main path cleans target
' URLs and merges repeats within each block, then counts how many blocks name each target and
' keeps the top targets by count. It then writes a copy of the file limited to those targets,
' counts pairs of kept targets that share a source, and saves the result as a Pajek network.
' Distinct strings are held in parallel 1-based arrays (text, less and more pointers, counts) that
' grow by doubling and are filled through the trie helpers, which return the array position of a
' string.
Imports System.IO

Module ADM_Processing

    ''' <summary>
    ''' Runs the full co-inlink pipeline. Each step reads a file written or arrays filled by the
    ''' step before, so the calls must stay in this order. Besides the Pajek file it writes two
    ''' files: the cleaned copy beside the input, with .clean.txt in place of its extension, and the
    ''' selected-target copy at sPajekColinksFile plus .txt.
    ''' </summary>
    Public Sub MakePajekCoInlinkFileFromLinkStructureFile(ByVal sLinkStructureFile As String, ByVal iLinksToUse As Integer, ByVal sPajekColinksFile As String, ByVal iMaxNodeSize As Integer, ByVal iMaxArcWidth As Integer, Optional ByVal bIgnoreBigSites As Boolean = False, Optional ByVal iBigSiteMinInlinks As Integer = 100000)

        Dim sOutLinks(), sSelectedLink(), sCleanedLinkStructureFile, sSelectedLinkStructureFile As String
        Dim iOutLinkLessPtr(), iOutLinkMorePtr(), iSelectedLinkCount(), iSelectedLessPtr(), iSelectedMorePtr(), iOutLinkCount(), iTotalOutLinks, iLinksSelected, iColinkCount(,) As Integer
        Dim iArrayElement As Integer
        Dim bOutLinkSelected() As Boolean
        Dim sinLinkStructureFile As New StreamReader(sLinkStructureFile)

        sCleanedLinkStructureFile = s_ChopFileNameExtension(sLinkStructureFile) & ".clean.txt"
        Call TruncateHomePageTargetURLsInLinkStructureFile(sLinkStructureFile, sCleanedLinkStructureFile)
        ' Fills a tree of every distinct target in the cleaned file, with the number of lines
        ' naming it. Cleaning merged repeats within each block, so this equals the number of
        ' source pages that link to the target.
        Call CountLinksInLinkStructureFile(sCleanedLinkStructureFile, sOutLinks, iOutLinkLessPtr, iOutLinkMorePtr, iOutLinkCount, iTotalOutLinks)
        If bIgnoreBigSites Then

        Else
            ' Marks the iLinksToUse targets with the highest counts. iLinksToUse is passed by
            ' reference there and is lowered if fewer distinct targets exist.
            Call SelectTopArrayElements(iOutLinkCount, iTotalOutLinks, iLinksToUse, bOutLinkSelected)
        End If
        ' Recounts the marks, because every later array and the co-link matrix are sized from
        ' iLinksToUse and must match the number of marked targets.
        For iArrayElement = 1 To iTotalOutLinks
            If bOutLinkSelected(iArrayElement) Then
                iLinksSelected = iLinksSelected + 1
            End If
        Next
        If iLinksSelected <> iLinksToUse Then
            MsgBox("Not enough links found for diagram, sorry")
            iLinksToUse = iLinksSelected
        End If
        ' Copies only the marked targets into a new, smaller tree. Its positions 1 to iLinksToUse
        ' become the vertex numbers of the network, and each target's count is kept alongside to
        ' set node size.
        Call MakeTrieForSelectedElementsFromArray(sOutLinks, iOutLinkCount, bOutLinkSelected, iTotalOutLinks, iLinksToUse, sSelectedLink, iSelectedLinkCount, iSelectedLessPtr, iSelectedMorePtr)
        sSelectedLinkStructureFile = sPajekColinksFile & ".txt"
        Call PrintLinkStructureFileForSelectedOutlinks(sCleanedLinkStructureFile, sSelectedLink, iSelectedLessPtr, iSelectedMorePtr, iLinksToUse, sSelectedLinkStructureFile)
        ' Reads back the filtered file just written (the same path as sSelectedLinkStructureFile),
        ' so only blocks holding at least one kept target are scanned.
        Call CountColinksForSelectedLinks(sPajekColinksFile & ".txt", sSelectedLink, iSelectedLessPtr, iSelectedMorePtr, iLinksToUse, iColinkCount)
        Call SavePajekColinkFile(sSelectedLink, iSelectedLinkCount, iLinksToUse, iColinkCount, sPajekColinksFile, iMaxNodeSize, iMaxArcWidth)
        sinLinkStructureFile.Close()

    End Sub

    ''' <summary>
    ''' Writes a copy of the link structure file in which each target URL is cut back to a home page
    ''' form and repeats within one block are merged. Setting iNumberOfElements to 0 at each source
    ''' line rebuilds the tree from position 1, so it holds only the targets of the current block.
    ''' </summary>
    Public Sub TruncateHomePageTargetURLsInLinkStructureFile(ByRef sSourceLinkStructureFile As String, ByRef sTargetLinkStructureFile As String)

        Dim sinLinkStructureFile As StreamReader
        Dim soutCleanedLinkStructureFile As StreamWriter
        Dim sInputLine, sTrimmedLine As String
        Dim iSlashLocation, iArrayElement, iNumberOfElements As Integer

        Const iBaseArrayLength As Integer = 10000
        Dim iArrayLength As Integer = iBaseArrayLength
        Dim sTruncatedTargetURL(iArrayLength) As String
        Dim iTruncatedLessPtr(iArrayLength) As Integer
        Dim iTruncatedMorePtr(iArrayLength) As Integer
        Dim iTruncatedCount(iArrayLength) As Integer

        ' If either file fails to open, the message is shown and End stops the whole program, not
        ' just this routine.
        Try
            sinLinkStructureFile = New StreamReader(sSourceLinkStructureFile)
            soutCleanedLinkStructureFile = New StreamWriter(sTargetLinkStructureFile)
        Catch ex As Exception
            MsgBox("Can't open file for read/write!" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "TruncateHomePageTargetURLsInLinkStructureFile")
            End
        End Try

        sInputLine = sinLinkStructureFile.ReadLine
        Do While IsNothing(sInputLine) = False
            If sInputLine <> "" Then
                ' Target lines keep their leading tab in the stored string, so the tab reaches the
                ' output unchanged.
                If sInputLine.Substring(0, 1) = vbTab Then
                    ' Grows all four parallel arrays together before an insert could pass the last
                    ' slot. Doubling keeps them the same length.
                    If iNumberOfElements = iArrayLength Then
                        iArrayLength = iArrayLength * 2
                        ' embiggen arrays
                        ReDim Preserve sTruncatedTargetURL(iArrayLength)
                        ReDim Preserve iTruncatedLessPtr(iArrayLength)
                        ReDim Preserve iTruncatedMorePtr(iArrayLength)
                        ReDim Preserve iTruncatedCount(iArrayLength)
                    End If
                    ' A trailing slash is dropped, so tab+X/ and tab+X both store tab+X and become
                    ' one tree entry.
                    If sInputLine.Substring(sInputLine.Length - 1, 1) = "/" Then
                        sTrimmedLine = sInputLine.Substring(0, sInputLine.Length - 1)
                        Call i_GetTriePositionForString(sTrimmedLine, sTruncatedTargetURL, iTruncatedLessPtr, iTruncatedMorePtr, iNumberOfElements, False)
                    Else
                        ' does it include index.htm or home.htm or home.asp? Trim back to / if found
                        iSlashLocation = sInputLine.IndexOf("/index.htm")
                        ' IndexOf gives -1 when the text is absent. A match at 0 cannot happen
                        ' because the line starts with a tab, so a result below 1 means not found.
                        ' The page names are tried in turn, and the first one found wins.
                        If iSlashLocation < 1 Then
                            iSlashLocation = sInputLine.IndexOf("/home.htm")
                            If iSlashLocation < 1 Then
                                iSlashLocation = sInputLine.IndexOf("/home.asp")
                            End If
                        End If
                        ' Keeps only the text before the slash of the page name, so X/index.htm,
                        ' X/home.asp and X/ all reduce to X and merge. Anything after the page
                        ' name is dropped with it.
                        If iSlashLocation > 0 Then
                            Call i_GetTriePositionForString(sInputLine.Substring(0, iSlashLocation), sTruncatedTargetURL, iTruncatedLessPtr, iTruncatedMorePtr, iNumberOfElements, False)
                        Else
                            Call i_GetTriePositionForString(sInputLine, sTruncatedTargetURL, iTruncatedLessPtr, iTruncatedMorePtr, iNumberOfElements, False)
                        End If
                    End If
                Else
                    ' line is source URL, so print out link list
                    For iArrayElement = 1 To iNumberOfElements
                        soutCleanedLinkStructureFile.WriteLine(sTruncatedTargetURL(iArrayElement))
                    Next
                    iNumberOfElements = 0
                    soutCleanedLinkStructureFile.WriteLine(sInputLine)
                End If
            End If
            sInputLine = sinLinkStructureFile.ReadLine
        Loop

        sinLinkStructureFile.Close()
        soutCleanedLinkStructureFile.Close()

    End Sub

    ''' <summary>
    ''' Writes a Pajek network: a *Vertices section with one labelled ellipse per URL, then a
    ''' *Matrix section of arc weights. With a positive maximum, values are scaled so the largest
    ''' maps to it. For example, a largest count of 40 with iMaxNodeSize 20 gives a factor of 0.5,
    ''' so a URL with 10 links is drawn at 5.0. A maximum of 0 leaves raw values.
    ''' </summary>
    Public Sub SavePajekColinkFile(ByVal sURL() As String, ByVal iURLSize() As Integer, ByVal iURLTotal As Integer, ByVal iColinkCount(,) As Integer, ByVal sPajekColinksFile As String, Optional ByVal iMaxNodeSize As Integer = 0, Optional ByVal iMaxArcSize As Integer = 0)

        Dim ioPajekColinkFile As StreamWriter
        Dim iURL1, iURL2 As Integer
        Dim fURLSizeFactor, fArcSizeFactor As Single

        If iMaxNodeSize > 0 Then
            fURLSizeFactor = iMaxNodeSize / i_MaxArray(iURLSize, iURLTotal)
        Else
            fURLSizeFactor = 1
        End If

        If iMaxArcSize > 0 Then
            fArcSizeFactor = iMaxArcSize / i_MaxDoubleArray(iColinkCount, iURLTotal)
        Else
            fArcSizeFactor = 1
        End If

        ioPajekColinkFile = New StreamWriter(sPajekColinksFile)

        ' Str adds a leading space to non-negative numbers, giving for example *Vertices 5, and
        ' each vertex line also begins with a space before its number.
        ioPajekColinkFile.WriteLine("*Vertices" & Str(iURLTotal))
        For iURL1 = 1 To iURLTotal
            ' The label is quoted, and x_fact and y_fact get the same value, so each node's width
            ' and height match its scaled count, written with one decimal.
            ioPajekColinkFile.WriteLine(Str(iURL1) & " """ & sURL(iURL1) & """ ellipse ic red x_fact " & Format(fURLSizeFactor * iURLSize(iURL1), "0.0") & " y_fact " & Format(fURLSizeFactor * iURLSize(iURL1), "0.0"))
        Next
        ioPajekColinkFile.WriteLine("*Matrix")
        ' Rows and columns follow the vertex numbers 1 to iURLTotal, so cell (i, j) is the scaled
        ' weight between vertex i and vertex j. Each row is space separated.
        For iURL1 = 1 To iURLTotal
            For iURL2 = 1 To iURLTotal
                ioPajekColinkFile.Write(" " & Format(fArcSizeFactor * iColinkCount(iURL1, iURL2), "0.0"))
            Next
            ioPajekColinkFile.WriteLine()
        Next
        ioPajekColinkFile.Close()

    End Sub

    ''' <summary>
    ''' Writes the 1-based square block of iMatrix up to iDim as text, one row per line. Each value
    ''' is preceded by a tab, so every line also begins with a tab. Row and column 0 are not
    ''' written.
    ''' </summary>
    Public Sub PrintMatrix(ByRef iMatrix(,) As Integer, ByVal iDim As Integer, ByRef sFileName As String)
        Dim ioFile As StreamWriter
        Dim iRow, iColumn As Integer

        ioFile = New StreamWriter(sFileName)

        For iRow = 1 To iDim
            For iColumn = 1 To iDim
                ioFile.Write(vbTab & iMatrix(iRow, iColumn).ToString)
            Next
            ioFile.WriteLine()
        Next
        ioFile.Close()
    End Sub

    ''' <summary>
    ''' Builds a matrix in which cell (a, b) counts the source blocks that list both kept targets a
    ''' and b. ReDim resets it to zeros, sized to the kept count.
    ''' </summary>
    Public Sub CountColinksForSelectedLinks(ByVal sLinkStructureFile As String, ByVal sOutLinks() As String, ByVal iOutLinkLessPtr() As Integer, ByVal iOutLinkMorePtr() As Integer, ByVal iLinksSelected As Integer, ByRef iColinkCount(,) As Integer)

        Dim idxLStructIn As StreamReader
        Dim sInputLine As String
        ' One block can hold at most iLinksSelected entries, because only kept targets are stored
        ' and cleaning already merged repeats within a block.
        Dim iInlinkArray(iLinksSelected), iInlinkArrayCount, iOutlinkArrayElement, iInlinkArrayElement As Integer

        ReDim iColinkCount(iLinksSelected, iLinksSelected)
        idxLStructIn = New StreamReader(sLinkStructureFile)
        sInputLine = idxLStructIn.ReadLine
        Do While IsNothing(sInputLine) = False
            If sInputLine <> "" Then
                If sInputLine.IndexOf(vbTab) = 0 Then
                    ' The True argument uses the tree as a lookup. A position above 0 means the
                    ' target is one of the kept ones, and other targets are skipped.
                    iOutlinkArrayElement = i_GetTriePositionForString(sInputLine.Substring(1), sOutLinks, iOutLinkLessPtr, iOutLinkMorePtr, iLinksSelected, True)
                    If iOutlinkArrayElement > 0 Then
                        iInlinkArrayCount = iInlinkArrayCount + 1
                        iInlinkArray(iInlinkArrayCount) = iOutlinkArrayElement
                    End If
                Else
                    ' Every ordered pair of distinct entries is counted, so (a, b) and (b, a) rise
                    ' together and the diagonal stays 0. Example: a block with kept targets 1, 3
                    ' and 2 adds 1 to cells (1,3), (1,2), (3,1), (3,2), (2,1) and (2,3).
                    For iOutlinkArrayElement = 1 To iInlinkArrayCount
                        For iInlinkArrayElement = 1 To iInlinkArrayCount
                            If iInlinkArrayElement <> iOutlinkArrayElement Then
                                iColinkCount(iInlinkArray(iOutlinkArrayElement), iInlinkArray(iInlinkArrayElement)) += 1
                            End If
                        Next
                    Next

                    ' Clears the buffer so the next block's targets start from position 1.
                    iInlinkArrayCount = 0
                End If
            End If
            sInputLine = idxLStructIn.ReadLine
        Loop
        idxLStructIn.Close()
    End Sub

    Public Sub PrintLinkStructureFileForSelectedOutlinks(ByVal sInputLinkStructureFile As String, ByVal sOutLinks() As String, ByVal iOutLinkLessPtr() As Integer, ByVal iOutLinkMorePtr() As Integer, ByVal iLinksSelected As Integer, ByRef sOutputLinkStructureFile As String)

        ' prints original input file, with lists of inlinks only for selected outlink set

        Dim sInputLine As String
        Dim iOutlinkArrayElement, iRecordsPrinted As Integer
        Dim idxCleanLStructIn As StreamReader
        Dim ioSelectedLStructOut As StreamWriter

        idxCleanLStructIn = New StreamReader(sInputLinkStructureFile)
        ioSelectedLStructOut = New StreamWriter(sOutputLinkStructureFile)
        sInputLine = idxCleanLStructIn.ReadLine
        Do While IsNothing(sInputLine) = False
            If sInputLine <> "" Then
                ' Kept targets are copied exactly as read, tab included, so the output keeps the
                ' input layout.
                If sInputLine.IndexOf(vbTab) = 0 Then
                    iOutlinkArrayElement = i_GetTriePositionForString(sInputLine.Substring(1), sOutLinks, iOutLinkLessPtr, iOutLinkMorePtr, iLinksSelected, True)
                    If iOutlinkArrayElement > 0 Then
                        iRecordsPrinted = iRecordsPrinted + 1
                        ioSelectedLStructOut.WriteLine(sInputLine)
                    End If
                Else
                    ' A source line is written only when its block had a kept target, so blocks
                    ' with none disappear together with their source line.
                    If iRecordsPrinted > 0 Then ioSelectedLStructOut.WriteLine(sInputLine)
                    iRecordsPrinted = 0
                End If
            End If
            sInputLine = idxCleanLStructIn.ReadLine
        Loop
        idxCleanLStructIn.Close()
        ioSelectedLStructOut.Close()
    End Sub

    ''' <summary>
    ''' Copies the marked source strings into a fresh tree sized to the marked count. Each string's
    ''' count is stored at the position the insert returns, so sTargetArray and iSelectedLinkCount
    ''' stay aligned by index.
    ''' </summary>
    Public Sub MakeTrieForSelectedElementsFromArray(ByRef sSourceArray() As String, ByRef iSourceArrayCount() As Integer, ByRef bSourceArrayElementSelected() As Boolean, ByRef iSourceArraySize As Integer, ByRef iSourceArrayElementsSelected As Integer, ByRef sTargetArray() As String, ByRef iSelectedLinkCount() As Integer, ByRef iTargetArrayLessPtr() As Integer, ByRef iTargetArrayMorePtr() As Integer)

        Dim iArrayElement, iTargetCount As Integer

        ReDim sTargetArray(iSourceArrayElementsSelected)
        ReDim iSelectedLinkCount(iSourceArrayElementsSelected)
        ReDim iTargetArrayLessPtr(iSourceArrayElementsSelected)
        ReDim iTargetArrayMorePtr(iSourceArrayElementsSelected)

        For iArrayElement = 1 To iSourceArraySize
            If bSourceArrayElementSelected(iArrayElement) Then
                iSelectedLinkCount(i_GetTriePositionForString(sSourceArray(iArrayElement), sTargetArray, iTargetArrayLessPtr, iTargetArrayMorePtr, iTargetCount, False)) = iSourceArrayCount(iArrayElement)
            End If
        Next

        ' Reports a total beyond the sized arrays. The marked strings come from a tree of distinct
        ' values, so the expected total equals iSourceArrayElementsSelected.
        If iTargetCount > iSourceArrayElementsSelected Then
            MsgBox("MakeTrieForSelectedElementsFromArray Error! iTargetCount <> iSourceArrayElementsSelected" & Str(iTargetCount) & Str(iSourceArrayElementsSelected))
        End If
    End Sub

    Public Sub CountLinksInLinkStructureFile(ByVal sLinkStructureFile As String, ByRef sOutLinks() As String, ByRef iOutLinkLessPtr() As Integer, ByRef iOutLinkMorePtr() As Integer, ByRef iOutLinkCount() As Integer, ByRef iTotalOutLinks As Integer)
        Dim sinLinkStructureFile As StreamReader
        Dim sInputLine As String
        Dim iArrayLength As Integer = 10000

        ReDim sOutLinks(iArrayLength)
        ReDim iOutLinkCount(iArrayLength)
        ReDim iOutLinkLessPtr(iArrayLength)
        ReDim iOutLinkMorePtr(iArrayLength)
        sinLinkStructureFile = New StreamReader(sLinkStructureFile)

        ' the outlinks (internal URLs listed in the link structure file) are re-ordered in a binary tree, with counts of the number of links to
        ' its inlinks (external URLs that link to the target external URL in each link structure file record).

        iTotalOutLinks = 0
        sInputLine = sinLinkStructureFile.ReadLine()
        Do While IsNothing(sInputLine) = False
            If sInputLine <> "" Then
                ' Only target lines are counted. The tab is removed with Substring(1), and each
                ' sighting adds 1 to that target's count.
                If sInputLine.IndexOf(vbTab) = 0 Then
                    ' have found targets for the source URL identified earlier
                    If iTotalOutLinks = iArrayLength Then
                        iArrayLength = iArrayLength * 2
                        ReDim Preserve sOutLinks(iArrayLength)
                        ReDim Preserve iOutLinkCount(iArrayLength)
                        ReDim Preserve iOutLinkLessPtr(iArrayLength)
                        ReDim Preserve iOutLinkMorePtr(iArrayLength)
                    End If
                    Call i_GetTriePositionForStringAndRecordCount(sInputLine.Substring(1), 1, sOutLinks, iOutLinkCount, iOutLinkLessPtr, iOutLinkMorePtr, iTotalOutLinks)
                End If
            End If
            sInputLine = sinLinkStructureFile.ReadLine
        Loop

        sinLinkStructureFile.Close()
    End Sub

    ''' <summary>
    ''' Example: counts 5, 9 and 2 with two to select give the sorted index 2, 1, 3, so elements 2
    ''' and 1 are marked.
    ''' </summary>
    Public Sub SelectTopArrayElements(ByRef iArray() As Integer, ByRef iArrayCount As Integer, ByRef iElementsToSelect As Integer, ByRef bArrayElementSelected() As Boolean)

        ' iArray() are the counts of links to a page.  This value is selected, from the top of the list down, for
        ' bArrayElementSelected() which is the mark against those pages to be used for co-inlink analysis

        'Return index of iArray() sorted by iArray() content in descending order in iArraySortedByCount()
        'Set bArrayElementSelected() on the top iElementsToSelect elements of iArraySortedByCount()
        Dim iArraySortedByCount(iArrayCount), iArrayElement As Integer

        ' ReDim gives a new all-False array sized to the count, so any earlier marks are
        ' discarded.
        ReDim bArrayElementSelected(iArrayCount)
        For iArrayElement = 1 To iArrayCount
            iArraySortedByCount(iArrayElement) = iArrayElement
        Next

        Call QuickSortNumbersDescendingViaIndex(iArray, iArraySortedByCount, 1, iArrayCount)
        ' The cap changes the caller's variable, since iElementsToSelect is passed by reference.
        If iElementsToSelect > iArrayCount Then iElementsToSelect = iArrayCount
        For iArrayElement = 1 To iElementsToSelect
            bArrayElementSelected(iArraySortedByCount(iArrayElement)) = True
        Next
    End Sub

    ''' <summary>
    ''' Unlike SelectTopArrayElements, it keeps the existing marks and only clears them. Walking in
    ''' descending count order, it counts marked elements and clears every element once the target
    ''' number is reached. Example: counts 9, 7, 5, 3 with marks T, F, T, T and two to select leave
    ''' elements 1 and 3 marked and clear element 4.
    ''' </summary>
    Public Sub SelectTopArrayElementsIgnoringDeselectedElements(ByRef iArray() As Integer, ByRef iArrayCount As Integer, ByRef iElementsToSelect As Integer, ByRef bArrayElementSelected() As Boolean)

        ' iArray() are the counts of links to a page.  This value is selected, from the top of the list down, for
        ' bArrayElementSelected() which is the mark against those pages to be used for co-inlink analysis

        'Return index of iArray() sorted by iArray() content in descending order in iArraySortedByCount()
        'Set bArrayElementSelected() on the top iElementsToSelect elements of iArraySortedByCount()
        Dim iArraySortedByCount(iArrayCount), iArrayElement, iSelectCount As Integer

        For iArrayElement = 1 To iArrayCount
            iArraySortedByCount(iArrayElement) = iArrayElement
        Next

        Call QuickSortNumbersDescendingViaIndex(iArray, iArraySortedByCount, 1, iArrayCount)
        If iElementsToSelect > iArrayCount Then iElementsToSelect = iArrayCount
        For iArrayElement = 1 To iArrayCount
            ' The test runs before the count, so the element that brings the count to
            ' iElementsToSelect stays marked, and only later ones are cleared.
            If iSelectCount >= iElementsToSelect Then
                bArrayElementSelected(iArraySortedByCount(iArrayElement)) = False
            Else
                If bArrayElementSelected(iArraySortedByCount(iArrayElement)) Then iSelectCount += 1
            End If
        Next

    End Sub

    ''' <summary>
    ''' Clears the mark on each selected URL whose estimated inlinks reach iBigSiteMinInlinks, then
    ''' trims the rest to the top iLinksToUse. No mark is ever set, so the result holds at most
    ''' iLinksToUse and can hold fewer.
    ''' </summary>
    Public Sub DeselectArrayElementsWithTooManyInlinks_old(ByRef sOutLinks() As String, ByRef iOutLinkCount() As Integer, ByVal iTotalOutLinks As Integer, ByVal iBigSiteMinInlinks As Integer, ByVal iLinksToUse As Integer, ByRef bOutLinkSelected() As Boolean)
        Dim iArrayElement As Integer

        'count inlink counts and deselect if too big.

        'enumerate inlinks for bigger ones and check to see if exceeds bigsiteminlinks, if so, drop from list

        For iArrayElement = 1 To iTotalOutLinks
            If bOutLinkSelected(iArrayElement) Then
                If i_EstimatedInlinksForDomain_old(sOutLinks(iArrayElement)) >= iBigSiteMinInlinks Then
                    bOutLinkSelected(iArrayElement) = False
                End If
            End If
        Next

        Call SelectTopArrayElementsIgnoringDeselectedElements(iOutLinkCount, iTotalOutLinks, iLinksToUse, bOutLinkSelected)

    End Sub

    Public Function i_EstimatedInlinksForDomain_old(ByVal sDomainOrURL As String) As Integer

        Dim sMSNOutput As String
        Dim iTotalMSNHits(10) As Integer
        Dim sMSNRegistered(100) As String
        Dim iMSNHitsOnDomain(100), iMSNTotalHitsOnDomain(100) As Integer
        Dim iMSNLastFullSearchOnDomain(100), iMSNLastFullSearchOffDomain(100) As String

        ' Reduces the URL to its domain before the search, so all pages of one domain share a
        ' single estimate.
        sDomainOrURL = s_DomainNameOfURL(sDomainOrURL, False, False)
        sMSNOutput = s_MSNDomainInlinkSearch(sDomainOrURL, False)
        Return iTotalMSNHits(1)

    End Function

    ''' <summary>
    ''' Writes source and target pairs, one per line and tab separated, for targets containing
    ''' sPattern, and finally reports how many pairs were written.
    ''' </summary>
    Public Sub LSFMakeSourceTabTargetList(ByRef sSourceLSF As String, ByRef sPattern As String, ByRef sTargetFile As String)

        ' sLinksFrom starts with indexes 1 to 50000 for the matching targets of one block and grows as needed.
        Dim sInputLine, sLinksFrom(50000), sSourceURL As String
        Dim ioSourceLSF As StreamReader
        Dim ioTargetFile As StreamWriter
        Dim iTargetLinksFound, iLinesRead, iTabLoc, iTargetLoop, iLinksRecorded As Integer

        ioSourceLSF = New StreamReader(sSourceLSF)
        ioTargetFile = New StreamWriter(sTargetFile)

        sInputLine = ioSourceLSF.ReadLine
        Do While IsNothing(sInputLine) = False
            If sInputLine <> "" Then
                iLinesRead += 1
                ' The position of the first tab decides the line type. At 0 the line is a target,
                ' above 0 it is a source with text after the tab, and at -1 (no tab) it is ignored
                ' without ending the block.
                iTabLoc = sInputLine.IndexOf(vbTab)
                Select Case iTabLoc
                    Case 0
                        ' The pattern is tested on the whole line, tab included, but the target is
                        ' stored without the tab.
                        If sInputLine.IndexOf(sPattern) >= 0 Then
                            If iTargetLinksFound = UBound(sLinksFrom) Then ReDim Preserve sLinksFrom(UBound(sLinksFrom) * 2)
                            iTargetLinksFound += 1
                            sLinksFrom(iTargetLinksFound) = sInputLine.Substring(1)
                        End If
                    Case Is > 0
                        If iTargetLinksFound > 0 Then
                            sSourceURL = sInputLine.Substring(0, iTabLoc)
                            For iTargetLoop = 1 To iTargetLinksFound
                                ioTargetFile.WriteLine(sSourceURL & vbTab & "http://www" & sLinksFrom(iTargetLoop))
                                iLinksRecorded += 1
                            Next
                            ' A source line with no buffered targets writes nothing, and buffered
                            ' targets carry on to the next source line.
                            iTargetLinksFound = 0
                        End If
                End Select
            End If
            sInputLine = ioSourceLSF.ReadLine
        Loop
        ioSourceLSF.Close()
        ioTargetFile.Close()
        MsgBox(iLinksRecorded & " links saved from a file of " & iLinesRead & " lines.")
    End Sub

    ''' <summary>
    ''' Writes one search query per non-empty line: the URL in quotes, then -site: and the site name
    ''' of its domain, so results from the URL's own site are excluded.
    ''' </summary>
    Public Sub MakeURLCitationSearches(ByRef sInputFileName As String, ByVal bRemoveHTTP As Boolean, ByRef sOutputFileName As String)
        Dim sinput As StreamReader
        Dim sOutput As StreamWriter
        Dim sinputLine As String

        sinput = New StreamReader(sInputFileName)
        sOutput = New StreamWriter(sOutputFileName)
        sinputLine = sinput.ReadLine
        Do While IsNothing(sinputLine) = False
            If sinputLine <> "" Then
                If bRemoveHTTP Then
                    If sinputLine.Length > 8 Then
                        If sinputLine.Substring(0, 7) = "http://" Then
                            sinputLine = sinputLine.Substring(7)
                        End If
                    End If
                End If
                sOutput.WriteLine("""" & sinputLine & """ -site:" & s_GetSiteNameFromDomainName(s_DomainNameOfURL(sinputLine, False, False), False))
            End If
            sinputLine = sinput.ReadLine
        Loop
        sinput.Close()
        sOutput.Close()
    End Sub

    Public Sub MakeFrequencyTableFromURLs(ByRef sInputFile As String, ByRef sURLMustStartWith As String, ByRef sTruncate As String, ByVal iTruncateLength As Integer, ByVal bRemoveSpaces As Boolean, ByRef sOutputFile As String)

        Dim iMatchLocation, iMinMatchLoc, iTableElement, iArrayLength, iNumberOfElements, iMatchElement As Integer
        Dim sTruncateArr() As String
        Dim sop As StreamWriter
        Dim sinputLine, sinput() As String
        Dim sTruncatedURL, sURLTable() As String
        Dim iTruncateArrayElement As Integer
        Dim siftin As StreamReader
        Dim iTableCount() As Integer
        Dim iTableLessPtr() As Integer
        Dim iTableMorePtr() As Integer
        Dim iMatchLen As Integer = sURLMustStartWith.Length
        Dim iURLTableIndex() As Integer

        ' Arrays start at the file's line count and double when full. An empty file returns before
        ' any output file is created.
        iArrayLength = i_CountLinesInFile(sInputFile, False)
        Application.DoEvents()
        If iArrayLength = 0 Then Exit Sub
        ReDim sURLTable(iArrayLength)
        ReDim iTableCount(iArrayLength)
        ReDim iTableLessPtr(iArrayLength)
        ReDim iTableMorePtr(iArrayLength)
        ' sTruncate holds terminators separated by |, and the earliest one found after the prefix
        ' ends each URL.
        sTruncateArr = sTruncate.Split("|")

        siftin = New StreamReader(sInputFile)
        sinputLine = siftin.ReadLine
        Do While IsNothing(sinputLine) = False
            If sinputLine <> "" Then
                ' Each tab-separated field is scanned on its own, so a match never runs across a
                ' tab.
                sinput = sinputLine.Split(vbTab)
                For iMatchElement = 0 To UBound(sinput)
                    iMinMatchLoc = -1
                    iMatchLocation = 0
                    ' Example: prefix ab, terminators /|? and the field xab1/2 give a match at 1
                    ' and a slash at 4, so ab1 is counted. The next search starts at 5, finds
                    ' nothing, and ends the loop.
                    Do Until iMatchLocation < 0
                        iMatchLocation = sinput(iMatchElement).IndexOf(sURLMustStartWith, iMinMatchLoc + 1)
                        If iMatchLocation >= 0 Then
                            If sTruncate <> "" Then
                                iMinMatchLoc = sinput(iMatchElement).IndexOf(sTruncateArr(0), iMatchLocation + iMatchLen)
                                For iTruncateArrayElement = 1 To UBound(sTruncateArr)
                                    iTableElement = sinput(iMatchElement).IndexOf(sTruncateArr(iTruncateArrayElement), iMatchLocation + iMatchLen)
                                    ' iTableElement serves only as scratch here. A later
                                    ' terminator replaces the current one when none has been found
                                    ' yet or when it occurs earlier.
                                    If iMinMatchLoc < 0 OrElse (iTableElement > 0 AndAlso iTableElement < iMinMatchLoc) Then iMinMatchLoc = iTableElement
                                Next
                            End If
                            If iNumberOfElements = iArrayLength Then
                                iArrayLength = iArrayLength * 2
                                'embiggen arrays
                                ReDim Preserve sURLTable(iArrayLength)
                                ReDim Preserve iTableCount(iArrayLength)
                                ReDim Preserve iTableLessPtr(iArrayLength)
                                ReDim Preserve iTableMorePtr(iArrayLength)
                            End If
                            ' With a terminator, the URL runs up to but not including it, and the
                            ' next search starts just past it. With none, the URL runs to the end
                            ' of the field and iMatchLocation becomes -1 to end this field's scan.
                            If iMinMatchLoc > 0 Then
                                sTruncatedURL = sinput(iMatchElement).Substring(iMatchLocation, iMinMatchLoc - iMatchLocation)
                            Else
                                sTruncatedURL = sinput(iMatchElement).Substring(iMatchLocation)
                                iMatchLocation = -1
                            End If
                            If bRemoveSpaces Then If sTruncatedURL.IndexOf(" ") > 0 Then sTruncatedURL = sTruncatedURL.Replace(" ", "")
                            ' Truncation to iTruncateLength applies only when that length exceeds
                            ' the prefix length, so 0 turns it off.
                            If iTruncateLength > iMatchLen Then
                                If sTruncatedURL.Length > iTruncateLength Then sTruncatedURL = sTruncatedURL.Substring(0, iTruncateLength)
                            End If
                            Call i_GetTriePositionForStringAndRecordCount(sTruncatedURL, 1, sURLTable, iTableCount, iTableLessPtr, iTableMorePtr, iNumberOfElements)
                        End If
                    Loop

                Next
            End If
            sinputLine = siftin.ReadLine
        Loop
        siftin.Close()

        ' Sorts an index instead of the table, so the tree arrays keep the positions their
        ' pointers rely on.
        ReDim iURLTableIndex(iNumberOfElements)
        For iTableElement = 1 To iNumberOfElements
            iURLTableIndex(iTableElement) = iTableElement
        Next
        Call QuickSortNumbersViaIndex(iTableCount, iURLTableIndex, 1, iNumberOfElements)
        ' this sort uses URLTableCount as the sort key, but presents the URLTable in the index order specified by the counts

        sop = New StreamWriter(sOutputFile)
        sop.WriteLine("URL" & vbTab & "Frequency")
        ' Reads the sorted index from its last position back to its first, so rows come out in the
        ' reverse of the order the sort leaves.
        For iTableElement = iNumberOfElements To 1 Step -1
            sop.WriteLine(sURLTable(iURLTableIndex(iTableElement)) & vbTab & iTableCount(iURLTableIndex(iTableElement)))
        Next
        sop.Close()
    End Sub

End Module
