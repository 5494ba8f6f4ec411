' Draws the network on the form and turns mouse presses and menu clicks into node moves,
' selections and info panels. Nodes and arrows live in shared 1-based parallel arrays (positions,
' sizes, colours, names, endpoints) counted by igNodeCount and igArrowCount, with informational
' key entries stored straight after the real nodes. OnPaint draws arrows first and then nodes, so
' each node covers its arrow ends; DrawNodes also records the drawn extent and the key's bounding
' box, which later feed the status bar and DrawKeyBox. Mouse-down stores the press point and
' selects the nearest node; mouse-up reuses that point to move the node or to select every node in
' the dragged rectangle.
Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions

Partial Public Class Network
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs once at start-up. Node and arrow storage is sized before anything writes to those
    ''' arrays. A sample network is loaded only when no nodes exist yet, and a network file named in
    ''' sgPajekFileToLoad is then loaded and given a random layout inside the screen area that
    ''' GetScreenDimensions computes.
    ''' </summary>
    Private Sub frmNetwork_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim rNode As Drawing.Point
        Dim iX, iY, iWidth, iHeight As Integer
        Dim ErrCode As Integer

        If (Application.ExecutablePath.IndexOf("socscibot") > 0) Then
            mnuAutoGetNodeNames.Checked = False
        End If

        ' Comes before every other step here, so it runs before anything writes node or arrow
        ' arrays.
        b_IncreaseNetworkSizeIfPossible(MAX_NODES, MAX_ARROWS, False, False)

        ' Turns on the name and info flags for every slot up to MAX_NODES, so nodes added later
        ' also show their labels by default.
        ShowNodeInfoAllNodes()

        ' The horizontal margin may be at most half the form width left over beside the tab
        ' control; the vertical margin may be at most half the form height.
        hsbHorizontalMargin.Maximum = (Me.Width - tctlTabs.Width) / 2
        hsbVerticalMargin.Maximum = Me.Height / 2

        ' A network already present (count above zero) is kept; only an empty one is replaced by
        ' the six-node sample.
        If (igNodeCount = 0) Then LoadMediumNetwork()

        ' Set before the first paint, because DrawNodes falls back to this font for every node
        ' whose fngNodeFont entry is Nothing.
        fntgDefaultFont = New Font("San Serif", 10, FontStyle.Bold)
        If (sgPajekFileToLoad <> "") Then
            GetScreenDimensions(iX, iY, iWidth, iHeight, False) 'Work out best size to draw in
            LoadPajekOrWebNetworkFromFile(sgPajekFileToLoad)
            sgGraphName = sgPajekFileToLoad
            ' Positions are randomised only after the file has loaded, so igNodeCount covers the
            ' new nodes.
            MakeRandomLayout(igNodeX, igNodeY, bgPinNode, igNodeCount, iX, iY, iWidth, iHeight)
            If (mnuAutoGetNodeNames.Checked = True) Then
                ' Page titles are fetched only when the menu option is on and
                ' b_NodeNamesAreWebAddresses returns True for the loaded names.
                If b_NodeNamesAreWebAddresses() Then
                    GetLabelsForNodesFromWebPageTitles(False, True)
                End If
            End If
            Me.Invalidate()
        End If
        ShowGraphInfo()

        'Force the tabs to the top right every time program loads
        rNode.X = Me.Width - tctlTabs.Width
        ' Placing the tabs runs last, after any loading, so they sit at the top right whatever
        ' happened before.
        rNode.Y = 0
        tctlTabs.Location = rNode
    End Sub
    ''' <summary>
    ''' Writes the summary label: graph name, node and arrow counts, then both densities to three
    ''' decimals, e.g. "3 nodes, 2 arrows" on its own line.
    ''' </summary>
    Private Sub ShowGraphInfo()
        Dim dDensity As Double
        Dim dDensityNonDirected As Double

        dDensity = f_DirectedNetworkDensity()
        dDensityNonDirected = f_UndirectedNetworkDensity()

        lblAbout.Text = sgGraphName & vbNewLine & igNodeCount & " nodes, " & igArrowCount & " arrows" & vbNewLine & "Density (directed):" & _
            Format(dDensity, "0.000") & vbNewLine & "Density (undirected):" & Format(dDensityNonDirected, "0.000")
    End Sub
    ''' <summary>
    ''' Moves every real node right by the tab width while the tabs show and left by it while they
    ''' are hidden; informational nodes above igNodeCount are not moved.
    ''' </summary>
    Private Sub OffsetNodesAndArrows_delete()
        'Shifts nodes to the left or right depending on whether the tabs are visible
        Dim i As Integer
        Dim iOffset As Integer
        If (tctlTabs.Visible = True) Then
            iOffset = tctlTabs.Width
        Else
            iOffset = -tctlTabs.Width
        End If

        For i = 1 To igNodeCount
            igNodeX(i) = igNodeX(i) + iOffset
        Next
    End Sub
    ''' <summary>
    ''' Replaces the current network with a three-node, two-arrow sample. Each name is
    ''' "info&lt;Tab&gt;name": DrawNodes draws part 0 at the node centre and part 1 above it. Array
    ''' slots above the new counts keep old values, but every loop stops at the counts.
    ''' </summary>
    Private Sub LoadSmallNetwork()
        igInformationalNodes = 0
        bgUseTitle = False
        sgGraphName = "Small test Network"
        igNodeCount = 3
        igNodeX(1) = 40
        igNodeY(1) = 10
        fgNodeSize(1) = 10.0F
        cgNodeFill(1) = Color.Blue
        igNodeBorderWidth(1) = 1
        sgNodeName(1) = "URL1.com" & vbTab & "Node 1"
        igNodeX(2) = 250
        igNodeY(2) = 150
        fgNodeSize(2) = 55.0F
        cgNodeFill(2) = Color.Red
        igNodeBorderWidth(2) = 1
        sgNodeName(2) = "URL2.com" & vbTab & "Node 21"
        igNodeX(3) = 100
        igNodeY(3) = 370
        fgNodeSize(3) = 30.0F
        cgNodeFill(3) = Color.DeepPink
        igNodeBorderWidth(3) = 1
        sgNodeName(3) = "URL3.com" & vbTab & "Node 3"

        igArrowCount = 2
        igArrowSource(1) = 1
        igArrowTarget(1) = 2
        fgArrowWidth(1) = 3.0F
        cgArrowColor(1) = Color.BlueViolet
        igArrowSource(2) = 2
        igArrowTarget(2) = 3
        fgArrowWidth(2) = 5.0F
        cgArrowColor(2) = Color.RosyBrown
    End Sub
    ''' <summary>
    ''' Builds a six-node, five-arrow sample in the same layout as LoadSmallNetwork, this time also
    ''' setting each border colour. Arrows 2 and 3 join nodes 2 and 3 in both directions, giving a
    ''' reciprocal pair.
    ''' </summary>
    Private Sub LoadMediumNetwork()
        igInformationalNodes = 0
        bgUseTitle = False
        sgGraphName = "Medium test Network"
        igNodeCount = 6
        igNodeX(1) = 50
        igNodeY(1) = 30
        igNodeBorderWidth(1) = 1
        fgNodeSize(1) = 10.0F
        cgNodeFill(1) = Color.Blue
        cgNodeBoundary(1) = Color.Black
        sgNodeName(1) = "research.example" & vbTab & "Research Group"

        igNodeX(2) = 250
        igNodeY(2) = 150
        igNodeBorderWidth(2) = 1
        fgNodeSize(2) = 55.0F
        cgNodeFill(2) = Color.Red
        cgNodeBoundary(2) = Color.Black
        sgNodeName(2) = "analyst.example" & vbTab & "PelneRel"

        igNodeX(3) = 100
        igNodeY(3) = 370
        igNodeBorderWidth(3) = 1
        fgNodeSize(3) = 30.0F
        cgNodeFill(3) = Color.DeepPink
        cgNodeBoundary(3) = Color.Black
        sgNodeName(3) = "crawler.example" & vbTab & "SocSciBot"

        igNodeX(4) = 140
        igNodeY(4) = 40
        igNodeBorderWidth(4) = 1
        fgNodeSize(4) = 10.0F
        cgNodeFill(4) = Color.Blue
        cgNodeBoundary(4) = Color.Pink
        sgNodeName(4) = "textmining.example" & vbTab & "Mozdeh"

        igNodeX(5) = 450
        igNodeY(5) = 150
        igNodeBorderWidth(5) = 1
        fgNodeSize(5) = 35.0F
        cgNodeFill(5) = Color.Red
        cgNodeBoundary(5) = Color.Blue
        sgNodeName(5) = "www.university.example" & vbTab & "Example University"

        igNodeX(6) = 500
        igNodeY(6) = 370
        igNodeBorderWidth(6) = 1
        fgNodeSize(6) = 20.0F
        cgNodeFill(6) = Color.DeepPink
        cgNodeBoundary(6) = Color.White
        sgNodeName(6) = "sentiment.example" & vbTab & "SentiStrength"

        ' Arrow endpoints are node indices from 1 to igNodeCount; arrow i runs from
        ' igArrowSource(i) to igArrowTarget(i).
        igArrowCount = 5
        igArrowSource(1) = 1
        igArrowTarget(1) = 4
        fgArrowWidth(1) = 3.0F
        cgArrowColor(1) = Color.BlueViolet
        igArrowSource(2) = 2
        igArrowTarget(2) = 3
        fgArrowWidth(2) = 5.0F
        cgArrowColor(2) = Color.RosyBrown
        igArrowSource(3) = 3
        igArrowTarget(3) = 2
        fgArrowWidth(3) = 7.0F
        cgArrowColor(3) = Color.DarkOliveGreen
        igArrowSource(4) = 4
        igArrowTarget(4) = 3
        fgArrowWidth(4) = 2.0F
        cgArrowColor(4) = Color.Black
        igArrowSource(5) = 4
        igArrowTarget(5) = 5
        fgArrowWidth(5) = 2.0F
        cgArrowColor(5) = Color.DarkRed


    End Sub
    ''' <summary>
    ''' Arrow displacements are recalculated on every paint while overlap prevention is on, so moved
    ''' nodes get new offsets. The status bar then shows the extent that DrawNodes has just
    ''' computed, both in pixels and divided by igPxIn for inches; e.g. with igPxIn at 100, a 250 px
    ''' edge shows as 2.50 in. Any drawing error shows a message and then End halts the whole
    ''' program.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Try
            If mnuPreventArrowOverlap.Checked Then
                CalculateArrowDisplacements()
            End If
            DrawArrows(e.Graphics)
            DrawNodes(e.Graphics)

            sbpPrintDimensions.Text = "Print dimensions, x:" & _
                igMinDrawnX.ToString & "-" & igMaxDrawnX.ToString & " pix, y: " & igMinDrawnY.ToString & "-" & igMaxDrawnY.ToString & " px x: " & _
                Format(igMinDrawnX / igPxIn, "0.00").ToString & "-" & Format(igMaxDrawnX / igPxIn, "0.00").ToString & " in, y:" & _
                Format(igMinDrawnY / igPxIn, "0.00").ToString & "-" & Format(igMaxDrawnY / igPxIn, "0.00") & " in"
        Catch ex As Exception
            MsgBox("System error trying to draw network - please report to Alex Morgan and email network file and explanation of what you were doing." & vbNewLine _
                   & vbNewLine & ex.Message)
            End
        End Try
    End Sub
    ''' <summary>
    ''' Draws every arrow as one line from edge to edge with a single reused pen. The offsets move
    ''' the whole drawing, e.g. onto a print page. Six arrowhead caps are built for each call and
    ''' disposed at the end, with index 0 left unused.
    ''' </summary>
    Public Sub DrawArrows(ByRef g As Graphics, Optional ByVal iOffsetX As Integer = 0, Optional ByVal ioffsetY As Integer = 0)
        Dim i, xS, yS, xT, yT As Integer
        Dim MyPen As Pen
        Dim pnFrom, pnTo As Point
        Dim fDistance As Single
        ' Cap i has width and height i, measured in pen widths, so cap 6 on a 2-pixel pen draws a
        ' head about 12 pixels across.
        Dim aCap(6) As AdjustableArrowCap

        If mnuHideArrows.Checked Then Exit Sub
        For i = 1 To 6
            aCap(i) = New AdjustableArrowCap(i, i)
        Next

        ' The slider value is in tenths of a pixel: a value of 30 gives a 3-pixel pen.
        MyPen = New Pen(cgDefaultArrowColour)
        MyPen.Width = hsbArrowWidth.Value / 10
        If mnuDrawArrowsOnLines.Checked = True Then
            MyPen.EndCap = Drawing2D.LineCap.Custom
            ' With uniform widths this cap is picked once and kept for every arrow; it changes
            ' below only when per-arrow widths are on.
            MyPen.CustomEndCap = aCap(i_ArrowHeadChoice(MyPen.Width))
        End If
        For i = 1 To igArrowCount
            'Use custom arrows to vary size of arrowhead
            'Try to set specific arrow colour
            Try
                ' If reading the arrow's colour throws, the arrow is drawn in the default colour.
                If mnuArrowsCanHaveDifferentColors.Checked Then
                    MyPen.Color = cgArrowColor(i)
                End If
            Catch ex As Exception
                MyPen.Color = cgDefaultArrowColour
            End Try



            ' The same displacement is added at both ends, so the line moves sideways without
            ' turning.
            xS = igNodeX(igArrowSource(i)) + igArrowDisplaceX(i)
            yS = igNodeY(igArrowSource(i)) + igArrowDisplaceY(i)
            xT = igNodeX(igArrowTarget(i)) + igArrowDisplaceX(i)
            yT = igNodeY(igArrowTarget(i)) + igArrowDisplaceY(i)

            ' Each endpoint is pulled toward the other end by its node's drawn radius. With the
            ' source at (0,0), the target at (100,0) and both radii 10, the distance is 100 and
            ' the line runs from x=10 to x=90.
            fDistance = Math.Sqrt((xS - xT) * (xS - xT) + (yS - yT) * (yS - yT))
            ' When both ends fall on the same point the distance is zero; setting it to 1 avoids a
            ' division by zero, and as the coordinate differences are zero the endpoints do not
            ' move.
            If fDistance = 0 Then fDistance = 1

            'Draws an arrow from just inside the edge of the source node, to the target node (so that the target is exposed).
            pnFrom.X = iOffsetX + xS + ((f_NodeRadiusDrawn(igArrowSource(i)) / fDistance) * (xT - xS))
            pnFrom.Y = ioffsetY + yS + ((f_NodeRadiusDrawn(igArrowSource(i)) / fDistance) * (yT - yS))
            pnTo.X = iOffsetX + xT - ((f_NodeRadiusDrawn(igArrowTarget(i)) / fDistance) * (xT - xS))
            pnTo.Y = ioffsetY + yT - ((f_NodeRadiusDrawn(igArrowTarget(i)) / fDistance) * (yT - yS))
            'Modifiers for arrows
            If (mnuArrowsHaveDifferentWidths.Checked = True) Then
                'Set specific arrow width
                myPen.Width = hsbArrowWidth.Value * fgArrowWidth(i) / 10
                'Controlled by hsbArrowWidth (seems easier to control)
                If mnuDrawArrowsOnLines.Checked = True Then
                    ' A wider pen needs a smaller cap multiplier, so the cap is chosen again each
                    ' time a per-arrow width is applied.
                    MyPen.CustomEndCap = aCap(i_ArrowHeadChoice(MyPen.Width))
                End If

            End If


            '*******************************************
            'Draw arrow
            '*******************************************
            g.DrawLine(MyPen, pnFrom, pnTo)

        Next i
        ' The pen and caps are created on every call, so they are disposed here each time.
        MyPen.Dispose()
        For i = 1 To 6
            aCap(i).Dispose()
        Next
    End Sub
    ''' <summary>
    ''' Draws a rectangle around the key from the bounds that KeyDimensionsRecord collected during
    ''' DrawNodes, so it must run after the nodes are drawn. Nothing is drawn when the option is
    ''' off, when there are no informational nodes, or when the only informational node is the
    ''' title.
    ''' </summary>
    Private Sub DrawKeyBox(ByRef g As Graphics)
        'Draws a box around the key.
        Dim myPen As Pen
        Dim iMinX, iMaxX, iMinY, iMaxY As Integer
        Dim PNFrom, PNTo As Point

        If mnuDrawBoxAroundKey.Checked = False Then Exit Sub
        If igInformationalNodes = 0 Then Exit Sub
        If igInformationalNodes = 1 And bgUseTitle = True Then Exit Sub

        myPen = New Pen(Color.Black)

        ' The padding is uneven: 20 pixels on the left, 10 on the top and right, and 1 at the
        ' bottom.
        iMinX = igKeyMinX - 20
        iMaxX = igKeyMaxX + 10
        iMinY = igKeyMinY - 10
        iMaxY = igKeyMaxY + 1

        PNFrom.X = iMinX
        PNFrom.Y = iMinY
        PNTo.X = iMinX
        PNTo.Y = iMaxY
        ' The rectangle is drawn as four separate lines: left edge, top edge, bottom edge, right
        ' edge.
        g.DrawLine(myPen, PNFrom, PNTo)

        PNFrom.X = iMinX
        PNFrom.Y = iMinY
        PNTo.X = iMaxX
        PNTo.Y = iMinY
        g.DrawLine(myPen, PNFrom, PNTo)

        PNFrom.X = iMaxX
        PNFrom.Y = iMaxY
        PNTo.X = iMinX
        PNTo.Y = iMaxY
        g.DrawLine(myPen, PNFrom, PNTo)

        PNFrom.X = iMaxX
        PNFrom.Y = iMaxY
        PNTo.X = iMaxX
        PNTo.Y = iMinY
        g.DrawLine(myPen, PNFrom, PNTo)
        myPen.Dispose()

    End Sub
    ''' <summary>
    ''' Turns a pen width into a cap index (1 to 6), giving thin pens larger multipliers so heads
    ''' stay visible. For example, width 4 gives 5 (a head about 20 pixels), width 12 gives 3 (36
    ''' pixels) and width 25 gives 1.
    ''' </summary>
    Private Function i_ArrowHeadChoice(ByRef fWidth As Single) As Integer
        If fWidth < 3 Then Return 6
        If fWidth < 5 Then Return 5
        If fWidth < 10 Then Return 4
        If fWidth < 15 Then Return 3
        If fWidth < 20 Then Return 2
        Return 1
    End Function
    ''' <summary>
    ''' With per-node sizes on, the radius grows with the square root of the size, so the drawn area
    ''' is proportional to the size: size 25 with the slider at 30 gives sqrt(25)*30/10 = 15 pixels.
    ''' With per-node sizes off, every node uses the slider value as its radius.
    ''' </summary>
    Private Function f_NodeRadiusDrawn(ByVal iNode As Integer) As Single
        If (mnuNodesCanHaveDifferentSizes.Checked = True) Then
            Return Math.Sqrt(fgNodeSize(iNode)) * hsbNodeSize.Value / 10
        Else
            Return hsbNodeSize.Value
        End If
    End Function
    ''' <summary>
    ''' Draws each real and informational node and its labels, and as it goes updates the drawn
    ''' extent (igMin/MaxDrawnX/Y) and the key bounds. Labels count toward the extent, and names
    ''' reach above the node. Brushes and pens are made here and disposed before DrawKeyBox is
    ''' called at the end.
    ''' </summary>
    Public Sub DrawNodes(ByRef g As Graphics, Optional ByVal iOffsetX As Integer = 0, Optional ByVal ioffsetY As Integer = 0)
        Dim n As Integer
        Dim fRadius As Single
        Dim myPen, FontOutlinePen As Pen
        Dim sPart(), sName, sInfo As String
        Dim mybrush, BackgroundBrush As Brush
        Dim blackBrush As Brush = New SolidBrush(cgDefaultNodeNameColour)
        Dim greenBrush As Brush = New SolidBrush(cgDefaultNodeURLColour)
        Dim drawFont As Font
        Dim rect As RectangleF
        Dim rectangleDraw As Rectangle
        Dim textSize As SizeF

        If mnuHideNodes.Checked Then Exit Sub

        'Calculates the extremities of the key so that a box can be drawn around it.
        KeyDimensionsInitialise()

        ' The extent starts at node 1's centre so that each update below only widens it; with no
        ' nodes the extent keeps its previous values.
        If (igNodeCount > 0) Then
            igMinDrawnX = igNodeX(1)
            igMaxDrawnX = igNodeX(1)
            igMinDrawnY = igNodeY(1)
            igMaxDrawnY = igNodeY(1)
        End If
        myPen = New Pen(Color.Black)

        'Draw all the nodes
        For n = 1 To igNodeCount + igInformationalNodes
            fRadius = f_NodeRadiusDrawn(n)

            rect.X = iOffsetX + igNodeX(n) - fRadius
            rect.Width = 2 * fRadius
            rect.Y = ioffsetY + igNodeY(n) - fRadius
            rect.Height = rect.Width
            ' Key entries are moved 8 pixels left so their markers sit apart from the key text,
            ' which starts at the node centre.
            If n > igNodeCount Then
                'Don't widen informational nodes
                rect.X = rect.X - 8
            End If
            'Use these in a square
            If bgNodeSelected(n) = True Then
                ' Selected nodes are filled lime no matter what their own fill colour is.
                mybrush = New SolidBrush(Color.Lime)
            Else
                mybrush = New SolidBrush(cgNodeFill(n))
            End If
            myPen.Color = cgNodeBoundary(n)
            myPen.Width = igNodeBorderWidth(n)

            'Check whether should draw as square first
            If sgNodeShape(n) = "Square" Then
                ' The border uses an integer Rectangle, so its fractional coordinates are
                ' truncated, while the fill uses the floating-point rect.
                rectangleDraw.X = iOffsetX + igNodeX(n) - fRadius
                rectangleDraw.Width = 2 * fRadius
                rectangleDraw.Y = ioffsetY + igNodeY(n) - fRadius
                rectangleDraw.Height = rect.Width
                g.FillRectangle(mybrush, rect)
                g.DrawRectangle(myPen, rectangleDraw)
            Else
                'Draw (or redraw) the node
                g.FillEllipse(mybrush, rect)
                g.DrawEllipse(myPen, rect)
            End If
            mybrush.Dispose()

            'Update the X Y co-ordinate boundaries of the drawn network
            If igMinDrawnX > igNodeX(n) - fRadius Then
                igMinDrawnX = igNodeX(n) - fRadius
            End If
            If igMaxDrawnX < igNodeX(n) + fRadius Then
                igMaxDrawnX = igNodeX(n) + fRadius
            End If
            If igMinDrawnY > igNodeY(n) - fRadius Then
                igMinDrawnY = igNodeY(n) - fRadius
            End If
            If igMaxDrawnY < igNodeY(n) + fRadius Then
                igMaxDrawnY = igNodeY(n) + fRadius
            End If


            'Draw the nodenames
            If mnuDrawNodeNames.Checked = True Or mnuDrawNodeURLs.Checked = True Or n > igNodeCount _
                Or (mnuLabelSelectedNodesOnly.Checked = True And bgNodeSelected(n) = True) Then
                ' A name holding a tab is split into part 0 (info, drawn at the centre in the URL
                ' colour) and part 1 (name, drawn above the node). A name without a tab is treated
                ' as info only. The per-node flags can still blank either part.
                If sgNodeName(n).IndexOf(vbTab) >= 0 Then
                    'Title section
                    sPart = sgNodeName(n).Split(vbTab)
                    sName = sPart(1)
                    sInfo = sPart(0)
                Else
                    sName = ""
                    sInfo = sgNodeName(n)
                End If
                If bgShowNodeName(n) = False Then sName = ""
                If bgShowNodeInfo(n) = False Then sInfo = ""
                If fngNodeFont(n) IsNot Nothing Then
                    drawFont = fngNodeFont(n)
                Else
                    drawFont = fntgDefaultFont
                End If


                If (mnuDrawNodeURLs.Checked = True Or n > igNodeCount _
                    Or (mnuLabelSelectedNodesOnly.Checked = True And bgNodeSelected(n) = True)) _
                    And sInfo <> "" Then
                    ' Measured text widens the extent to the right and downward, since the info
                    ' text starts at the node centre.
                    textSize = g.MeasureString(sInfo, drawFont)
                    If igMaxDrawnX < igNodeX(n) + textSize.Width Then igMaxDrawnX = igNodeX(n) + textSize.Width
                    If igMaxDrawnY < igNodeY(n) + textSize.Height Then igMaxDrawnY = igNodeY(n) + textSize.Height
                    ' A text rectangle is built only when a white background is wanted or the node
                    ' is a key entry; key entries need it to record the key bounds.
                    If mnuUseWhiteTextBackround.Checked = True Or n > igNodeCount Then
                        rect.X = iOffsetX + igNodeX(n)
                        rect.Width = textSize.Width
                        rect.Y = ioffsetY + igNodeY(n)
                        rect.Height = textSize.Height
                        'Draw a box in the background from Y-ve
                        If mnuUseWhiteTextBackround.Checked = True Then
                            BackgroundBrush = New SolidBrush(Color.White)
                            g.FillRectangle(BackgroundBrush, rect)
                            BackgroundBrush.Dispose()
                        End If
                        If n > igNodeCount Then
                            ' When bgUseTitle is set, the first informational node is the title
                            ' and is left out of the key bounds, so the key box surrounds only the
                            ' key items.
                            If Not (n = igNodeCount + 1 And bgUseTitle = True) Then
                                'Only record the second and subsequent key item 
                                KeyDimensionsRecord(rect.X, rect.Y, rect.X + textSize.Width, rect.Y + textSize.Height)
                            End If
                        End If
                    End If

                    g.DrawString(sInfo, drawFont, greenBrush, igNodeX(n) + iOffsetX, igNodeY(n) + ioffsetY)
                End If

                'First draw the name
                If sName <> "" And (mnuDrawNodeNames.Checked = True Or n > igNodeCount Or (mnuLabelSelectedNodesOnly.Checked = True And bgNodeSelected(n) = True)) Then
                    textSize = g.MeasureString(sName, drawFont)
                    If igMaxDrawnX < igNodeX(n) + textSize.Width Then igMaxDrawnX = igNodeX(n) + textSize.Width
                    If igMaxDrawnY < igNodeY(n) + textSize.Height Then igMaxDrawnY = igNodeY(n) + textSize.Height
                    If mnuUseWhiteTextBackround.Checked = True Or n > igNodeCount Then
                        rect.X = iOffsetX + igNodeX(n)
                        rect.Width = textSize.Width
                        rect.Y = ioffsetY + igNodeY(n)
                        rect.Height = textSize.Height
                        'Draw a box below the name
                        If n > igNodeCount Then
                            If Not (n = igNodeCount + 1 And bgUseTitle = True) Then
                                'Only record the second and subsequent key item  (First occurrence is to write the database information.
                                KeyDimensionsRecord(rect.X, rect.Y, rect.X + textSize.Width, rect.Y + textSize.Height)
                            End If
                        End If

                        ' The rectangle is moved up by the font height plus 2, so the white
                        ' background sits behind the name, which is drawn at that same raised
                        ' position.
                        rect.Y = rect.Y + (-drawFont.Height - 2)
                        If mnuUseWhiteTextBackround.Checked = True Then
                            BackgroundBrush = New SolidBrush(Color.White)
                            g.FillRectangle(BackgroundBrush, rect)
                            BackgroundBrush.Dispose()
                        End If
                    End If 'box around text
                    ' The top of the extent is lowered to the name's baseline above the node,
                    ' since names extend above the circle.
                    If igMinDrawnY > igNodeY(n) - drawFont.Height - 2 Then igMinDrawnY = igNodeY(n) - drawFont.Height - 2
                    g.DrawString(sName, drawFont, blackBrush, igNodeX(n) + iOffsetX, igNodeY(n) + ioffsetY - drawFont.Height - 2)

                End If 'Name
            End If 'Any names visible to draw
        Next
        ' Disposing these here means every call makes fresh ones; the key box is drawn after all
        ' nodes, so it can use their final bounds.
        myPen.Dispose()
        blackBrush.Dispose()
        greenBrush.Dispose()
        DrawKeyBox(g)

    End Sub
    ''' <summary>
    ''' Widens the key bounds to include the given box. It relies on KeyDimensionsInitialise having
    ''' run first in the same paint.
    ''' </summary>
    Private Sub KeyDimensionsRecord(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer)
        If x1 < igKeyMinX Then igKeyMinX = x1
        If y1 < igKeyMinY Then igKeyMinY = y1
        If x2 > igKeyMaxX Then igKeyMaxX = x2
        If y2 > igKeyMaxY Then igKeyMaxY = y2
    End Sub
    ''' <summary>
    ''' Sets sentinel values so the first recorded box replaces all four bounds; if nothing is
    ''' recorded, the maximum values stay at -1.
    ''' </summary>
    Private Sub KeyDimensionsInitialise()
        igKeyMinX = 10000
        igKeyMinY = 10000
        igKeyMaxX = -1
        igKeyMaxY = -1
    End Sub

    ''' <summary>
    ''' Stores the press point for the mouse-up handler. A press near a node makes it the only
    ''' selected node; otherwise the closest arrow within tolerance 2.0 is looked up, and with the
    ''' info option on a left click shows that arrow's colour.
    ''' </summary>
    Private Sub frmNetwork_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        Dim iNearestMouseDownNode As Integer

        igMouseDownX = e.X
        igMouseDownY = e.Y

        iNearestMouseDownNode = i_GetNearestNode(igMouseDownX, igMouseDownY)
        ' A press near a node clears the selection before selecting it, so earlier
        ' multi-selections are lost.
        If iNearestMouseDownNode > 0 Then
            UnselectAllNodes()
            bgNodeSelected(iNearestMouseDownNode) = True
        Else
            igSelectedArrow = i_IdentifyClosestArrow(igMouseDownX, igMouseDownY, 2.0F)
            sbpInfo.Text = "Arrow " & igSelectedArrow & " selected"
            If mnuShowInfoOnClickedArrows.Checked Then
                If e.Button = Windows.Forms.MouseButtons.Right Then
                    'Do nothing - to give efficient right clicking needed for context menu
                Else
                    UnselectAllNodes()
                    Try
                        ' The colour message appears only for a positive arrow index; any error
                        ' while building it is ignored.
                        If igSelectedArrow > 0 Then MsgBox("Arrow " & igSelectedArrow & " clicked " & cgArrowColor(igSelectedArrow).ToString)
                    Catch ex As Exception
                    End Try
                End If

            End If
        End If
        sbpPanelMouseXY.Text = "X=" & e.X.ToString & " Y=" & e.Y.ToString

    End Sub


    ''' <summary>
    ''' Finds the node nearest the press point, not the release point, so press-drag-release on a
    ''' node moves it to where the button was let go. Any release on a node, left or right, fills
    ''' the info panels. A release not near a node ends a rubber-band drag that selects the nodes
    ''' inside.
    ''' </summary>
    Private Sub frmNetwork_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        Dim iNearestMouseDownNode, iDegIn, iDegOut, iDegAll As Integer
        Dim sFont, sShape As String
        Dim sName As String
        igMouseUpX = e.X
        igMouseUpY = e.Y

        iNearestMouseDownNode = i_GetNearestNode(igMouseDownX, igMouseDownY)

        If iNearestMouseDownNode > 0 Then
            'Special node click section
            If (igMouseDownX <> 0 And igMouseDownY <> 0) Then
                If e.Button = Windows.Forms.MouseButtons.Left Then
                    'Move node that was selected with new mouseup position
                    igNodeX(iNearestMouseDownNode) = e.X
                    igNodeY(iNearestMouseDownNode) = e.Y
                    UnselectAllNodes()
                    ' The node is moved and deselected, then the form is repainted to show its new
                    ' place.
                    Me.Invalidate()
                Else
                    'Right mouse click - ignore
                End If
            End If
            If fngNodeFont(iNearestMouseDownNode) IsNot Nothing Then
                sFont = fngNodeFont(iNearestMouseDownNode).ToString
            Else
                sFont = ""
            End If
            If sgNodeShape(iNearestMouseDownNode) <> "" Then
                sShape = sgNodeShape(iNearestMouseDownNode)
            Else
                sShape = "Circle"
            End If
            ' Degrees come back through the ByRef arguments iDegIn, iDegOut and iDegAll.
            Call NodeDegrees(iNearestMouseDownNode, iDegIn, iDegOut, iDegAll)
            ' The tab between info and name becomes a line break, so each appears on its own line
            ' in the info box.
            If sgNodeName(iNearestMouseDownNode).IndexOf(vbTab) > 0 Then
                sName = sgNodeName(iNearestMouseDownNode).Replace(vbTab, vbCrLf)
            Else
                sName = sgNodeName(iNearestMouseDownNode)
            End If
            txtNodeInfoBox.Text = ("About last clicked node #" & Format(iNearestMouseDownNode, "") & vbCrLf & sName & _
                 vbCrLf & cgNodeFill(iNearestMouseDownNode).ToString _
                & vbCrLf & cgNodeBoundary(iNearestMouseDownNode).ToString & " (border)" & _
                vbCrLf & "Size: " & Format(fgNodeSize(iNearestMouseDownNode), "0.00") & _
                vbCrLf & "Shape: " & sShape & _
                vbCrLf & "Co-ords: " & (igNodeX(iNearestMouseDownNode)).ToString & " " _
                & igNodeY(iNearestMouseDownNode).ToString & _
                vbCrLf & "Indegree: " & iDegIn.ToString & "; outdegree: " & iDegOut.ToString _
                & vbCrLf & "Degree: " & iDegAll.ToString _
                & vbCrLf & sgNodeInfo(iNearestMouseDownNode) & vbCrLf & sFont)
            lblNodeID.Text = iNearestMouseDownNode
            SetToolTipForNode(iNearestMouseDownNode)
            If sgNodeName(iNearestMouseDownNode).IndexOf(vbTab) < 0 Then
                txtNodeName.Text = ""
                txtNodeURL.Text = sgNodeName(iNearestMouseDownNode)
            Else
                ' The tab-separated name is split the same way DrawNodes splits it: part 1 is the
                ' name and part 0 is the URL.
                Dim iParts() As String = sgNodeName(iNearestMouseDownNode).Split(vbTab)
                txtNodeName.Text = iParts(1)
                txtNodeURL.Text = iParts(0)
            End If
        Else
            'First-time (mouse down) user clicked in an area with no node
            txtNodeInfo.Text = ""
            txtNodeInfo.Visible = False
            If e.Button = Windows.Forms.MouseButtons.Right Then
                'Do nothing - to give efficient right clicking needed for context menu
            Else
                ' The corners are the press and release points, in either order;
                ' SelectAllNodesInArea sorts them, and the result replaces any earlier selection.
                SelectAllNodesInArea(igMouseDownX, igMouseUpX, igMouseDownY, igMouseUpY, bgNodeSelected)
                Me.Invalidate()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Collects every arrow-info entry whose source or target is the node, in both directions, as
    ''' "source - target: info" with a blank line after each. The panel is shown only when that text
    ''' is non-empty, including when the option is off.
    ''' </summary>
    Public Sub SetToolTipForNode(ByVal iNearestMouseDownNode As Integer)

        If mnuShowExtraTextOnNodeClick.Checked Then
            Dim sToolText As New StringBuilder(1000)
            Dim sSource, sTarget As String
            Dim i As Integer
            For i = 1 To igArrowInfoCount
                If igArrowInfoSource(i) = iNearestMouseDownNode OrElse igArrowInfoTarget(i) = iNearestMouseDownNode Then
                    sSource = s_NodeNameOnly(igArrowInfoSource(i))
                    sTarget = s_NodeNameOnly(igArrowInfoTarget(i))
                    sToolText.Append(sSource & " - " & sTarget & ": " & sgArrowInfo(i) & vbNewLine & vbNewLine)
                End If
            Next
            txtNodeInfo.Text = sToolText.ToString
        Else
            txtNodeInfo.Text = ""
        End If
        If txtNodeInfo.Text <> "" Then
            txtNodeInfo.Visible = True
        Else
            txtNodeInfo.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' End stops the program at once, without the usual form-closing steps.
    ''' </summary>
    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        End
    End Sub

    ''' <summary>
    ''' Counts only real nodes; selected key entries above igNodeCount are not counted.
    ''' </summary>
    Private Function i_CountSelectedNodes() As Integer
        Dim i, iCount As Integer
        For i = 1 To igNodeCount
            If bgNodeSelected(i) = True Then iCount += 1
        Next
        Return iCount
    End Function

    ''' <summary>
    ''' Compares squared distances, so the threshold of 80 means within about 8.9 pixels. A click at
    ''' (45,35) gives 25+25 = 50 from a node at (50,30), which counts as near. Key entries can be
    ''' picked too. On a tie the lower index wins, because only a strictly smaller distance replaces
    ''' the best so far.
    ''' </summary>
    Private Function i_GetNearestNode(ByVal x As Integer, ByVal y As Integer) As Integer
        'Returns zero if none close
        Dim i, iGetNearestNode As Integer
        Dim sngDistance As Double
        Dim sngMinDistance As Double = 100000000  'Large number
        Try
            For i = 1 To igNodeCount + igInformationalNodes
                sngDistance = ((x - igNodeX(i)) * (x - igNodeX(i))) + ((y - igNodeY(i)) * (y - igNodeY(i)))
                If sngDistance < sngMinDistance Then
                    sngMinDistance = sngDistance
                    iGetNearestNode = i
                End If
            Next
        Catch ex As Exception
            ' If the loop throws, the message shows and the nearest node found so far is still
            ' used for the threshold test.
            MsgBox("Error finding nearest node! Perhaps the coordinates in a loaded Pajek file were too great?", , ex.Message)
        End Try

        If sngMinDistance < 80 Then 'Counts as close
            Return iGetNearestNode
        Else
            Return 0
        End If
    End Function


    Private Sub UnselectAllNodes()
        Dim i As Integer
        For i = 1 To igNodeCount + igInformationalNodes
            bgNodeSelected(i) = False
        Next
    End Sub
    Private Sub ShowNodeInfoAllNodes()
        'Make all nodes show nodeinfo by default
        Dim i As Integer
        ' Runs from index 0 up to MAX_NODES inclusive, so both arrays must reach at least
        ' MAX_NODES.
        For i = 0 To MAX_NODES
            bgShowNodeName(i) = True
            bgShowNodeInfo(i) = True
        Next
    End Sub
    ''' <summary>
    ''' Sorts the corners first, so a drag from (200,50) to (100,150) tests x 100 to 200 and y 50 to
    ''' 150, edges included. Nodes outside are deselected, so the drag replaces the selection; a
    ''' drag of zero size selects only nodes exactly at that point.
    ''' </summary>
    Private Sub SelectAllNodesInArea(ByVal x1 As Integer, ByVal x2 As Integer, _
                                    ByVal y1 As Integer, ByVal y2 As Integer, _
                                    ByRef bNodeSelected() As Boolean)
        Dim i, iTemp As Integer
        If x1 > x2 Then
            iTemp = x1
            x1 = x2
            x2 = iTemp
        End If
        If y1 > y2 Then
            iTemp = y1
            y1 = y2
            y2 = iTemp
        End If
        For i = 1 To igNodeCount + igInformationalNodes
            If igNodeX(i) >= x1 AndAlso igNodeX(i) <= x2 AndAlso igNodeY(i) >= y1 AndAlso igNodeY(i) <= y2 Then
                bNodeSelected(i) = True
            Else
                bNodeSelected(i) = False
            End If
        Next
    End Sub
    ''' <summary>
    ''' Clears every selection and then selects iNode, which must be a valid array index.
    ''' </summary>
    Private Sub SelectNode(ByVal iNode As Integer)
        Dim i As Integer
        For i = 1 To igNodeCount + igInformationalNodes
            bgNodeSelected(i) = False
        Next
        bgNodeSelected(iNode) = True
    End Sub

    Private Sub mnuDrawArrowsOnLines_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDrawArrowsOnLines.Click
        'Negates Boolean
        mnuDrawArrowsOnLines.Checked = Not (mnuDrawArrowsOnLines.Checked)
        Me.Invalidate()
    End Sub
    Private Sub mnuHideTab_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHideTab.Click
        'Negates Boolean
        If mnuHideTab.Checked = True Then
            mnuHideTab.Checked = False
            tctlTabs.Visible = True
        Else
            mnuHideTab.Checked = True
            tctlTabs.Visible = False
        End If
        Me.Invalidate()
    End Sub
    Private Sub mnuLoadSmallNetwork_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLoadSmallNetwork.Click
        LoadSmallNetwork()
        Me.Invalidate()
    End Sub
    Private Sub mnuChangeColour_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuChangeColour.Click
        Dim i As Integer
        'Don't have option to change background color of non-selected nodes to avoid unwanted effects
        With cdgColor
            .AnyColor = False
            ' The chosen colour goes to every selected node, key entries included; cancelling the
            ' dialog changes nothing.
            If .ShowDialog = System.Windows.Forms.DialogResult.OK Then
                For i = 1 To igNodeCount + igInformationalNodes
                    If bgNodeSelected(i) = True Then
                        cgNodeFill(i) = cdgColor.Color

                    End If
                Next
                Me.Invalidate()
            End If
        End With
    End Sub
End Class
