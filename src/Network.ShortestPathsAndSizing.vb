Option Strict On
Imports System.io
Partial Public Class Network
    Inherits System.Windows.Forms.Form

    Private Sub mnuCalculateNetworkStatsForAllNetworksInFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCalculateNetworkStatsForAllNetworksInFolder.Click
        Dim iFiles() As String, iFile As Integer, sFile As String

        fbdFolders.SelectedPath = "F:\data\youtube\TED\commenter networks"


        fbdFolders.Description = "Folder containing Pajek files"
        If fbdFolders.ShowDialog() = DialogResult.OK Then
            sfdSave.Title = "Enter Name for results file"

            sfdSave.FileName = "network stats.txt"
            If sfdSave.ShowDialog = DialogResult.OK Then
                ' An existing file of this name is overwritten.
                Dim sr As New StreamWriter(sfdSave.FileName)
                sr.WriteLine("Filename" & vbTab & "Nodes" & vbTab & "Arrows" & vbTab & "Directed density" & vbTab & "Undirected density")

                Me.Cursor = Cursors.WaitCursor

                ' Only the chosen folder is searched, not its subfolders. A pattern with a
                ' three-letter extension also matches longer extensions that begin with those
                ' letters.
                iFiles = Directory.GetFiles(fbdFolders.SelectedPath, "*.net")
                ' UBound of an empty file list is -1, so fb is 0, the loop never runs, and the
                ' results file holds only the header.
                Dim fb As Integer = UBound(iFiles) + 1
                For Each sFile In iFiles

                    iFile += 1
                    Me.Text = CStr(iFile) & "/" & fb & " " & sFile
                    ' This lets the title change paint between files. Menu clicks are also handled
                    ' while this loop runs.
                    Application.DoEvents()

                    CalculateNetworkStatisticsForSavedPajekNetwork(sFile, sr)


                Next

                sr.Close()
                Me.Cursor = Cursors.Default
                Me.Text = Application.ProductName
                MsgBox("Finished! Stats of " & fb & " networks in " & sfdSave.FileName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same sum as BetweennessCentrality, but always directed and read from the loaded network.
    ''' </summary>
    Private Sub BetweennessCentralityForCurrentNetwork_old(ByVal bBinaryWeights As Boolean, ByRef fBetweenness() As Double)
        Dim fInfinity As Double = 100000
        Dim i As Integer, j As Integer, k As Integer
        ReDim fBetweenness(igNodeCount + 1)
        Dim fShortestPathLength(,) As Double, iShortestPathCount(,) As Integer
        ' This passes False for the undirected flag, so arrows are only followed from source to
        ' target and no halving follows.
        FindAndCountAllShortestPathLengthsForLoadedNetwork(bBinaryWeights, False, fInfinity, fShortestPathLength, iShortestPathCount)

        For i = 1 To igNodeCount
            'now calculate the contribution of node i to all paths between j and k
            For j = 1 To igNodeCount
                For k = 1 To igNodeCount
                    If j <> i AndAlso k <> i AndAlso j <> k Then
                        ' As in BetweennessCentrality, >= can only hold on equality, and a leg
                        ' that was never reached has count 0, so it adds nothing.
                        If iShortestPathCount(j, k) > 0 AndAlso fShortestPathLength(j, k) >= fShortestPathLength(j, i) + fShortestPathLength(i, k) Then
                            fBetweenness(i) += (iShortestPathCount(j, i) * iShortestPathCount(i, k)) / iShortestPathCount(j, k)
                        End If
                    End If
                Next k
            Next j
        Next i

    End Sub


    ''' <summary>
    ''' Each node's score is the sum, over ordered pairs (j,k) that exclude it, of (count j to i ×
    ''' count i to k) / count j to k. For example, counts 2 and 1 over 4 add 0.5. fBetweenness is
    ''' resized here, so any values passed in are lost.
    ''' </summary>
    Private Sub BetweennessCentrality(ByRef iNodeCount As Integer, ByRef iArrowSource() As Integer, ByRef iArrowTarget() As Integer, ByRef fArrowWidth() As Single, ByRef iArrowCount As Integer, ByVal bBinaryWeights As Boolean, ByVal bNetworkIsUndirected As Boolean, ByRef fBetweenness() As Double)
        Dim fInfinity As Double = 100000
        Dim i As Integer, j As Integer, k As Integer
        ReDim fBetweenness(iNodeCount + 1)
        Dim fShortestPathLength(,) As Double, iShortestPathCount(,) As Integer
        FindAndCountAllShortestPathLengths(iNodeCount, iArrowSource, iArrowTarget, fArrowWidth, iArrowCount, bBinaryWeights, bNetworkIsUndirected, fInfinity, fShortestPathLength, iShortestPathCount)

        For i = 1 To iNodeCount
            'now calculate the contribution of node i to all paths between j and k
            For j = 1 To iNodeCount
                For k = 1 To iNodeCount
                    If j <> i AndAlso k <> i AndAlso j <> k Then
                        ' Node i lies on a shortest j-to-k path only when the two legs add up to
                        ' exactly the j-to-k length. A path through i can never be shorter, so >=
                        ' acts as an equality test. A pair with an unreachable leg keeps length 0
                        ' there but also count 0, so the product below adds nothing for it.
                        If iShortestPathCount(j, k) > 0 AndAlso fShortestPathLength(j, k) >= fShortestPathLength(j, i) + fShortestPathLength(i, k) Then
                            fBetweenness(i) += (iShortestPathCount(j, i) * iShortestPathCount(i, k)) / iShortestPathCount(j, k)
                        End If
                    End If
                Next k
            Next j
        Next i

        ' An undirected network yields each pair as both (j,k) and (k,j) with equal contributions.
        ' Halving leaves one share per unordered pair.
        If bNetworkIsUndirected Then
            For i = 1 To iNodeCount
                fBetweenness(i) /= 2
            Next
        End If

    End Sub


    ''' <summary>
    ''' This holds the same steps as FindAndCountAllShortestPathLengthsForLoadedNetwork on arrays
    ''' passed in, and a change to one is not seen by the other. Nodes run 1 to iNodeCount, and
    ''' index 0 is unused. Each start node expands up to every node, scanning all arrows each time,
    ''' so the work grows as nodes squared times arrows.
    ''' </summary>
    Private Sub FindAndCountAllShortestPathLengths(ByRef iNodeCount As Integer, ByRef iArrowSource() As Integer, ByRef iArrowTarget() As Integer, ByRef fArrowWidth() As Single, ByRef iArrowCount As Integer, ByVal bBinaryWeights As Boolean, ByVal bTreatAsUndirected As Boolean, ByRef fInfinity As Double, ByRef fShortestPathLength(,) As Double, ByRef iShortestPathCount(,) As Integer) 'initialise, then find shortest weighted path and number of paths, using Dijkstra's algorithm
        Dim fDistance(iNodeCount + 1) As Double, iPaths(iNodeCount + 1) As Integer
        Dim i As Integer, k As Integer, m As Integer, n As Integer
        Dim fTempDist As Double, fNextSF As Double
        Dim bVisited(iNodeCount + 1) As Boolean ' flag indicating node has already been visited
        ReDim fShortestPathLength(iNodeCount + 1, iNodeCount + 1)
        ReDim iShortestPathCount(iNodeCount + 1, iNodeCount + 1)

        For i = 1 To iNodeCount
            For k = 1 To iNodeCount
                bVisited(k) = False 'clear
                fDistance(k) = fInfinity
                iPaths(k) = 0
            Next

            ' The start node has distance 0 and one path, so each direct neighbour starts with a
            ' count of 1.
            fDistance(i) = 0
            iPaths(i) = 1
            'visit all nodes attached (directly or indirectly) to the 1st
            n = i
            Do While n > 0
                bVisited(n) = True
                'starting at the next node(j), using it as a hub compare each distance from the 1st node with the current distance,
                ' using Dijkstra's algorithm. 
                For m = 1 To iArrowCount
                    ' Only unvisited nodes are relaxed. Under Dijkstra's rule a visited node
                    ' already has its final distance, which holds only while arrow widths are not
                    ' negative. With weights, a wider arrow is a longer step: widths 2 then 3 give
                    ' a distance of 5.
                    If iArrowSource(m) = n AndAlso Not bVisited(iArrowTarget(m)) Then 'if another node attached to next node, then
                        If bBinaryWeights Then
                            fTempDist = fDistance(n) + 1 'treat arrow width (i.e. number of links) as 1
                        Else
                            fTempDist = fDistance(n) + fArrowWidth(m)
                        End If

                        If fTempDist < fDistance(iArrowTarget(m)) Then ' Is first, shortest path to node so far
                            fDistance(iArrowTarget(m)) = fTempDist
                            iPaths(iArrowTarget(m)) = iPaths(n)
                        ElseIf fTempDist = fDistance(iArrowTarget(m)) Then
                            ' Each arrow that arrives at the current best distance adds the paths
                            ' of the node it comes from. Two parallel arrows from the same node
                            ' therefore count twice, and a strictly shorter arrival resets the count.
                            iPaths(iArrowTarget(m)) += iPaths(n)
                        End If 'and increment the link count to i for this path length
                    End If

                    ' In undirected mode the same arrow is also walked from target back to source,
                    ' with the same width.
                    If bTreatAsUndirected AndAlso iArrowTarget(m) = n AndAlso Not bVisited(iArrowSource(m)) Then 'if another node attached to next node, then
                        If bBinaryWeights Then
                            fTempDist = fDistance(n) + 1 'treat arrow width (i.e. number of links) as 1
                        Else
                            fTempDist = fDistance(n) + fArrowWidth(m)
                        End If

                        If fTempDist < fDistance(iArrowSource(m)) Then ' Is first, shortest path to node so far
                            fDistance(iArrowSource(m)) = fTempDist
                            iPaths(iArrowSource(m)) = iPaths(n)
                        ElseIf fTempDist = fDistance(iArrowSource(m)) Then
                            iPaths(iArrowSource(m)) += iPaths(n)
                        End If 'and increment the link count to i for this path length
                    End If
                Next m

                'now find next node to expand out from, ie the closest node to original node that has not yet been investigated
                n = -1 : fNextSF = fInfinity
                ' Only an unvisited node with a distance below fInfinity can be chosen.
                ' Unreachable nodes are never expanded, and n stays -1 to end the loop. A
                ' reachable node whose total weight is 100000 or more is also treated as
                ' unreachable.
                For k = 1 To iNodeCount
                    If Not bVisited(k) Then 'node is not blue so has not yet been visited, so is eligible
                        If fDistance(k) < fNextSF Then 'this node is closer to i than any yet considered
                            n = k : fNextSF = fDistance(k)
                        End If
                    End If
                Next k
            Loop

            'now have visited all connected nodes, so calculate slopes from all greypaths, also calculate number of links and aggregate width
            'output the figures
            For k = 1 To iNodeCount
                ' Pairs that are never reached keep length 0 and count 0 from the ReDim. Callers
                ' must test the count, not the length, to tell an unreachable pair from a zero
                ' distance. The start node gets length 0 and count 1 for itself.
                If iPaths(k) > 0 Then
                    fShortestPathLength(i, k) = fDistance(k) : iShortestPathCount(i, k) = iPaths(k)
                End If
            Next k
        Next i

    End Sub

    ''' <summary>
    ''' The same steps as FindAndCountAllShortestPathLengths, but reading the loaded network's
    ''' arrays. Keep the two in step.
    ''' </summary>
    Private Sub FindAndCountAllShortestPathLengthsForLoadedNetwork(ByVal bBinaryWeights As Boolean, ByVal bTreatAsUndirected As Boolean, ByRef fInfinity As Double, ByRef fShortestPathLength(,) As Double, ByRef iShortestPathCount(,) As Integer) 'initialise, then find shortest weighted path and number of paths, using Dijkstra's algorithm
        Dim fDistance(igNodeCount + 1) As Double, iPaths(igNodeCount + 1) As Integer
        Dim i As Integer, k As Integer, m As Integer, n As Integer
        Dim fTempDist As Double, fNextSF As Double
        Dim bVisited(igNodeCount + 1) As Boolean ' flag indicating node has already been visited
        ReDim fShortestPathLength(igNodeCount + 1, igNodeCount + 1)
        ReDim iShortestPathCount(igNodeCount + 1, igNodeCount + 1)

        For i = 1 To igNodeCount
            For k = 1 To igNodeCount
                bVisited(k) = False 'clear
                fDistance(k) = fInfinity
                iPaths(k) = 0
            Next

            fDistance(i) = 0
            iPaths(i) = 1
            'visit all nodes attached (directly or indirectly) to the 1st
            n = i
            Do While n > 0
                bVisited(n) = True
                'starting at the next node(j), using it as a hub compare each distance from the 1st node with the current distance,
                ' using Dijkstra's algorithm. 
                For m = 1 To igArrowCount
                    If igArrowSource(m) = n AndAlso Not bVisited(igArrowTarget(m)) Then 'if another node attached to next node, then
                        If bBinaryWeights Then
                            fTempDist = fDistance(n) + 1 'treat arrow width (i.e. number of links) as 1
                        Else
                            fTempDist = fDistance(n) + fgArrowWidth(m)
                        End If

                        If fTempDist < fDistance(igArrowTarget(m)) Then ' Is first, shortest path to node so far
                            fDistance(igArrowTarget(m)) = fTempDist
                            iPaths(igArrowTarget(m)) = iPaths(n)
                        ElseIf fTempDist = fDistance(igArrowTarget(m)) Then
                            iPaths(igArrowTarget(m)) += iPaths(n)
                        End If 'and increment the link count to i for this path length
                    End If

                    If bTreatAsUndirected AndAlso igArrowTarget(m) = n AndAlso Not bVisited(igArrowSource(m)) Then 'if another node attached to next node, then
                        If bBinaryWeights Then
                            fTempDist = fDistance(n) + 1 'treat arrow width (i.e. number of links) as 1
                        Else
                            fTempDist = fDistance(n) + fgArrowWidth(m)
                        End If

                        If fTempDist < fDistance(igArrowSource(m)) Then ' Is first, shortest path to node so far
                            fDistance(igArrowSource(m)) = fTempDist
                            iPaths(igArrowSource(m)) = iPaths(n)
                        ElseIf fTempDist = fDistance(igArrowSource(m)) Then
                            iPaths(igArrowSource(m)) += iPaths(n)
                        End If 'and increment the link count to i for this path length
                    End If
                Next m

                'now find next node to expand out from, ie the closest node to original node that has not yet been investigated
                n = -1 : fNextSF = fInfinity
                ' Same rule as the parameterised version: only distances below fInfinity are
                ' expanded, so totals of 100000 or more count as unreachable.
                For k = 1 To igNodeCount
                    If Not bVisited(k) Then 'node is not blue so has not yet been visited, so is eligible
                        If fDistance(k) < fNextSF Then 'this node is closer to i than any yet considered
                            n = k : fNextSF = fDistance(k)
                        End If
                    End If
                Next k
            Loop

            'now have visited all connected nodes, so calculate slopes from all greypaths, also calculate number of links and aggregate width
            'output the figures
            For k = 1 To igNodeCount
                ' Unreached pairs keep length 0 and count 0. Only the count tells them apart from
                ' a zero distance.
                If iPaths(k) > 0 Then
                    fShortestPathLength(i, k) = fDistance(k) : iShortestPathCount(i, k) = iPaths(k)
                End If
            Next k
        Next i

    End Sub

    Private Sub mnuCalculateNetworkModularity_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCalculateNetworkModularity.Click
        MsgBox("Weighted link modularity is " & Format(f_CalculateLoadedNetworkModularity(), "0.000") & vbCrLf & "In the range -0.5 to +1, higher values indicate connections more likely to be within groups." & vbCrLf & "From Mark Newman, 'The modularity is, up to a multiplicative constant, the number of edges falling within groups minus the expected number in an equivalent network with edges placed at random.'")
    End Sub

    ''' <summary>
    ''' Nodes whose fill Color values are equal form one group of the partition.
    ''' </summary>
    Private Function f_CalculateLoadedNetworkModularity() As Double
        'the partition is given by the fill colours of the nodes
        Dim iCategory(igNodeCount) As Integer
        Dim cColourList(igNodeCount) As Color, iColourCount As Integer
        'populate the category list
        CalculateNodePartitionFromFillColours(iCategory, cColourList, iColourCount)

        f_CalculateLoadedNetworkModularity = f_ModularityOfPartition(iCategory, igNodeCount, igArrowSource, igArrowTarget, fgArrowWidth, igArrowCount)
    End Function


    ''' <summary>
    ''' Categories are numbered from 1 in the order colours first appear: fills red, blue, red give
    ''' categories 1, 2, 1. fColourList needs room up to index igNodeCount, since every node may
    ''' have its own colour.
    ''' </summary>
    Private Sub CalculateNodePartitionFromFillColours(ByRef iCategory() As Integer, ByRef fColourList() As Color, ByRef iColourCount As Integer)
        'Find all the unique fill colours, 
        'record them and set the category to that of the occurrence of the colour in the sequence of colours
        iColourCount = 0
        Dim n As Integer
        For c As Integer = 1 To igNodeCount
            For n = 1 To iColourCount
                If cgNodeFill(c) = fColourList(n) Then 'if already encountered, then set the category to that of the occurrence of the colour
                    iCategory(c) = n : Exit For
                End If
            Next
            ' A For loop that runs to the end leaves n at iColourCount + 1, while Exit For leaves
            ' it at the matching category. So this test means no earlier node had this colour.
            ' With no colours yet, the loop is skipped and n is 1.
            If n = iColourCount + 1 Then    'then it is a new colour, so colour count is incremented
                'and the node is allocated to category iColorCount
                iColourCount += 1 : fColourList(iColourCount) = cgNodeFill(c) : iCategory(c) = n
            End If
        Next c

    End Sub

    Private Sub mnuColourNodesToOptimiseModularityOfNetwork_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuColourNodesToOptimiseModularityOfNetwork.Click
        ColourNodesToOptimiseModularityOfNetwork()
        Invalidate()
    End Sub

    Private Sub mnuShowAllNodeNamesAndInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuShowAllNodeNamesAndInfo.Click
        Dim iNode As Integer

        For iNode = 1 To igNodeCount

            bgShowNodeName(iNode) = True
            bgShowNodeInfo(iNode) = True

        Next

    End Sub

    Private Sub mnuFRShowEachIteration_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFRShowEachIteration.Click
        mnuFRShowEachIteration.Checked = Not mnuFRShowEachIteration.Checked
    End Sub


    Private Sub mnuListNodesConnectedToOneNodeInFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuListNodesConnectedToOneNodeInFile.Click
        MsgBox("Not done")
    End Sub


    Private Sub mnuHideNodes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHideNodes.Click
        mnuHideNodes.Checked = Not mnuHideNodes.Checked
    End Sub

    Private Sub mnuHideArrows_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHideArrows.Click
        mnuHideArrows.Checked = Not mnuHideArrows.Checked
    End Sub

    Private Sub MenuItem47_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectAllReachableNodes.Click

    End Sub

    Private Sub mnuSelectAllNodesLinkingToOrFromSelectedNode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectAllNodesLinkingToOrFromSelectedNode.Click
        SelectAllNodesLinkingToOrFromSelectedNode()
    End Sub

    Private Sub SelectAllNodesLinkingToOrFromSelectedNode()
        Dim iNode As Integer, iArrow As Integer, iOldNodesSelected As Integer, iSelectedNode As Integer
        If Me.i_NodesSelected() <> 1 Then MsgBox("Sorry, exactly 1 node must be selected for this to work.") : Exit Sub

        For iNode = 1 To igNodeCount
            If bgNodeSelected(iNode) Then iSelectedNode = iNode : Exit For
        Next
        ' Clearing first leaves only the chosen node and its direct neighbours, in either arrow
        ' direction, selected.
        UnselectAllNodes()
        bgNodeSelected(iSelectedNode) = True
        For iArrow = 1 To igArrowCount
            If igArrowSource(iArrow) = iSelectedNode Then bgNodeSelected(igArrowTarget(iArrow)) = True
            If igArrowTarget(iArrow) = iSelectedNode Then bgNodeSelected(igArrowSource(iArrow)) = True
        Next
        iOldNodesSelected = i_NodesSelected()
        ' The count is taken after the neighbours are added. A node with no linked neighbours
        ' gives 1, and no repaint is requested.
        sbpInfo.Text = i_NodesSelected() & " nodes selected in total" : If iOldNodesSelected > 1 Then Invalidate()
    End Sub


    Private Sub mnuDeleteUnselectedNodes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDeleteUnselectedNodes.Click
        DeleteUnSelectedNodes()
    End Sub

    Private Sub CountSelectedNodes(ByRef sExample As String, ByRef iCount As Integer)
        Dim iNode As Integer
        iCount = 0

        For iNode = 1 To igNodeCount
            If bgNodeSelected(iNode) Then
                If iCount = 0 Then
                    sExample = sgNodeName(iNode)
                Else
                    ' The example holds at most 10 names. The 11th match adds a "..." line, and
                    ' later ones add nothing. For example, 12 selected nodes give 10 names, then
                    ' "...", with iCount 12.
                    If iCount < 10 Then
                        sExample &= vbCrLf & sgNodeName(iNode)
                    ElseIf iCount = 10 Then
                        sExample &= vbCrLf & "..."
                    End If
                End If
                iCount += 1
            End If
        Next
        ' sExample is ByRef and only written inside the loop, so it is cleared here when nothing
        ' matched.
        If iCount = 0 Then sExample = ""

    End Sub


    Private Sub CountUnSelectedNodes(ByRef sExample As String, ByRef iCount As Integer)
        Dim iNode As Integer
        iCount = 0

        For iNode = 1 To igNodeCount
            If Not bgNodeSelected(iNode) Then
                If iCount = 0 Then
                    sExample = sgNodeName(iNode)
                Else
                    If iCount < 10 Then
                        sExample &= vbCrLf & sgNodeName(iNode)
                    ElseIf iCount = 10 Then
                        sExample &= vbCrLf & "..."
                    End If
                End If
                iCount += 1
            End If
        Next
        ' Cleared here because the loop writes sExample only when an unselected node is found.
        If iCount = 0 Then sExample = ""

    End Sub


    Private Sub mnuDeleteSelectedNodes2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDeleteSelectedNodes2.Click
        DeleteSelectedNodes()

    End Sub

    Private Sub mnuDeleteUnselectedNodes2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDeleteUnselectedNodes2.Click
        DeleteUnSelectedNodes()


    End Sub

    
    Private Sub mnuSelectAllNodesLinkingToOrFromSelectedNode2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectAllNodesLinkingToOrFromSelectedNode2.Click
        SelectAllNodesLinkingToOrFromSelectedNode()
    End Sub


    Private Sub mnuKamadaKawai_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuKamadaKawai.Click
        KamadaKawaiLayoutAndExtraFeatures(mnuFruchtermanReingoldLayoutSelectedNodesOnly.Checked, mnuFRDisconnectedNodesInCorner.Checked, mnuFruchtermanReingoldLayoutMoveParentsOnly.Checked, mnuFRVerbose.Checked, mnuHideChildNodeNameAndInfo.Checked)
    End Sub

    Private Sub mnuSizeNodesProportionalToTotalLinks_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSizeNodesProportionalToTotalLinks.Click
        Dim iLinkType As Integer = 0 '0 = total links
        SizeNodesProportionalToLinks(iLinkType)


    End Sub

    Private Sub SizeNodesProportionalToLinks(ByRef iLinkType As Integer)
        Dim iVal As Integer
        Try
            ' Text that Val cannot read as a number, or a value too large for CInt, leaves iVal at
            ' 0. The sizes then stay as raw link counts.
            iVal = CInt(Val(InputBox("Scale the values so that the maximum node size is not too large?" & vbCrLf & "Enter 40 for moderate sizes, 0 to avoid scaling", , "40")))
        Catch ex As Exception

        End Try
        SizeNodesProportionalToLinks(iLinkType, iVal)
        Invalidate()
    End Sub

    Private Sub SizeNodesProportionalToLinks(ByRef iLinkType As Integer, ByVal iMaxWidth As Integer)
        '0 = total links, 1 = outlinks, 2 = inlinks
        Dim iLinks(igNodeCount) As Integer
        Dim iNode As Integer, iArrow As Integer
        Dim fScale As Single
        Dim iMaxLinks As Integer
        For iArrow = 1 To igArrowCount
            ' Type 0 counts each arrow at both ends, so an arrow from a node to itself adds 2 to
            ' its total.
            If iLinkType = 1 OrElse iLinkType = 0 Then iLinks(igArrowSource(iArrow)) += 1
            If iLinkType = 2 OrElse iLinkType = 0 Then iLinks(igArrowTarget(iArrow)) += 1
        Next
        For iNode = 1 To igNodeCount
            fgNodeSize(iNode) = iLinks(iNode)
        Next
        If iMaxWidth > 0 Then
            'scale so that the largest node has width iMaxWidth
            For iNode = 1 To igNodeCount
                If iLinks(iNode) > iMaxLinks Then iMaxLinks = iLinks(iNode)
            Next
            ' When no node has any link, every size is already 0, so there is nothing to scale.
            If iMaxLinks = 0 Then Exit Sub
            ' Example: iMaxWidth 40 and a largest count of 8 give a scale of 5, so a node with 3
            ' links gets size 15.
            fScale = CSng(iMaxWidth / iMaxLinks)
            For iNode = 1 To igNodeCount
                fgNodeSize(iNode) *= fScale
            Next
        End If
    End Sub

    Private Sub mnuSizeNodesProportionalToOutlinks_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSizeNodesProportionalToOutlinks.Click
        Dim iLinkType As Integer = 1 '1= outlinks
        SizeNodesProportionalToLinks(iLinkType)


    End Sub

    Private Sub mnuSizeNodesProportionalToInlinks_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSizeNodesProportionalToInlinks.Click
        Dim iLinkType As Integer = 2 '2= inlinks
        SizeNodesProportionalToLinks(iLinkType)


    End Sub

    Private Sub mnuSelectAllSmallNodes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectAllSmallNodes.Click
        Dim fMaxSize As Single, fMinSize As Single
        Dim iNode As Integer
        ' fMaxSize starts at 0, so if every size is 0 or less the prompt reports 0 and offers 0.
        For iNode = 1 To igNodeCount
            If fgNodeSize(iNode) > fMaxSize Then fMaxSize = fgNodeSize(iNode)
        Next
        Try

            fMinSize = CSng(Val(InputBox("What is the minimum size to select?" & vbCrLf & "The largest node is size " & Format(fMaxSize, "0.0"), , Format(fMaxSize / 2, "0"))))
        Catch ex As Exception
            Exit Sub
        End Try
        SelectAllSmallNodes(fMinSize)

        Invalidate()
    End Sub

    Private Sub SelectAllSmallNodes(ByVal fMinSize As Single)
        Dim iNode As Integer
        For iNode = 1 To igNodeCount
            ' This selects nodes at or below the entered value and clears all others, so any
            ' earlier selection is replaced.
            If fgNodeSize(iNode) <= fMinSize Then
                bgNodeSelected(iNode) = True
            Else
                bgNodeSelected(iNode) = False
            End If
        Next

    End Sub

    Private Sub mnuColourNodesBySiteName_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuColourNodesBySiteName.Click

        ColourNodesBySiteName()
        Invalidate()
    End Sub

    Private Sub ColourNodesBySiteName()
        Dim iCategory(igNodeCount + 1) As Integer, iFirstCategoryNodeForGroup As Integer
        'First populate the trie
        'Create a temporary variable to hold the source or target site of each Web address
        Dim sSiteName As String
        Dim cColourList() As String, iCount(), iTriePointer(), iRecordCount() As Integer, iColourCount As Integer
        ReDim cColourList(igNodeCount), iCount(igNodeCount), iTriePointer(igNodeCount), iRecordCount(igNodeCount)
        Dim i As Integer
        Dim sURL As String
        For i = 1 To igNodeCount
            'find the site name of each node
            sURL = s_NodeURLOnly(i)
            sSiteName = modSiteNameExtractionAndSiteADMs.s_SiteofURL(sURL)
            iCategory(i) = Trie.i_GetTriePositionForStringAndRecordCount(sSiteName, 1, cColourList, iRecordCount, iCount, iTriePointer, iColourCount)
        Next

        ColourNodes(iCategory, iFirstCategoryNodeForGroup)
        'then add remainder to the trie if not already present, then colour the lower part of the tree

        For i = 1 To igNodeCount
            If iRecordCount(i) = 1 AndAlso iFirstCategoryNodeForGroup = 0 Then iFirstCategoryNodeForGroup = i
            If iRecordCount(i) = 1 Then
                iCategory(i) = iFirstCategoryNodeForGroup
            Else 'find node group for this node's site
                sURL = s_NodeURLOnly(i)
                sSiteName = modSiteNameExtractionAndSiteADMs.s_SiteofURL(sURL)
                iCategory(i) = Trie.i_GetTriePositionForString(sSiteName, cColourList, iCount, iTriePointer, iColourCount, False)
            End If
        Next
    End Sub

End Class
