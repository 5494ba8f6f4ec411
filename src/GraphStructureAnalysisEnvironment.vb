Option Strict Off
Option Explicit On

''' <summary>
''' The graph analysis behind the network window and NetworkAnalysis: a network loaded from a
''' Pajek file as a link matrix with its inlink and outlink counts, the community grown from a
''' seed node (a maximum flow cut, larger K giving a larger community) and Newman's
''' leading-eigenvector modularity communities. Arrays count from 1 and element 0 is unused.
''' </summary>
Public Class GraphStructureAnalysisEnvironment

    Public sgNetworkName As String
    Public sgNodeLabels() As String
    Public igNodeCount As Integer
    ''' <summary>igLinkMatrix(i, j) is the width of the link from node i to node j, 0 for none.</summary>
    Public igLinkMatrix(,) As Integer

    ''' <summary>Filled by CalculateInlinkAndOutlinkCountsForMatrix: link widths and linking nodes per node, self links left out.</summary>
    Public igInlinkCount() As Integer
    Public igOutlinkCount() As Integer
    Public igInlinkingNodes() As Integer
    Public igOutlinkedNodes() As Integer

#Region "Loaded network"
    ''' <summary>
    ''' Loads a Pajek .net file (vertices, then *Arcs, *Edges or *Matrix) into sgNodeLabels,
    ''' igNodeCount and igLinkMatrix. The network is named after the file. sLoadText returns what
    ''' was loaded, and lblStatus, when given, shows it.
    ''' </summary>
    Public Sub LoadMatrixFromFile(ByRef sPajekFile As String, ByVal lblStatus As System.Windows.Forms.Label, ByRef sLoadText As String)
        Dim fMatrix(,) As Single, fNodeSize() As Single, sNodeInfo() As String
        Dim iRow As Integer, iCol As Integer, iLinks As Integer

        igNodeCount = 0
        sgNetworkName = System.IO.Path.GetFileNameWithoutExtension(sPajekFile)
        NetworkAnalysis.LoadPajekFileIntoMatrix(sPajekFile, fMatrix, sgNodeLabels, fNodeSize, sNodeInfo, igNodeCount, sgNetworkName)

        ReDim igLinkMatrix(igNodeCount, igNodeCount)
        For iRow = 1 To igNodeCount
            For iCol = 1 To igNodeCount
                igLinkMatrix(iRow, iCol) = CInt(fMatrix(iRow, iCol))
                If igLinkMatrix(iRow, iCol) <> 0 Then iLinks += 1
            Next iCol
        Next iRow

        sLoadText = igNodeCount & " nodes and " & iLinks & " links loaded from " & sPajekFile
        If lblStatus IsNot Nothing Then lblStatus.Text = sLoadText
    End Sub

    ''' <summary>
    ''' For each node: the total width of the links in and out (igInlinkCount, igOutlinkCount)
    ''' and the number of nodes linking to it and linked from it (igInlinkingNodes,
    ''' igOutlinkedNodes).
    ''' </summary>
    Public Sub CalculateInlinkAndOutlinkCountsForMatrix()
        Dim iRow As Integer, iCol As Integer

        ReDim igInlinkCount(igNodeCount)
        ReDim igOutlinkCount(igNodeCount)
        ReDim igInlinkingNodes(igNodeCount)
        ReDim igOutlinkedNodes(igNodeCount)
        For iRow = 1 To igNodeCount
            For iCol = 1 To igNodeCount
                If iRow <> iCol AndAlso igLinkMatrix(iRow, iCol) > 0 Then
                    igOutlinkCount(iRow) += igLinkMatrix(iRow, iCol)
                    igOutlinkedNodes(iRow) += 1
                    igInlinkCount(iCol) += igLinkMatrix(iRow, iCol)
                    igInlinkingNodes(iCol) += 1
                End If
            Next iCol
        Next iRow
    End Sub
#End Region

#Region "Communities from a seed node"
    ''' <summary>
    ''' The community of iSeed following the arrows' direction: a source feeds the seed without
    ''' limit, each arrow carries up to iK and each node drains 1 to a sink. After the maximum flow
    ''' the nodes still reachable from the source in the residual network form the community
    ''' (the seed first is not guaranteed; it is always included). A K of at least nodes + arrows
    ''' gives every node reachable from the seed. iCommunity(1 To iCommunityCount) gets the nodes.
    ''' </summary>
    Public Sub IdentifyCommunityFromSeed(ByVal iSeed As Integer, ByRef iArrowSource() As Integer, ByRef iArrowTarget() As Integer, ByVal iArrowCount As Integer, ByVal iNodeCount As Integer, ByVal iK As Integer, ByRef iCommunity() As Integer, ByRef iCommunityCount As Integer)
        Dim iSink As Integer = iNodeCount + 1
        Dim iEdgeMax As Integer = 2 * (iArrowCount + iNodeCount + 1)
        Dim iEdgeTo(iEdgeMax) As Integer, iEdgeNext(iEdgeMax) As Integer, lEdgeCap(iEdgeMax) As Long
        Dim iFirstEdge(iSink) As Integer, iEdgeCount As Integer = 0
        Dim iArrow As Integer, iNode As Integer
        Dim lUnlimited As Long = CLng(Math.Max(iK, 0)) * iArrowCount + iNodeCount + 1

        For iNode = 0 To iSink
            iFirstEdge(iNode) = -1
        Next iNode
        AddFlowEdge(0, iSeed, lUnlimited, iEdgeTo, iEdgeNext, lEdgeCap, iFirstEdge, iEdgeCount)
        For iArrow = 1 To iArrowCount
            If iK > 0 AndAlso iArrowSource(iArrow) <> iArrowTarget(iArrow) Then
                AddFlowEdge(iArrowSource(iArrow), iArrowTarget(iArrow), iK, iEdgeTo, iEdgeNext, lEdgeCap, iFirstEdge, iEdgeCount)
            End If
        Next iArrow
        For iNode = 1 To iNodeCount
            AddFlowEdge(iNode, iSink, 1, iEdgeTo, iEdgeNext, lEdgeCap, iFirstEdge, iEdgeCount)
        Next iNode

        'Augment along shortest paths (Edmonds-Karp) until the sink can't be reached
        Dim iPathEdge(iSink) As Integer, bReached(iSink) As Boolean
        Dim lPathCap As Long
        Do While b_FindResidualPath(iSink, iEdgeTo, iEdgeNext, lEdgeCap, iFirstEdge, iPathEdge, bReached)
            lPathCap = lUnlimited
            iNode = iSink
            Do While iNode <> 0
                lPathCap = Math.Min(lPathCap, lEdgeCap(iPathEdge(iNode)))
                iNode = iEdgeTo(iPathEdge(iNode) Xor 1)
            Loop
            iNode = iSink
            Do While iNode <> 0
                lEdgeCap(iPathEdge(iNode)) -= lPathCap
                lEdgeCap(iPathEdge(iNode) Xor 1) += lPathCap
                iNode = iEdgeTo(iPathEdge(iNode) Xor 1)
            Loop
        Loop

        'bReached now holds the source side of the minimum cut
        iCommunityCount = 0
        For iNode = 1 To iNodeCount
            If bReached(iNode) Then
                iCommunityCount += 1
                iCommunity(iCommunityCount) = iNode
            End If
        Next iNode
    End Sub

    ''' <summary>
    ''' As IdentifyCommunityFromSeed for an undirected network: the reverse of each arrow is added
    ''' to the arrays (which must have room for twice iArrowCount) and iArrowCount grows to match.
    ''' </summary>
    Public Sub IdentifyCommunityFromSeedSymmetric(ByVal iSeed As Integer, ByRef iArrowSource() As Integer, ByRef iArrowTarget() As Integer, ByRef iArrowCount As Integer, ByVal iNodeCount As Integer, ByVal iK As Integer, ByRef iCommunity() As Integer, ByRef iCommunityCount As Integer)
        Dim iArrow As Integer, iOriginalArrowCount As Integer = iArrowCount

        For iArrow = 1 To iOriginalArrowCount
            iArrowSource(iOriginalArrowCount + iArrow) = iArrowTarget(iArrow)
            iArrowTarget(iOriginalArrowCount + iArrow) = iArrowSource(iArrow)
        Next iArrow
        iArrowCount = 2 * iOriginalArrowCount
        IdentifyCommunityFromSeed(iSeed, iArrowSource, iArrowTarget, iArrowCount, iNodeCount, iK, iCommunity, iCommunityCount)
    End Sub

    ''' <summary>An edge and its reverse (with no capacity) are stored as the pair 2e, 2e + 1.</summary>
    Private Sub AddFlowEdge(ByVal iFrom As Integer, ByVal iTo As Integer, ByVal lCap As Long, ByRef iEdgeTo() As Integer, ByRef iEdgeNext() As Integer, ByRef lEdgeCap() As Long, ByRef iFirstEdge() As Integer, ByRef iEdgeCount As Integer)
        iEdgeTo(iEdgeCount) = iTo : lEdgeCap(iEdgeCount) = lCap
        iEdgeNext(iEdgeCount) = iFirstEdge(iFrom) : iFirstEdge(iFrom) = iEdgeCount
        iEdgeCount += 1
        iEdgeTo(iEdgeCount) = iFrom : lEdgeCap(iEdgeCount) = 0
        iEdgeNext(iEdgeCount) = iFirstEdge(iTo) : iFirstEdge(iTo) = iEdgeCount
        iEdgeCount += 1
    End Sub

    ''' <summary>
    ''' Breadth-first search from the source (0) over edges with capacity left. bReached marks the
    ''' nodes found and iPathEdge the edge that reached each; True when the sink was reached.
    ''' </summary>
    Private Function b_FindResidualPath(ByVal iSink As Integer, ByRef iEdgeTo() As Integer, ByRef iEdgeNext() As Integer, ByRef lEdgeCap() As Long, ByRef iFirstEdge() As Integer, ByRef iPathEdge() As Integer, ByRef bReached() As Boolean) As Boolean
        Dim iQueue(iSink) As Integer, iHead As Integer = 0, iTail As Integer = 0
        Dim iNode As Integer, iEdge As Integer

        Array.Clear(bReached, 0, bReached.Length)
        bReached(0) = True
        iQueue(iTail) = 0 : iTail += 1
        Do While iHead < iTail
            iNode = iQueue(iHead) : iHead += 1
            iEdge = iFirstEdge(iNode)
            Do While iEdge >= 0
                If lEdgeCap(iEdge) > 0 AndAlso Not bReached(iEdgeTo(iEdge)) Then
                    bReached(iEdgeTo(iEdge)) = True
                    iPathEdge(iEdgeTo(iEdge)) = iEdge
                    iQueue(iTail) = iEdgeTo(iEdge) : iTail += 1
                End If
                iEdge = iEdgeNext(iEdge)
            Loop
        Loop
        Return bReached(iSink)
    End Function
#End Region

#Region "Newman communities"
    ''' <summary>
    ''' Puts the used arrows (iArrowUsed > 0) into an adjacency matrix of arrow counts over the
    ''' nodes that have at least one of them, in ascending node order. bNodeAssignedToMatrix marks
    ''' those nodes and iMatrixNodeCount counts them.
    ''' </summary>
    Public Sub ConvertLinkListToMatrixIgnoringIsolatedNodes(ByRef iArrowSource() As Integer, ByRef iArrowTarget() As Integer, ByRef iArrowUsed() As Integer, ByVal iArrowCount As Integer, ByVal iNodeCount As Integer, ByRef bNodeAssignedToMatrix() As Boolean, ByRef iMatrix(,) As Integer, ByRef iMatrixNodeCount As Integer)
        Dim iMatrixRow(iNodeCount) As Integer, iArrow As Integer, iNode As Integer

        ReDim bNodeAssignedToMatrix(iNodeCount)
        For iArrow = 1 To iArrowCount
            If iArrowUsed(iArrow) > 0 Then
                bNodeAssignedToMatrix(iArrowSource(iArrow)) = True
                bNodeAssignedToMatrix(iArrowTarget(iArrow)) = True
            End If
        Next iArrow
        iMatrixNodeCount = 0
        For iNode = 1 To iNodeCount
            If bNodeAssignedToMatrix(iNode) Then
                iMatrixNodeCount += 1
                iMatrixRow(iNode) = iMatrixNodeCount
            End If
        Next iNode

        ReDim iMatrix(iMatrixNodeCount, iMatrixNodeCount)
        For iArrow = 1 To iArrowCount
            If iArrowUsed(iArrow) > 0 Then
                iMatrix(iMatrixRow(iArrowSource(iArrow)), iMatrixRow(iArrowTarget(iArrow))) += 1
            End If
        Next iArrow
    End Sub

    ''' <summary>Both cells of each pair become their sum (Matrices.ConvertMatrixToSymmetric).</summary>
    Public Sub MakeSymmetricMatrix(ByRef iMatrix(,) As Integer, ByVal iNodeCount As Integer)
        Matrices.ConvertMatrixToSymmetric(iMatrix, iNodeCount)
    End Sub

    ''' <summary>
    ''' Newman's leading-eigenvector method on a symmetric matrix: each of up to iMaxSeparations
    ''' rounds splits every community in two by the signs of the leading eigenvector of its
    ''' modularity matrix, where that eigenvalue exceeds fMinEigenvalue and the split raises the
    ''' modularity. The eigenvector comes from power iteration (until no element moves more than
    ''' fTolerance, at most iMaxIterations steps). iCommunityID(1 To iNodeCount) gets the
    ''' communities 1 To iCommunitiesCount.
    ''' </summary>
    Public Sub MakeNewmanCommunities(ByRef iMatrix(,) As Integer, ByVal iNodeCount As Integer, ByVal fTolerance As Double, ByVal iMaxIterations As Integer, ByVal fMinEigenvalue As Double, ByVal iMaxSeparations As Integer, ByRef iCommunityID() As Integer, ByRef iCommunitiesCount As Integer)
        Dim fDegree(iNodeCount) As Double, fTotalDegree As Double
        Dim iNode As Integer, iOther As Integer, iRound As Integer, iCommunity As Integer, iCommunitiesAtStart As Integer
        Dim bSplit As Boolean

        For iNode = 1 To iNodeCount
            iCommunityID(iNode) = 1
            For iOther = 1 To iNodeCount
                fDegree(iNode) += iMatrix(iNode, iOther)
            Next iOther
            fTotalDegree += fDegree(iNode)
        Next iNode
        iCommunitiesCount = If(iNodeCount > 0, 1, 0)
        If fTotalDegree <= 0 Then Exit Sub

        For iRound = 1 To iMaxSeparations
            bSplit = False
            iCommunitiesAtStart = iCommunitiesCount
            For iCommunity = 1 To iCommunitiesAtStart
                If b_SplitNewmanCommunity(iMatrix, iNodeCount, fDegree, fTotalDegree, iCommunityID, iCommunity, iCommunitiesCount + 1, fTolerance, iMaxIterations, fMinEigenvalue) Then
                    iCommunitiesCount += 1
                    bSplit = True
                End If
            Next iCommunity
            If Not bSplit Then Exit For
        Next iRound
    End Sub

    ''' <summary>
    ''' Splits community iCommunity, moving its nodes on the negative side of the leading
    ''' eigenvector to iNewCommunity. False (and no change) when the community is indivisible.
    ''' </summary>
    Private Function b_SplitNewmanCommunity(ByRef iMatrix(,) As Integer, ByVal iNodeCount As Integer, ByRef fDegree() As Double, ByVal fTotalDegree As Double, ByRef iCommunityID() As Integer, ByVal iCommunity As Integer, ByVal iNewCommunity As Integer, ByVal fTolerance As Double, ByVal iMaxIterations As Integer, ByVal fMinEigenvalue As Double) As Boolean
        Dim iMember(iNodeCount) As Integer, iSize As Integer, iNode As Integer, i As Integer, j As Integer
        For iNode = 1 To iNodeCount
            If iCommunityID(iNode) = iCommunity Then
                iSize += 1
                iMember(iSize) = iNode
            End If
        Next iNode
        If iSize < 2 Then Return False

        'Generalised modularity matrix of the community: B(i,j) - delta(i,j) * sum over the community of B(i,l)
        Dim fB(iSize, iSize) As Double, fShift As Double, fRowSum As Double, fAbsSum As Double
        For i = 1 To iSize
            fRowSum = 0
            For j = 1 To iSize
                fB(i, j) = iMatrix(iMember(i), iMember(j)) - fDegree(iMember(i)) * fDegree(iMember(j)) / fTotalDegree
                fRowSum += fB(i, j)
            Next j
            fB(i, i) -= fRowSum
            fAbsSum = 0
            For j = 1 To iSize
                fAbsSum += Math.Abs(fB(i, j))
            Next j
            If fAbsSum > fShift Then fShift = fAbsSum
        Next i

        'Power iteration on B + shift * I, whose leading eigenvector is that of B's largest eigenvalue
        Dim fVector(iSize) As Double, fNext(iSize) As Double, fMax As Double, fChange As Double
        Dim rndStart As New Random(iSize)
        Dim iIteration As Integer
        For i = 1 To iSize
            fVector(i) = rndStart.NextDouble() - 0.5
        Next i
        For iIteration = 1 To iMaxIterations
            fMax = 0
            For i = 1 To iSize
                fNext(i) = fShift * fVector(i)
                For j = 1 To iSize
                    fNext(i) += fB(i, j) * fVector(j)
                Next j
                If Math.Abs(fNext(i)) > Math.Abs(fMax) Then fMax = fNext(i)
            Next i
            If fMax = 0 Then Return False
            fChange = 0
            For i = 1 To iSize
                fNext(i) /= fMax
                fChange = Math.Max(fChange, Math.Abs(fNext(i) - fVector(i)))
                fVector(i) = fNext(i)
            Next i
            If fChange < fTolerance Then Exit For
        Next iIteration

        'Eigenvalue (Rayleigh quotient) and the modularity change s'Bs of the split by signs
        Dim fVBV As Double, fVV As Double, fSBS As Double, bPositive(iSize) As Boolean, iPositive As Integer
        For i = 1 To iSize
            bPositive(i) = fVector(i) >= 0
            If bPositive(i) Then iPositive += 1
        Next i
        For i = 1 To iSize
            For j = 1 To iSize
                fVBV += fVector(i) * fB(i, j) * fVector(j)
                fSBS += If(bPositive(i) = bPositive(j), 1, -1) * fB(i, j)
            Next j
            fVV += fVector(i) * fVector(i)
        Next i
        If fVBV / fVV <= fMinEigenvalue OrElse fSBS <= 0.000000001 OrElse iPositive = 0 OrElse iPositive = iSize Then Return False

        For i = 1 To iSize
            If Not bPositive(i) Then iCommunityID(iMember(i)) = iNewCommunity
        Next i
        Return True
    End Function
#End Region

End Class
