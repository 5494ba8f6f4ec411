Partial Public Class Network
    Inherits System.Windows.Forms.Form

#Region "Main Algorithms"

#Region "Frutcherman Reingold"

    ''' <summary>
    ''' Offsets each reciprocal pair of links to opposite sides, so the pair draws as two parallel
    ''' lines instead of one. Twin data is built on first use only. Offsets are cleared every call,
    ''' so nodes that have moved leave no old offsets behind.
    ''' </summary>
    Private Sub CalculateArrowDisplacements()
        'draws double-headed links along the same path stacked on top of one another
        'uses a procedure with linear time complexity

        Dim iA As Integer

        Dim iX As Integer
        Dim iY As Integer
        Dim rTotalWidth As Single
        Dim rLength As Single

        If Not bgArrowTwinsCalculated Then
            Call CalculateArrowTwins()
        End If

        'reset values to 0
        For iA = 1 To igArrowCount
            igArrowDisplaceX(iA) = 0
            igArrowDisplaceY(iA) = 0
        Next iA

        'give twin arrows a unique displacement vector
        For iA = 1 To igArrowCount
            ' Each pair is handled once, from its lower index, and the partner gets the negated
            ' vector. That makes the two drawn lines mirror each other.
            If igArrowTwin(iA) > 0 Then
                If iA < igArrowTwin(iA) Then
                    'determine the direction of the normal/displacement or assign random ones
                    iX = igNodeX(igArrowSource(iA)) - igNodeX(igArrowSource(igArrowTwin(iA)))
                    iY = igNodeY(igArrowSource(iA)) - igNodeY(igArrowSource(igArrowTwin(iA)))

                    ' Coincident endpoints would make rLength zero. Skipping them avoids that
                    ' division, and both offsets keep the 0 set above.
                    If iX = 0 And iY = 0 Then
                        'no displacement is needed to show the arrows as having different origins/paths
                        'sometimes this happens if all nodes move exactly together
                        'in such a case do nothing
                    Else
                        'use the normal
                        'so they do not intersect at the common midpoint
                        rTotalWidth = (fgArrowWidth(igArrowTwin(iA)) + fgArrowWidth(iA)) / 4 + 1

                        'displaces arrow 1
                        rLength = System.Math.Sqrt(iX * iX + iY * iY)
                        ' (iY, -iX) is perpendicular to the link, and dividing by rLength gives it
                        ' a length of rTotalWidth. Assigning to Integer rounds, so with iX = 0, iY
                        ' = 10 and rTotalWidth = 3 the offset is (3, 0) and the twin gets (-3, 0).
                        igArrowDisplaceX(iA) = iY * rTotalWidth / rLength
                        igArrowDisplaceY(iA) = -iX * rTotalWidth / rLength

                        'displace arrow twin
                        igArrowDisplaceX(igArrowTwin(iA)) = -igArrowDisplaceX(iA)
                        igArrowDisplaceY(igArrowTwin(iA)) = -igArrowDisplaceY(iA)
                    End If
                End If
            End If
        Next iA

    End Sub


    ''' <summary>
    ''' Sets the upper bound of every node array to iMaxNodes and every arrow array to iMaxArrows.
    ''' Without bPreserve, contents reset to defaults. Any exception returns False. By then some
    ''' arrays may already have the new size while MAX_NODES or MAX_ARROWS keeps the old one.
    ''' </summary>
    Private Function b_IncreaseNetworkSizeIfPossible( _
            ByRef iMaxNodes As Integer, _
            ByVal iMaxArrows As Integer, _
            ByVal bRedimOnlyIfDifferentDimensions As Boolean, _
            ByRef bPreserve As Boolean) As Boolean

        Try
            If iMaxNodes <> MAX_NODES Or bRedimOnlyIfDifferentDimensions = False Then
                If bPreserve Then
                    ReDim Preserve igNodeX(iMaxNodes)
                    ReDim Preserve igNodeY(iMaxNodes)
                    ReDim Preserve bgNodeSelected(iMaxNodes)
                    ReDim Preserve bgShowNodeName(iMaxNodes)
                    ReDim Preserve bgShowNodeInfo(iMaxNodes)
                    ReDim Preserve fgNodeSize(iMaxNodes)
                    ReDim Preserve igNodeBorderWidth(iMaxNodes)
                    ReDim Preserve cgNodeFill(iMaxNodes)
                    ReDim Preserve cgNodeBoundary(iMaxNodes)
                    ReDim Preserve sgNodeName(iMaxNodes)
                    ReDim Preserve sgNodeInfo(iMaxNodes)
                    ReDim Preserve sgNodeShape(iMaxNodes)
                    ReDim Preserve fngNodeFont(iMaxNodes)
                    ReDim Preserve bgPinNode(iMaxNodes)
                Else
                    ReDim igNodeX(iMaxNodes)
                    ReDim igNodeY(iMaxNodes)
                    ReDim bgNodeSelected(iMaxNodes)
                    ReDim bgShowNodeName(iMaxNodes)
                    ReDim bgShowNodeInfo(iMaxNodes)
                    ReDim fgNodeSize(iMaxNodes)
                    ReDim igNodeBorderWidth(iMaxNodes)
                    ReDim cgNodeFill(iMaxNodes)
                    ReDim cgNodeBoundary(iMaxNodes)
                    ReDim sgNodeName(iMaxNodes)
                    ReDim sgNodeInfo(iMaxNodes)
                    ReDim sgNodeShape(iMaxNodes)
                    ReDim fngNodeFont(iMaxNodes)
                    ReDim bgPinNode(iMaxNodes)
                End If
                ' Recorded only after all fourteen node arrays have been resized.
                MAX_NODES = iMaxNodes
            End If
            If iMaxArrows <> MAX_ARROWS Or bRedimOnlyIfDifferentDimensions = False Then
                If bPreserve Then
                    ReDim Preserve igArrowSource(iMaxArrows)
                    ReDim Preserve igArrowTarget(iMaxArrows)
                    ReDim Preserve igArrowTwin(iMaxArrows)
                    ReDim Preserve igArrowDisplaceX(iMaxArrows)
                    ReDim Preserve igArrowDisplaceY(iMaxArrows)
                    ReDim Preserve fgArrowWidth(iMaxArrows)
                    ReDim Preserve cgArrowColor(iMaxArrows)
                Else
                    ReDim igArrowSource(iMaxArrows)
                    ReDim igArrowTarget(iMaxArrows)
                    ReDim igArrowTwin(iMaxArrows)
                    ReDim igArrowDisplaceX(iMaxArrows)
                    ReDim igArrowDisplaceY(iMaxArrows)
                    ReDim fgArrowWidth(iMaxArrows)
                    ReDim cgArrowColor(iMaxArrows)
                End If
                MAX_ARROWS = iMaxArrows
            End If

        Catch excError As Exception

            Return False

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Skips the first line, then counts every line after the first "*" header longer than 3
    ''' characters. Blank lines are counted too. For *Matrix it returns the cell count of a square
    ''' matrix: a first row "0 1 0 1" has 3 spaces, giving 4 columns and 16.
    ''' </summary>
    Private Function i_CountArrowsInNetworkFileNotMatrix( _
                        ByRef sFilename As String) As Integer
        'note the counting of nodes also uses this file
        Dim sLine As String
        Dim bStartedArrows As Boolean = False
        Dim iArrowCount As Integer
        Dim srIn As IO.StreamReader


        srIn = New IO.StreamReader(sFilename)
        sLine = srIn.ReadLine
        If sLine IsNot Nothing Then sLine = srIn.ReadLine 'using *Matrix starts the file with a nodelabels set

        Do While Not sLine Is Nothing
            If bStartedArrows = True Then
                iArrowCount = iArrowCount + 1
            Else
                If sLine.Length > 3 AndAlso sLine.Substring(0, 1) = "*" Then
                    If sLine.IndexOf("*Matrix") >= 0 Then
                        'When the node count of a matrix is achieved:
                        'remove node labels
                        If sLine IsNot Nothing Then sLine = srIn.ReadLine

                        Dim iSpaces As Integer = i_CountMatchingCharsInString(sLine, " ")

                        srIn.Close()
                        Application.DoEvents()

                        Return (iSpaces + 1) * (iSpaces + 1)
                    Else
                        bStartedArrows = True
                    End If
                End If
            End If

            sLine = srIn.ReadLine

        Loop

        srIn.Close()
        Application.DoEvents()

        Return iArrowCount

    End Function

    Private Function i_IdentifyClosestArrow(ByVal iX As Integer, ByVal iY As Integer, ByVal fMinDistance As Single) As Integer
        'Returns the closest arrow IF the distance is less than or equal to rMinDistance
        Dim iTargetX As Integer
        Dim iTargetY As Integer
        Dim iA As Integer
        Dim iSourceX As Integer
        Dim iSourceY As Integer
        Dim fDistance2 As Single
        Dim rT As Single
        Dim iM As Integer
        Dim iNn As Integer
        Dim iP As Integer
        Dim iQ As Integer
        Dim rT2 As Single
        Dim iMinArrow As Integer

        'calculates the distance from the point (iX, iY) to each arrow
        fDistance2 = 1000000000.0!
        For iA = 1 To igArrowCount
            'calculates the points on the extension of the arrow that are collinear with the click
            iSourceX = igNodeX(igArrowSource(iA))
            iTargetX = igNodeX(igArrowTarget(iA))
            iSourceY = igNodeY(igArrowSource(iA))
            iTargetY = igNodeY(igArrowTarget(iA))

            ' Only links whose bounding box contains the point are measured.
            If (iX >= iSourceX And iX <= iTargetX) Or (iX <= iSourceX And iX >= iTargetX) Then
                If (iY >= iSourceY And iY <= iTargetY) Or (iY <= iSourceY And iY >= iTargetY) Then
                    'if within the four lines supporting the arrow calculate the distance
                    iM = iTargetX - iSourceX
                    iNn = iTargetY - iSourceY

                    ' A zero-length link would divide by zero, so it is skipped.
                    If iM = 0 AndAlso iNn = 0 Then GoTo JumpNext

                    ' Projection of the point onto the link, with 0 at the source and 1 at the
                    ' target. For source (0,0), target (10,0) and point (4,3), rT is 0.4, the foot
                    ' is (4,0) and the squared distance is 9.
                    rT = ((iM * (iX - iSourceX) + iNn * (iY - iSourceY)) / (iM * iM + iNn * iNn))

                    iP = iSourceX + rT * iM
                    iQ = iSourceY + rT * iNn

                    rT2 = (iP - iX) ^ 2 + (iQ - iY) ^ 2
                    ' A strict < keeps the lowest-index link among equal distances.
                    If rT2 < fDistance2 Then
                        iMinArrow = iA
                        fDistance2 = rT2
                    End If

                End If
            End If
JumpNext:
        Next iA

        ' 0 means no link's bounding box contained the point.
        If iMinArrow = 0 Then Return 0

        fMinDistance = fMinDistance * fMinDistance
        If fDistance2 < fMinDistance Then
            Return iMinArrow
        End If

        Return 0

    End Function

#End Region


#Region "Arrow twins"

    Private Sub CalculateArrowTwins()
        'Marks arrow twins in the arrow data set of the loaded network

        Dim iArrow1 As Integer
        Dim iArrow2 As Integer
        Dim bIsTwin As Boolean

        'Mark the appropriate arrows as twins
        For iArrow1 = 1 To igArrowCount

            'Arrow1 is already marked as a twin
            bIsTwin = False

            ' Keeps a stored twin only if it still reverses this arrow, so stale indices from
            ' earlier data are searched again.
            If igArrowTwin(iArrow1) > 0 Then
                If igArrowSource(iArrow1) = igArrowTarget(igArrowTwin(iArrow1)) Then
                    If igArrowTarget(iArrow1) = igArrowSource(igArrowTwin(iArrow1)) Then
                        bIsTwin = True
                    End If
                End If
            End If

            'Try a determining a twin arrow
            If Not bIsTwin Then
                ' Only later arrows are searched, because earlier arrows have already written
                ' their pairing back into this slot.
                For iArrow2 = iArrow1 + 1 To igArrowCount
                    If igArrowSource(iArrow1) = igArrowTarget(iArrow2) Then
                        If igArrowSource(iArrow2) = igArrowTarget(iArrow1) Then
                            bIsTwin = True
                            igArrowTwin(iArrow1) = iArrow2
                            Exit For
                        End If
                    End If
                Next iArrow2
            End If

            If Not bIsTwin Then
                igArrowTwin(iArrow1) = 0
            Else
                ' Writes the pairing in both directions so the later arrow passes the check above
                ' when its turn comes.
                igArrowTwin(igArrowTwin(iArrow1)) = iArrow1
            End If

        Next iArrow1

        bgArrowTwinsCalculated = True

    End Sub

    ''' <summary>
    ''' Scans the arrays directly and never reads igArrowTwin. It prefers lower indices and returns
    ''' 0 when there is no reverse arrow.
    ''' </summary>
    Private Function i_GetArrowTwin(ByVal iArrow As Integer) As Integer
        'Assumes that arrow twins have been calculated
        Dim iArrow2 As Integer

        For iArrow2 = 1 To iArrow - 1
            If igArrowSource(iArrow) = igArrowTarget(iArrow2) Then
                If igArrowSource(iArrow2) = igArrowTarget(iArrow) Then
                    Return iArrow2
                End If
            End If
        Next iArrow2

        For iArrow2 = iArrow + 1 To igArrowCount
            If igArrowSource(iArrow) = igArrowTarget(iArrow2) Then
                If igArrowSource(iArrow2) = igArrowTarget(iArrow) Then
                    Return iArrow2
                End If
            End If
        Next iArrow2

        Return 0

    End Function


#End Region

#Region "Fruchterman Reingold"
    ''' <summary>
    ''' Runs exactly 50 cooling rounds and moves nodes in place. Pinned and unused nodes never move.
    ''' </summary>
    Private Sub MakeFruchtermanReingoldLayout( _
            ByRef iNodeX() As Integer, _
            ByRef iNodeY() As Integer, _
            ByRef bPinNode() As Boolean, ByRef bUseNode() As Boolean, ByRef iNodeCount As Integer, _
            ByRef iArrowSource() As Integer, ByRef iArrowTarget() As Integer, ByRef fArrowWidth() As Single, ByRef iArrowCount As Integer, _
            ByVal iMinX As Integer, ByVal iMinY As Integer, ByVal iMaxX As Integer, ByVal iMaxY As Integer, ByVal fKModifier As Single, _
            ByVal bBoundNetworkByCircle As Boolean)

        If iNodeCount < 2 Then Exit Sub

        'algorithm based on "Graph Drawing by Force-directed Placement"
        'Software-Practice And Experience, Vol. 21(11), 1129-1164 (November 1991)

        Dim iNn As Integer
        Dim iM As Integer
        Dim iC As Integer
        Dim deltaX As Integer
        Dim deltaY As Integer
        Dim rArea As Integer
        Dim rK As Single 'distance between nodes for a balanced distribution
        Dim rKSquared As Single

        Dim rX(iNodeCount) As Single
        Dim rY(iNodeCount) As Single

        'functions
        Dim rR_ij As Single 'distance between i and j
        Dim rH_ij As Single 'force of attraction between i and j
        Dim rF_ij As Single 'force of repulsion between i and j
        Dim rE_ij As Single 'normalized vector from i to j

        'distance constraint
        Dim rMinDistance As Single
        Dim rOptimalDistance As Single
        Dim rLowerCutOffDistance As Integer
        Dim iAreaRoot As Integer

        rArea = (iMaxX - iMinX) * (iMaxY - iMinY)

        'Bound network
        Dim iCenterX As Integer
        Dim iCenterY As Integer
        Dim rNetworkRadius As Single
        Dim rR As Single
        Dim rBoundDistance As Single

        'allows the input of a bounding region for a network as parameters
        iCenterX = (iMinX + iMaxX) / 2
        iCenterY = (iMinY + iMaxY) / 2
        rNetworkRadius = Math.Min(iMaxX - iMinX, iMaxY - iMinY) / 2

        'compute constants
        rK = Math.Sqrt(rArea / iNodeCount) * fKModifier
        rKSquared = rK * rK
        rOptimalDistance = 1 / rK

        'initialize
        Dim iI As Integer
        Dim rArrow As Single
        Dim rArrowWeight As Single
        ' The widest link normalises weights into (0, 1]. If every width is zero or below, 1 is
        ' used so the division stays valid.
        For iI = 1 To iArrowCount
            If rArrow < fArrowWidth(iI) Then
                rArrow = fArrowWidth(iI)
            End If
        Next iI
        If rArrow <= 0 Then rArrow = 1

        iAreaRoot = Math.Sqrt(rArea)

        'cool
        For iNn = 1 To 50
            ' The step cap shrinks each round. For an 800x600 region the root is 693, so the cap
            ' is 694 in round 1 and falls to 15 in round 50.
            rLowerCutOffDistance = 1 + iAreaRoot / iNn
            'compute repulsive forces
            For iM = 1 To iNodeCount
                If bPinNode(iM) = False Then
                    rX(iM) = 0
                    rY(iM) = 0
                    For iC = 1 To iNodeCount
                        If iC <> iM And bUseNode(iC) And bUseNode(iM) Then
                            deltaX = iNodeX(iM) - iNodeX(iC)
                            deltaY = iNodeY(iM) - iNodeY(iC)

                            rMinDistance = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
                            ' Coincident nodes are treated as 1 apart to avoid dividing by zero.
                            If rMinDistance = 0 Then rMinDistance = 1

                            If deltaX <> 0 Or deltaY <> 0 Then
                                'apply repulsive forces
                                rX(iM) = rX(iM) + deltaX / rMinDistance * rKSquared / rMinDistance
                                rY(iM) = rY(iM) + deltaY / rMinDistance * rKSquared / rMinDistance
                            Else
                                rX(iM) = rX(iM) + (Rnd() * 10 - 5)
                                rY(iM) = rY(iM) + (Rnd() * 10 - 5)
                            End If
                        End If
                    Next iC
                End If
            Next iM

            'compute attractive forces
            For iI = 1 To iArrowCount
                iM = iArrowSource(iI)
                iC = iArrowTarget(iI)
                If bUseNode(iC) And bUseNode(iM) Then
                    'nodes must be visible
                    'apply force to both nodes

                    deltaX = iNodeX(iM) - iNodeX(iC)
                    deltaY = iNodeY(iM) - iNodeY(iC)

                    'apply attractive forces based on distance
                    rR_ij = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)

                    'add a multiplier based on the arrow value defined in the data
                    If chkUseArrowWidthsInFR.Checked Then
                        rArrowWeight = fArrowWidth(iI) / rArrow
                    Else
                        rArrowWeight = 1
                    End If

                    ' The source is pulled toward the target, and the target toward the source, by
                    ' equal amounts.
                    rX(iM) = rX(iM) - deltaX * rR_ij * rOptimalDistance * rArrowWeight
                    rY(iM) = rY(iM) - deltaY * rR_ij * rOptimalDistance * rArrowWeight

                    rX(iC) = rX(iC) + deltaX * rR_ij * rOptimalDistance * rArrowWeight
                    rY(iC) = rY(iC) + deltaY * rR_ij * rOptimalDistance * rArrowWeight
                End If
            Next iI

            'displace the points slightly
            For iM = 1 To iNodeCount
                If bUseNode(iM) AndAlso bPinNode(iM) = False Then
                    rR = Math.Sqrt(rX(iM) * rX(iM) + rY(iM) * rY(iM))
                    ' Larger moves keep their direction but are cut to the cap length.
                    If rR < rLowerCutOffDistance Then
                        iNodeX(iM) = iNodeX(iM) + rX(iM)
                        iNodeY(iM) = iNodeY(iM) + rY(iM)
                    Else
                        iNodeX(iM) = iNodeX(iM) + rX(iM) / rR * rLowerCutOffDistance
                        iNodeY(iM) = iNodeY(iM) + rY(iM) / rR * rLowerCutOffDistance
                    End If

                    If bBoundNetworkByCircle Then
                        'Keep network in its place
                        rBoundDistance = Math.Sqrt((iNodeX(iM) - iCenterX) ^ 2 + (iNodeY(iM) - iCenterY) ^ 2)
                        ' Nodes outside the circle are pulled back onto it. Its radius is half the
                        ' region's shorter side.
                        If rBoundDistance > rNetworkRadius Then
                            iNodeX(iM) = iCenterX + (iNodeX(iM) - iCenterX) * rNetworkRadius / rBoundDistance
                            iNodeY(iM) = iCenterY + (iNodeY(iM) - iCenterY) * rNetworkRadius / rBoundDistance
                        End If
                    End If
                End If
            Next iM

            If mnuFRShowEachIteration.Checked Then Me.Invalidate()
            ' DoEvents lets the repaint show each round, and other event handlers may run
            ' mid-layout.
            Application.DoEvents()
        Next iNn

    End Sub


#End Region


#Region "KamadaKawai"

    ''' <summary>
    ''' Moves one node at a time, the one with the largest gradient, by Newton steps. It stops when
    ''' that node's energy is below rThreshold or the step count passes 50000.
    ''' </summary>
    Private Sub MakeKamadaKawaiLayout( _
           ByRef iNodeX() As Integer, _
           ByRef iNodeY() As Integer, _
           ByRef bPinNode() As Boolean, ByRef bUseNode() As Boolean, ByRef iNodeCount As Integer, _
           ByRef iArrowSource() As Integer, ByRef iArrowTarget() As Integer, ByRef fArrowWidth() As Single, ByRef iArrowCount As Integer, _
           ByVal iMinX As Integer, ByVal iMinY As Integer, ByVal iMaxX As Integer, ByVal iMaxY As Integer)

        If iNodeCount < 2 Then Exit Sub

        Dim iI As Integer
        Dim iJ As Integer

        Dim rMinDimension As Integer
        Dim rK As Double 'spring constant
        Dim rD_ij(,) As Double 'graph theoretic distance
        Dim rL_ij(,) As Integer 'arrows between i and j (signed: direction), (0 = node only)
        Dim rK_ij(,) As Double '= rK / (rD_ij(i, j) ^ 2)
        Dim rL_ij_prime(,) As Double '= rMinDimension * rD_ij(i, j)

        'var 10
        Dim rDEdX_m() As Double
        Dim rDEdY_m() As Double
        Dim rD2Ed2X_m As Double 'change in change in external potential energy...
        Dim rD2Ed2Y_m As Double
        Dim rD2EdynamicdXdY_m As Double

        'Variable 11
        'find the overall derivative of the potential energy with respect to each node ....
        '(m node, and that node's coordinates (x,y)_m
        Dim rNodeEnergy() As Double
        Dim rEnergy(,) As Double 'matrix
        Dim rEnergyInverse(,) As Double 'matrix

        Dim rDeltaX_m As Double
        Dim rDeltaY_m As Double

        Dim bAt_Pm As Boolean
        Dim bAt_Eps As Boolean
        Dim iIterationCount As Integer

        Dim rThreshold As Double
        Dim iThresholdIndex As Integer

        rMinDimension = Math.Min(iMaxX - iMinX, iMaxY - iMinY)
        rK = 10
        rThreshold = 2

        ReDim rEnergy(2, 2) : ReDim rEnergyInverse(2, 2)
        ReDim rD_ij(iNodeCount, iNodeCount) : ReDim rL_ij(iNodeCount, iNodeCount)
        ReDim rK_ij(iNodeCount, iNodeCount) : ReDim rL_ij_prime(iNodeCount, iNodeCount)
        ReDim rDEdX_m(iNodeCount) : ReDim rDEdY_m(iNodeCount)
        ReDim rNodeEnergy(iNodeCount)

        '1. calculate the shortest paths between all nodes:
        FindAndCountAllShortestPathLengthsForLoadedNetwork(True, True, 100000, rD_ij, rL_ij)

        For iI = 1 To iNodeCount
            For iJ = 1 To iNodeCount
                ' Pairs at or beyond the 100000 cap passed to the path search count as
                ' unreachable. They get zero stiffness and zero rest length, so they exert no
                ' force.
                If rD_ij(iI, iJ) >= 100000 Then rD_ij(iI, iJ) = 0
                If rD_ij(iI, iJ) = 0 Then
                    rK_ij(iI, iJ) = 0
                Else
                    ' Stiffness falls with the square of the hop count: 1 hop gives 10, and 2 hops
                    ' give 2.5.
                    rK_ij(iI, iJ) = rK / (rD_ij(iI, iJ) ^ 2)
                End If

                If rD_ij(iI, iJ) = 0 Then
                    rL_ij_prime(iI, iJ) = 0
                Else
                    ' Rest length is the shorter side of the region per hop. In a 600 pixel high
                    ' region, 2 hops rest at 1200 pixels.
                    rL_ij_prime(iI, iJ) = rMinDimension * rD_ij(iI, iJ)
                End If
            Next iJ
        Next iI

        'Main loop:
        'Implements the if(true) while(true) structure of KK's algorithm

        Do

            'Identification

            For iI = 1 To iNodeCount

                rDEdX_m(iI) = 0
                rDEdY_m(iI) = 0
                For iJ = 1 To iNodeCount
                    If iJ <> iI AndAlso (igNodeX(iI) <> igNodeX(iJ) OrElse igNodeY(iI) <> igNodeY(iJ)) Then
                        'Collect vector forces along the link ij
                        rDEdX_m(iI) = rDEdX_m(iI) + rK_ij(iI, iJ) * (igNodeX(iI) - igNodeX(iJ) _
                            - rL_ij_prime(iI, iJ) * (igNodeX(iI) - igNodeX(iJ)) / Math.Sqrt((igNodeX(iI) - igNodeX(iJ)) ^ 2 + (igNodeY(iI) - igNodeY(iJ)) ^ 2))

                        rDEdY_m(iI) = rDEdY_m(iI) + rK_ij(iI, iJ) * (igNodeY(iI) - igNodeY(iJ) _
                             - rL_ij_prime(iI, iJ) * (igNodeY(iI) - igNodeY(iJ)) / Math.Sqrt((igNodeX(iI) - igNodeX(iJ)) ^ 2 + (igNodeY(iI) - igNodeY(iJ)) ^ 2))
                    End If
                Next iJ
                'Derivative of dE/dxm

                'Differences in energy result from the number of arrows, lengths, and directions
                rNodeEnergy(iI) = Math.Sqrt(rDEdX_m(iI) ^ 2 + rDEdY_m(iI) ^ 2)
            Next iI

            'Find the node with the largest energy.
            'This node is flagged as being the one to move this round.
            iThresholdIndex = i_FindLargestNumberInArray(rNodeEnergy, 1, igNodeCount)

            'Termination
            Do
                rD2Ed2X_m = 0
                rD2Ed2Y_m = 0
                rD2EdynamicdXdY_m = 0
                ' The chosen node's gradient is rebuilt from zero on each inner step because its
                ' position has just changed.
                rDEdX_m(iThresholdIndex) = 0
                rDEdY_m(iThresholdIndex) = 0
                iIterationCount = iIterationCount + 1

                'Energy
                'DEdX_m sums all forces experienced by a selected node m
                'Forces between nodes i and j are modeled as a spring 
                'where the attraction between the nodes increases as 
                'the distance from the rest length increases
                '(based on Hooke's law, 
                'Graph theoretic distance is the rest length between nodes
                For iI = 1 To igNodeCount
                    If iI <> iThresholdIndex AndAlso (igNodeX(iThresholdIndex) <> igNodeX(iI) OrElse igNodeY(iThresholdIndex) <> igNodeY(iI)) Then
                        rDEdX_m(iThresholdIndex) = rDEdX_m(iThresholdIndex) + rK_ij(iThresholdIndex, iI) * (igNodeX(iThresholdIndex) - igNodeX(iI) _
                           - rL_ij_prime(iThresholdIndex, iI) * (igNodeX(iThresholdIndex) - igNodeX(iI)) / Math.Sqrt((igNodeX(iThresholdIndex) - igNodeX(iI)) ^ 2 + (igNodeY(iThresholdIndex) - igNodeY(iI)) ^ 2))

                        rDEdY_m(iThresholdIndex) = rDEdY_m(iThresholdIndex) + rK_ij(iThresholdIndex, iI) * (igNodeY(iThresholdIndex) - igNodeY(iI) _
                         - rL_ij_prime(iThresholdIndex, iI) * (igNodeY(iThresholdIndex) - igNodeY(iI)) / Math.Sqrt((igNodeX(iThresholdIndex) - igNodeX(iI)) ^ 2 + (igNodeY(iThresholdIndex) - igNodeY(iI)) ^ 2))

                        rD2Ed2X_m = rD2Ed2X_m + rK_ij(iThresholdIndex, iI) _
                           * (1 - rL_ij_prime(iThresholdIndex, iI) * (igNodeY(iThresholdIndex) - igNodeY(iI)) ^ 2 / ((igNodeX(iThresholdIndex) - igNodeX(iI)) ^ 2 + (igNodeY(iThresholdIndex) - igNodeY(iI)) ^ 2) ^ 1.5)
                        'the second partial derivative is thus equal to
                        rD2Ed2Y_m = rD2Ed2Y_m + rK_ij(iThresholdIndex, iI) _
                           * (1 - rL_ij_prime(iThresholdIndex, iI) * (igNodeX(iThresholdIndex) - igNodeX(iI)) ^ 2 / ((igNodeX(iThresholdIndex) - igNodeX(iI)) ^ 2 + (igNodeY(iThresholdIndex) - igNodeY(iI)) ^ 2) ^ 1.5)

                        rD2EdynamicdXdY_m = rD2EdynamicdXdY_m + rK_ij(iThresholdIndex, iI) _
                             * (rL_ij_prime(iThresholdIndex, iI) * (igNodeX(iThresholdIndex) - igNodeX(iI)) * (igNodeY(iThresholdIndex) - igNodeY(iI)) / ((igNodeX(iThresholdIndex) - igNodeX(iI)) ^ 2 + (igNodeY(iThresholdIndex) - igNodeY(iI)) ^ 2) ^ 1.5)
                    End If
                Next iI

                '3. Compute movement.
                rEnergy(1, 1) = rD2Ed2X_m
                rEnergy(2, 2) = rD2Ed2Y_m
                rEnergy(1, 2) = rD2EdynamicdXdY_m
                rEnergy(2, 1) = rD2EdynamicdXdY_m
                If Not Matrices.f_Calculate2x2MatrixInverse(rEnergy, rEnergyInverse) Then
                    MsgBox("Warning! K-K terminated early due to singular matrix.")
                    ' Exit Sub ends the whole layout, leaving both loops.
                    Exit Sub
                End If

                rDeltaX_m = -rDEdX_m(iThresholdIndex) * rEnergyInverse(1, 1) + -rDEdY_m(iThresholdIndex) * rEnergyInverse(1, 2)
                rDeltaY_m = -rDEdX_m(iThresholdIndex) * rEnergyInverse(2, 1) + -rDEdY_m(iThresholdIndex) * rEnergyInverse(2, 2)

                ' Positions are Integer, so a step under half a pixel in each axis leaves the node
                ' where it was.
                igNodeX(iThresholdIndex) = igNodeX(iThresholdIndex) + rDeltaX_m
                igNodeY(iThresholdIndex) = igNodeY(iThresholdIndex) + rDeltaY_m

                ' The same counter runs across both loops, so 50000 inner steps in total end the
                ' whole layout.
                bAt_Eps = (Math.Abs(rDeltaX_m) + Math.Abs(rDeltaY_m)) < 2 Or iIterationCount > 50000
            Loop Until bAt_Eps

            ' Tests the energy from the identification pass, measured before this node was moved.
            bAt_Pm = rNodeEnergy(iThresholdIndex) < rThreshold Or iIterationCount > 50000
        Loop Until bAt_Pm

    End Sub

#End Region

#Region "Circular graph"


    Private Sub MakeCircularLayout( _
            ByRef iNodeX() As Integer, _
            ByRef iNodeY() As Integer, _
            ByRef bPinNode() As Boolean, _
            ByVal iNodeCount As Integer, _
            ByVal iMinX As Integer, ByVal iMinY As Integer, ByVal iMaxX As Integer, ByVal iMaxY As Integer)

        Dim iI As Integer
        Dim iCenterX As Integer
        Dim iCenterY As Integer
        Dim rRadius As Single 'of network
        Dim rR As Single

        iCenterX = (iMinX + iMaxX) / 2
        iCenterY = (iMinY + iMaxY) / 2
        rRadius = Math.Min(iMaxX - iMinX, iMaxY - iMinY) / 2

        'limit based on size of the network
        rR = Math.Sqrt((iMaxX - iMinX) ^ 2 + (iMaxY - iMinY) ^ 2) / 4
        If rR < rRadius Then rRadius = rR

        For iI = 1 To iNodeCount
            If bPinNode(iI) = False Then
                ' Node i sits at angle 2πi/n, so node n lands at (cx, cy + r). A pinned node keeps
                ' its position but still leaves its slot empty.
                iNodeX(iI) = iCenterX + rRadius * Math.Sin(2 * Math.PI * iI / iNodeCount)
                iNodeY(iI) = iCenterY + rRadius * Math.Cos(2 * Math.PI * iI / iNodeCount)
            End If
        Next iI

    End Sub
#End Region

#Region "Rndom graph"

    Private Sub MakeRandomLayout(ByRef iNodeX() As Integer, ByRef iNodeY() As Integer, ByRef bPinNode() As Boolean, ByVal iNodeCount As Integer, ByVal iMinX As Integer, ByVal iMinY As Integer, ByVal iMaxX As Integer, ByVal iMaxY As Integer)

        Dim iI As Integer

        For iI = 1 To iNodeCount
            If bPinNode(iI) = False Then
                ' Rnd is in [0, 1), and rounding to Integer can still reach the maximum. No
                ' Randomize here, so the sequence continues from the last seed.
                iNodeX(iI) = iMinX + Rnd() * (iMaxX - iMinX)
                iNodeY(iI) = iMinY + Rnd() * (iMaxY - iMinY)
            End If
        Next iI
    End Sub
#End Region

#End Region


#Region "Node Layouts"

#Region "Load subset and set layout"


    ''' <summary>
    ''' Writes into existing arrays without resizing them, so they must already hold iNodes and
    ''' iArrows entries. Duplicate and reciprocal links can occur, but self loops cannot.
    ''' </summary>
    Private Sub LoadRandomGraph(ByVal iNodes As Integer, ByVal iArrows As Integer)

        Dim iNode As Integer
        Dim iArrow As Integer
        Dim iScreenx1 As Integer
        Dim iScreeny1 As Integer
        Dim iScreenx2 As Integer
        Dim iScreeny2 As Integer

        'sets the graph name (used when saving it)
        Call GetScreenDimensions(iScreenx1, iScreeny1, iScreenx2, iScreeny2, False)

        sgGraphName = "Random graph"

        igNodeCount = iNodes
        igArrowCount = iArrows
        'end initialization

        Randomize()

        'Nodes: Random
        For iNode = 1 To igNodeCount
            igNodeX(iNode) = iScreenx1 + Rnd() * (iScreenx2 - iScreenx1)
            igNodeY(iNode) = iScreeny1 + Rnd() * (iScreeny2 - iScreeny1)
            ' Node sizes fall between 0 and 50.
            fgNodeSize(iNode) = Rnd() * (50)
            cgNodeFill(iNode) = Color.CornflowerBlue
            cgNodeBoundary(iNode) = Color.Black
            igNodeBorderWidth(iNode) = 1
            sgNodeName(iNode) = iNode.ToString
            bgPinNode(iNode) = False
        Next iNode

        'arrows: random with replacement
        For iArrow = 1 To iArrows
            ' Rounding gives 1 to igNodeCount, with the end values drawn half as often as the
            ' others.
            igArrowSource(iArrow) = 1 + Rnd() * (igNodeCount - 1)
            Do
                ' With a single node every draw equals the source, so at least two nodes are
                ' required.
                igArrowTarget(iArrow) = 1 + Rnd() * (igNodeCount - 1)
            Loop While igArrowTarget(iArrow) = igArrowSource(iArrow)
            fgArrowWidth(iArrow) = 1 + Rnd() * 8
            cgArrowColor(iArrow) = Color.BurlyWood
        Next iArrow

        ShowGraphInfo()
    End Sub

    Private Sub AutomaticallyAdjustNodeSizesOnScreen()
        'adjusts the node sizes such that they cover optimal/nearly optimal percent
        'of the screen.

        Dim iNn As Integer
        Dim rSm As Double 'max node size

        If igNodeCount < 1 Then Exit Sub

        For iNn = 1 To igNodeCount
            If fgNodeSize(iNn) > rSm Then rSm = fgNodeSize(iNn)
        Next iNn
        ' This also avoids dividing by zero when every size is 0.
        If rSm < 1 Then Exit Sub 'do not update value if the maximum size is very low

        ' The slider becomes 200 divided by the square root of the largest size: 25 gives 40, and
        ' 100 gives 20. The value must lie within the scrollbar's Minimum and Maximum, or the
        ' assignment throws.
        hsbNodeSize.Value = CInt(Fix(200 / Math.Sqrt(rSm)))


    End Sub

    Private Sub automaticallyAdjustArrowWidthsOnScreen()

        If igArrowCount < 1 Then Exit Sub

    End Sub


#End Region


#End Region


End Class
