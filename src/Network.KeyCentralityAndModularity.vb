' Builds and edits a colour key, writes per-node degree and betweenness tables, exports an
' adjacency matrix, merges nodes, and colours nodes by greedy modularity search. The key is stored
' as extra "informational" nodes placed after the igNodeCount real nodes in the shared node
' arrays. When bgUseTitle is set, the first of these is a title, so key entries start at
' igNodeCount + 2. Removing or replacing a key only lowers igInformationalNodes, so AddKey must be
' called after that count has been cut back to the title. The centrality and matrix routines take
' the node and arrow arrays as parameters, so the same code serves the loaded network and networks
' read from Pajek files.
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Partial Public Class Network
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

    ''' <summary>
    ''' With no real nodes there are no colours to list, so no key is built.
    ''' </summary>
    Private Sub mnuAddKey_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAddKey.Click
        If Me.igNodeCount = 0 Then Exit Sub

        ' A key exists when there are informational nodes beyond the optional title; confirming
        ' truncates the count back to the title so the new entries take their place.
        If Me.igInformationalNodes > 1 OrElse (Me.igInformationalNodes = 1 AndAlso Not Me.bgUseTitle) Then
            If MsgBox("This will override the current key. Continue anyway?", vbYesNoCancel) <> vbYes Then Exit Sub
            If Me.bgUseTitle Then
                Me.igInformationalNodes = 1
            Else : Me.igInformationalNodes = 0
            End If
        End If

        AddKey(False)
        Me.Invalidate()

    End Sub

    ''' <summary>
    ''' Lists each distinct fill/boundary colour pair among the real nodes as one key node, in the
    ''' order its first node appears. Labels are the colour number, or the first node's top-level
    ''' domain when bUseTLD is set and that node has a URL. For example, fills red, blue, red give
    ''' two entries: entry 1 from node 1 and entry 2 from node 2.
    ''' </summary>
    Private Sub AddKey(ByVal bUseTLD As Boolean)
        ' Setup a colour key...
        Dim bColours() As Integer
        ' bColours(k) holds the index of the first node having colour k; there can be at most
        ' igNodeCount distinct colours, so this size is enough.
        ReDim bColours(Me.igNodeCount)

        Dim iColourCount As Integer
        Dim iNode As Integer

        iColourCount = 1
        ' Node 1 always defines colour 1, so the scan below starts from node 2.
        bColours(iColourCount) = 1

        Dim iColourPosition As Integer

        Dim sNodeName As String
        If bUseTLD Then
            If s_NodeURLOnly(1) <> "" Then
                sNodeName = s_TLDofURL(s_NodeURLOnly(1))
            Else : sNodeName = Format(iColourCount, "")
            End If
        Else
            sNodeName = Format(iColourCount, "")
        End If

        ' Each entry is appended after the real and informational nodes, just right of the drawing
        ' at igMaxDrawnX + 11, with y stepping 20 pixels per colour (35, 55, 75 and so on), and
        ' copies its colour from the defining node.
        Me.InsertNode(Me.igNodeCount + Me.igInformationalNodes + 1, sNodeName, 20, (Me.igMaxDrawnX + 11), 15 + 20 * iColourCount, Me.cgNodeFill(bColours(iColourCount)), 2, Me.cgNodeBoundary(bColours(iColourCount)))

        For iNode = 2 To Me.igNodeCount
            For iColourPosition = 1 To iColourCount
                ' Two nodes share a colour only when both the fill and the boundary are equal.
                If Me.cgNodeFill(iNode).Equals(Me.cgNodeFill(bColours(iColourPosition))) AndAlso Me.cgNodeBoundary(iNode).Equals(Me.cgNodeBoundary(bColours(iColourPosition))) Then Exit For
            Next

            ' If the inner loop ran to the end without Exit For, its counter is iColourCount + 1,
            ' which means no earlier colour matched and this node starts a new key entry.
            If iColourPosition = iColourCount + 1 Then
                iColourCount = iColourCount + 1
                bColours(iColourCount) = iNode

                If bUseTLD Then
                    If s_NodeURLOnly(iNode) <> "" Then
                        sNodeName = s_TLDofURL(s_NodeURLOnly(iNode))
                    Else : sNodeName = Format(iColourCount, "")
                    End If
                Else
                    sNodeName = Format(iColourCount, "")
                End If

                Me.InsertNode(Me.igNodeCount + Me.igInformationalNodes + 1, sNodeName, 20, (Me.igMaxDrawnX + 11), 15 + 20 * iColourCount, Me.cgNodeFill(bColours(iColourCount)), 2, Me.cgNodeBoundary(bColours(iColourCount)))
            End If
        Next

    End Sub
    Private Sub mnuRemoveKey_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRemoveKey.Click
        If MsgBox("Are you sure you want to remove the key?", vbYesNoCancel) <> vbYes Then Exit Sub

        ' Only the count shrinks; the key nodes' data stays in the arrays until it is overwritten,
        ' but it is no longer counted or drawn.
        If Me.bgUseTitle Then
            Me.igInformationalNodes = 1
        Else : Me.igInformationalNodes = 0
        End If

        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Users number key entries from 1. Non-numeric input gives 0 from Val and ends the handler, an
    ''' empty new name cancels, and any exception is ignored.
    ''' </summary>
    Private Sub mnuEditKeyEntry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditKeyEntry.Click
        Try
            Dim iNode As Integer
            iNode = Val(InputBox("Enter key entry number to edit", , "1"))
            If iNode < 1 Then Exit Sub
            If Me.bgUseTitle Then
                ' The entry number is shifted past the real nodes and the title. For example, with
                ' 10 nodes and a title, entry 1 is array index 12.
                iNode = iNode + (Me.igNodeCount + 1)
            Else : iNode = iNode + Me.igNodeCount
            End If

            ' Indexes past the last informational node are refused, so the edit can only touch key
            ' entries.
            If iNode > (Me.igNodeCount + Me.igInformationalNodes) Then
                MsgBox("There are not this many entries in the key!")
                Exit Sub
            End If

            Dim sNewName As String = InputBox("Enter new name for key entry", , Me.sgNodeName(iNode))
            If sNewName = "" Then Exit Sub
            Me.sgNodeName(iNode) = sNewName

            Me.Invalidate()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shifts every key entry, but not the title, by the entered offsets; the default X shift is
    ''' igMaxDrawnX.
    ''' </summary>
    Private Sub mnuMoveKey_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMoveKey.Click
        Dim iXChange As Integer
        iXChange = Val(InputBox("How many pixesl right to move key?", , Me.igMaxDrawnX.ToString))

        Dim iYChange As Integer
        iYChange = Val(InputBox("How many pixesl down to move key?", , "0"))

        Dim iNode As Integer
        Dim iFirstNode As Integer
        ' The title slot is skipped when present, so only key entries move.
        If Me.bgUseTitle Then
            iFirstNode = Me.igNodeCount + 2
        Else : iFirstNode = Me.igNodeCount + 1
        End If

        For iNode = iFirstNode To Me.igNodeCount + Me.igInformationalNodes
            Me.igNodeX(iNode) += iXChange
            Me.igNodeY(iNode) += iYChange
        Next

        If iXChange <> 0 Or iYChange <> 0 Then Me.Invalidate()

    End Sub

    Private Sub mnuAddNewKeyEntry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAddNewKeyEntry.Click
        Try

            Dim sNodeName As String
            sNodeName = InputBox("Enter name for new key entry", , "New")

            ' The new entry copies the last informational node's x, fill and boundary and sits 20
            ' pixels below it. With no informational nodes, that index is the last real node, so
            ' its position and colours are copied instead.
            InsertNode(Me.igNodeCount + igInformationalNodes + 1, sNodeName, 20, Me.igNodeX(Me.igNodeCount + Me.igInformationalNodes), Me.igNodeY(Me.igNodeCount + Me.igInformationalNodes) + 20, Me.cgNodeFill(Me.igNodeCount + Me.igInformationalNodes), 2, Me.cgNodeBoundary(Me.igNodeCount + Me.igInformationalNodes))

            Me.Invalidate()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Adds the same amount to the size of every key entry; a negative value shrinks them, and the
    ''' default is -10.
    ''' </summary>
    Private Sub mnuChangeKeyNodeWidths_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuChangeKeyNodeWidths.Click
        Dim fNodeDistanceChange As Single
        fNodeDistanceChange = Val(InputBox("How many units to increase radius of all key nodes? (negative to shrink radius)", , "-10"))

        Dim iNode As Integer
        Dim iFirstNode As Integer

        If Me.bgUseTitle Then
            iFirstNode = Me.igNodeCount + 2
        Else : iFirstNode = Me.igNodeCount + 1
        End If

        ' The title is excluded, as in the move handler.
        For iNode = iFirstNode To Me.igNodeCount + Me.igInformationalNodes
            Me.fgNodeSize(iNode) += fNodeDistanceChange
        Next

        If fNodeDistanceChange <> 0 Then Me.Invalidate()

    End Sub

    ''' <summary>
    ''' The first key entry stays where it is; the entries after it stack under it.
    ''' </summary>
    Private Sub mnuAlignKeyElementsToFirstNodeX_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAlignKeyElementsToFirstNodeX.Click
        If MsgBox("Are you sure you want to align all key elements to X value of the first Key element? This will give them a lovely alignment.", vbYesNoCancel) <> vbYes Then Exit Sub

        Dim iNode As Integer
        Dim iFirstNode As Integer

        If Me.bgUseTitle Then
            iFirstNode = Me.igNodeCount + 2
        Else : iFirstNode = Me.igNodeCount + 1
        End If

        For iNode = iFirstNode + 1 To Me.igNodeCount + Me.igInformationalNodes
            igNodeX(iNode) = igNodeX(iFirstNode)
            ' Each entry goes 20 pixels below the one before, so a first entry at (500, 35) puts
            ' the next ones at (500, 55) and (500, 75).
            igNodeY(iNode) = igNodeY(iNode - 1) + 20
        Next

        Me.Invalidate()

    End Sub

    ''' <summary>
    ''' Recolours every real node so that nodes sharing a URL top-level domain share a colour, then
    ''' offers to rebuild the key with domain labels.
    ''' </summary>
    Private Sub mnuColourURLsByTLD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuColourURLsByTLD.Click
        If MsgBox("Are you sure you want to colour nodes by TLD? This will override all existing colours.", vbYesNoCancel) <> vbYes Then Exit Sub

        Dim iFirstNode As Integer
        Dim iNode As Integer

        Dim iNodeColour() As Integer
        ' A network can have at most one distinct domain per node, so arrays sized igNodeCount can
        ' hold the whole lookup.
        ReDim iNodeColour(Me.igNodeCount)

        Dim iColourCount As Integer

        Dim sTLD() As String
        ReDim sTLD(Me.igNodeCount)

        Dim sFirstURL() As Integer
        ReDim sFirstURL(Me.igNodeCount)

        Dim sNextURL() As Integer
        ReDim sNextURL(Me.igNodeCount)

        Dim iTLDCount As Integer

        If Me.bgUseTitle Then
            iFirstNode = Me.igNodeCount + 2
        Else : iFirstNode = Me.igNodeCount + 1
        End If

        For iNode = 1 To Me.igNodeCount

            If Me.s_NodeURLOnly(iNode) <> "" Then
                ' The lookup returns a position for the domain string and updates iTLDCount by
                ' reference; that position becomes the node's colour number. Nodes with no URL
                ' keep colour 0.
                iNodeColour(iNode) = Trie.i_GetTriePositionForString(s_TLDofURL(Me.s_NodeURLOnly(iNode)), sTLD, sFirstURL, sNextURL, iTLDCount, False)
            End If
        Next

        ' After the loop, iTLDCount is the number of distinct domains and serves as the colour
        ' count.
        iColourCount = iTLDCount
        Me.ColourNodes(iNodeColour, iColourCount)

        If MsgBox("Do you want to add a TLD key? This will override any existing key.", vbYesNoCancel) = vbYes Then
            If Me.bgUseTitle Then
                Me.igInformationalNodes = 1
            Else : Me.igInformationalNodes = 0
            End If
            ' The key is cut back to the title before AddKey runs, and True makes the entries
            ' carry domain names rather than numbers.
            AddKey(True)
        End If

        Me.Invalidate()

    End Sub

    ''' <summary>
    ''' This handler only flips the menu check state.
    ''' </summary>
    Private Sub mnuDrawBoxAroundKey_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDrawBoxAroundKey.Click
        Me.mnuDrawBoxAroundKey.Checked = Not Me.mnuDrawBoxAroundKey.Checked
    End Sub

    Private Sub mnuCalculateCentralitiesForNetworkFromFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCalculateCentralitiesForNetworkFromFile.Click
        Dim sOldFilter As String
        ' The save dialog is shared with other commands, so its filter is saved here and restored
        ' at the end.
        sOldFilter = Me.sfdSave.Filter

        Me.ofdOpen.Title = "Pajek graph or Web network to calculate centrality statistics for"
        If Me.ofdOpen.ShowDialog() = DialogResult.OK Then
            Me.sfdSave.Filter = "Text (*.txt)|*.txt|Any (*.*)|*.*"
            Me.sfdSave.Title = "Filename for saved centralities."
            ' The suggested output is the input path with its extension removed and "_cent.txt"
            ' added. Cancelling either dialog writes nothing.
            Me.sfdSave.FileName = s_ChopFileNameExtension(Me.ofdOpen.FileName) & "_cent.txt"
            If Me.sfdSave.ShowDialog() = DialogResult.OK Then CalculateCentralitiesForSavedPajekNetwork(Me.ofdOpen.FileName, Me.sfdSave.FileName)
        End If

        Me.sfdSave.Filter = sOldFilter

    End Sub

    ''' <summary>
    ''' Loads a Pajek file into local arrays sized to MAX_NODES and MAX_ARROWS and runs the
    ''' centrality table on them, so the form's loaded network is left untouched.
    ''' </summary>
    Private Sub CalculateCentralitiesForSavedPajekNetwork(ByRef sPajekFile As String, ByRef sCentralityResultsFile As String)
        Dim sNodeName() As String
        ReDim sNodeName(Me.MAX_NODES)

        Dim fNodeSize() As Single
        ReDim fNodeSize(Me.MAX_NODES)

        Dim iNodeCount As Integer

        Dim iArrowSource() As Integer
        ReDim iArrowSource(Me.MAX_ARROWS)

        Dim iArrowTarget() As Integer
        ReDim iArrowTarget(Me.MAX_ARROWS)

        Dim fArrowWidth() As Single
        ReDim fArrowWidth(Me.MAX_ARROWS)

        Dim iArrowCount As Integer

        LoadPajekNetworkNodesAndArrowsFromFile(sPajekFile, sNodeName, fNodeSize, iNodeCount, iArrowSource, iArrowTarget, fArrowWidth, iArrowCount)

        CalculateCentralitiesForNetwork(sNodeName, fNodeSize, iNodeCount, iArrowSource, iArrowTarget, fArrowWidth, iArrowCount, sCentralityResultsFile)

    End Sub

    ''' <summary>
    ''' Appends one tab-separated row to a writer owned by the caller: file name, node count, arrow
    ''' count, then directed and undirected density to three decimals. The writer is not closed
    ''' here.
    ''' </summary>
    Private Sub CalculateNetworkStatisticsForSavedPajekNetwork(ByRef sPajekFile As String, ByRef swNetworkStatsOut As StreamWriter)
        Dim sNodeName() As String
        ReDim sNodeName(Me.MAX_NODES)

        Dim fNodeSize() As Single
        ReDim fNodeSize(Me.MAX_NODES)

        Dim iNodeCount As Integer

        Dim iArrowSource() As Integer
        ReDim iArrowSource(Me.MAX_ARROWS)

        Dim iArrowTarget() As Integer
        ReDim iArrowTarget(Me.MAX_ARROWS)

        Dim fArrowWidth() As Single
        ReDim fArrowWidth(Me.MAX_ARROWS)

        Dim iArrowCount As Integer

        LoadPajekNetworkNodesAndArrowsFromFile(sPajekFile, sNodeName, fNodeSize, iNodeCount, iArrowSource, iArrowTarget, fArrowWidth, iArrowCount)

        ' A row with density by node count and arrow count for undir and dir networks

        Dim dDirDensity As Double
        dDirDensity = f_DirectedNetworkDensity(iNodeCount, iArrowCount)

        Dim dUndirDensity As Double
        dUndirDensity = f_UndirectedNetworkDensity(iArrowSource, iArrowTarget, iNodeCount, iArrowCount)

        swNetworkStatsOut.WriteLine(sPajekFile & vbTab & CStr(iNodeCount) & vbTab & CStr(iArrowCount) & vbTab & Format(dDirDensity, "0.000") & vbTab & Format(dUndirDensity, "0.000"))

    End Sub

    ''' <summary>
    ''' Writes one tab-separated row per node with weighted in-degree and out-degree, three
    ''' undirected weighted degrees, binary degrees and betweenness. All per-node arrays are indexed
    ''' from 1 by node number, and arrows are indexed from 1 to iArrowCount.
    ''' </summary>
    Private Sub CalculateCentralitiesForNetwork(ByRef sNodeName() As String, ByRef fNodeSize() As Single, ByRef iNodeCount As Integer, _
    ByRef iArrowSource() As Integer, ByRef iArrowTarget() As Integer, ByRef fArrowWidth() As Single, ByRef iArrowCount As Integer, ByRef sCentralityResultsFile As String)

        ' Setup arrays to store the degree values of nodes - focusing entirely on simple degree centrality
        Dim fIndegree() As Single
        ' The +1 size leaves room for node indexes 1 to iNodeCount.
        ReDim fIndegree(iNodeCount + 1)

        Dim fOutdegree() As Single
        ReDim fOutdegree(iNodeCount + 1)

        Dim fDegreeMin() As Single
        ReDim fDegreeMin(iNodeCount + 1)

        Dim fDegreeMax() As Single
        ReDim fDegreeMax(iNodeCount + 1)

        Dim fDegreeTotal() As Single
        ReDim fDegreeTotal(iNodeCount + 1)

        Dim fCurrentArrowWidth As Single
        Dim fOtherArrowWidth As Single
        Dim fTotalArrowWidth As Single

        Dim iIndegree() As Integer
        ReDim iIndegree(iNodeCount + 1)

        Dim iOutdegree() As Integer
        ReDim iOutdegree(iNodeCount + 1)

        Dim iDegree() As Integer
        ReDim iDegree(iNodeCount + 1)

        Dim iArrow As Integer
        Dim iNode As Integer

        Dim iArrowX() As Integer
        ReDim iArrowX(iArrowCount + 1)

        Dim iArrowY() As Integer
        ReDim iArrowY(iArrowCount + 1)

        Dim iArrowIndex() As Integer

        Dim iAllsum As Integer
        Dim lNetworkDensity As Single
        Dim lDirectedNetworkDensity As Single

        Dim lBetweennessBinary() As Double
        ' Betweenness is computed from the arrow lists before the degree passes, and the array it
        ' fills is read by node number in the last output column.
        BetweennessCentrality(iNodeCount, iArrowSource, iArrowTarget, fArrowWidth, iArrowCount, True, False, lBetweennessBinary)

        Dim swOut As StreamWriter

        ' Calculate the values of nodes for arrow endpoints - using simple degree centrality
        For iArrow = 1 To iArrowCount
            ' For simple degree
            fOutdegree(iArrowSource(iArrow)) += fArrowWidth(iArrow)
            ' In-degree and out-degree treat each arrow separately: weighted sums add widths and
            ' binary counts add 1, so a reciprocal pair counts on both sides.
            fIndegree(iArrowTarget(iArrow)) += fArrowWidth(iArrow)
            iOutdegree(iArrowSource(iArrow)) += 1
            iIndegree(iArrowTarget(iArrow)) += 1
        Next

        ' store the X and Y values for arrows from the lowest index to the highest index to make matching arrows between A->B and B->A easy
        For iArrow = 1 To iArrowCount
            ' Each unordered node pair gets one key, (sum, smaller index), that is the same in
            ' both directions. For example, 3→5 and 5→3 both give (8, 3), so after sorting the two
            ' arrows sit next to each other.
            iArrowX(iArrow) = iArrowSource(iArrow) + iArrowTarget(iArrow)
            iArrowY(iArrow) = Math.Min(iArrowSource(iArrow), iArrowTarget(iArrow))
        Next

        ' Tot match pairs of arrows for multiple arrows between pairs of nodes first sort then loop
        Dim iSortType As Integer = 1
        ' iArrowIndex is then read as the arrow number at each sorted position.
        Sort.MakeIndexFor2NumbersSorted(iArrowX, iArrowY, iArrowIndex, iSortType, iArrowCount)

        ' Loop for matching arrows after sorting by X then by Y
        iArrow = 1

        ' Walks the arrows in sorted order, merging a reciprocal pair into one undirected link and
        ' handling any other arrow alone.
        Do While iArrow <= iArrowCount

            ' Deal with arrows between the same pair of nodes coming in both directions
            If iArrow < iArrowCount AndAlso iArrowSource(iArrowIndex(iArrow)) = iArrowTarget(iArrowIndex(iArrow + 1)) AndAlso iArrowTarget(iArrowIndex(iArrow)) = iArrowSource(iArrowIndex(iArrow + 1)) Then
                ' in this case we wish to allocate only using the minimum of the two arrows
                fTotalArrowWidth = fArrowWidth(iArrowIndex(iArrow)) + fArrowWidth(iArrowIndex(iArrow + 1))

                ' When the widths are equal the Else branch runs, and both variables get the same
                ' value.
                If fArrowWidth(iArrowIndex(iArrow)) > fArrowWidth(iArrowIndex(iArrow + 1)) Then
                    fCurrentArrowWidth = fArrowWidth(iArrowIndex(iArrow + 1))
                    fOtherArrowWidth = fArrowWidth(iArrowIndex(iArrow))
                Else
                    fOtherArrowWidth = fArrowWidth(iArrowIndex(iArrow + 1))
                    fCurrentArrowWidth = fArrowWidth(iArrowIndex(iArrow))
                End If

                ' Each end of the pair gets the smaller width in DegreeMin, the larger in
                ' DegreeMax and the sum in DegreeTotal. For example, A→B of 2 and B→A of 5 add 2,
                ' 5 and 7 to both A and B, and add 1 to each one's binary degree.
                fDegreeMin(iArrowSource(iArrowIndex(iArrow))) += fCurrentArrowWidth
                fDegreeMin(iArrowTarget(iArrowIndex(iArrow))) += fCurrentArrowWidth

                fDegreeMax(iArrowSource(iArrowIndex(iArrow))) += fOtherArrowWidth
                fDegreeMax(iArrowTarget(iArrowIndex(iArrow))) += fOtherArrowWidth

                fDegreeTotal(iArrowSource(iArrowIndex(iArrow))) += fTotalArrowWidth
                fDegreeTotal(iArrowTarget(iArrowIndex(iArrow))) += fTotalArrowWidth

                iDegree(iArrowSource(iArrowIndex(iArrow))) += 1
                iDegree(iArrowTarget(iArrowIndex(iArrow))) += 1

                ' Both arrows of the pair are used up, so two sorted positions are skipped.
                iArrow += 2
            Else
                ' Otherwise just calculate the allocation normally
                fDegreeMin(iArrowSource(iArrowIndex(iArrow))) += fArrowWidth(iArrowIndex(iArrow))
                fDegreeMin(iArrowTarget(iArrowIndex(iArrow))) += fArrowWidth(iArrowIndex(iArrow))

                fDegreeMax(iArrowSource(iArrowIndex(iArrow))) += fArrowWidth(iArrowIndex(iArrow))
                fDegreeMax(iArrowTarget(iArrowIndex(iArrow))) += fArrowWidth(iArrowIndex(iArrow))

                fDegreeTotal(iArrowSource(iArrowIndex(iArrow))) += fArrowWidth(iArrowIndex(iArrow))
                fDegreeTotal(iArrowTarget(iArrowIndex(iArrow))) += fArrowWidth(iArrowIndex(iArrow))

                iDegree(iArrowSource(iArrowIndex(iArrow))) += 1
                iDegree(iArrowTarget(iArrowIndex(iArrow))) += 1

                ' A lone arrow, or one whose reverse is not next to it in sorted order, adds its
                ' full width to all three undirected degrees of both ends.
                iArrow += 1
            End If

            ' iAllsum counts undirected links, with a reciprocal pair counted once. It feeds the
            ' density 2*iAllsum/(n(n-1)), while directed density uses the raw arrow count. With n
            ' = 4 and 3 arrows, two of them reciprocal, that gives 4/12 = 0.333 and 3/12 = 0.25.
            ' With fewer than two nodes the divisor is 0, and VB's floating-point division gives
            ' Infinity or NaN.
            iAllsum += 1
        Loop

        ' Calculate simple global statistics to save
        lNetworkDensity = (2 * iAllsum) / (iNodeCount * iNodeCount - iNodeCount) ' i.e., the fraction of arrows that exist
        ' but are not reported due to the network containing both arrows A->B and B->A

        lDirectedNetworkDensity = iArrowCount / (iNodeCount * iNodeCount - iNodeCount)

        ' Then save these values in the results file
        swOut = New StreamWriter(sCentralityResultsFile)

        ' Label the important columns - easy to select data and paste as just the numbers and category names are there
        ' and the density in the column names
        swOut.WriteLine("Name [Density=" & Format(lNetworkDensity, "0.0000") & ", directed density = " & Format(lDirectedNetworkDensity, "0.0000") & "]" & vbTab & _
                             "Indegree (Weighted: i.e., sum of the weights of all arrows pointing to the node)" & vbTab & _
                             "Outdegree (Weighted: i.e., Sum of the weights of all arrows starting from the node)" & vbTab & _
                            "DegreeMin (min of non-zero weights)" & vbTab & _
                            "DegreeMax" & vbTab & _
                            "DegreeTotal" & vbTab & _
                             "IndegreeBinary (Number of arrows pointing to the node)" & vbTab & _
                             "OutdegreeBinary (Number of arrows starting from the node)" & vbTab & _
                             "DegreeBinary" & vbTab & _
                             "BetweennessBinary (treating all connections has having weight 1 and assuming that the network is directed - divide by 2 if not)")

        For iNode = 1 To iNodeCount

            ' Tabs in names would shift the columns, so they are replaced with spaces.
            If sNodeName(iNode).IndexOf(vbTab) >= 0 Then
                swOut.Write(sNodeName(iNode).Replace(vbTab, " "))
            Else : swOut.Write(sNodeName(iNode))
            End If

            ' Weighted values and betweenness use three decimals, and binary counts are written as
            ' integers, in the same order as the header.
            swOut.WriteLine(vbTab & _
            Format(fIndegree(iNode), "0.000") & vbTab & _
            Format(fOutdegree(iNode), "0.000") & vbTab & _
            Format(fDegreeMin(iNode), "0.000") & vbTab & _
            Format(fDegreeMax(iNode), "0.000") & vbTab & _
            Format(fDegreeTotal(iNode), "0.000") & vbTab & _
            CStr(iIndegree(iNode)) & vbTab & _
            CStr(iOutdegree(iNode)) & vbTab & _
            CStr(iDegree(iNode)) & vbTab & _
            Format(lBetweennessBinary(iNode), "0.000"))
        Next

        swOut.Close()

    End Sub

    ''' <summary>
    ''' Runs the centrality table on the form's live node and arrow arrays.
    ''' </summary>
    Private Sub mnuCalculateCentralitiesForLoadedNetwork_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCalculateCentralitiesForLoadedNetwork.Click
        Dim sOldFilter As String
        sOldFilter = Me.sfdSave.Filter

        Me.sfdSave.Filter = "Text (*.txt)|*.txt|Any (*.*)|*.*"
        Me.sfdSave.Title = "Filename for saved centralities."

        If sgGraphName.IndexOf(":") > 0 Then
            Me.sfdSave.FileName = s_ChopFileNameExtension(Me.sgGraphName) & "_table.txt"
        Else
            Me.sfdSave.FileName = Me.sgGraphName & "_table.txt"
        End If

        ' This assignment runs last, so the suggested name is always the graph name without its
        ' extension plus "_table.txt".
        Me.sfdSave.FileName = s_ChopFileNameExtension(Me.sgGraphName) & "_table.txt"

        If Me.sfdSave.ShowDialog() = DialogResult.OK Then CalculateCentralitiesForNetwork(sgNodeName, fgNodeSize, igNodeCount, igArrowSource, igArrowTarget, fgArrowWidth, igArrowCount, Me.sfdSave.FileName)

        Me.sfdSave.Filter = sOldFilter
    End Sub

    ''' <summary>
    ''' Processes every Pajek file in the chosen folder without asking for output names.
    ''' </summary>
    Private Sub mnuCalculateCentralitiesForNetworksInFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCalculateCentralitiesForNetworksInFolder.Click
        Me.fbdFolders.Description = "Folder containing Pajek files"

        If Me.fbdFolders.ShowDialog() = DialogResult.OK Then
            Dim sFile As String
            Dim sPajekFiles() As String
            ' GetFiles searches only the top folder, not subfolders.
            sPajekFiles = System.IO.Directory.GetFiles(fbdFolders.SelectedPath, "*.net")

            For Each sFile In sPajekFiles
                ' Each table is written next to its source as name_cent.txt; StreamWriter replaces
                ' any file already there.
                CalculateCentralitiesForSavedPajekNetwork(sFile, s_ChopFileNameExtension(sFile) & "_cent.txt")
            Next
        End If

    End Sub

    Private Sub mnuExportNetworkToTextMatrix_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExportNetworkToTextMatrix.Click
        Dim sOldFilter As String
        sOldFilter = Me.sfdSave.Filter

        Me.sfdSave.Filter = "Text (*.txt)|*.txt|Any (*.*)|*.*"
        Me.sfdSave.Title = "Filename for saved matrix."
        ' The suggested name is built from sgPajekFileToLoad, not from the graph name.
        Me.sfdSave.FileName = s_ChopFileNameExtension(Me.sgPajekFileToLoad) + "_cent.txt"

        If Me.sfdSave.ShowDialog() = DialogResult.OK Then ExportNetworkToTextMatrix(sgNodeName, fgNodeSize, igNodeCount, igArrowSource, igArrowTarget, fgArrowWidth, igArrowCount, Me.sfdSave.FileName)

        Me.sfdSave.Filter = sOldFilter
    End Sub

    ''' <summary>
    ''' Writes the network as a square tab-separated weight matrix, with sources as rows and targets
    ''' as columns; missing links appear as 0.000.
    ''' </summary>
    Private Sub ExportNetworkToTextMatrix(ByRef sNodeName() As String, ByRef fNodeSize() As Single, ByRef iNodeCount As Integer, ByRef iArrowSource() As Integer, ByRef iArrowTarget() As Integer, _
    ByRef fArrowWidth() As Single, ByRef iArrowCount As Integer, ByRef sTextMatrixFile As String)
        ' Create an array to store the matrix

        Dim fLinkWeights(iNodeCount + 1, iNodeCount + 1) As Single
        Dim iArrow As Integer
        Dim iSource As Integer
        Dim iTarget As Integer

        For iArrow = 1 To Me.igArrowCount
            ' If several arrows share a source and target, the one processed last sets the cell.
            fLinkWeights(iArrowSource(iArrow), iArrowTarget(iArrow)) = fArrowWidth(iArrow)
        Next

        ' Create and open a stream to save to

        Dim swOut As StreamWriter
        swOut = New StreamWriter(sTextMatrixFile)

        ' Save labels
        For iSource = 1 To iNodeCount
            ' The header line begins with a tab so that each label sits over its data column,
            ' leaving the first column for row names.
            swOut.Write(vbTab + sNodeName(iSource).Replace(vbTab, " "))
        Next
        swOut.WriteLine()

        ' Save matrix
        For iSource = 1 To iNodeCount
            swOut.Write(sNodeName(iSource).Replace(vbTab, " "))
            For iTarget = 1 To iNodeCount
                swOut.Write(vbTab + Format(fLinkWeights(iSource, iTarget), "0.000"))
            Next
            swOut.WriteLine()
        Next

        swOut.Close()

    End Sub

    Private Sub mnuMergeSelectedNodes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMergeSelectedNodes.Click
        MergeSelectedNodes()
    End Sub

    ''' <summary>
    ''' Asks for confirmation, merges the selected nodes and their arrows, clears the selection and
    ''' redraws. The wait cursor is shown while the merge runs.
    ''' </summary>
    Private Sub MergeSelectedNodes()
        If MsgBox("Are you sure you want to merge the selected nodes? This operation can't be undone!", vbYesNoCancel) <> vbYes Then Exit Sub

        Me.Cursor = Cursors.WaitCursor

        Me.MergeSelectedNodesAndArrows(True)

        Me.UnselectAllNodes()

        Me.Invalidate()

        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Asks for confirmation, then merges every group of nodes that share a colour.
    ''' </summary>
    Private Sub mnuMergeAllSameColourNodes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMergeAllSameColourNodes.Click
        If MsgBox("Are you sure you want to merge all nodes nodes sharing a colour? This operation can't be undone!", vbYesNoCancel) <> vbYes Then Exit Sub

        Me.Cursor = Cursors.WaitCursor

        ' The selection is cleared both before and after the merge, so no selection carries into
        ' or out of it.
        Me.UnselectAllNodes()
        Me.MergeNodesWithSameColour()
        Me.UnselectAllNodes()
        Me.Invalidate()

        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Starts with each node in its own group. It then moves one node at a time into whichever
    ''' other node's group raises modularity most, repeating full passes until a pass moves nothing.
    ''' Each trial recomputes full modularity, which costs O(n²), and each pass tries O(n²) moves,
    ''' so a pass is O(n⁴).
    ''' </summary>
    Private Sub ColourNodesToOptimiseModularityOfNetwork()
        ' The matrix is indexed from 0 to igNodeCount, and index 0 is never used.
        Dim Aij(Me.igNodeCount, Me.igNodeCount) As Single

        Dim iNode As Integer
        Dim iCurrentModularity As Single
        Dim iNewModularity As Single
        Dim iBestNewModularity As Single
        Dim bChanges As Boolean

        Dim sumAvw() As Single
        ReDim sumAvw(Me.igNodeCount)

        Dim summAvw As Single

        Dim iPartition() As Integer
        ReDim iPartition(Me.igNodeCount)

        ' This fills A as a symmetric weight matrix, sumAvw with each node's weighted degree, and
        ' summAvw with the total link weight.
        CalculateModularityMatrixAndVector(Me.igNodeCount, Me.igArrowSource, Me.igArrowTarget, Me.fgArrowWidth, Me.igArrowCount, Aij, sumAvw, summAvw)

        Dim iPartitionCount As Integer

        ' With no positive link weight, modularity would divide by zero, so the search is skipped.
        ' Every partition then stays 0 and iPartitionCount stays 0; the isolated-node step later
        ' puts all nodes into group 1.
        If summAvw > 0 Then
            Dim iTestNode As Integer
            Dim iOtherNode As Integer
            Dim iBestNewNode As Integer
            Dim iOldPartition As Integer

            For iNode = 1 To Me.igNodeCount
                iPartition(iNode) = iNode
            Next

            iPartitionCount = Me.igNodeCount

            Do
                bChanges = False

                For iTestNode = 1 To Me.igNodeCount
                    iBestNewNode = 0
                    ' Modularity of a weighted undirected graph cannot fall below -1/2, so -10 is
                    ' lower than any real candidate.
                    iBestNewModularity = -10
                    iOldPartition = iPartition(iTestNode)
                    iCurrentModularity = f_ModularityOfPartition(iPartition, Me.igNodeCount, Aij, sumAvw, summAvw)
                    For iOtherNode = 1 To Me.igNodeCount
                        ' A trial move goes into each other node's group, and a group is tried
                        ' again for each of its members; results are the same, so only the first
                        ' best is kept.
                        If iOtherNode <> iTestNode AndAlso iPartition(iOtherNode) <> iPartition(iTestNode) Then

                            ' The node is moved in place for the trial; the code after the loop
                            ' either keeps the best move or restores iOldPartition.
                            iPartition(iTestNode) = iPartition(iOtherNode)

                            iNewModularity = f_ModularityOfPartition(iPartition, Me.igNodeCount, Aij, sumAvw, summAvw)

                            If iNewModularity > iBestNewModularity Then
                                iBestNewModularity = iNewModularity
                                iBestNewNode = iOtherNode
                            End If

                        End If
                    Next

                    ' A move is kept only if it strictly raises modularity, so every accepted move
                    ' is an improvement and the passes end when no move helps. If no candidate
                    ' existed, iBestNewNode stays 0 and the -10 score leaves the node where it
                    ' was.
                    If iBestNewModularity > iCurrentModularity Then
                        iPartition(iTestNode) = iPartition(iBestNewNode)
                        bChanges = True
                    Else : iPartition(iTestNode) = iOldPartition
                    End If
                Next

            Loop Until bChanges = False
        End If

        f_ModularityOfPartition(iPartition, Me.igNodeCount, Aij, sumAvw, summAvw)

        ' Note that it is possible that singletons exist. Lump these all together in a single partition
        PutIsolatedNodesInSamePartition(iPartition, iPartitionCount, sumAvw, Me.igNodeCount)

        ' Then renumber the partition using the smallest index for each new partition
        RenumberPartitionToBeConsecutive(iPartition, Me.igNodeCount, iPartitionCount)

        ' Colour numbers are the consecutive group numbers from 1 to iPartitionCount.
        ColourNodes(iPartition, iPartitionCount)

    End Sub

    ''' <summary>
    ''' Opens one new group number, count + 1, and moves every node with zero total link weight into
    ''' it. The count is raised even when no node is isolated; renumbering afterwards removes the
    ''' unused number.
    ''' </summary>
    Sub PutIsolatedNodesInSamePartition(ByRef iPartition() As Integer, ByRef iPartitionCount As Integer, ByRef k() As Single, ByVal iNodeCount As Integer)
        Dim iNode As Integer

        iPartitionCount = iPartitionCount + 1

        For iNode = 1 To iNodeCount

            If k(iNode) = 0 Then iPartition(iNode) = iPartitionCount

        Next

    End Sub

    ''' <summary>
    ''' Relabels groups 1, 2, 3 and so on in the order their first member appears. For example,
    ''' [7,3,7,9] becomes [1,2,1,3] with a count of 3. iGroupID(g) keeps the old label given new
    ''' number g. The new count cannot exceed the old one, so the array is large enough.
    ''' </summary>
    Sub RenumberPartitionToBeConsecutive(ByRef iPartition() As Integer, ByVal iNodeCount As Integer, ByRef iPartitionCount As Integer)
        ' Create an array of class groupings to store the highest index of a node not yet assigned
        Dim iGroupID() As Integer
        ReDim iGroupID(iPartitionCount)

        Dim iCurrentNode As Integer
        Dim iTestGroup As Integer

        ' Cycle through nodes and build a list of indices for the partitions
        ' inserting each new partition number at the same index as the first node in that class

        iPartitionCount = 0

        ' Each node's old label is compared before it is overwritten; nodes already done hold new
        ' numbers but are not read again.
        For iCurrentNode = 1 To iNodeCount
            ' For each node check if it is in the list of classes
            For iTestGroup = 1 To iPartitionCount
                If iPartition(iCurrentNode) = iGroupID(iTestGroup) Then
                    iPartition(iCurrentNode) = iTestGroup
                    Exit For
                End If
            Next

            ' If so update that index
            If iTestGroup > iPartitionCount Then
                ' Otherwise add it to this index
                iPartitionCount = iPartitionCount + 1
                ' When the search ends without Exit For, the counter is iPartitionCount + 1, so
                ' this old label has not been seen before and gets the next new number.
                iGroupID(iPartitionCount) = iPartition(iCurrentNode)

                iPartition(iCurrentNode) = iPartitionCount
            End If
        Next

    End Sub

    ''' <summary>
    ''' Builds the symmetric weight matrix from the arrow lists and scores the partition with it. A
    ''' network with no positive weights returns 0 instead of dividing by zero.
    ''' </summary>
    Private Function f_ModularityOfPartition(ByRef iPartition() As Integer, ByVal iNodeCount As Integer, ByRef iArrowSource() As Integer, ByRef iArrowTarget() As Integer, ByRef fArrowWidth() As Single, ByVal iArrowCount As Integer) As Single
        Dim A(iNodeCount, iNodeCount) As Single

        Dim sumAvw() As Single
        ReDim sumAvw(iNodeCount)

        Dim summAvw As Single

        CalculateModularityMatrixAndVector(iNodeCount, iArrowSource, iArrowTarget, fArrowWidth, iArrowCount, A, sumAvw, summAvw)

        If summAvw = 0 Then Return 0

        Return f_ModularityOfPartition(iPartition, iNodeCount, A, sumAvw, summAvw)

    End Function

    ''' <summary>
    ''' Computes Q = (1/2m) times the sum over same-group pairs of A(i,j) - k(i)k(j)/2m, including i
    ''' = j. For example, with two nodes joined by weight 1 (k = 1, m = 1), one group gives 0 and
    ''' two separate groups give -0.5. m must be non-zero.
    ''' </summary>
    Private Function f_ModularityOfPartition(ByRef iPartition() As Integer, ByVal iNodeCount As Integer, ByRef A(,) As Single, ByRef k() As Single, ByRef m As Single) As Single
        Dim Q As Single
        Dim iNode As Integer
        Dim iOtherNode As Integer

        For iNode = 1 To iNodeCount
            For iOtherNode = 1 To iNodeCount
                ' Only pairs in the same group add to the sum; pairs in different groups
                ' contribute nothing.
                If iPartition(iNode) = iPartition(iOtherNode) Then Q += (A(iNode, iOtherNode) - ((k(iNode) * k(iOtherNode)) / (2 * m)))
            Next
        Next

        Return (Q / (2 * m))

    End Function

    ''' <summary>
    ''' Adds into A, k and m rather than resetting them, so callers must pass a new zero matrix,
    ''' zeroed k and m = 0. Each arrow sets both A(s,t) and A(t,s) to the larger of the current
    ''' value and its width. For example, 1→2 of width 3 and 2→1 of width 1 give A12 = A21 = 3, k1 =
    ''' k2 = 3 and m = 3.
    ''' </summary>
    Private Sub CalculateModularityMatrixAndVector(ByVal iNodeCount As Integer, ByRef iArrowSource() As Integer, ByRef iArrowTarget() As Integer, ByRef fArrowWidth() As Single, ByVal iArrowCount As Integer, ByRef A(,) As Single, ByRef k() As Single, ByRef m As Single)
        Dim iArrow As Integer
        Dim iNode As Integer
        Dim iOtherNode As Integer

        ' Make all positive-link-intensity arrows double ended links
        For iArrow = 1 To iArrowCount
            ' Because only larger values are written into a zeroed matrix, widths of zero or less
            ' leave the cell at 0.
            If A(iArrowSource(iArrow), iArrowTarget(iArrow)) < fArrowWidth(iArrow) Then A(iArrowSource(iArrow), iArrowTarget(iArrow)) = fArrowWidth(iArrow)
            If A(iArrowTarget(iArrow), iArrowSource(iArrow)) < fArrowWidth(iArrow) Then A(iArrowTarget(iArrow), iArrowSource(iArrow)) = fArrowWidth(iArrow)
        Next

        ' k(i) is the row sum of positive weights, which is node i's weighted degree in the
        ' symmetric graph.
        For iNode = 1 To iNodeCount
            For iOtherNode = 1 To iNodeCount
                If A(iNode, iOtherNode) > 0 Then
                    m = m + A(iNode, iOtherNode)
                    k(iNode) += A(iNode, iOtherNode)
                End If
            Next
        Next

        m = m / 2 ' Sufficient to count links only in one direction, as A is symmetric

    End Sub

End Class
