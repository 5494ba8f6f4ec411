' Works out the on-screen extent of the node drawing, moves and stretches the layout to fit the
' form, and deletes or unpins selected nodes. It also selects communities or reachable sets by
' passing the arrow lists to GSAE routines, adds reverse arrows to make the network symmetric, and
' recolours or reshapes nodes from integer IDs. All of it reads and writes the form's shared
' 1-based arrays: node positions, names, selection flags, arrow sources and targets, widths and
' colours. GSAE community calls are preceded by SortArrowsBySourceNodeIfNecessary, and colour
' results go through ColourNodes so that IDs map to palette entries.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Math
Imports System
Imports System.Drawing.Drawing2D
Imports System.IO

Partial Public Class Network
    Inherits System.Windows.Forms.Form

    'Draw styles

    'Properties of the nodes in the network

    'Properties of the links between nodes in the network

    'Extent of things, used partly to save them to file, and partly to re-calculate things for stretching etc

    Private Sub NetworkDimensions(Optional ByVal bShowMessage As Boolean = True, Optional ByRef iMinX As Integer = 0, Optional ByRef iMinY As Integer = 0, Optional ByRef iMaxX As Integer = 0, Optional ByRef iMaxY As Integer = 0, Optional ByRef iTextOffset As Integer = 0)
        'Returns (in dots) the dimensions of the entire network

        Dim iNode As Integer ' Node loop
        Dim iNodeRadius As Integer ' Used to save repeated calls to f_NodeRadiusDrawn()
        Dim iTextSkip As Integer
        Dim iTextWidth As Integer
        Dim iTextEnd As Integer
        Dim iMaxTextX As Integer
        Dim SizeF As New SizeF

        Dim iScreenMinX, iScreenMinY, iScreenMaxX, iScreenMaxY As Integer

        ' Only iScreenMinX is used afterwards, to make the X extents relative to the screen's left
        ' edge; the Y extents stay in node coordinates.
        GetScreenDimensions(iScreenMinX, iScreenMinY, iScreenMaxX, iScreenMaxY, False)

        'Get the drawing object & fonts
        Dim g As Graphics = Me.CreateGraphics

        ' The line height is measured from node 1's name and padded by 25%, then used as a fixed
        ' label allowance for every node. For example, a height of 16 gives iTextSkip = 20.
        SizeF = g.MeasureString(sgNodeName(1), fntgDefaultFont)
        iTextSkip = CInt(SizeF.Height * 1.25)

        'Initialise maxima and minima
        iMinX = igNodeX(1)
        ' Extents start from node 1's stored position. If igNodeCount is 0, the loop is skipped
        ' and this position is the result.
        iMaxX = igNodeX(1)
        iMinY = igNodeY(1)
        iMaxY = igNodeY(1)

        For iNode = 1 To igNodeCount

            iNodeRadius = CInt(f_NodeRadiusDrawn(iNode))
            ' Each node reserves 10 + iTextSkip dots, widened to its diameter if that is larger.
            ' For example, radius 15 and iTextSkip 20 give 30, which equals the diameter 30, so 30
            ' is kept.
            iTextWidth = 10 + iTextSkip

            If iTextWidth < 2 * iNodeRadius Then
                iTextWidth = 2 * iNodeRadius
            End If

            ' The minimum edges are pushed out only by the node radius, while the right and bottom
            ' edges use the larger iTextWidth allowance.
            If igNodeX(iNode) - iNodeRadius < iMinX Then iMinX = igNodeX(iNode) - iNodeRadius
            If igNodeY(iNode) - iNodeRadius < iMinY Then iMinY = igNodeY(iNode) - iNodeRadius

            If igNodeX(iNode) + iTextWidth > iMaxX Then iMaxX = igNodeX(iNode) + iTextWidth
            If igNodeX(iNode) + iTextWidth > iMaxTextX Then iMaxTextX = igNodeX(iNode) + iTextWidth
            If igNodeY(iNode) + iTextWidth > iMaxY Then iMaxY = igNodeY(iNode) + iTextWidth

            If mnuDrawNodeNames.Checked = True Then
                SizeF = g.MeasureString(s_NodeNameOnly(iNode), fntgDefaultFont)
                ' A label is taken to start half a radius right of the node centre, with its
                ' measured width padded by 25%. For example, X = 100, radius 10 and width 80 give
                ' 100 + 5 + 100 = 205.
                iTextEnd = CInt(igNodeX(iNode) + iNodeRadius / 2 + SizeF.Width * 1.25)
                If iTextEnd > iMaxX Then iMaxX = iTextEnd
            End If

            If mnuDrawNodeURLs.Checked = True Then
                SizeF = g.MeasureString(s_NodeURLOnly(iNode), fntgDefaultFont)
                iTextEnd = CInt(igNodeX(iNode) + iNodeRadius / 2 + SizeF.Width * 1.25)
                If iTextEnd > iMaxX Then iMaxX = iTextEnd
            End If

        Next iNode

        ' Both X extents are shifted by the screen's left edge; the Y extents are left unshifted.
        iMinX = iMinX - iScreenMinX
        iMaxX = iMaxX - iScreenMinX

        ' Shows a diagnostic box that mixes these computed extents with igMinDrawnX/Y and
        ' igMaxDrawnX/Y, which were recorded elsewhere, converted to inches.
        If bShowMessage = True Then
            MsgBox("Dots per inch horizontal (X) " & g.DpiX & vbNewLine _
                   & "Form Width (dots) " & Me.Width & ", Form Width (inches) = " & Me.Width / g.DpiX & vbNewLine _
                   & "Dots per inch vertical (y) " & g.DpiY & vbNewLine _
                   & "Form Height (dots) " & Me.Height & ", Form Height (inches) = " & Me.Height / g.DpiX & vbNewLine & vbNewLine _
                   & "Min x (dots) " & iMinX & ", Min x (inches) = " & iMinX / g.DpiX & vbNewLine _
                   & "Max x (dots) " & iMaxX & ", Max x (inches) = " & iMaxX / g.DpiX & vbNewLine _
                   & "Min y (dots) " & iMinY & ", Min y (inches) = " & iMinY / g.DpiX & vbNewLine _
                   & "Max y (dots) " & iMaxY & ", Max y (inches) = " & iMaxY / g.DpiX _
                   & vbNewLine & vbNewLine _
                   & "Actual min and max drawn on screen:" & vbNewLine _
                   & "x: " & igMinDrawnX.ToString & "-" & igMaxDrawnX.ToString & " pix (" & (igMaxDrawnX - igMinDrawnX).ToString & ")" & vbNewLine _
                   & "y: " & igMinDrawnY.ToString & "-" & igMaxDrawnY.ToString & " pix (" & (igMaxDrawnY - igMinDrawnY).ToString & ")" & vbNewLine _
                   & "x: " & (igMinDrawnX / g.DpiX).ToString & "-" & (igMaxDrawnX / g.DpiX).ToString & " in (" & ((igMaxDrawnX - igMinDrawnX) / g.DpiX).ToString & " wide)" & vbNewLine _
                   & "y: " & (igMinDrawnY / g.DpiX).ToString & "-" & (igMaxDrawnY / g.DpiX).ToString & " in (" & ((igMaxDrawnY - igMinDrawnY) / g.DpiX).ToString & " high)")
        End If

        ' The Graphics object came from CreateGraphics, so it is released here once all measuring
        ' is done.
        g.Dispose()

        ' iTextOffset is how far the name or URL labels reach beyond the node and allowance
        ' extent. For example, iMaxX 205, iMaxTextX 130 and screen minimum 0 give 75.
        ' StretchNetworkToFillScreen subtracts this offset so labels still fit after stretching.
        iTextOffset = iMaxX - (iMaxTextX - iScreenMinX)

    End Sub

    ''' <summary>
    ''' A name containing a tab is split, and the second field is returned as the display name; any
    ''' further fields are ignored. Without a tab the whole string is returned. For example,
    ''' "a&lt;tab&gt;b" returns "b".
    ''' </summary>
    Private Function s_NodeNameOnly(ByVal iNodeID As Integer) As String
        If sgNodeName(iNodeID) = "" Then Return ""
        If sgNodeName(iNodeID).IndexOf(vbTab) > -1 Then
            Dim sName() As String
            sName = sgNodeName(iNodeID).Split(vbTab)
            Return sName(1)
        Else
            Return sgNodeName(iNodeID)
        End If
    End Function

    ''' <summary>
    ''' Returns the first tab-separated field, so "a&lt;tab&gt;b" returns "a". A name without a tab
    ''' returns the same whole string as s_NodeNameOnly.
    ''' </summary>
    Private Function s_NodeURLOnly(ByVal iNodeID As Integer) As String
        If sgNodeName(iNodeID) = "" Then Return ""
        If sgNodeName(iNodeID).IndexOf(vbTab) > -1 Then
            Dim sName() As String
            sName = sgNodeName(iNodeID).Split(vbTab)
            Return sName(0)
        Else
            Return sgNodeName(iNodeID)
        End If
    End Function


    Private Sub mnuMoveNetworkToTopLeftCorner_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMoveNetworkToTopLeftCorner.Click
        ' Uses the minimum drawn coordinates from the last paint, so the leftmost and topmost
        ' drawn point lands at (1, 1).
        MoveAllNodesOrSelectedNodes(1 - igMinDrawnX, 1 - igMinDrawnY, False)
        Me.Invalidate()
    End Sub

    Private Sub mnuStretchNetworkToFillScreen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStretchNetworkToFillScreen.Click
        StretchNetworkToFillScreen(0, 0, False)
    End Sub

    ''' <summary>
    ''' First moves the network to (2, 2) and measures it again. It then computes separate X and Y
    ''' factors so that the width, less label overhang and iExtraX, and the height, less iExtraY,
    ''' fill the screen. It stretches, repaints, and finally moves the drawn extent back to (1, 1).
    ''' </summary>
    Public Sub StretchNetworkToFillScreen(Optional ByVal iExtraX As Integer = 0, Optional ByVal iExtraY As Integer = 0, Optional ByVal bOnlyMoveSelectedNodes As Boolean = True)
        Dim iX1, iY1, iX2, iY2 As Integer, iTextOffset As Integer
        Dim fMultFactorX As Double
        Dim fMultFactorY As Double
        Dim iNewMinX, iNewMinY, iNewMaxX, iNewMaxY As Integer

        GetScreenDimensions(iNewMinX, iNewMinY, iNewMaxX, iNewMaxY, False)

        'Move the nodes to the top left
        GetNetworkDimensionsRelativeToScreen(iX1, iY1, iX2, iY2, iTextOffset)
        ' Measuring is repeated after this move because the stretch factors below assume the
        ' network's minimum corner is already near the screen origin.
        MoveAllNodesOrSelectedNodes(2 - iX1, 2 - iY1, bOnlyMoveSelectedNodes)

        'Get current min and max and calculate stretch-factors required
        GetNetworkDimensionsRelativeToScreen(iX1, iY1, iX2, iY2, iTextOffset)
        sbpInfo.Text = "(" & iX1 & ", " & iY1 & ") to (" & iX2 & ", " & iY2 & ") "

        ' Usable width = screen width − label overhang − iExtraX − a 10-dot margin, divided by the
        ' network width excluding overhang. For example, screen 0..1000, offset 100 and network X
        ' 2..402 give (900 − 10) / (402 − 100 − 2) ≈ 2.97.
        fMultFactorX = iNewMaxX - iTextOffset - iNewMinX - iExtraX
        ' If the network has no width beyond its label overhang, the factor stays 1. This avoids a
        ' zero or negative divisor.
        If iX2 - iTextOffset > iX1 Then
            fMultFactorX = (fMultFactorX - 10) / (iX2 - iTextOffset - iX1)
        Else
            fMultFactorX = 1.0#
        End If

        ' Y has no text offset or margin. A network whose height is zero keeps factor 1, which
        ' avoids division by zero.
        fMultFactorY = iNewMaxY - iNewMinY - iExtraY
        If iY2 = iY1 Then
            fMultFactorY = 1.0#
        Else
            fMultFactorY = fMultFactorY / (iY2 - iY1)
        End If

        StretchAllNodesAbsolute(fMultFactorX, fMultFactorY)


        'Get the new min and max
        GetNetworkDimensionsRelativeToScreen(iX1, iY1, iX2, iY2, iTextOffset)
        sbpInfo.Text &= "stretched (" & Format(fMultFactorX, "0.00") & "," & Format(fMultFactorY, "0.00") & ") ->(" & iX1 & ", " & iY1 & ") to (" & iX2 & ", " & iY2 & ") "
        sbpInfo.Text &= " screen= (" & iNewMinX & ", " & iNewMinY & ") to (" & iNewMaxX & ", " & iNewMaxY & ") "


        'Force the screen to redraw with new node positions
        Me.Invalidate()
        ' DoEvents processes the repaint queued by Invalidate before igMinDrawnX and igMinDrawnY
        ' are used for the move back to the top left.
        System.Windows.Forms.Application.DoEvents()

        'Move back to the top left again (to save it to file like this)
        MoveAllNodesOrSelectedNodes(1 - igMinDrawnX, 1 - igMinDrawnY, bOnlyMoveSelectedNodes)

        Me.Invalidate()

    End Sub


    ''' <summary>
    ''' Only nodes that are both selected and pinned are changed. The label reports just the last
    ''' node unpinned, and it is left unchanged if none was pinned.
    ''' </summary>
    Private Sub mnuUnpinNodes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuUnpinNodes.Click
        Dim iNode As Integer
        For iNode = 1 To igNodeCount
            If bgNodeSelected(iNode) = True Then
                If bgPinNode(iNode) Then
                    bgPinNode(iNode) = False
                    lblLastAction.Text = "Node unpinned: " & sgNodeName(iNode)
                End If
            End If
        Next iNode

    End Sub

    Private Sub mnuDeleteSelectedNodes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDeleteSelectedNodes.Click
        DeleteSelectedNodes()
    End Sub

    Private Sub DeleteSelectedNodes()
        'Delete the selected nodes and remove any arrows connecting to them

        Dim iSelectedNodeCount As Integer
        Dim sSelectedNodeDescription As String
        ' CountSelectedNodes fills both the description text and the count that the confirmation
        ' message shows.
        CountSelectedNodes(sSelectedNodeDescription, iSelectedNodeCount)
        ' A non-empty description is wrapped in blank lines so it stands apart inside the message
        ' box text.
        If sSelectedNodeDescription <> "" Then sSelectedNodeDescription = vbNewLine & vbNewLine & sSelectedNodeDescription & vbNewLine & vbNewLine

        ' Nodes are removed only when the answer is Yes; both No and Cancel leave the network
        ' unchanged.
        If MsgBox("Are you sure you want to delete the " & iSelectedNodeCount & " selected nodes? " & sSelectedNodeDescription & "This operation can't be undone!", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
            Me.Cursor = Cursors.WaitCursor
            RemoveSelectedNodesAndArrows()
            UnselectAllNodes()
            Me.Invalidate()
            Me.Cursor = Cursors.Default
        End If

    End Sub

    Private Sub DeleteUnSelectedNodes()
        'Delete the UN-selected nodes and remove any arrows connecting to them

        Dim iUnSelectedNodeCount As Integer
        Dim sUnSelectedNodeDescription As String
        ' Mirrors DeleteSelectedNodes but uses the unselected count and description and the
        ' unselected removal routine.
        CountUnSelectedNodes(sUnSelectedNodeDescription, iUnSelectedNodeCount)
        If sUnSelectedNodeDescription <> "" Then sUnSelectedNodeDescription = vbNewLine & vbNewLine & sUnSelectedNodeDescription & vbNewLine & vbNewLine

        If MsgBox("Are you sure you want to delete the " & iUnSelectedNodeCount & " unselected nodes? " & sUnSelectedNodeDescription & "This operation can't be undone!", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
            Me.Cursor = Cursors.WaitCursor
            RemoveUnSelectedNodesAndArrows()
            UnselectAllNodes()
            Me.Invalidate()
            Me.Cursor = Cursors.Default
        End If

    End Sub

    ''' <summary>
    ''' Requires exactly one selected node as the seed. The returned community is added to the
    ''' current selection without clearing it first, unlike the reachable-nodes command.
    ''' </summary>
    Private Sub mnuSelectCommunityOfSelectedNode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectCommunityOfSelectedNode.Click

        Dim iCommunity(igNodeCount) As Integer, iCommunityCount As Integer, iNewSelect As Integer
        If i_NodesSelected() <> 1 Then
            MsgBox("Sorry, exactly 1 node must be selected for this to work.")
            Exit Sub
        End If

        Dim iK As Integer 'Value of the parameter required
        ' Val returns 0 for non-numeric text or an empty reply from a cancelled box, so K can be 0
        ' or negative here. No check is made before the call.
        iK = CInt(Val(InputBox("Enter a value of K > 0 for the algorthm (larger K => larger community)", "Community identification parameters", "2")))

        'If the arrows are descending then we need to swap them.
        SortArrowsBySourceNodeIfNecessary()

        ' iCommunity is sized for igNodeCount + 1 entries. Only positions 1 to iCommunityCount are
        ' read back as node IDs.
        GSAE.IdentifyCommunityFromSeed(i_SelectedNode(), igArrowSource, igArrowTarget, igArrowCount, igNodeCount, iK, iCommunity, iCommunityCount)
        For iNewSelect = 1 To iCommunityCount
            bgNodeSelected(iCommunity(iNewSelect)) = True
        Next iNewSelect

        MsgBox(Str(iCommunityCount) & " selected")

        Me.Invalidate()


    End Sub

    ''' <summary>
    ''' No explicit result variable is used: the function name is the return value, which starts at
    ''' 0 and is incremented once per selected node.
    ''' </summary>
    Private Function i_NodesSelected() As Integer
        'Returns the number of nodes currently selected
        Dim iNode As Integer

        For iNode = 1 To igNodeCount
            If bgNodeSelected(iNode) = True Then
                i_NodesSelected += 1
            End If
        Next iNode

    End Function


    ''' <summary>
    ''' Scans upward, so when several nodes are selected the lowest-numbered one is returned.
    ''' </summary>
    Private Function i_SelectedNode() As Integer
        'Returns the first selected node, or -1 if none is selected.
        Dim iNode As Integer
        For iNode = 1 To igNodeCount
            If bgNodeSelected(iNode) = True Then
                Return iNode
            End If
        Next iNode
        Return -1
    End Function

    Private Sub mnuSelectAllReachableNodes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectAllReachableNodes.Click
        'This is the same as the one above, except k is large so that only non reachable nodes will be missed
        Dim iCommunity(igNodeCount) As Integer, iCommunityCount As Integer, iNewSelect As Integer
        If i_NodesSelected() <> 1 Then
            MsgBox("Sorry, exactly 1 node must be selected for this to work.")
            Exit Sub
        End If

        'If the arrows are descending then we need to swap them.
        SortArrowsBySourceNodeIfNecessary()

        ' K is set to the total node count plus arrow count, so the call is not limited by a small
        ' K. The selection is cleared before the result is marked, so only that set stays
        ' selected.
        GSAE.IdentifyCommunityFromSeed(i_SelectedNode(), igArrowSource, igArrowTarget, igArrowCount, igNodeCount, igNodeCount + igArrowCount, iCommunity, iCommunityCount)
        UnselectAllNodes()
        For iNewSelect = 1 To iCommunityCount
            bgNodeSelected(iCommunity(iNewSelect)) = True
        Next iNewSelect

        MsgBox(Str(iCommunityCount) & " reachable by following link paths (including start node)")

        Me.Invalidate()

    End Sub

    Private Sub mnuSelectCommunityOfSelectedNodeSymmetric_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectCommunityOfSelectedNodeSymmetric.Click
        'Perform the above operation for a non-directional graph
        Dim iTempArrowSource(igArrowCount * 2 + 1) As Integer 'In case the graph is undirected, and needs an arrow drawing in both directions
        Dim iTempArrowTarget(igArrowCount * 2 + 1) As Integer 'In case the graph is undirected, and needs an arrow drawing in both directions
        Dim iArrow As Integer, iLastArrow As Integer

        Dim iCommunity(igNodeCount) As Integer, iCommunityCount As Integer, iNewSelect As Integer
        If i_NodesSelected() <> 1 Then
            MsgBox("Sorry, exactly 1 node must be selected for this to work.")
            Exit Sub
        End If

        Dim iK As Integer 'Value of the parameter required
        iK = CInt(Val(InputBox("Enter a value of K > 0 for the algorthm (larger K => larger community)", "Community identification parameters", "2")))

        For iArrow = 1 To igArrowCount
            iTempArrowSource(iArrow) = igArrowSource(iArrow)
            iTempArrowTarget(iArrow) = igArrowTarget(iArrow)
        Next iArrow
        ' A copy of the arrow count is passed, so igArrowCount cannot be changed through this
        ' argument.
        iLastArrow = igArrowCount
        GSAE.IdentifyCommunityFromSeedSymmetric(i_SelectedNode(), iTempArrowSource, iTempArrowTarget, iLastArrow, igNodeCount, iK, iCommunity, iCommunityCount)
        For iNewSelect = 1 To iCommunityCount
            bgNodeSelected(iCommunity(iNewSelect)) = True
        Next iNewSelect

        MsgBox(Str(iCommunityCount) & " selected")

        Me.Invalidate()


    End Sub

    ''' <summary>
    ''' For each original arrow, the original arrows are searched for its reverse, and a reversed
    ''' copy is appended if none is found. The search covers only the first iOriginalArrowCount
    ''' arrows, so a newly added arrow is never treated as an original. Two identical originals that
    ''' both lack a reverse each add their own copy.
    ''' </summary>
    Private Sub mnuMakeSymmetricNetwork_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMakeSymmetricNetwork.Click

        Dim bSuccess(igArrowCount) As Boolean, i As Integer, a As Integer
        Dim iMultipleArrows As Integer, iOtherMultipleArrows As Integer
        Dim iOriginalArrowCount As Integer, bFound As Boolean

        If MsgBox("This will make the network symmetric by adding arrows in the opposite" & _
                  " direction to all existing arrows, where none exist. Is this OK?", _
                  MsgBoxStyle.YesNoCancel) <> MsgBoxResult.Yes Then Exit Sub

        'If the arrows are not sorted by source then fix that
        SortArrowsBySourceNodeIfNecessary()

        'Make sure there is space to add the new stuff
        If UBound(igArrowSource) <= 2 * igArrowCount Then
            ReDim Preserve igArrowSource(igArrowCount * 2)
        End If
        If UBound(igArrowTarget) <= 2 * igArrowCount Then
            ReDim Preserve igArrowTarget(igArrowCount * 2)
        End If
        If UBound(fgArrowWidth) <= 2 * igArrowCount Then
            ReDim Preserve fgArrowWidth(igArrowCount * 2)
        End If

        'Add the flipped versions of arrows where they are not already present
        iOriginalArrowCount = igArrowCount
        For i = 1 To iOriginalArrowCount
            iMultipleArrows = igArrowTarget(i)
            iOtherMultipleArrows = igArrowSource(i)

            'Look for an equivalent arrow in the opposite direction
            bFound = False
            For a = 1 To iOriginalArrowCount
                ' A self-loop (source = target) matches itself, so no duplicate is added for it.
                If iMultipleArrows = igArrowSource(a) AndAlso iOtherMultipleArrows = igArrowTarget(a) Then
                    bFound = True
                    Exit For
                End If
            Next a
            If Not bFound Then
                'Didn't find it - add it
                igArrowCount += 1
                igArrowSource(igArrowCount) = iMultipleArrows
                igArrowTarget(igArrowCount) = iOtherMultipleArrows
                ' The reversed arrow takes the width of the arrow it mirrors.
                fgArrowWidth(igArrowCount) = fgArrowWidth(i)
            End If
        Next i

        'Sort the arrows
        SortArrowsBySourceNodeIfNecessary()

        Me.Invalidate()

    End Sub

    ''' <summary>
    ''' Maps IDs 0 to 39 onto a fixed 40-colour palette for boundaries only. ID 0 and any ID outside
    ''' 0 to 39 give Black. The warning appears when iColourCount exceeds 39, but colouring still
    ''' goes ahead.
    ''' </summary>
    Private Sub ColourNodeBoundaries(ByRef iColourID() As Integer, ByVal iColourCount As Integer)
        'Colour the boundaries of the nodes according to iColourID

        Dim iNode As Integer
        If iColourCount > 39 Then
            MsgBox("Sorry, too many colours! Some colours will be switched to black")
        End If
        For iNode = 1 To igNodeCount
            Select Case iColourID(iNode)
                Case 0 : cgNodeBoundary(iNode) = Color.Black
                Case 1 : cgNodeBoundary(iNode) = Color.Blue
                Case 2 : cgNodeBoundary(iNode) = Color.Red
                Case 3 : cgNodeBoundary(iNode) = Color.Yellow
                Case 4 : cgNodeBoundary(iNode) = Color.Green

                Case 5 : cgNodeBoundary(iNode) = Color.Orange
                Case 6 : cgNodeBoundary(iNode) = Color.Indigo
                Case 7 : cgNodeBoundary(iNode) = Color.Violet
                Case 8 : cgNodeBoundary(iNode) = Color.White
                Case 9 : cgNodeBoundary(iNode) = Color.LightGray


                Case 10 : cgNodeBoundary(iNode) = Color.Brown
                Case 11 : cgNodeBoundary(iNode) = Color.Aquamarine
                Case 12 : cgNodeBoundary(iNode) = Color.Pink
                Case 13 : cgNodeBoundary(iNode) = Color.Tan
                Case 14 : cgNodeBoundary(iNode) = Color.Crimson

                Case 15 : cgNodeBoundary(iNode) = Color.DarkGray
                Case 16 : cgNodeBoundary(iNode) = Color.DarkOrchid
                Case 17 : cgNodeBoundary(iNode) = Color.DarkTurquoise
                Case 18 : cgNodeBoundary(iNode) = Color.DarkViolet
                Case 19 : cgNodeBoundary(iNode) = Color.DeepPink

                Case 20 : cgNodeBoundary(iNode) = Color.DarkSlateBlue
                Case 21 : cgNodeBoundary(iNode) = Color.DarkRed
                Case 22 : cgNodeBoundary(iNode) = Color.DarkMagenta
                Case 23 : cgNodeBoundary(iNode) = Color.DarkSalmon
                Case 24 : cgNodeBoundary(iNode) = Color.DarkSeaGreen

                Case 25 : cgNodeBoundary(iNode) = Color.Lavender
                Case 26 : cgNodeBoundary(iNode) = Color.LightBlue
                Case 27 : cgNodeBoundary(iNode) = Color.LightCoral
                Case 28 : cgNodeBoundary(iNode) = Color.LightCyan
                Case 29 : cgNodeBoundary(iNode) = Color.LightGoldenrodYellow

                Case 30 : cgNodeBoundary(iNode) = Color.Beige
                Case 31 : cgNodeBoundary(iNode) = Color.LightGreen
                Case 32 : cgNodeBoundary(iNode) = Color.LightPink
                Case 33 : cgNodeBoundary(iNode) = Color.LightSalmon
                Case 34 : cgNodeBoundary(iNode) = Color.LightSeaGreen

                Case 35 : cgNodeBoundary(iNode) = Color.LightSkyBlue
                Case 36 : cgNodeBoundary(iNode) = Color.LightSlateGray
                Case 37 : cgNodeBoundary(iNode) = Color.LightSteelBlue
                Case 38 : cgNodeBoundary(iNode) = Color.LightYellow
                Case 39 : cgNodeBoundary(iNode) = Color.BurlyWood
                Case Else : cgNodeBoundary(iNode) = Color.Black
            End Select
        Next iNode

    End Sub

    ''' <summary>
    ''' An ID's band picks the boundary colour and its remainder picks the fill from the same
    ''' 40-entry palette. For example, 45 gives a Red boundary with fill 6 (Indigo), and 80 gives a
    ''' Blue boundary with fill 2 (Red).
    ''' </summary>
    Private Sub ColourNodes(ByRef iColourID() As Integer, ByVal iColourCount As Integer)
        'Colour the nodes (fill and boundary) according to iColourID

        Dim iNode As Integer, iBoundaryColourID As Integer

        If iColourCount > 39 Then
            MsgBox("Sorry, too many colours! Some colours will be switched to black")
        End If
        For iNode = 1 To igNodeCount

            iBoundaryColourID = iColourID(iNode)
            ' The boundary bands are 0..39 Black, 40..78 Red and 79 and up Blue. After
            ' subtracting, any remainder above 39 (IDs 118 and up) falls to a Black fill.
            If iBoundaryColourID > 78 Then
                cgNodeBoundary(iNode) = Color.Blue
                iBoundaryColourID -= 78
            ElseIf iBoundaryColourID > 39 Then
                cgNodeBoundary(iNode) = Color.Red
                iBoundaryColourID -= 39
            Else
                cgNodeBoundary(iNode) = Color.Black
            End If

            Select Case iBoundaryColourID
                Case 0 : cgNodeFill(iNode) = Color.Black
                Case 1 : cgNodeFill(iNode) = Color.Blue
                Case 2 : cgNodeFill(iNode) = Color.Red
                Case 3 : cgNodeFill(iNode) = Color.Yellow
                Case 4 : cgNodeFill(iNode) = Color.Green

                Case 5 : cgNodeFill(iNode) = Color.Orange
                Case 6 : cgNodeFill(iNode) = Color.Indigo
                Case 7 : cgNodeFill(iNode) = Color.Violet
                Case 8 : cgNodeFill(iNode) = Color.White
                Case 9 : cgNodeFill(iNode) = Color.LightGray


                Case 10 : cgNodeFill(iNode) = Color.Brown
                Case 11 : cgNodeFill(iNode) = Color.Aquamarine
                Case 12 : cgNodeFill(iNode) = Color.Pink
                Case 13 : cgNodeFill(iNode) = Color.Tan
                Case 14 : cgNodeFill(iNode) = Color.Crimson

                Case 15 : cgNodeFill(iNode) = Color.DarkGray
                Case 16 : cgNodeFill(iNode) = Color.DarkOrchid
                Case 17 : cgNodeFill(iNode) = Color.DarkTurquoise
                Case 18 : cgNodeFill(iNode) = Color.DarkViolet
                Case 19 : cgNodeFill(iNode) = Color.DeepPink

                Case 20 : cgNodeFill(iNode) = Color.DarkSlateBlue
                Case 21 : cgNodeFill(iNode) = Color.DarkRed
                Case 22 : cgNodeFill(iNode) = Color.DarkMagenta
                Case 23 : cgNodeFill(iNode) = Color.DarkSalmon
                Case 24 : cgNodeFill(iNode) = Color.DarkSeaGreen

                Case 25 : cgNodeFill(iNode) = Color.Lavender
                Case 26 : cgNodeFill(iNode) = Color.LightBlue
                Case 27 : cgNodeFill(iNode) = Color.LightCoral
                Case 28 : cgNodeFill(iNode) = Color.LightCyan
                Case 29 : cgNodeFill(iNode) = Color.LightGoldenrodYellow

                Case 30 : cgNodeFill(iNode) = Color.Beige
                Case 31 : cgNodeFill(iNode) = Color.LightGreen
                Case 32 : cgNodeFill(iNode) = Color.LightPink
                Case 33 : cgNodeFill(iNode) = Color.LightSalmon
                Case 34 : cgNodeFill(iNode) = Color.LightSeaGreen

                Case 35 : cgNodeFill(iNode) = Color.LightSkyBlue
                Case 36 : cgNodeFill(iNode) = Color.LightSlateGray
                Case 37 : cgNodeFill(iNode) = Color.LightSteelBlue
                Case 38 : cgNodeFill(iNode) = Color.LightYellow
                Case 39 : cgNodeFill(iNode) = Color.BurlyWood
                Case Else : cgNodeFill(iNode) = Color.Black
            End Select
        Next iNode

    End Sub

    ''' <summary>
    ''' Only shape ID 1 gives "Square"; every other value, including 0, gives "Circle". The warning
    ''' appears when iShapeCount exceeds 2, but shaping continues.
    ''' </summary>
    Private Sub ShapeNodes(ByRef iShapeID() As Integer, ByVal iShapeCount As Integer)
        'Shape the nodes according to iShapeID

        Dim iNode As Integer
        If iShapeCount > 2 Then
            MsgBox("Sorry, too many shapes! Some shapes will be switched to circle")
        End If
        For iNode = 1 To igNodeCount
            Select Case iShapeID(iNode)
                Case 1 : sgNodeShape(iNode) = "Square"
                Case Else : sgNodeShape(iNode) = "Circle"
            End Select
        Next iNode


    End Sub

    ''' <summary>
    ''' Marks every arrow as used and builds an adjacency matrix that leaves out isolated nodes. It
    ''' then symmetrises the matrix, runs GSAE.MakeNewmanCommunities, and maps the community IDs
    ''' back onto node colours through ColourNodes. The progress bar steps through 0 to 3 between
    ''' these stages.
    ''' </summary>
    Public Sub NewmanPartition(ByRef iMaxSeparations As Integer, ByVal fMinEigenvalue As Double)

        'Partitions the network into communities
        Dim iAdjacencyMatrix(,) As Integer
        Dim iNewmanNodeColour(igNodeCount) As Integer, iColoursUsed As Integer, iNode As Integer, iNewmanNodeID As Integer
        Dim iArrowUsed(igArrowCount) As Integer, bNodeAssignedToMatrix(igNodeCount) As Boolean, iMatrixNodeCount As Integer
        Dim iArrow As Integer

        Dim jCommunityID() As Integer
        For iArrow = 1 To igArrowCount
            iArrowUsed(iArrow) = 1
        Next iArrow

        ' Show the progress bar
        prgProgress.Visible = True
        prgProgress.Maximum = 3
        prgProgress.Value = 0
        System.Windows.Forms.Application.DoEvents()

        GSAE.ConvertLinkListToMatrixIgnoringIsolatedNodes(igArrowSource, igArrowTarget, iArrowUsed, igArrowCount, igNodeCount, bNodeAssignedToMatrix, iAdjacencyMatrix, iMatrixNodeCount)

        ' Community IDs are indexed 1 to iMatrixNodeCount, following the matrix row numbering
        ' rather than the node numbering.
        ReDim jCommunityID(iMatrixNodeCount)

        prgProgress.Maximum = 3
        prgProgress.Value = 1
        System.Windows.Forms.Application.DoEvents()

        'Newman won't run on an asymmetric matrix
        GSAE.MakeSymmetricMatrix(iAdjacencyMatrix, iMatrixNodeCount)

        prgProgress.Maximum = 3
        prgProgress.Value = 2
        System.Windows.Forms.Application.DoEvents()

        If igNodeCount > 0 Then
            ' Community detection and recolouring run only if the network has at least one node.
            ' The progress bar is hidden either way.
            GSAE.MakeNewmanCommunities(iAdjacencyMatrix, iMatrixNodeCount, 0.0001, 1000, fMinEigenvalue, iMaxSeparations, jCommunityID, iColoursUsed)

            prgProgress.Maximum = 3
            prgProgress.Value = 3
            System.Windows.Forms.Application.DoEvents()

            'Give the nodes the community IDs that Newman computed for them
            For iNode = 1 To igNodeCount
                ' Nodes are walked in ascending order and only matrix members advance
                ' iNewmanNodeID. This matches the matrix rows if the conversion added nodes in
                ' that same order. For example, with nodes 1 and 3 linked and node 2 isolated,
                ' node 1 gets row 1, node 2 gets 0 and node 3 gets row 2.
                If bNodeAssignedToMatrix(iNode) Then
                    iNewmanNodeID += 1
                    iNewmanNodeColour(iNode) = jCommunityID(iNewmanNodeID)
                Else
                    'Give isolated nodes the ID 0
                    iNewmanNodeColour(iNode) = 0
                End If
            Next iNode


            ' Community IDs are used directly as colour IDs. Isolated nodes, with ID 0, get a
            ' Black fill and boundary, and IDs above 39 gain Red or Blue boundaries.
            ColourNodes(iNewmanNodeColour, iColoursUsed)
        End If

        'Hide the progress bar
        prgProgress.Maximum = 0
        prgProgress.Value = 0
        prgProgress.Visible = False
        Me.Invalidate()
    End Sub

    Private Sub mnuNewman2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNewman2.Click

        ' The menu runs the partition with iMaxSeparations = 1 and a minimum eigenvalue of 0.0001.
        ' A literal is passed for the ByRef argument, so any change made to it is discarded.
        Call NewmanPartition(1, 0.0001)

    End Sub

End Class
