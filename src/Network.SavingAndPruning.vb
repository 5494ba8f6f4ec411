' Lays out, prints, exports and prunes the network drawn on this form, working directly on the
' form's 1-based parallel node arrays (position, size, colours, name, shape, pin, selection) and
' arrow arrays (source, target, width) with their counts igNodeCount and igArrowCount. Key and
' title nodes are stored after the normal nodes, at igNodeCount+1 onward. Most layout and export
' routines first get a drawing rectangle from GetScreenDimensions and then either place nodes
' inside it or scale positions relative to it. Pruning marks arrows in a Boolean mask and compacts
' them with RemoveSelectedArrows. Node deletion must drop arrows to doomed nodes before the node
' arrays are compacted and arrow endpoints renumbered.
Imports System.IO


Partial Public Class Network
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region


    ' --- node/vertex variables and constants ---

    ' --- arrow or edge variables and constants ---


    ' --- Layout routines ---
    Public Sub RunFruchtermanReingoldLayoutOnCurrentGraph(bIgnoreDisconnectedNodes As Boolean, _
                                                          bSelectedNodesOnly As Boolean, _
                                                          bPutNetworkInCircle As Boolean)
        Dim iMinX, iMinY, iMaxX, iMaxY As Integer
        ' Indexes run 1 to igNodeCount and index 0 is unused, so the mask is one of the same
        ' 1-based parallel arrays the layout routine receives.
        Dim iNodesToLayout(igNodeCount + 1) As Boolean ' all elements false
        Dim n As Integer

        ' When disconnected nodes are ignored, SelectAllConnectedNodes fills the mask instead of
        ' every node being marked.
        If bIgnoreDisconnectedNodes = True Then
            Call SelectAllConnectedNodes(iNodesToLayout)
        Else
            For n = 1 To igNodeCount
                iNodesToLayout(n) = True
            Next
        End If

        ' The selection filter runs after the first step and can only clear entries, so a node is
        ' laid out only if it passes both tests.
        If bSelectedNodesOnly = True Then
            For n = 1 To igNodeCount
                If bgNodeSelected(n) = False Then iNodesToLayout(n) = False
            Next
        End If

        ' Passing False keeps the margin scrollbars' values, so the layout is placed inside the
        ' margins.
        Call GetScreenDimensions(iMinX, iMinY, iMaxX, iMaxY, False)
        ' Val turns the text box contents into a number and gives 0 for text that doesn't start
        ' with a number, so an empty box passes 0.
        Call MakeFruchtermanReingoldLayout(igNodeX, igNodeY, bgPinNode, iNodesToLayout, igNodeCount, igArrowSource, igArrowTarget, fgArrowWidth, igArrowCount, iMinX, iMinY, iMaxX, iMaxY, Val(txtFRvalue.Text), bPutNetworkInCircle)
        sbpInfo.Text = "Fruchterman-Reingold finished"

    End Sub

    ''' <summary>
    ''' Builds the node mask by the same two steps as the Fruchterman-Reingold routine above, but
    ''' passes no FR value and has no circle option.
    ''' </summary>
    Public Sub RunKamadaKawaiLayoutOnCurrentGraph(bIgnoreDisconnectedNodes As Boolean, _
                                                  bSelectedNodesOnly As Boolean)
        Dim iMinX, iMinY, iMaxX, iMaxY As Integer
        Dim iNodesToLayout(igNodeCount + 1) As Boolean ' all elements false
        Dim n As Integer

        If bIgnoreDisconnectedNodes = True Then
            Call SelectAllConnectedNodes(iNodesToLayout)
        Else
            For n = 1 To igNodeCount
                iNodesToLayout(n) = True
            Next
        End If

        If bSelectedNodesOnly = True Then
            For n = 1 To igNodeCount
                If bgNodeSelected(n) = False Then iNodesToLayout(n) = False
            Next
        End If

        Call GetScreenDimensions(iMinX, iMinY, iMaxX, iMaxY, False)
        Call MakeKamadaKawaiLayout(igNodeX, igNodeY, bgPinNode, iNodesToLayout, igNodeCount, igArrowSource, igArrowTarget, fgArrowWidth, igArrowCount, iMinX, iMinY, iMaxX, iMaxY)
        sbpInfo.Text = "Kamada-Kawai finished"

    End Sub


    ' --- Printing ---

    Private Sub mnuPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPrint.Click
        Try
            pdgPrint.Document = prdPrintDocument
            ' Printing happens only when the user confirms the dialog; any exception from the
            ' dialog or the print is shown in a message box instead of propagating.
            If pdgPrint.ShowDialog() = DialogResult.OK Then
                prdPrintDocument.Print()
            End If
        Catch exp As Exception
            MsgBox("Error printing!" & vbNewLine & exp.Message)
        End Try
    End Sub

    Private Sub prdPrintDocument_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles prdPrintDocument.PrintPage
        Dim i_printerOffsetX As Integer
        i_printerOffsetX = 0 ' this seems to give the most accurate representation, using (150,0)

        ' Arrows are drawn first so nodes paint over the arrow ends; the X offset is the local 0
        ' while Y uses igPrinterOffsetY.
        DrawArrows(e.Graphics, i_printerOffsetX, igPrinterOffsetY)
        DrawNodes(e.Graphics, i_printerOffsetX, igPrinterOffsetY)

    End Sub


    ' --- Layout routines ---

    Private Sub mnuRandomLayout_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRandomLayout.Click
        Dim iMinX, iMinY, iMaxX, iMaxY As Integer

        ' NB of course, how one defines the bounds is all-important here
        Call GetScreenDimensions(iMinX, iMinY, iMaxX, iMaxY)
        ' Pinned nodes are passed in with the bounds, so the layout routine gets the
        ' margin-adjusted rectangle and the pin flags together.
        Call MakeRandomLayout(igNodeX, igNodeY, bgPinNode, igNodeCount, iMinX, iMinY, iMaxX, iMaxY)
        Me.Invalidate()
    End Sub

    Private Sub mnuCircular_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCircular.Click
        Dim iMinX, iMinY, iMaxX, iMaxY As Integer
        Call GetScreenDimensions(iMinX, iMinY, iMaxX, iMaxY)
        Call MakeCircularLayout(igNodeX, igNodeY, bgPinNode, igNodeCount, iMinX, iMinY, iMaxX, iMaxY)
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Returns the usable drawing rectangle in form pixels. The right edge excludes the tab control
    ''' when it is visible, and the bottom removes 63 pixels plus the status bar. For example, with
    ''' Width 1000, visible tabs 250 wide and a horizontal margin of 20, iMinX = 20 and iMaxX = 1000
    ''' - 250 - 20 - 1 = 729. With margins ignored, both minimums become 1.
    ''' </summary>
    Private Sub GetScreenDimensions(ByRef iMinX As Integer, ByRef iMinY As Integer, ByRef iMaxX As Integer, ByRef iMaxY As Integer, Optional bIgnoreMargins As Boolean = False)
        ' allows drawing areas within the form to be used, not just the whole form
        If bIgnoreMargins = True Then
            If tctlTabs.Visible = True Then
                iMaxX = Me.Width - tctlTabs.Width - 1
            Else
                iMaxX = Me.Width - 1
            End If
            iMinY = 1
            iMinX = 1
            iMaxY = Me.Height - 63 - stbStatusBar.Height
        Else
            If tctlTabs.Visible = True Then
                iMaxX = Me.Width - tctlTabs.Width - hsbHorizontalMargin.Value - 1
            Else
                iMaxX = Me.Width - hsbHorizontalMargin.Value - 1
            End If

            iMinY = hsbVerticalMargin.Value
            iMinX = hsbHorizontalMargin.Value

            iMaxY = Me.Height - hsbVerticalMargin.Value - 63 - stbStatusBar.Height
        End If

    End Sub

    Private Sub mnuLoadSmallishNetwork_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLoadSmallishNetwork.Click
        ' For my own use when testing:
        LoadMediumNetwork()

        Me.Invalidate()
    End Sub

    Private Sub mnuSaveGraph_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSaveGraph.Click
        MsgBox("Not done yet")
    End Sub

    Private Sub mnuSaveAsPajek_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSaveAsPajek.Click
        ' Stays False unless key or title nodes exist and the user answers Yes, so the export
        ' normally writes only igNodeCount vertices.
        Dim bSaveKey As Boolean = False

        sfdSave.Title = "Enter Pajek file name to save"
        sfdSave.Filter = "Pajek Files (*.net)|*.net"

        If sfdSave.ShowDialog <> DialogResult.Cancel Then
            If sfdSave.FileName <> "" Then

                If igInformationalNodes > 0 Then
                    If MsgBox("Save key and/or title with network?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then bSaveKey = True
                End If

                ' Arcs or edges follow the menu check state, and passing False for the web option
                ' makes the writer strip any tab-separated index prefix from labels.
                Call SaveMatrixAsPajekFileF(sfdSave.FileName, _
                                            sgNodeName, _
                                            igNodeX, igNodeY, fgNodeSize, cgNodeFill, cgNodeBoundary, sgNodeShape, igNodeCount, _
                                            igArrowSource, igArrowTarget, fgArrowWidth, igArrowCount, _
                                            mnuDrawArrowsOnLines.Checked, False, bSaveKey)
                ' The saved path becomes the graph name shown by ShowGraphInfo.
                sgGraphName = sfdSave.FileName
                Call ShowGraphInfo()
            End If
        End If

    End Sub


    Private Sub frmNetwork_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Dim pPoint As Point

        ' Each margin can be at most half the available span, so the left and right margins
        ' together never exceed the drawable width, and the top and bottom never exceed the
        ' height.
        hsbHorizontalMargin.Maximum = (Me.Width - tctlTabs.Width) / 2
        hsbVerticalMargin.Maximum = (Me.Height) / 2

        ' Keeps the tab control docked to the form's right edge after every resize.
        pPoint.X = Me.Width - tctlTabs.Width
        pPoint.Y = 0
        tctlTabs.Location = pPoint
    End Sub


    Private Sub mnuChangeAllNodeColours_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuChangeAllNodeColours.Click
        Dim n As Integer

        cdgColor.AnyColor = False
        If cdgColor.ShowDialog <> DialogResult.Cancel Then
            ' Only normal nodes 1 to igNodeCount are recoloured, so key and title nodes keep their
            ' fills.
            For n = 1 To igNodeCount
                cgNodeFill(n) = cdgColor.Color
            Next
            Me.Invalidate()
        End If

    End Sub

    ' --- File I/O ---

    Public Sub SaveMatrixAsPajekFileF(ByRef sFileName As String, ByRef sNodeName() As String, ByRef iNodeX() As Integer, ByRef iNodeY() As Integer, ByRef fNodeSize() As Single, ByRef cNodeFill() As Color, ByRef cNodeBoundary() As Color, ByRef sNodeShape() As String, ByRef iNodeCount As Integer, ByRef iArrowSource() As Integer, ByRef iArrowTarget() As Integer, ByRef fArrowWidth() As Single, ByRef iArrowCount As Integer, ByVal bArrows As Boolean, Optional ByVal bSaveAsWebNetwork As Boolean = False, Optional ByVal bSaveKey As Boolean = False)
        Dim n, iArrow, iMinX, iMinY, iMaxX, iMaxY, iDX, iDY, iKeyOffset As Integer
        Dim sLine, sShape, sText As String

        ' Positions are written as fractions of the margin-adjusted rectangle: x = (iNodeX -
        ' iMinX) / iDX. For example, with iMinX 20 and iMaxX 729 (iDX 709), a node at x 375 is
        ' written as 355/709, which is 0.5007.
        Call GetScreenDimensions(iMinX, iMinY, iMaxX, iMaxY)
        iDX = iMaxX - iMinX
        iDY = iMaxY - iMinY

        ' The key offset extends the write loop past igNodeCount into the key and title nodes
        ' stored directly after the normal ones.
        If bSaveKey = True Then
            iKeyOffset = igInformationalNodes
        Else
            iKeyOffset = 0
        End If

        ' take screen co-ords and convert into relative co-ords
        Dim sw As New System.IO.StreamWriter(sFileName, False)
        ' The Finally block closes the writer even when a write throws, so the file handle isn't
        ' left open.
        Try
        ' Str puts a leading space before non-negative numbers, giving a header such as "*Vertices
        ' 12".
        sw.WriteLine("*Vertices" & Str(iNodeCount + iKeyOffset))
        For n = 1 To iNodeCount + iKeyOffset

            ' Only the exact text "Square" becomes a Pajek box; every other shape, including an
            ' empty one, is written as an ellipse.
            If sNodeShape(n) = "Square" Then
                sShape = """ box ic "
            Else
                sShape = """ ellipse ic "
            End If

            If bSaveAsWebNetwork = True Then
                ' leave labels as they are and don't add key or title labels on
                sText = sNodeName(n)
            Else
                ' remove indexnumber prefix from node labels (if present)
                If sNodeName(n).IndexOf(vbTab) >= 0 Then
                    ' Keeps only the text after the first tab, so "12<tab>Label" is written as
                    ' "Label".
                    sText = sNodeName(n).Substring(sNodeName(n).IndexOf(vbTab) + 1)
                Else
                    sText = sNodeName(n)
                End If
            End If

            ' append a marker to word is a main node or a title or a key node
            If n > iNodeCount Then
                ' it's a key or title node
                If n = iNodeCount + 1 And bgUseTitle = True Then
                    ' first informational node is used as the title
                    sText = "[TITLE]" & sText
                Else
                    ' Only the first extra node is marked as the title, and only when bgUseTitle
                    ' is set; every other extra node gets the key marker.
                    sText = "[KEY]" & sText
                End If
            End If

            ' A typical line is ` 1 "Label" ellipse ic Red bc Black x_fact 1.0000 y_fact 1.0000 x
            ' 0.5007 y 0.2500`. The fill colour comes from the form's cgNodeFill array, while the
            ' boundary comes from the cNodeBoundary parameter. Color.Name yields a known colour
            ' name or a hex ARGB string. Node size is used for both scale factors.
            sLine = Str(n) & " """ & sText & sShape & cgNodeFill(n).Name & " bc " & cNodeBoundary(n).Name & _
            " x_fact " & s_ConvertNumberToString(fNodeSize(n), 4) & _
            " y_fact " & s_ConvertNumberToString(fNodeSize(n), 4) & _
            " x " & s_ConvertNumberToString(CSng((iNodeX(n) - iMinX) / iDX), 4) & _
            " y " & s_ConvertNumberToString(CSng((iNodeY(n) - iMinY) / iDY), 4)

            sw.WriteLine(sLine)
        Next
        If bArrows = True Then
            sw.WriteLine("*Arcs")
        Else
            sw.WriteLine("*Edges")
        End If

        For iArrow = 1 To iArrowCount
            ' Both Str calls supply their own leading space, producing lines such as " 3 7 1.50 c
            ' black", with the width fixed at two decimals.
            sw.WriteLine(Str(iArrowSource(iArrow)) & Str(iArrowTarget(iArrow)) & " " & s_ConvertNumberToString(fArrowWidth(iArrow), 2) & " c black")
        Next
        Finally
            sw.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Formats a number to a fixed count of decimals using integer arithmetic, independent of the
    ''' locale's decimal separator. The value is scaled by 10^iDP, rounded half up with Int(x + 0.5)
    ''' (Int floors), and the point is then inserted iDP digits from the right. For example, 1.23456
    ''' with 4 decimals gives 12346 and then "1.2346". A scaled value outside the Integer range
    ''' throws OverflowException when it is assigned.
    ''' </summary>
    Public Shared Function s_ConvertNumberToString(ByVal fNumber As Single, ByVal iDP As Integer) As String
        Dim sRet As String
        Dim iNumber As Integer

        iNumber = Int(fNumber * 10 ^ iDP + 0.5)
        sRet = iNumber.ToString
        ' With zero or negative decimals, the rounded integer is returned without a point.
        If iDP < 1 Then Return sRet

        ' The sign is removed before padding so zeros go between the minus sign and the digits.
        ' For example, -0.05 at 2 decimals gives -4.5, which floors to -5, becomes "5", is padded
        ' to "005" and is returned as "-0.05".
        If sRet.Substring(0, 1) = "-" Then
            sRet = sRet.Substring(1)
            Do While sRet.Length < iDP + 1
                sRet = "0" & sRet
            Loop
            sRet = "-" & sRet
        Else
            ' Padding to iDP+1 digits guarantees at least one digit before the point; 0.05 at 2
            ' decimals gives 5, then "005", then "0.05".
            Do While sRet.Length < iDP + 1
                sRet = "0" & sRet
            Loop
        End If

        Return sRet.Substring(0, sRet.Length - iDP) & "." & sRet.Substring(sRet.Length - iDP)

    End Function


    Private Sub mnuPinNode_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPinNode.Click
        Dim n As Integer

        ' pin the highlighted node from further layout re-draws
        For n = 1 To igNodeCount
            ' Every selected node that isn't already pinned gets pinned; the label shows only the
            ' last node pinned in the loop.
            If bgNodeSelected(n) = True Then
                If bgPinNode(n) = False Then
                    bgPinNode(n) = True
                    lblLastAction.Text = "Node pinned: " & sgNodeName(n)
                End If
            End If
        Next
    End Sub


    Private Sub mnuRemoveLinesNarrowerThanNumber_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRemoveLinesNarrowerThanNumber.Click
        Dim fMeanArcWidth, fMaxArcWidth As Single

        ' The mean and maximum are shown in the prompt so the user can pick a sensible threshold.
        Call CalculateArrowStatistics(fMeanArcWidth, fMaxArcWidth)
        Dim sInfo As String = "Enter the minimum width of the arrows to draw." & vbNewLine & "The mean is " & Format(fMeanArcWidth, "0.00") & " and the max is " & Format(fMaxArcWidth, "0.00") & " out of " & igArrowCount
        ' A cancelled InputBox returns an empty string, which Val turns into 0, so only arrows
        ' with negative widths would be marked.
        Call RemoveLinesNarrowerThanNumber(Val(InputBox(sInfo, , "1")))
        Call ShowGraphInfo()
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' Marks arrows strictly narrower than the threshold, then asks for confirmation; any answer
    ''' but Yes, including Cancel, leaves the arrays unchanged.
    ''' </summary>
    Private Sub RemoveLinesNarrowerThanNumber(ByVal fMinArcWidth As Double)
        Dim bDelArrow(igArrowCount) As Boolean
        Dim iArrow, iCount As Integer

        ' remove arrows narrower than fMinArcWidth from the list:

        For iArrow = 1 To igArrowCount
            If fgArrowWidth(iArrow) < fMinArcWidth Then
                bDelArrow(iArrow) = True
                iCount += 1
            End If
        Next
        If MsgBox("Are you sure you want to delete these " & iCount.ToString & " out of " & igArrowCount.ToString & " arrows?", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.Yes Then Exit Sub

        Call RemoveSelectedArrows(bDelArrow)
    End Sub


    ''' <summary>
    ''' fMax starts at 0, so the reported maximum is never below 0 even if every width is negative;
    ''' with no arrows, both results are 0.
    ''' </summary>
    Private Sub CalculateArrowStatistics(ByRef fMean As Single, ByRef fMax As Single)
        Dim n As Integer
        Dim fTotal As Single

        fMax = 0
        For n = 1 To igArrowCount
            fTotal += fgArrowWidth(n)
            If fgArrowWidth(n) > fMax Then fMax = fgArrowWidth(n)
        Next
        If igArrowCount > 0 Then
            fMean = fTotal / igArrowCount
        Else
            fMean = 0
        End If
    End Sub

    Private Sub SortArrowsBySourceNodeIfNecessary()
        ' The sort runs only when the sources aren't already ascending over 1 to igArrowCount; the
        ' target and width arrays are passed along with the source.
        If Sort.b_ListIsSortedAscending(igArrowSource, 1, igArrowCount) = False Then
            ' Note this also sorts by arrow width, as it's necessary for some other chart drawing-types
            ' that arrows be sorted this way
            Call Sort.QuickSortNumbersWith2NumbersAscending(igArrowSource, igArrowTarget, fgArrowWidth, 1, igArrowCount)
        End If
    End Sub
    ''' <summary>
    ''' Compacts the arrow arrays in place while keeping the survivors' order. For example, with
    ''' five arrows and 2 and 4 marked, arrows 1, 3 and 5 move to slots 1 to 3 and the count becomes
    ''' 3. Slots past the new count keep their old values. The mask must cover indexes 1 to
    ''' igArrowCount.
    ''' </summary>
    Private Sub RemoveSelectedArrows(ByRef bDelArrow() As Boolean)
        Dim n As Integer
        Dim iTempArrowCount As Integer
        Dim iDelCount As Integer

        For n = 1 To igArrowCount
            If bDelArrow(n) = False Then

                iTempArrowCount += 1
                igArrowSource(iTempArrowCount) = igArrowSource(n)
                igArrowTarget(iTempArrowCount) = igArrowTarget(n)
                fgArrowWidth(iTempArrowCount) = fgArrowWidth(n)
            Else
                iDelCount += 1
            End If
        Next
        igArrowCount -= iDelCount
        Call ShowGraphInfo()
    End Sub

    Private Sub RemoveSelectedNodesAndArrows()
        Dim bDelArrow(igArrowCount) As Boolean
        Dim n, m As Integer

        ' Always run this when deleting nodes - automatically removes arrows attached to those nodes.

        For n = 1 To igNodeCount
            ' Doomed nodes are unpinned first; m counts how many nodes will go.
            If bgNodeSelected(n) = True Then
                If bgPinNode(n) = True Then
                    ' unpin the node
                    bgPinNode(n) = False
                    lblLastAction.Text = "Node unpinned: " & sgNodeName(n)
                End If
                m += 1
            End If
        Next
        ' With nothing selected, no arrows or nodes are touched.
        If m = 0 Then Exit Sub

        ' An arrow goes if either end is selected. It must be deleted before node compaction,
        ' because compaction renumbers only the endpoints of nodes it keeps.
        For n = 1 To igArrowCount
            If bgNodeSelected(igArrowSource(n)) = True OrElse bgNodeSelected(igArrowTarget(n)) = True Then bDelArrow(n) = True
        Next
        Call RemoveSelectedArrows(bDelArrow)
        Call RemoveSelectedOrphanNodes()
        sbpInfo.Text = m & " nodes deleted"
    End Sub

    Private Sub RemoveUnSelectedNodesAndArrows()
        Dim bDelArrow(igArrowCount) As Boolean
        Dim n, m As Integer

        ' Mirror of RemoveSelectedNodesAndArrows: unselected nodes are the ones counted, unpinned
        ' and removed.
        For n = 1 To igNodeCount
            If bgNodeSelected(n) = False Then
                If bgPinNode(n) = True Then
                    ' unpin the node
                    bgPinNode(n) = False
                    lblLastAction.Text = "Node unpinned: " & sgNodeName(n)
                End If
                m += 1
            End If
        Next
        If m = 0 Then Exit Sub

        For n = 1 To igArrowCount
            ' An arrow survives only if both of its ends are selected.
            If bgNodeSelected(igArrowSource(n)) = False OrElse bgNodeSelected(igArrowTarget(n)) = False Then bDelArrow(n) = True
        Next
        Call RemoveSelectedArrows(bDelArrow)
        Call RemoveUnSelectedOrphanNodes()
        sbpInfo.Text = m & " nodes deleted"
    End Sub

    ''' <summary>
    ''' Collapses all selected nodes into the first selected one. That node's size becomes the sum
    ''' of the sizes; for example, selected nodes 2, 5 and 7 with sizes 1, 2 and 3 leave node 2 at
    ''' size 6. Arrows touching the other selected nodes are redirected to node 2; parallel arrows
    ''' are then combined and self-links dropped.
    ''' </summary>
    Private Sub MergeSelectedNodesAndArrows(Optional ByVal bDeleteNodesAfterMerging As Boolean = True)
        Dim bDelArrow(igArrowCount) As Boolean
        Dim n, iFirstSelectedNode, iSelCount As Integer

        For n = 1 To igNodeCount
            If bgNodeSelected(n) = True Then
                If bgPinNode(n) = True Then
                    ' unpin the node
                    bgPinNode(n) = False
                    lblLastAction.Text = "Node unpinned: " & sgNodeName(n)
                End If
                iSelCount += 1
                If iSelCount = 1 Then
                    iFirstSelectedNode = n
                Else
                    fgNodeSize(iFirstSelectedNode) += fgNodeSize(n)
                End If
            End If
        Next
        ' Merging needs at least two selected nodes; with fewer, only the unpinning has happened.
        If iSelCount < 2 Then Exit Sub

        ' The surviving node is deselected so the redirect loop leaves its arrows alone and
        ' RemoveSelectedOrphanNodes keeps it.
        bgNodeSelected(iFirstSelectedNode) = False
        For n = 1 To igArrowCount
            If bgNodeSelected(igArrowSource(n)) = True Then igArrowSource(n) = iFirstSelectedNode
            If bgNodeSelected(igArrowTarget(n)) = True Then igArrowTarget(n) = iFirstSelectedNode
        Next
        ' When the other nodes are kept, they stay in place with every arrow already moved away
        ' from them.
        If bDeleteNodesAfterMerging = True Then
            Call RemoveSelectedOrphanNodes()
        End If

        Call MergeIdenticalArrows(True)
        Call RemoveArrowSelfLinks()
    End Sub

    ''' <summary>
    ''' Joins parallel arrows with the same source and target into one, summing their widths, and
    ''' drops self-links. Sorting an index array brings duplicates next to each other without moving
    ''' the arrow data. The width moves into the later arrow of each pair and the earlier one is
    ''' marked, so a run with widths 1, 2 and 3 ends as a single arrow of width 6.
    ''' </summary>
    Private Sub MergeIdenticalArrows(ByVal bAddArrowWeights As Boolean)
        Dim bDelArrow(igArrowCount) As Boolean
        Dim n As Integer
        Dim iArrowIndex(igArrowCount + 1) As Integer

        ' To run this, sort on the arrow SOURCE, and then TARGET

        For n = 1 To igArrowCount
            iArrowIndex(n) = n
        Next
        Call Sort.QuickSort2IntegersViaIndex(igArrowSource, igArrowTarget, iArrowIndex, 1, igArrowCount)

        ' look for multiple arcs between same two nodes
        If igArrowSource(iArrowIndex(1)) = igArrowTarget(iArrowIndex(1)) Then bDelArrow(iArrowIndex(1)) = True
        For n = 2 To igArrowCount
            If igArrowSource(iArrowIndex(n)) = igArrowTarget(iArrowIndex(n)) Then
                bDelArrow(iArrowIndex(n)) = True   ' as well as self-links
            Else
                If igArrowSource(iArrowIndex(n)) = igArrowSource(iArrowIndex(n - 1)) Then
                    If igArrowTarget(iArrowIndex(n)) = igArrowTarget(iArrowIndex(n - 1)) Then
                        ' if the weight should carry forward, it won't be zero already, so this works
                        fgArrowWidth(iArrowIndex(n)) += fgArrowWidth(iArrowIndex(n - 1))
                        ' Only the earlier arrow of a pair is marked; the combined width travels
                        ' forward with the later one.
                        bDelArrow(iArrowIndex(n - 1)) = True
                    End If
                End If
            End If
        Next
        Call RemoveSelectedArrows(bDelArrow)
    End Sub

    ''' <summary>
    ''' Removes every arrow whose source equals its target, which merging nodes can create.
    ''' </summary>
    Private Sub RemoveArrowSelfLinks()
        Dim bDelArrow(igArrowCount + 1) As Boolean
        Dim n As Integer

        For n = 1 To igArrowCount
            If igArrowSource(n) = igArrowTarget(n) Then bDelArrow(n) = True
        Next
        Call RemoveSelectedArrows(bDelArrow)
    End Sub

    Private Sub RemoveUnSelectedOrphanNodes()
        ' Use this to re-arrange arrays if nodes have been deleted - ensures there are no index
        ' gaps in the node arrays.
        Dim n, m, iIndex, iDelStuff As Integer

        ' This copes with Informational Nodes (isn't the best solution, though).

        iDelStuff = 0
        ' The kept and removed sets are the reverse of RemoveSelectedOrphanNodes. Here selected
        ' nodes and the key and title nodes survive. The same rule applies: arrows to removed
        ' nodes must be deleted first.
        For n = 1 To igNodeCount + igInformationalNodes
            ' Key and title nodes, at indexes above igNodeCount, are always kept. For example,
            ' with 5 nodes plus 2 key nodes and nodes 1 and 4 selected, slots 1, 4, 6 and 7 move
            ' to 1 to 4 and igNodeCount becomes 2, so the key nodes again sit directly after the
            ' normal ones.
            If bgNodeSelected(n) = True OrElse n > igNodeCount Then

                iIndex += 1
                ' Copying starts only after the first gap; until then each node is already in its
                ' slot.
                If iIndex <> n Then
                    igNodeX(iIndex) = igNodeX(n)
                    igNodeY(iIndex) = igNodeY(n)
                    fgNodeSize(iIndex) = fgNodeSize(n)
                    cgNodeFill(iIndex) = cgNodeFill(n)
                    cgNodeBoundary(iIndex) = cgNodeBoundary(n)
                    sgNodeName(iIndex) = sgNodeName(n)
                    bgPinNode(iIndex) = bgPinNode(n)
                    sgNodeShape(iIndex) = sgNodeShape(n)
                    fngNodeFont(iIndex) = fngNodeFont(n)
                    igNodeBorderWidth(iIndex) = igNodeBorderWidth(n)
                    bgNodeSelected(iIndex) = bgNodeSelected(n)
                    ' Each moved node rescans all arrows to renumber its endpoints, so the cost
                    ' grows with nodes times arrows.
                    For m = 1 To igArrowCount
                        If igArrowSource(m) = n Then igArrowSource(m) = iIndex
                        If igArrowTarget(m) = n Then igArrowTarget(m) = iIndex
                    Next
                End If
            Else
                iDelStuff += 1
            End If
        Next
        igNodeCount -= iDelStuff
        Call ShowGraphInfo()
    End Sub

    Private Sub RemoveSelectedOrphanNodes()
        ' Use this to re-arrange arrays if nodes have been deleted - ensures there are no index
        ' gaps in the node arrays.
        Dim n, m, iIndex, iDelStuff As Integer

        ' This copes with Informational Nodes (isn't the best solution, though).

        iDelStuff = 0
        For n = 1 To igNodeCount + igInformationalNodes
            ' Keeps every unselected node, including unselected key and title nodes. For example,
            ' with 5 nodes and 2 and 3 selected, nodes 1, 4 and 5 become 1, 2 and 3, and an arrow
            ' from 4 to 5 becomes 2 to 3.
            If bgNodeSelected(n) = False Then

                iIndex += 1
                If iIndex <> n Then
                    igNodeX(iIndex) = igNodeX(n)
                    igNodeY(iIndex) = igNodeY(n)
                    fgNodeSize(iIndex) = fgNodeSize(n)
                    cgNodeFill(iIndex) = cgNodeFill(n)
                    cgNodeBoundary(iIndex) = cgNodeBoundary(n)
                    sgNodeName(iIndex) = sgNodeName(n)
                    bgPinNode(iIndex) = bgPinNode(n)
                    sgNodeShape(iIndex) = sgNodeShape(n)
                    fngNodeFont(iIndex) = fngNodeFont(n)
                    igNodeBorderWidth(iIndex) = igNodeBorderWidth(n)
                    bgNodeSelected(iIndex) = bgNodeSelected(n)
                    For m = 1 To igArrowCount
                        If igArrowSource(m) = n Then igArrowSource(m) = iIndex
                        If igArrowTarget(m) = n Then igArrowTarget(m) = iIndex
                    Next
                End If
            Else
                iDelStuff += 1
            End If
        Next
        ' The count drops by the number of selected slots skipped in the loop.
        igNodeCount -= iDelStuff
        Call ShowGraphInfo()
    End Sub


    Private Sub hsbKModifier_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles hsbKModifier.Scroll
        ' The scrollbar value is divided by 10000, so 2500 shows as 0.25; the Fruchterman-Reingold
        ' run reads this box.
        txtFRvalue.Text = hsbKModifier.Value / 10000
    End Sub

    Private Sub mnuSetPrintingOffsets_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSetPrintingOffsets.Click
        ' Val of a cancelled or non-numeric entry is 0, which resets the offset.
        igPrinterOffsetX = Val(InputBox("Enter a printing offset for X-coordinates - distance from left printing margin. Can be negative.", , igPrinterOffsetX.ToString))
        igPrinterOffsetY = Val(InputBox("Enter a printing offset for Y-coordinates - distance from top printing margin. Can be negative.", , igPrinterOffsetY.ToString))
    End Sub

#Region "Node movement"

    ' MOVE ALL NODES - either a little or a lot, depending on position on the screen.

    Private Sub cmdRight_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdRight.Click
        ' The same text box drives both modes: a pixel shift in move mode, or a stretch amount in
        ' stretch mode.
        If optMoveNodes.Checked = True Then
            Call MoveAllNodesOrSelectedNodes(Val(txtPixelsToMove.Text), 0)
        Else
            Call StretchAllNodes(Val(txtPixelsToMove.Text), 0)
        End If
        Me.Invalidate()
    End Sub

    Private Sub cmdLeft_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdLeft.Click
        If optMoveNodes.Checked = True Then
            Call MoveAllNodesOrSelectedNodes(-Val(txtPixelsToMove.Text), 0)
        Else
            Call StretchAllNodes(-Val(txtPixelsToMove.Text), 0)
        End If
        Me.Invalidate()
    End Sub

    Private Sub cmdUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdUp.Click
        If optMoveNodes.Checked = True Then
            Call MoveAllNodesOrSelectedNodes(0, -Val(txtPixelsToMove.Text))
        Else
            Call StretchAllNodes(0, -Val(txtPixelsToMove.Text))
        End If
        Me.Invalidate()
    End Sub

    Private Sub cmdDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDown.Click
        If optMoveNodes.Checked = True Then
            Call MoveAllNodesOrSelectedNodes(0, Val(txtPixelsToMove.Text))
        Else
            Call StretchAllNodes(0, Val(txtPixelsToMove.Text))
        End If
        Me.Invalidate()
    End Sub

    Private Sub MoveAllNodesOrSelectedNodes(ByVal iAmountX As Integer, ByVal iAmountY As Integer, Optional ByVal bOnlyMoveSelectedNodes As Boolean = True)
        ' Moves everything up, down, left, right, depending on which arrow button was depressed.
        Dim n As Integer

        ' When no node is selected, the whole network moves instead; key and title nodes, beyond
        ' igNodeCount, never move here.
        If (bOnlyMoveSelectedNodes = True) AndAlso (i_NodesSelected() > 0) Then
            ' move only the selected nodes
            For n = 1 To igNodeCount
                If bgNodeSelected(n) = True Then
                    igNodeX(n) += iAmountX
                    igNodeY(n) += iAmountY
                End If
            Next
        Else
            ' move all the nodes
            For n = 1 To igNodeCount
                igNodeX(n) += iAmountX
                igNodeY(n) += iAmountY
            Next
        End If
    End Sub

    ''' <summary>
    ''' Moves only selected nodes with no fallback; the caller chooses whether to repaint.
    ''' </summary>
    Private Sub MoveSelectedNodes(ByVal iAmountX As Integer, ByVal iAmountY As Integer, ByVal bInvalidate As Boolean)
        Dim n As Integer
        For n = 1 To igNodeCount
            If bgNodeSelected(n) = True Then
                igNodeX(n) += iAmountX
                igNodeY(n) += iAmountY
            End If
        Next
        If bInvalidate = True Then Me.Invalidate()
    End Sub

    Private Sub StretchAllNodes(ByVal fAmountX As Double, ByVal fAmountY As Double)
        Dim n, iMinX, iMinY, iMaxX, iMaxY, iDX, iDY As Integer

        ' Uses the full-form rectangle with margins ignored, so its minimums are 1.
        Call GetScreenDimensions(iMinX, iMinY, iMaxX, iMaxY, True)
        iDX = iMaxX - iMinX
        iDY = iMaxY - iMinY
        ' Jiggle Grid Layout, stretch nodes away from the center or make them more central, depending on
        ' whether the right cursor key or the left cursor key was selected.
        For n = 1 To igNodeCount
            ' The shift grows with distance from the rectangle's top-left corner. For example,
            ' with iDX 1000 and an amount of 10, a node at x 501 (iMinX 1) moves by 10/1000 × 500
            ' = 5, while a node near the left edge barely moves. Results are rounded back to
            ' Integer.
            igNodeX(n) += fAmountX / iDX * (igNodeX(n) - iMinX)
            igNodeY(n) += fAmountY / iDY * (igNodeY(n) - iMinY)
        Next
    End Sub

    Private Sub StretchAllNodesAbsolute(ByVal fAmountX As Double, ByVal fAmountY As Double)
        Dim n, iMinX, iMinY, iMaxX, iMaxY As Integer

        ' Stretch all nodes by a certain amount, regardless of how big the
        ' network is.
        Call GetScreenDimensions(iMinX, iMinY, iMaxX, iMaxY, True)
        For n = 1 To igNodeCount
            ' Multiplies each offset from the corner without adding iMinX back. For example, an
            ' amount of 2 moves x 101 to 200.
            igNodeX(n) = fAmountX * (igNodeX(n) - iMinX)
            igNodeY(n) = fAmountY * (igNodeY(n) - iMinY)
        Next
    End Sub

#End Region

    Private Sub GetNetworkDimensionsRelativeToScreen(ByRef iMinRelativeX As Integer, ByRef iMinRelativeY As Integer, ByRef iMaxRelativeX As Integer, ByRef iMaxRelativeY As Integer, ByRef iTextOffset As Integer)
        ' Forwards to NetworkDimensions with False as its first argument and returns the four
        ' bounds and the text offset through the ByRef parameters.
        NetworkDimensions(False, iMinRelativeX, iMinRelativeY, iMaxRelativeX, iMaxRelativeY, iTextOffset)
    End Sub

End Class
