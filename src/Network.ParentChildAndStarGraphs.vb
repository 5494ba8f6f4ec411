' Classifies nodes as parents or children, selects nodes and arrows, moves nodes along arrows and
' fans children around their parent, all on the form's shared node and arrow arrays
' (igNodeX/igNodeY, igArrowSource/igArrowTarget, fgNodeSize, bgNodeSelected and others). A node
' counts as a parent when arrows join it to two or more distinct other nodes.
' SelectAllParentNodesAndRandomNodeFromNodePairs computes this, and the child-selection and
' arrangement routines reuse it. Arrangement runs in a fixed order: find parents, let
' IdentifyParentAndConnectedNodes build one contiguous neighbour run per parent, then let
' ArrangeChildNodesEquallyAroundParentNode rotate each parent's children to evenly spaced angles.
' Menu handlers mostly call one helper on bgNodeSelected and then Invalidate the form; the others
' rescale sizes, rename nodes, colour nodes by URL part or load a fixed six-node test graph.
Imports System.IO.StringReader
Imports System.IO.StreamReader

Partial Public Class Network
    Inherits System.Windows.Forms.Form
#Region " Windows Form Designer generated code "

#End Region

#Region "Variables"

#End Region

#Region "User defined nodes and arrows"
    ''' <summary>
    ''' Marks in bSelectNode every node joined by arrows to at least two distinct other nodes. One
    ''' slot per node remembers the first neighbour seen; a later arrow to a different neighbour
    ''' marks the node, while repeats of the same pair, in either direction, change nothing. Arrays
    ''' are 1-based, so bSelectNode must hold index iNodeCount and every arrow endpoint. Example:
    ''' arrows 1→2, 1→3 and 2→1 mark only node 1, since node 2's only neighbour is node 1.
    ''' </summary>
    Private Sub SelectAllParentNodesAndRandomNodeFromNodePairs(ByRef bSelectNode() As Boolean, ByVal iNodeCount As Integer, Optional ByVal bSelectRandomNodesFromNodePairs As Boolean = True)
        ' Select all parent nodes
        Dim i As Integer, y As Integer
        ' Holds the first neighbour found for each node; 0 means none yet, which relies on node
        ' numbers starting at 1.
        Dim iOtherNodeAttachedToThisNode(iNodeCount + 1) As Integer
        ' Clears earlier marks so the result reflects only the current arrows.
        For y = 1 To iNodeCount
            bSelectNode(y) = False
        Next y
        For i = 1 To igArrowCount
            If iOtherNodeAttachedToThisNode(igArrowSource(i)) = 0 Then
                iOtherNodeAttachedToThisNode(igArrowSource(i)) = igArrowTarget(i)
            ElseIf iOtherNodeAttachedToThisNode(igArrowSource(i)) = igArrowTarget(i) Then
                ' Already seen this node pair, do not increment node count
            Else
                ' A second, different neighbour makes the source a parent; the slot keeps the
                ' first neighbour, so any further neighbours just mark it again.
                bSelectNode(igArrowSource(i)) = True
            End If
            ' Other direction
            If iOtherNodeAttachedToThisNode(igArrowTarget(i)) = 0 Then
                ' The same bookkeeping runs for the target end, so arrow direction does not affect
                ' which nodes become parents.
                iOtherNodeAttachedToThisNode(igArrowTarget(i)) = igArrowSource(i)
            ElseIf iOtherNodeAttachedToThisNode(igArrowTarget(i)) = igArrowSource(i) Then
                ' Already seen this node pair, do not increment node count
            Else
                bSelectNode(igArrowTarget(i)) = True
            End If
        Next i
        ' Select one random node from every pair of nodes (if neither node is selected already)
        If bSelectRandomNodesFromNodePairs Then
            ' At this point a node that is unmarked but has a nonzero slot has exactly one
            ' neighbour. If that neighbour is also unmarked, the two form an isolated pair, and
            ' the ascending loop picks the lower-numbered node of the pair.
            For y = 1 To iNodeCount
                If Not bSelectNode(y) Then
                    If iOtherNodeAttachedToThisNode(y) > 0 Then
                        If Not bSelectNode(iOtherNodeAttachedToThisNode(y)) Then
                            bSelectNode(y) = True
                            ' Zeroing the partner's slot stops the loop from also picking the
                            ' partner when it reaches it, so each pair yields one node.
                            iOtherNodeAttachedToThisNode(iOtherNodeAttachedToThisNode(y)) = 0
                        End If
                    End If
                End If
            Next y
        End If
    End Sub
    ''' <summary>
    ''' For each arrow with a selected endpoint, the selected endpoint is moved (it is passed as
    ''' iNodeToMove) and the other end stays put. When both ends are selected, the source moves.
    ''' fMultiplier and bMultiplierIsLength are passed through unchanged.
    ''' </summary>
    Private Sub StretchAllArrowsAttachedToAnySelectedNode(ByRef bSelectNodeToMove() As Boolean, ByVal iNodeCount As Integer, ByVal fMultiplier As Single, ByVal bMultiplierIsLength As Boolean)
        Dim i As Integer
        For i = 1 To igArrowCount
            If bSelectNodeToMove(igArrowSource(i)) Then
                MoveNodesCloserTogetherIfPossible(igArrowTarget(i), igArrowSource(i), fMultiplier, bMultiplierIsLength)
            ElseIf bSelectNodeToMove(igArrowTarget(i)) Then
                MoveNodesCloserTogetherIfPossible(igArrowSource(i), igArrowTarget(i), fMultiplier, bMultiplierIsLength)
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Writes every entry from 1 to iArrowCount, so arrows with neither end selected are cleared
    ''' rather than left as they were.
    ''' </summary>
    Private Sub SelectAllArrowsAttachedToAnySelectedNode(ByRef bSelectNode() As Boolean, ByVal iNodeCount As Integer, ByRef bSelectArrow() As Boolean, ByVal iArrowCount As Integer)
        Dim i As Integer
        For i = 1 To iArrowCount
            If bSelectNode(igArrowSource(i)) OrElse bSelectNode(igArrowTarget(i)) Then
                bSelectArrow(i) = True
            Else
                bSelectArrow(i) = False
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Selects arrows whose two ends differ in selection, an exclusive or of the endpoint flags.
    ''' This picks arrows crossing the boundary of the selected set, and clears those wholly inside
    ''' or outside it.
    ''' </summary>
    Private Sub SelectAllArrowsAttachedToExactlyOneSelectedNode(ByRef bSelectNode() As Boolean, ByVal iNodeCount As Integer, ByRef bSelectArrow() As Boolean, ByVal iArrowCount As Integer)
        Dim i As Integer
        For i = 1 To iArrowCount
            If (bSelectNode(igArrowSource(i)) And Not bSelectNode(igArrowTarget(i))) OrElse (bSelectNode(igArrowTarget(i)) And Not bSelectNode(igArrowSource(i))) Then
                bSelectArrow(i) = True
            Else
                bSelectArrow(i) = False
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Moves the target of each selected arrow while the source stays. Arrows sharing a node move
    ''' it in arrow order, so later moves start from the positions earlier ones left.
    ''' </summary>
    Private Sub StretchSelectedArrows(ByRef bSelectArrow() As Boolean, ByVal iArrowCount As Integer, ByVal fMultiplier As Single, ByVal bMultiplierIsLength As Boolean)
        Dim i As Integer
        For i = 1 To iArrowCount
            If bSelectArrow(i) Then
                MoveNodesCloserTogetherIfPossible(igArrowSource(i), igArrowTarget(i), fMultiplier, bMultiplierIsLength)
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Uses the same distance rule as MoveNodesCloserTogetherIfPossible but chooses which node
    ''' moves. The node with the smaller f_NodeRadiusDrawn, held in iNodeToStay, is the one whose
    ''' coordinates change, sliding toward the other node; on equal radii iNode2 moves. The same
    ''' node twice, or coincident centres, give no move.
    ''' </summary>
    Private Sub MoveSmallerNodeCloserToLargerNodeIfPossibleMove(ByVal iNode1 As Integer, ByVal iNode2 As Integer, ByVal fMultiplier As Single, ByVal bMultiplierIsLength As Boolean)
        ' Uses f_NodeRadiusDrawn to move the closest edges of the two nodes together
        If iNode1 = iNode2 Then Exit Sub
        Dim fLength As Single, fNewLength As Single, fNodeRadiusSum As Single, iNodeToStay As Integer, iNodeToMove As Integer

        ' This is the centre-to-centre distance. Coordinates are integers, so fLength is 0 only
        ' when the centres coincide, and that case exits before the division below.
        fLength = CType(Math.Sqrt((igNodeX(iNode1) - igNodeX(iNode2)) ^ 2 + (igNodeY(iNode1) - igNodeY(iNode2)) ^ 2), Single)
        If fLength = 0 Then Exit Sub
        fNewLength = fLength * fMultiplier
        fNodeRadiusSum = (f_NodeRadiusDrawn(iNode1) + f_NodeRadiusDrawn(iNode2))
        If fNewLength < fNodeRadiusSum Then fNewLength = fNodeRadiusSum
        If bMultiplierIsLength Then fNewLength = fNodeRadiusSum + fMultiplier
        If fLength = fNewLength Then Exit Sub
        ' Identify smaller node (line will be moved towards its centre not to its edge)
        If f_NodeRadiusDrawn(iNode1) < f_NodeRadiusDrawn(iNode2) Then
            iNodeToStay = iNode1
            iNodeToMove = iNode2
        Else
            iNodeToStay = iNode2
            iNodeToMove = iNode1
        End If
        ' Shifts the node by the fraction (fLength − fNewLength) / fLength of the gap; when
        ' fNewLength exceeds fLength the fraction is negative and the node is pushed away instead.
        igNodeX(iNodeToStay) = CType(igNodeX(iNodeToStay) + (igNodeX(iNodeToMove) - igNodeX(iNodeToStay)) * (fLength - fNewLength) / fLength, Integer)
        igNodeY(iNodeToStay) = CType(igNodeY(iNodeToStay) + (igNodeY(iNodeToMove) - igNodeY(iNodeToStay)) * (fLength - fNewLength) / fLength, Integer)
    End Sub

    ''' <summary>
    ''' Sets a new centre distance and moves only iNodeToMove along the line between the centres.
    ''' The new distance is fLength × fMultiplier, raised to the sum of the drawn radii so the
    ''' circles at most touch. With bMultiplierIsLength it is instead that radius sum plus
    ''' fMultiplier, so fMultiplier becomes the edge-to-edge gap. Example: distance 100, radii 10
    ''' and 10, multiplier 0.5 gives 50 and the node moves halfway; 0.1 gives 10, raised to 20, so
    ''' it moves 80% of the way; 2 gives 200 and it moves 100 further away.
    ''' </summary>
    Private Sub MoveNodesCloserTogetherIfPossible(ByVal iNodeToStay As Integer, ByVal iNodeToMove As Integer, ByVal fMultiplier As Single, ByVal bMultiplierIsLength As Boolean)
        ' Uses f_NodeRadiusDrawn to move the closest edges of the two nodes together
        If iNodeToStay = iNodeToMove Then Exit Sub
        Dim fLength As Single, fNewLength As Single, fNodeRadiusSum As Single

        fLength = CType(Math.Sqrt((igNodeX(iNodeToStay) - igNodeX(iNodeToMove)) ^ 2 + (igNodeY(iNodeToStay) - igNodeY(iNodeToMove)) ^ 2), Single)
        If fLength = 0 Then Exit Sub
        fNewLength = fLength * fMultiplier
        fNodeRadiusSum = (f_NodeRadiusDrawn(iNodeToStay) + f_NodeRadiusDrawn(iNodeToMove))
        If fNewLength < fNodeRadiusSum Then fNewLength = fNodeRadiusSum
        ' Coming after the clamp, this replaces it: length mode always yields the radius sum plus
        ' fMultiplier.
        If bMultiplierIsLength Then fNewLength = fNodeRadiusSum + fMultiplier
        ' Only an exact match skips the move; otherwise the Integer conversion below rounds the
        ' new position to whole units, so a very small move can round to no change.
        If fLength = fNewLength Then Exit Sub
        igNodeX(iNodeToMove) = CType(igNodeX(iNodeToMove) + (igNodeX(iNodeToStay) - igNodeX(iNodeToMove)) * (fLength - fNewLength) / fLength, Integer)
        igNodeY(iNodeToMove) = CType(igNodeY(iNodeToMove) + (igNodeY(iNodeToStay) - igNodeY(iNodeToMove)) * (fLength - fNewLength) / fLength, Integer)
    End Sub
    ''' <summary>
    ''' Asks which URL part to group by: 1 is the full host, 2 the site, 3 the second-level suffix,
    ''' 4 the top-level domain. It reduces each node's URL to that part and maps the part to a
    ''' position in a trie built up across the loop in sTrieArray, iTrieFirstChild and
    ''' iTrieNextSibling. Those positions and iTrieNodeCount then go to ColourNodes.
    ''' </summary>
    Private Sub mnuColourURLsByNameSiteOrTLD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuColourURLsByNameSiteOrTLD.Click
        Dim iTrieNodeCount As Integer = 0
        Dim nodetocolour(), ilevel As Integer
        Dim sTrieArray() As String
        Dim iTrieFirstChild() As Integer
        Dim iTrieNextSibling() As Integer
        Dim ioption As Integer
        Try
            ' A reply that cannot be converted to an Integer throws, and the handler exits without
            ' changing anything.
            ioption = CType(InputBox("What do you want to colour by? TLD=4 (e.g., .uk), STLD=3 (e.g., .ac.uk), Site=2 (e.g., daltevik.ac.uk), Domain=1 (e.g., www.daltevik.ac.uk), cancel=0, ", "Automatic node colouring", "0"), Integer)
        Catch ex As Exception
            Exit Sub
        End Try
        ' Zero or a negative number means cancel. Values above 4 match no Case below, so every
        ' entry of nodetocolour stays 0 when ColourNodes runs.
        If ioption <= 0 Then Exit Sub
        ' These are fresh 1-based arrays sized by node count on every click, so the trie starts
        ' empty each time.
        ReDim nodetocolour(igNodeCount), sTrieArray(igNodeCount), iTrieFirstChild(igNodeCount), iTrieNextSibling(igNodeCount)
        If bgUseTitle Then
            ilevel = igNodeCount + 2
        Else
            ilevel = igNodeCount + 1 ' add an extra level for nodes where ioption lower than 4
        End If
        For i As Integer = 1 To igNodeCount
            Dim sNodeURLOnly As String = s_NodeURLOnly(i)
            ' Nodes whose URL comes back empty keep position 0 in nodetocolour.
            If sNodeURLOnly <> "" Then
                Select Case ioption
                    Case 1
                        nodetocolour(i) = Trie.i_GetTriePositionForString(s_DomainNameOfURL(sNodeURLOnly, False, False), sTrieArray, iTrieFirstChild, iTrieNextSibling, iTrieNodeCount, False) ' e.g., www.daltevik.ac.uk for www.daltevik.ac.uk/about
                    Case 2
                        nodetocolour(i) = Trie.i_GetTriePositionForString(s_SiteofURL(sNodeURLOnly), sTrieArray, iTrieFirstChild, iTrieNextSibling, iTrieNodeCount, False) ' e.g., daltevik.ac.uk for www.daltevik.ac.uk/about
                    Case 3
                        nodetocolour(i) = Trie.i_GetTriePositionForString(s_STLDofURL(sNodeURLOnly), sTrieArray, iTrieFirstChild, iTrieNextSibling, iTrieNodeCount, False) ' e.g., ac.uk for www.daltevik.ac.uk/about
                    Case 4
                        nodetocolour(i) = Trie.i_GetTriePositionForString(s_TLDofURL(sNodeURLOnly), sTrieArray, iTrieFirstChild, iTrieNextSibling, iTrieNodeCount, False) ' e.g., uk for www.daltevik.ac.uk/about
                End Select
            End If
        Next i
        ColourNodes(nodetocolour, iTrieNodeCount)
        ' Only the TLD option offers a key. Before AddKey(True) runs, igInformationalNodes is set
        ' to 1 when a title is in use and 0 otherwise. Answering No or Cancel skips AddKey
        ' entirely.
        If ioption = 4 Then
            If MsgBox("Do you want to add a TLD key? This will override any existing key.", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
                If bgUseTitle Then
                    igInformationalNodes = 1
                Else
                    igInformationalNodes = 0
                End If
                AddKey(True)
            End If
        End If
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' Multiplies every fgNodeSize entry by the typed factor. A non-number shows a message, and 0,
    ''' a negative or exactly 1 returns without changes. Example: factor 0.1 turns size 55 into 5.5.
    ''' </summary>
    Private Sub mnuMultiplyNodeWidths_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMultiplyNodeWidths.Click
        Dim fMultiplier As Single
        Try
            fMultiplier = CType(InputBox("Enter node size multiplier (<1 to reduce size, 1 for no change)", , "0.1"), Single)
        Catch ex As Exception
            MsgBox("Sorry, a number is needed.")
            Exit Sub
        End Try
        Dim i As Integer

        If fMultiplier <= 0 OrElse fMultiplier = 1 Then Exit Sub

        For i = 1 To igNodeCount
            fgNodeSize(i) *= fMultiplier
        Next i
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' Follows the same pattern for fgArrowWidth, scaling each of the igArrowCount widths; for
    ''' example, width 7 with factor 0.5 becomes 3.5.
    ''' </summary>
    Private Sub mnuMultiplyArrowWidths_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMultiplyArrowWidths.Click
        Dim fMultiplier As Single, i As Integer

        Try
            fMultiplier = CType(InputBox("Enter arrow width multiplier (<1 to reduce width, 1 for no change)", , "0.1"), Single)
        Catch ex As Exception
            MsgBox("Sorry, a number is needed.")
            Exit Sub
        End Try


        If fMultiplier <= 0 OrElse fMultiplier = 1 Then Exit Sub


        For i = 1 To igArrowCount
            fgArrowWidth(i) *= fMultiplier
        Next i

        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Only flips the menu tick; no layout runs in this handler.
    ''' </summary>
    Private Sub mnuFruchtermanReingoldLayoutMoveParentsOnly_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFruchtermanReingoldLayoutMoveParentsOnly.Click
        mnuFruchtermanReingoldLayoutMoveParentsOnly.Checked = Not mnuFruchtermanReingoldLayoutMoveParentsOnly.Checked
    End Sub
    Private Sub mnuSelectNoNodes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectNoNodes.Click
        UnselectAllNodes()
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' The pair step is on here, so each isolated pair also contributes its lower-numbered node.
    ''' </summary>
    Private Sub mnuSelectAllParentNodesAndRandomNodeFromNodePairs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectAllParentNodesAndRandomNodeFromNodePairs.Click
        ' Select all parent nodes
        SelectAllParentNodesAndRandomNodeFromNodePairs(bgNodeSelected, igNodeCount, True)
        Me.Invalidate()
    End Sub
    Private Sub mnuSelectUnselectedNodes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectUnselectedNodes.Click
        SelectUnselectedNodes()
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' Inverts the flag of every node from 1 to igNodeCount, so selected nodes become unselected
    ''' and the rest become selected.
    ''' </summary>
    Private Sub SelectUnselectedNodes()
        Dim i As Integer
        For i = 1 To igNodeCount
            bgNodeSelected(i) = Not bgNodeSelected(i)
        Next i
    End Sub
    ''' <summary>
    ''' Runs three steps over the whole graph. It finds parent flags without the pair step, so
    ''' isolated pairs have no parent; then builds grouped neighbour runs; then arranges once per
    ''' parent. The list arrays get 2 × igArrowCount + 2 slots because each arrow can add an entry
    ''' for each of its two ends.
    ''' </summary>
    Private Sub ArrangeChildNodesEquallyAroundParentNodes(ByVal bVerbose As Boolean)
        Dim bParent(igNodeCount + 1) As Boolean
        Dim bConnectedNodeListMemberIsChild(2 * igArrowCount + 2) As Boolean
        Dim iParentCount As Integer
        Dim iParent As Integer
        Dim nParent As Integer

        ' 1. Identify all parent nodes
        SelectAllParentNodesAndRandomNodeFromNodePairs(bParent, igNodeCount, False)
        ' 2. Identify all parents and a list of other nodes attached to the parent
        Dim iConnectedNodeList(2 * igArrowCount + 2) As Integer
        Dim iConnectedNodeListStart(2 * igArrowCount + 2) As Integer
        Dim iConnectedNodeListEnd(2 * igArrowCount + 2) As Integer
        Dim iConnectedNodeListParent(2 * igArrowCount + 2) As Integer
        ' 3. For each parent/connected node list:
        IdentifyParentAndConnectedNodes(bParent, iConnectedNodeList, iConnectedNodeListStart, iConnectedNodeListEnd, iConnectedNodeListParent, bConnectedNodeListMemberIsChild, iParentCount)

        For iParent = 1 To iParentCount
            ' Verbose, unselect all nodes; select all children and parents only; display; ask to continue (Y/N)
            If bVerbose Then
                ' Verbose mode selects the parent's neighbour run (the parent itself is not
                ' selected) and requests a repaint before the message box. Answering No turns
                ' verbose off for all remaining parents.
                UnselectAllNodes()
                For nParent = iConnectedNodeListStart(iParent) To iConnectedNodeListEnd(iParent)
                    bgNodeSelected(iConnectedNodeList(nParent)) = True
                Next nParent
                Me.Invalidate()

                If MsgBox("Parent/random node from pair """ & sgNodeName(iConnectedNodeListParent(iParent)) & """, Children/connected: " & CStr(iConnectedNodeListEnd(iParent) - iConnectedNodeListStart(iParent) + 1) & vbCrLf & "Show this message again?", MsgBoxStyle.YesNo, "Arranging Child Nodes Equally Around Parent Nodes") = MsgBoxResult.No Then bVerbose = False
            End If
            ' Repeat for every parent-other_nodes pair
            ArrangeChildNodesEquallyAroundParentNode(iConnectedNodeListParent(iParent), iConnectedNodeList, iConnectedNodeListStart(iParent), iConnectedNodeListEnd(iParent), bConnectedNodeListMemberIsChild)
        Next iParent
    End Sub
    ''' <summary>
    ''' Builds, for every parent, a contiguous run of its distinct neighbours in iConnectedNodeList.
    ''' iConnectedNodeListStart/End give the run for parent k (1 to iParentCount),
    ''' iConnectedNodeListParent gives its node, and bConnectedNodeListMemberIsChild flags
    ''' neighbours that are not parents. Example: arrows 1→2, 1→3, 2→1 and 1→4, with only node 1 a
    ''' parent, add (1,2), (1,3), (1,2) and (1,4). Once sorting puts the two (1,2) entries side by
    ''' side, one is dropped and parent 1 gets a run of three.
    ''' </summary>
    Private Sub IdentifyParentAndConnectedNodes(ByRef bParentNode() As Boolean, ByRef iConnectedNodeList() As Integer, ByRef iConnectedNodeListStart() As Integer, ByRef iConnectedNodeListEnd() As Integer, ByRef iConnectedNodeListParent() As Integer, ByRef bConnectedNodeListMemberIsChild() As Boolean, ByRef iParentCount As Integer)
        Dim iParent(2 * igArrowCount + 2) As Integer
        Dim iRelativeArrow As Integer, iOtherNode As Integer
        Dim iListCount As Integer
        Dim iListCount2 As Integer
        For iRelativeArrow = 1 To igArrowCount
            ' An arrow adds one entry for each parent end, so an arrow between two parents appears
            ' in both parents' runs.
            If bParentNode(igArrowSource(iRelativeArrow)) Then ' A node is a parent
                iOtherNode = igArrowTarget(iRelativeArrow)
                If iOtherNode > 0 Then
                    iListCount += 1
                    iConnectedNodeList(iListCount) = iOtherNode
                    iOtherNode = 0
                    iParent(iListCount) = igArrowSource(iRelativeArrow)
                End If
            End If
            If bParentNode(igArrowTarget(iRelativeArrow)) Then ' A node is a parent
                iOtherNode = igArrowSource(iRelativeArrow)
                If iOtherNode > 0 Then
                    iListCount += 1
                    iConnectedNodeList(iListCount) = iOtherNode
                    iOtherNode = 0
                    iParent(iListCount) = igArrowTarget(iRelativeArrow)
                End If
            End If
        Next iRelativeArrow
        ' Everything after this relies on equal iParent values being adjacent, and on each
        ' neighbour staying paired with its parent.
        Sort.QuickSortNumbersWithNumbers(iParent, iConnectedNodeList, 1, iListCount)
        For iListCount2 = 2 To iListCount
            If iConnectedNodeList(iListCount2 - 1) = iConnectedNodeList(iListCount2) AndAlso iParent(iListCount2 - 1) = iParent(iListCount2) Then
                ' Marks the earlier copy of a repeated parent/neighbour pair with igNodeCount + 2,
                ' a value above every node number. The second sort then moves it past all real
                ' entries, and the loop below stops at the first such mark. Only neighbouring
                ' entries are compared.
                iParent(iListCount2 - 1) = igNodeCount + 2
            End If
        Next iListCount2
        Sort.QuickSortNumbersWithNumbers(iParent, iConnectedNodeList, 1, iListCount)
        iParentCount = 0
        For iListCount2 = 1 To iListCount
            If iParent(iListCount2) = igNodeCount + 2 Then Exit For
            ' These flags are filled after the final sort so their indexes match the sorted list.
            bConnectedNodeListMemberIsChild(iListCount2) = Not bParentNode(iConnectedNodeList(iListCount2))
            ' At index 1 the comparison reads iParent(0), which is never filled and stays 0, so
            ' the first entry always opens group 1. The End written for group 0 at that point is
            ' not read by ArrangeChildNodesEquallyAroundParentNodes, which starts at 1.
            If iParent(iListCount2) <> iParent(iListCount2 - 1) Then
                iConnectedNodeListEnd(iParentCount) = iListCount2 - 1
                iParentCount += 1
                iConnectedNodeListStart(iParentCount) = iListCount2
                iConnectedNodeListParent(iParentCount) = iParent(iListCount2)
            End If
        Next iListCount2
        ' After Exit For, iListCount2 points at the first marked duplicate; after a full loop it
        ' is iListCount + 1. Subtracting 1 therefore gives the last real entry in both cases. With
        ' no entries, iParentCount stays 0.
        iListCount = iListCount2 - 1
        iConnectedNodeListEnd(iParentCount) = iListCount
    End Sub
    ''' <summary>
    ''' Spreads a parent's child neighbours around it in equal angular steps of 2π divided by the
    ''' run length (children plus parent neighbours), keeping each child at its present distance.
    ''' Neighbours that are parents are not moved; their angles are recorded, and any candidate
    ''' angle within one step of them is skipped. Example: four children and no parent neighbours
    ''' give steps of π/2, placing the children at 0, π/2, π and 3π/2, that is above, right of,
    ''' below and left of the parent.
    ''' </summary>
    Private Sub ArrangeChildNodesEquallyAroundParentNode(ByVal iParentNode As Integer, ByRef iConnectedNodeList() As Integer, ByVal iConnectedNodeListStart As Integer, ByVal iConnectedNodeListEnd As Integer, ByRef bConnectedNodeListIsChild() As Boolean)
        Dim iArcIsOccupied(igNodeCount + 1) As Integer
        Dim iArrowCount As Integer = iConnectedNodeListEnd - iConnectedNodeListStart + 1
        Dim iOccupiedNodeCount As Integer
        Dim iNodeCount As Integer
        Dim iListCount As Integer
        Dim iListCount2 As Integer
        Dim bArcOK As Boolean
        Dim fNodeAngle(iArrowCount + 1) As Single
        Dim fCurrentAngle As Single
        Dim fArcWidthIncrement As Single

        ' Loop to obtain the angles of all occupied nodes
        For iListCount = iConnectedNodeListStart To iConnectedNodeListEnd
            If bConnectedNodeListIsChild(iListCount) Then
                ' This is a child node
                iNodeCount += 1
            Else
                iOccupiedNodeCount += 1
                fNodeAngle(iOccupiedNodeCount) = f_AngleOfNode2FromNode1(iParentNode, iConnectedNodeList(iListCount))
                ' The start angle is the first parent neighbour with a nonzero angle, later
                ' advanced one step so children fill the circle from just past it. With no such
                ' neighbour the start is 0, straight up.
                If fCurrentAngle = 0 Then fCurrentAngle = fNodeAngle(iOccupiedNodeCount)
            End If
        Next iListCount
        If iNodeCount = 0 Then Exit Sub ' No children to rearrange
        fArcWidthIncrement = CType(2 * Math.PI / iArrowCount, Single)
        If fCurrentAngle <> 0 Then fCurrentAngle += fArcWidthIncrement
        For iListCount = iConnectedNodeListStart To iConnectedNodeListEnd
            If bConnectedNodeListIsChild(iListCount) Then
                bArcOK = False
                ' Steps forward one increment at a time until the angle clears every recorded
                ' parent neighbour. The 3 × 2π bound ends the search after three turns, and the
                ' child is then placed at the current angle anyway.
                Do While Not bArcOK And fCurrentAngle < 3 * Math.PI * 2
                    bArcOK = True
                    For iListCount2 = 1 To iOccupiedNodeCount
                        If Math.Abs(fNodeAngle(iListCount2) - fCurrentAngle) < fArcWidthIncrement Then
                            fCurrentAngle += fArcWidthIncrement
                            bArcOK = False
                        End If
                    Next iListCount2
                Loop
                RotateNode2AroundNode1(iParentNode, iConnectedNodeList(iListCount), fCurrentAngle)
                ' Advancing after each placement keeps two children from landing on the same
                ' angle.
                fCurrentAngle += fArcWidthIncrement
            End If
        Next iListCount
    End Sub
    ''' <summary>
    ''' Keeps node 2's distance from node 1 and sets its direction to the given angle, measured
    ''' clockwise from straight up in screen coordinates where y grows downward. Example: distance
    ''' 100 and angle π/2 put node 2 at (x1 + 100, y1).
    ''' </summary>
    Private Sub RotateNode2AroundNode1(ByVal iNode1 As Integer, ByVal iNode2 As Integer, ByVal fNewAngleClockwise As String)
        Dim fLength As Single

        fLength = CType(Math.Sqrt((igNodeX(iNode2) - igNodeX(iNode1)) ^ 2 + (igNodeY(iNode2) - igNodeY(iNode1)) ^ 2), Single)
        ' New coordinates = old centre + (r sin theta, -r cos theta)
        igNodeX(iNode2) = CType(igNodeX(iNode1) + fLength * Math.Sin(fNewAngleClockwise), Integer)
        igNodeY(iNode2) = CType(igNodeY(iNode1) - fLength * Math.Cos(fNewAngleClockwise), Integer)
    End Sub
    ''' <summary>
    ''' Returns the direction from node 1 to node 2 in the convention RotateNode2AroundNode1 uses: 0
    ''' straight up, positive clockwise, range −π to π. Passing dx first and the negated screen dy
    ''' second to Atan2 gives this. Example: node 2 100 units to the right gives Atan2(100, 0) =
    ''' π/2; directly below gives Atan2(0, −100) = π. Coincident nodes return 0.
    ''' </summary>
    Private Function f_AngleOfNode2FromNode1(ByVal iNode1 As Integer, ByVal iNode2 As Integer) As Single
        If igNodeY(iNode1) = igNodeY(iNode2) AndAlso igNodeX(iNode1) = igNodeX(iNode2) Then
            Return 0
        Else
            Return CType(Math.Atan2(igNodeX(iNode2) - igNodeX(iNode1), -igNodeY(iNode2) + igNodeY(iNode1)), Single)
        End If
    End Function
    ''' <summary>
    ''' The verbose menu tick decides whether each parent's group is shown before it is arranged.
    ''' </summary>
    Private Sub mnuArrangeChildNodesEquallyAroundParentNodes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuArrangeChildNodesEquallyAroundParentNodes.Click
        ArrangeChildNodesEquallyAroundParentNodes(mnuFRVerbose.Checked)
        Me.Invalidate()
    End Sub
    Private Sub mnuStarGraph_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStarGraph.Click
        LoadStarGraph()
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' Replaces the current graph with a fixed star: node 1 at (50, 30) has an arrow to each of
    ''' nodes 2 to 6, so node 1 is the only parent and the other five are its children. It writes
    ''' only the listed fields for indexes 1 to 6 and 1 to 5 of the shared arrays, so those arrays
    ''' must already be that long. Each name holds a host and a label separated by a tab.
    ''' </summary>
    Private Sub LoadStarGraph()
        ' Star graph with 6 nodes
        igInformationalNodes = 0
        bgUseTitle = False
        sgGraphName = "Star test Network"
        igNodeCount = 6
        igNodeX(1) = 50 ' MELSAVAN
        igNodeY(1) = 30
        igNodeBorderWidth(1) = 1
        fgNodeSize(1) = 10
        cgNodeFill(1) = Color.Blue
        cgNodeBoundary(1) = Color.Black
        sgNodeName(1) = "cybermetrics.daltevik.ac.uk" & vbTab & "MELSAVAN"
        ' PelneRel
        igNodeX(2) = 250
        igNodeY(2) = 150
        igNodeBorderWidth(2) = 1
        fgNodeSize(2) = 55
        cgNodeFill(2) = Color.Red
        cgNodeBoundary(2) = Color.Black
        sgNodeName(2) = "lexiurl.daltevik.ac.uk" & vbTab & "PelneRel"
        ' Socscibot
        igNodeX(3) = 100
        igNodeY(3) = 370
        igNodeBorderWidth(3) = 1
        fgNodeSize(3) = 30
        cgNodeFill(3) = Color.DeepPink
        cgNodeBoundary(3) = Color.Black
        sgNodeName(3) = "socscibot.daltevik.ac.uk" & vbTab & "SocSciBot"
        ' Mozdeh
        igNodeX(4) = 140
        igNodeY(4) = 40
        igNodeBorderWidth(4) = 1
        fgNodeSize(4) = 10
        cgNodeFill(4) = Color.Blue
        cgNodeBoundary(4) = Color.Pink
        sgNodeName(4) = "mozdeh.daltevik.ac.uk" & vbTab & "Mozdeh"
        ' University of Eltador
        igNodeX(5) = 450
        igNodeY(5) = 150
        igNodeBorderWidth(5) = 1
        fgNodeSize(5) = 35
        cgNodeFill(5) = Color.Red
        cgNodeBoundary(5) = Color.Blue
        sgNodeName(5) = "www.daltevik.ac.uk" & vbTab & "University of Eltador"
        ' School of Technology
        igNodeX(6) = 500
        igNodeY(6) = 370
        igNodeBorderWidth(6) = 1
        fgNodeSize(6) = 20
        cgNodeFill(6) = Color.DeepPink
        cgNodeBoundary(6) = Color.White
        sgNodeName(6) = "www.scit.daltevik.ac.uk" & vbTab & "School of Technology"

        igArrowCount = 5
        ' MELSAVAN daltevik site
        igArrowSource(1) = 1
        igArrowTarget(1) = 2
        fgArrowWidth(1) = 3
        cgArrowColor(1) = Color.BlueViolet
        ' MELSAVAN university
        igArrowSource(2) = 1
        igArrowTarget(2) = 3
        fgArrowWidth(2) = 5
        cgArrowColor(2) = Color.RosyBrown
        ' MELSAVAN web
        igArrowSource(3) = 1
        igArrowTarget(3) = 4
        fgArrowWidth(3) = 7
        cgArrowColor(3) = Color.DarkOliveGreen
        ' MELSAVAN item
        igArrowSource(4) = 1
        igArrowTarget(4) = 5
        fgArrowWidth(4) = 2
        cgArrowColor(4) = Color.Black
        igArrowSource(5) = 1
        igArrowTarget(5) = 6
        fgArrowWidth(5) = 2
        cgArrowColor(5) = Color.DarkRed


    End Sub
    ''' <summary>
    ''' Uses the same six nodes as LoadStarGraph, but arrow 5 joins node 2 to node 6 instead of node
    ''' 1 to node 6. Node 1 (neighbours 2 to 5) and node 2 (neighbours 1 and 6) are then both
    ''' parents, so node 2 counts as an occupied angle when node 1's children are arranged.
    ''' </summary>
    Private Sub LoadStarGraphExtra()
        ' Star graph with 6 nodes
        igInformationalNodes = 0
        bgUseTitle = False
        sgGraphName = "Star+ test Network"
        igNodeCount = 6
        igNodeX(1) = 50 ' MELSAVAN
        igNodeY(1) = 30
        igNodeBorderWidth(1) = 1
        fgNodeSize(1) = 10
        cgNodeFill(1) = Color.Blue
        cgNodeBoundary(1) = Color.Black
        sgNodeName(1) = "cybermetrics.daltevik.ac.uk" & vbTab & "MELSAVAN"
        ' PelneRel
        igNodeX(2) = 250
        igNodeY(2) = 150
        igNodeBorderWidth(2) = 1
        fgNodeSize(2) = 55
        cgNodeFill(2) = Color.Red
        cgNodeBoundary(2) = Color.Black
        sgNodeName(2) = "lexiurl.daltevik.ac.uk" & vbTab & "PelneRel"
        ' Socscibot
        igNodeX(3) = 100
        igNodeY(3) = 370
        igNodeBorderWidth(3) = 1
        fgNodeSize(3) = 30
        cgNodeFill(3) = Color.DeepPink
        cgNodeBoundary(3) = Color.Black
        sgNodeName(3) = "socscibot.daltevik.ac.uk" & vbTab & "SocSciBot"
        ' Mozdeh
        igNodeX(4) = 140
        igNodeY(4) = 40
        igNodeBorderWidth(4) = 1
        fgNodeSize(4) = 10
        cgNodeFill(4) = Color.Blue
        cgNodeBoundary(4) = Color.Pink
        sgNodeName(4) = "mozdeh.daltevik.ac.uk" & vbTab & "Mozdeh"
        ' University of Eltador
        igNodeX(5) = 450
        igNodeY(5) = 150
        igNodeBorderWidth(5) = 1
        fgNodeSize(5) = 35
        cgNodeFill(5) = Color.Red
        cgNodeBoundary(5) = Color.Blue
        sgNodeName(5) = "www.daltevik.ac.uk" & vbTab & "University of Eltador"
        ' School of Technology
        igNodeX(6) = 500
        igNodeY(6) = 370
        igNodeBorderWidth(6) = 1
        fgNodeSize(6) = 20
        cgNodeFill(6) = Color.DeepPink
        cgNodeBoundary(6) = Color.White
        sgNodeName(6) = "www.scit.daltevik.ac.uk" & vbTab & "School of Technology"

        igArrowCount = 5
        ' MELSAVAN daltevik site
        igArrowSource(1) = 1
        igArrowTarget(1) = 2
        fgArrowWidth(1) = 3
        cgArrowColor(1) = Color.BlueViolet
        ' MELSAVAN university
        igArrowSource(2) = 1
        igArrowTarget(2) = 3
        fgArrowWidth(2) = 5
        cgArrowColor(2) = Color.RosyBrown
        ' MELSAVAN web
        igArrowSource(3) = 1
        igArrowTarget(3) = 4
        fgArrowWidth(3) = 7
        cgArrowColor(3) = Color.DarkOliveGreen
        ' MELSAVAN item
        igArrowSource(4) = 1
        igArrowTarget(4) = 5
        fgArrowWidth(4) = 2
        cgArrowColor(4) = Color.Black
        ' link from PelneRel to School of Technology
        igArrowSource(5) = 2
        igArrowTarget(5) = 6
        fgArrowWidth(5) = 2
        cgArrowColor(5) = Color.DarkRed
    End Sub

    Private Sub mnuFRVerbose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFRVerbose.Click
        mnuFRVerbose.Checked = Not mnuFRVerbose.Checked
    End Sub
    Private Sub mnuLoadStarGraphExtra_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLoadStarGraphExtra.Click
        LoadStarGraphExtra()
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' Clears the selection before SelectNodesWithExactlyOneNodeAttached is given bgNodeSelected.
    ''' </summary>
    Private Sub mnuSelectNodesConnectedToOneOther_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectNodesConnectedToOneOther.Click
        UnselectAllNodes()
        SelectNodesWithExactlyOneNodeAttached(bgNodeSelected, igNodeCount)
    End Sub
    Private Sub mnuHideSelectedNodeNames_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHideSelectedNodeNames.Click
        HideSelectedNodeNames(bgNodeSelected)
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' Only clears bgShowNodeName for selected nodes; unselected nodes keep their current setting.
    ''' </summary>
    Private Sub HideSelectedNodeNames(ByRef bNodeSelected() As Boolean)
        Dim i As Integer
        For i = 1 To igNodeCount
            If bNodeSelected(i) Then
                bgShowNodeName(i) = False
            End If
        Next i
    End Sub
    Private Sub mnuShowSelectedNodeNames_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuShowSelectedNodeNames.Click
        ShowSelectedNodeNames(bgNodeSelected)
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' Only sets bgShowNodeName for selected nodes, leaving the rest as they were.
    ''' </summary>
    Private Sub ShowSelectedNodeNames(ByRef bNodeSelected() As Boolean)
        Dim i As Integer
        For i = 1 To igNodeCount
            If bNodeSelected(i) Then
                bgShowNodeName(i) = True
            End If
        Next i
    End Sub
    Private Sub mnuHideSelectedNodeURLs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHideSelectedNodeURLs.Click
        HideSelectedNodeInfo(bgNodeSelected)
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' The URL menu items call this, which changes bgShowNodeInfo for selected nodes only.
    ''' </summary>
    Private Sub HideSelectedNodeInfo(ByRef bNodeSelected() As Boolean)
        Dim i As Integer
        For i = 1 To igNodeCount
            If bNodeSelected(i) Then
                bgShowNodeInfo(i) = False
            End If
        Next i
    End Sub
    Private Sub mnuShowSelectedNodeURLs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuShowSelectedNodeURLs.Click
        ShowSelectedNodeInfo(bgNodeSelected)
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' This is the counterpart of HideSelectedNodeInfo: it sets bgShowNodeInfo for selected nodes
    ''' and leaves unselected ones untouched.
    ''' </summary>
    Private Sub ShowSelectedNodeInfo(ByRef bNodeSelected() As Boolean)
        Dim i As Integer
        For i = 1 To igNodeCount
            If bNodeSelected(i) Then
                bgShowNodeInfo(i) = True
            End If
        Next i
    End Sub

    Private Sub mnuHideChildNodeNameAndInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHideChildNodeNameAndInfo.Click
        mnuHideChildNodeNameAndInfo.Checked = Not mnuHideChildNodeNameAndInfo.Checked
    End Sub
    Private Sub mnuSelectChildNodes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectChildNodes.Click
        UnselectAllNodes()
        SelectChildNodes(bgNodeSelected)
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' A child is a node in the set from SelectNodesWithExactlyOneNodeAttached that has an arrow to
    ''' a parent (a node with two or more distinct neighbours). Parents here skip the pair step, so
    ''' both nodes of an isolated pair stay unselected. Results are only ever added to bChildNodes,
    ''' never cleared, which is why the menu handler unselects first.
    ''' </summary>
    Private Sub SelectChildNodes(ByRef bChildNodes() As Boolean)
        Dim bNodeWithOneArrowAttached(igNodeCount + 1) As Boolean
        Dim bParentNode(igNodeCount + 1) As Boolean

        SelectNodesWithExactlyOneNodeAttached(bNodeWithOneArrowAttached, igNodeCount)
        SelectAllParentNodesAndRandomNodeFromNodePairs(bParentNode, igNodeCount, False)
        SelectAllNodesInSet1ConnectedToNodesInSet2(bNodeWithOneArrowAttached, bParentNode, bChildNodes)

    End Sub

    Private Sub mnuSelectParentNodes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectParentNodes.Click
        SelectParentNodes()
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' Uses the parent rule without the pair step, so nodes in isolated pairs are not selected.
    ''' </summary>
    Private Sub SelectParentNodes()
        UnselectAllNodes()
        SelectAllParentNodesAndRandomNodeFromNodePairs(bgNodeSelected, igNodeCount, False)
    End Sub
    ''' <summary>
    ''' An empty find string returns early, which also keeps String.Replace from being given one.
    ''' The replacement may be empty, which deletes each match.
    ''' </summary>
    Private Sub mnuRenameAllNodes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRenameAllNodes.Click
        Dim sFind As String, sReplace As String
        sFind = InputBox("Text to find", "Find/replace", "Journal ")
        If sFind = "" Then Exit Sub
        sReplace = InputBox("Text to replace " & sFind & " with.", "Find/replace", "J ")
        RenameAllNodes(sFind, sReplace)
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' Replaces every occurrence in each name, case-sensitively; names without a match are left as
    ''' they are.
    ''' </summary>
    Private Sub RenameAllNodes(ByRef sFind As String, ByRef sReplace As String)
        Dim i As Integer
        For i = 1 To igNodeCount
            If sgNodeName(i).IndexOf(sFind) < 0 Then
                ' Do nothing
            Else
                sgNodeName(i) = sgNodeName(i).Replace(sFind, sReplace)
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Abbreviates journal titles by chaining replacements in a fixed order. Example:
    ''' "International Journal of Information and Management" first becomes "International  J of
    ''' Information and Management", since the first step adds a space. It then becomes "Int  J of
    ''' Information and Management", then "Int  J of Information &amp; Management", and finally "Int
    ''' J Information &amp; Management".
    ''' </summary>
    Private Sub mnuShortenAcademicJournalNames_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuShortenAcademicJournalNames.Click
        Dim i As Integer
        Dim sFind As String
        Dim sReplace As String

        sFind = "Journal "
        sReplace = " J "
        RenameAllNodes(sFind, sReplace)

        For i = 1 To igNodeCount
            ' Shortens " Journal" only when its last occurrence starts within the last 10
            ' characters; for example, "Scientometrics Journal" (length 22, match at 14) becomes
            ' "Scientometrics J". Replace then changes every occurrence in that name, not just the
            ' last. Names shorter than 10 characters with no match give −1, which passes the test,
            ' but Replace finds nothing to change.
            If sgNodeName(i).LastIndexOf(" Journal") >= sgNodeName(i).Length - 10 Then
                sgNodeName(i) = sgNodeName(i).Replace(" Journal", " J")
            End If
        Next i
        sFind = "International "
        sReplace = "Int "
        RenameAllNodes(sFind, sReplace)

        sFind = " and "
        sReplace = " & "
        RenameAllNodes(sFind, sReplace)

        sFind = " of "
        sReplace = " "
        RenameAllNodes(sFind, sReplace)

        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Marks each node of set 1 that has an arrow, in either direction, to a node of set 2. The
    ''' arrays are passed ByVal but are references, so writes to bSelectedNodes reach the caller's
    ''' array. Entries are only set True, never cleared.
    ''' </summary>
    Private Sub SelectAllNodesInSet1ConnectedToNodesInSet2(ByVal bNodeSet1() As Boolean, ByVal bNodeSet2() As Boolean, ByVal bSelectedNodes() As Boolean)
        Dim i As Integer
        For i = 1 To igArrowCount
            If bNodeSet1(igArrowSource(i)) AndAlso bNodeSet2(igArrowTarget(i)) Then
                bSelectedNodes(igArrowSource(i)) = True
            End If
            If bNodeSet1(igArrowTarget(i)) AndAlso bNodeSet2(igArrowSource(i)) Then
                bSelectedNodes(igArrowTarget(i)) = True
            End If
        Next i
    End Sub
#End Region

End Class
