''' <summary>
''' Draws line graphs onto a caller's Graphics surface, inside a pixel rectangle given by the min
''' and max X and Y. Both graph routines follow the same order: fill a white background, draw the
''' axes, scale every value against the largest value found, and draw the segments. They then label
''' the Y axis, label the X axis and draw a title above the rectangle. Data arrays are read from
''' index 1 up to the point count, so index 0 is not read. Y is inverted, so the largest value lands
''' on iGraphMinY (the top) and zero lands on iGraphMaxY (the bottom axis).
''' </summary>
Module GraphDrawing

    '	File:			GraphDrawing.vb
    '	Description:	Draws line graphs
    '	Created:		11-Sep-08

    Sub DrawLineGraph(ByRef g As System.Drawing.Graphics, _
        ByVal iGraphMinX As Integer, _
        ByVal iGraphMaxX As Integer, _
        ByVal iGraphMinY As Integer, _
        ByVal iGraphMaxY As Integer, _
        ByRef sGraphXLabels() As String, _
        ByRef fGraphYValues() As Double, _
        ByVal iGraphDataPoints As Integer, _
        ByRef sGraphTitle As String)

        '/// draw one line graph ///
        Dim iCount As Integer
        ' Pixel coordinates of the start and end of the segment being drawn.
        Dim iGrabPixelX As Integer, iGrabPixelY As Integer, iGrabPixelX2 As Integer, iGrabPixelY2 As Integer
        Dim fGraphYValueMax As Double
        Dim fYDivisor As Double
        Dim pGrabPen As Pen
        Dim pngrab As System.Drawing.Point

        '### Draw background ###

        Call drawBackgroundWhite(g, iGraphMinX, iGraphMaxX, iGraphMinY, iGraphMaxY)

        '### Draw axes ###

        Call DrawAxes(g, iGraphMinX, iGraphMaxX, iGraphMinY, iGraphMaxY)

        '### Find max Y value ###

        fGraphYValueMax = 0
        ' The scan starts from 0, so negative values never lower the maximum, and the maximum is
        ' never below 0.
        For iCount = 1 To iGraphDataPoints
            If fGraphYValueMax < fGraphYValues(iCount) Then
                fGraphYValueMax = fGraphYValues(iCount)
            End If
        Next iCount

        ' When no value is above zero, the divisor becomes 1 to avoid dividing by zero, and every
        ' zero value then sits on the bottom axis.
        fYDivisor = fGraphYValueMax
        If fYDivisor = 0 Then fYDivisor = 1

        '### Draw line ###

        pGrabPen = New System.Drawing.Pen(System.Drawing.Color.Black)
        pGrabPen.Width = 1
        pGrabPen.EndCap = Drawing2D.LineCap.Square

        ' Draws one segment per consecutive pair of points, so n points give n-1 segments. With
        ' one point the loop never runs, so the zero divisor (iGraphDataPoints - 1) below is never
        ' reached.
        For iCount = 1 To iGraphDataPoints - 1
            ' Points are spread evenly across the width. For example, with minX 50, maxX 450 and 5
            ' points, x = 50 + (i-1)*400/4 gives 50, 150, 250, 350 and 450; the / is floating
            ' division, and CInt rounds the result.
            iGrabPixelX = CInt(iGraphMinX + ((iCount - 1) * (iGraphMaxX - iGraphMinX)) / (iGraphDataPoints - 1))
            iGrabPixelX2 = CInt(iGraphMinX + ((iCount - 0) * (iGraphMaxX - iGraphMinX)) / (iGraphDataPoints - 1))

            ' Scales the value from the top down. For example, with minY 20, maxY 220 and a
            ' maximum of 10, a value of 5 gives 20 + 200*(1-0.5) = 120, and a value of 10 gives
            ' 20. Negative values land below the bottom axis.
            iGrabPixelY = CInt(iGraphMinY + (iGraphMaxY - iGraphMinY) * (1 - (fGraphYValues(iCount) / fYDivisor)))
            iGrabPixelY2 = CInt(iGraphMinY + (iGraphMaxY - iGraphMinY) * (1 - (fGraphYValues(iCount + 1) / fYDivisor)))

            pngrab.X = iGrabPixelX
            pngrab.Y = iGrabPixelY

            g.DrawLine(pGrabPen, New System.Drawing.Point(iGrabPixelX, iGrabPixelY), New System.Drawing.Point(iGrabPixelX2, iGrabPixelY2))

        Next iCount

        '### Dispose ###

        pGrabPen.Dispose()

        '### Label y axis ###

        Call LabelYAxis(g, iGraphMinX, iGraphMaxX, iGraphMinY, iGraphMaxY, fGraphYValueMax)

        '### Label x axis ###

        Call LabelXAxis(g, iGraphMinX, iGraphMaxX, iGraphMinY, iGraphMaxY, sGraphXLabels, iGraphDataPoints)

        '### Draw title ###

        Call DrawTitle(g, iGraphMinX, iGraphMaxX, iGraphMinY, iGraphMaxY, sGraphTitle)

    End Sub

    ''' <summary>
    ''' Draws several series on one shared scale. fGraphYValues is indexed as (line, point), and
    ''' sGraphLineName is indexed by line, all from 1.
    ''' </summary>
    Public Sub DrawLineGraphs(ByRef g As System.Drawing.Graphics, _
     ByVal iGraphMinX As Integer, _
     ByVal iGraphMaxX As Integer, _
     ByVal iGraphMinY As Integer, _
     ByVal iGraphMaxY As Integer, _
     ByRef sGraphXLabels() As String, _
     ByRef fGraphYValues(,) As Double, _
     ByRef sGraphLineName() As String, _
     ByVal iGraphLines As Integer, _
     ByVal iGraphDataPoints As Integer, _
     ByRef sGraphTitle As String)

        '/// draw multiple line graphs ///
        Dim iCount As Integer, iCountD As Integer, iCountS As Integer
        Dim iGrabPixelX As Integer, iGrabPixelY As Integer, iGrabPixelX2 As Integer, iGrabPixelY2 As Integer
        Dim fGraphYValueMax As Double
        Dim fYDivisor As Double
        Dim pGrabPen As Pen
        Dim pSolidBrush As SolidBrush
        Dim pnGrab As System.Drawing.Point
        Dim myFont As New Font("San Serif", 8, FontStyle.Bold)
        Dim nGrab2 As System.Drawing.Point

        '### Draw background ###

        Call drawBackgroundWhite(g, iGraphMinX, iGraphMaxX, iGraphMinY, iGraphMaxY)

        '### Draw axes ###

        Call DrawAxes(g, iGraphMinX, iGraphMaxX, iGraphMinY, iGraphMaxY)

        '### Find max Y value ###

        fGraphYValueMax = 0
        ' The maximum is taken over every line and point, so all series share one vertical scale
        ' and stay comparable.
        For iCount = 1 To iGraphLines
            For iCountD = 1 To iGraphDataPoints
                If fGraphYValueMax < fGraphYValues(iCount, iCountD) Then
                    fGraphYValueMax = fGraphYValues(iCount, iCountD)
                End If

            Next iCountD
        Next iCount

        fYDivisor = fGraphYValueMax
        If fYDivisor = 0 Then fYDivisor = 1

        '### Draw data lines ###

        For iCount = 1 To iGraphLines

            pGrabPen = New System.Drawing.Pen(cColourList(iCount))
            pGrabPen.Width = 1
            pGrabPen.EndCap = Drawing2D.LineCap.Square

            For iCountD = 1 To iGraphDataPoints - 1
                iGrabPixelX = CInt(iGraphMinX + ((iCountD - 1) * (iGraphMaxX - iGraphMinX)) / (iGraphDataPoints - 1))
                iGrabPixelX2 = CInt(iGraphMinX + ((iCountD - 0) * (iGraphMaxX - iGraphMinX)) / (iGraphDataPoints - 1))

                iGrabPixelY = CInt(iGraphMinY + (iGraphMaxY - iGraphMinY) * (1 - (fGraphYValues(iCount, iCountD) / fYDivisor)))
                iGrabPixelY2 = CInt(iGraphMinY + (iGraphMaxY - iGraphMinY) * (1 - (fGraphYValues(iCount, iCountD + 1) / fYDivisor)))

                pnGrab.X = iGrabPixelX
                pnGrab.Y = iGrabPixelY

                g.DrawLine(pGrabPen, New System.Drawing.Point(iGrabPixelX, iGrabPixelY), New System.Drawing.Point(iGrabPixelX2, iGrabPixelY2))

            Next iCountD

            pGrabPen.Dispose()

            '### Label data line ###

            pSolidBrush = New SolidBrush(cColourList(iCount))
            ' Legend names start at the horizontal centre and stack downward by one text height
            ' per line number, so line k's name has its top at minY + k*height, leaving the first
            ' row empty.
            g.DrawString(sGraphLineName(iCount), myFont, pSolidBrush, iGraphMinX + ((iGraphMaxX - iGraphMinX) / 2), iGraphMinY + (g.MeasureString(sGraphLineName(iCount), myFont).Height * iCount))
            pSolidBrush.Dispose()

        Next iCount

        ' The one legend font is shared by every series, so it is disposed only after the loop
        ' ends.
        myFont.Dispose()

        '### Label y axis ###

        Call LabelYAxis(g, iGraphMinX, iGraphMaxX, iGraphMinY, iGraphMaxY, fGraphYValueMax)

        '### Label x axis ###

        Call LabelXAxis(g, iGraphMinX, iGraphMaxX, iGraphMinY, iGraphMaxY, sGraphXLabels, iGraphDataPoints)

        '### Draw title ###

        Call DrawTitle(g, iGraphMinX, iGraphMaxX, iGraphMinY, iGraphMaxY, sGraphTitle)

    End Sub

    Private Sub drawBackgroundWhite(ByRef g As System.Drawing.Graphics, _
    ByVal iGraphMinX As Integer, _
    ByVal iGraphMaxX As Integer, _
    ByVal iGraphMinY As Integer, _
    ByVal iGraphMaxY As Integer)

        '### Draw the background ###

        Dim pSolidBrush As SolidBrush
        Dim pRectangle As System.Drawing.Rectangle

        pSolidBrush = New SolidBrush(System.Drawing.Color.White)
        ' Width and height come from max minus min, so the rectangle only covers the plot when
        ' each max is above its min.
        pRectangle = New System.Drawing.Rectangle(iGraphMinX, iGraphMinY, (iGraphMaxX - iGraphMinX), (iGraphMaxY - iGraphMinY))
        g.FillRectangle(pSolidBrush, pRectangle)
        pSolidBrush.Dispose()


    End Sub

     ''' <summary>
     ''' Returns a fixed colour for line numbers 1 to 8 and black for any other number, including 0
     ''' and negatives.
     ''' </summary>
     Private Function cColourList(ByVal iID As Integer) As Color
        '/// maps colour to one of 8 line types ///
        Select Case iID
            Case 1
                cColourList = System.Drawing.Color.Black
            Case 2
                cColourList = System.Drawing.Color.Red
            Case 3
                cColourList = System.Drawing.Color.Blue
            Case 4
                cColourList = System.Drawing.Color.Pink
            Case 5
                cColourList = System.Drawing.Color.Green
            Case 6
                cColourList = System.Drawing.Color.Orange
            Case 7
                cColourList = System.Drawing.Color.LightBlue
            Case 8
                cColourList = System.Drawing.Color.Purple
            Case Else
                cColourList = System.Drawing.Color.Black
        End Select
    End Function

    Private Sub DrawTitle(ByRef g As System.Drawing.Graphics, _
        ByVal iGraphMinX As Integer, _
        ByVal iGraphMaxX As Integer, _
        ByVal iGraphMinY As Integer, _
        ByVal iGraphMaxY As Integer, _
        ByRef sGraphTitle As String)

        '/// draw title above the graph ///
        Dim pFont As System.Drawing.Font
        Dim pSolidBrush As SolidBrush
        Dim iNewXPos As Integer

        ' A title that is Nothing or empty draws nothing and allocates no font or brush.
        If sGraphTitle Is Nothing Then Exit Sub
        If sGraphTitle = "" Then Exit Sub

        pFont = New System.Drawing.Font("San Serif", 12, FontStyle.Bold)
        pSolidBrush = New SolidBrush(System.Drawing.Color.Black)
        ' Centres the title by measuring it. For example, a 400-pixel wide plot and a 100-pixel
        ' title give x = minX + 150.
        iNewXPos = CInt(iGraphMinX + (((iGraphMaxX - iGraphMinX) - g.MeasureString(sGraphTitle, pFont).Width) / 2))
        ' Raises the title by its own height so its bottom edge meets the top of the plot
        ' rectangle.
        g.DrawString(sGraphTitle, pFont, pSolidBrush, iNewXPos, iGraphMinY - g.MeasureString(sGraphTitle, pFont).Height)
        pSolidBrush.Dispose()
        pFont.Dispose()

    End Sub

    Private Sub DrawAxes(ByRef g As System.Drawing.Graphics, _
        ByVal iGraphMinX As Integer, _
        ByVal iGraphMaxX As Integer, _
        ByVal iGraphMinY As Integer, _
        ByVal iGraphMaxY As Integer)

        '/// draw the axis lines ///
        Dim pPointA As System.Drawing.Point
        Dim pPointB As System.Drawing.Point
        Dim pAxisPen As Pen

        pAxisPen = New System.Drawing.Pen(System.Drawing.Color.Black)
        pAxisPen.Width = 2
        ' Both axes start at the bottom-left corner (minX, maxY), so the arrowheads appear at the
        ' far ends: right for X and top for Y.
        pAxisPen.EndCap = Drawing2D.LineCap.ArrowAnchor


        pPointA.X = iGraphMinX
        pPointB.X = iGraphMaxX
        pPointA.Y = iGraphMaxY
        pPointB.Y = iGraphMaxY
        g.DrawLine(pAxisPen, pPointA, pPointB)

        pPointA.X = iGraphMinX
        pPointB.X = iGraphMinX
        pPointA.Y = iGraphMaxY
        pPointB.Y = iGraphMinY
        g.DrawLine(pAxisPen, pPointA, pPointB)

        pAxisPen.Dispose()

    End Sub


    Private Sub LabelYAxis(ByRef g As System.Drawing.Graphics, _
        ByVal iGraphMinX As Integer, _
        ByVal iGraphMaxX As Integer, _
        ByVal iGraphMinY As Integer, _
        ByVal iGraphMaxY As Integer, _
        ByVal fMaxY As Double)

        '/// label the y axis ///
        Dim sYLabel As String
        Dim myFont As Font
        Dim mybrush As SolidBrush

        ' A zero maximum skips the Y labels entirely, which is the same case in which the graph
        ' routines fell back to a divisor of 1.
        If fMaxY = 0 Then Exit Sub

        ' The maximum is written with up to three decimal places.
        sYLabel = Format(fMaxY, "#.###")
        myFont = New System.Drawing.Font("San Serif", 8, FontStyle.Bold)
        mybrush = New SolidBrush(System.Drawing.Color.Black)
        ' The top label is right-aligned 2 pixels left of the Y axis, with its top level with the
        ' plot's top edge.
        g.DrawString(sYLabel, myFont, mybrush, iGraphMinX - (g.MeasureString(sYLabel, myFont).Width) - 2, iGraphMinY)

        sYLabel = "0"
        ' The "0" label is raised 4 pixels above the bottom axis line.
        g.DrawString(sYLabel, myFont, mybrush, iGraphMinX - (g.MeasureString(sYLabel, myFont).Width) - 2, iGraphMaxY - 4)

        mybrush.Dispose()
        myFont.Dispose()

    End Sub

    Private Sub LabelXAxis(ByRef g As System.Drawing.Graphics, _
        ByVal iGraphMinX As Integer, _
        ByVal iGraphMaxX As Integer, _
        ByVal iGraphMinY As Integer, _
        ByVal iGraphMaxY As Integer, _
        ByRef sGraphXLabels() As String, _
        ByVal iGraphDataPoints As Integer)

        '/// label the x axis with the first and last date ///
        Dim sXLabel As String
        Dim myFont As Font
        Dim mybrush As SolidBrush

        ' A count of zero draws no labels; any positive count labels only the first and last
        ' points, and the array must have an entry at that index.
        If iGraphDataPoints = 0 Then Exit Sub

        myFont = New System.Drawing.Font("San Serif", 8, FontStyle.Bold)
        mybrush = New SolidBrush(System.Drawing.Color.Black)

        sXLabel = sGraphXLabels(1)
        ' The first label ends at the left edge of the plot and sits one text height below the X
        ' axis.
        g.DrawString(sXLabel, myFont, mybrush, iGraphMinX - (g.MeasureString(sXLabel, myFont).Width), iGraphMaxY + g.MeasureString(sXLabel, myFont).Height)


        sXLabel = sGraphXLabels(iGraphDataPoints)
        ' The last label starts at the right edge of the plot, on the same baseline as the first.
        g.DrawString(sXLabel, myFont, mybrush, iGraphMaxX, iGraphMaxY + g.MeasureString(sXLabel, myFont).Height)

        mybrush.Dispose()
        myFont.Dispose()

    End Sub


End Module
