' Handles the network form's menu and control events for editing selected nodes' coordinates,
' deleting nodes, loading partition files, writing arrow counts per node colour, fetching node
' labels from web page titles, editing node names and URLs, and saving an HTML image map. All of
' them work on the form-level node arrays, which are indexed from 1: coordinates (igNodeX,
' igNodeY), selection flags (bgNodeSelected), names (sgNodeName) and fills (cgNodeFill), plus the
' arrow source and target arrays. The coordinate tools also cover informational nodes, which sit
' after the igNodeCount regular nodes. A node name holds its URL, optionally followed by a tab and
' a label. Most handlers change this shared state and then call Invalidate so the form repaints
' from it.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Math
Imports System.IO


Partial Public Class Network
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Gives every selected node the same X coordinate, including informational nodes. The prompt
    ''' shows the current mean as a hint, and the default answer of -1 cancels.
    ''' </summary>
    Private Sub mnuSetXCoord_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSetXCoord.Click

        Dim i As Integer
        Dim iNewCoord As Integer
        Dim iCurrentAverageX As Integer
        Dim iNodeCount As Integer

        'first, calculate the average
        For i = 1 To igNodeCount + igInformationalNodes
            ' Sums X over the selected nodes so the prompt can show their mean. For example, nodes
            ' at 100 and 201 give 301 / 2 = 150.5, because / divides as Double.
            If bgNodeSelected(i) Then
                iCurrentAverageX = iCurrentAverageX + igNodeX(i)
                iNodeCount = iNodeCount + 1
            End If
        Next
        If iNodeCount > 0 Then
            ' Val returns a Double, and with Option Strict Off it converts implicitly to the
            ' Integer iNewCoord.
            iNewCoord = Val(InputBox("Enter new X coordinate for ALL selected nodes (av. is " & CStr(iCurrentAverageX / iNodeCount) & "), or -1 to cancel", , "-1"))
        Else
            iNewCoord = Val(InputBox("Enter new X coordinate for ALL selected nodes, or -1 to cancel", , "-1"))
        End If
        ' Only a negative entry cancels, so zero is accepted as a valid coordinate.
        If iNewCoord >= 0 Then
            For i = 1 To igNodeCount + igInformationalNodes
                If bgNodeSelected(i) Then igNodeX(i) = iNewCoord
            Next
            Invalidate()
        End If

    End Sub


    ''' <summary>
    ''' Deletes every regular node and arrow after confirmation. Any answer other than Yes,
    ''' including Cancel, leaves the network unchanged.
    ''' </summary>
    Private Sub mnuDeleteWholeNetwork_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDeleteWholeNetwork.Click

        Dim i As Integer

        If MsgBox("Are you sure you want to delete the whole network?" & vbCrLf & vbCrLf & "This will remove all nodes and arrows/arcs between them and leave an empty network!", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.Yes Then Exit Sub

        ' Marks regular nodes 1 to igNodeCount as selected so RemoveSelectedNodesAndArrows treats
        ' them all as the deletion set. Informational nodes are not marked.
        For i = 1 To igNodeCount
            bgNodeSelected(i) = True
        Next
        RemoveSelectedNodesAndArrows()

        ' Refreshes the graph information display and repaints after the removal.
        ShowGraphInfo()
        Invalidate()

    End Sub

    Private Sub mnuOnlineHelpManual_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOnlineHelpManual.Click

        Try
            ' Process.Start hands the address to the system's default handler. Any failure is
            ' caught and reported in a message box instead of being raised.
            System.Diagnostics.Process.Start("http://help.example/networkhelp/")
        Catch excep As Exception
            MessageBox.Show("Unable to open help link http://help.example/networkhelp/")
        End Try

    End Sub

    ''' <summary>
    ''' Shifts every selected node, including informational ones, by the same pixel offsets, which
    ''' keeps their relative layout.
    ''' </summary>
    Private Sub mnuMoveAllSelectedNodes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMoveAllSelectedNodes.Click

        Dim i As Integer
        Dim xpixelshift As Integer
        Dim ypixelshift As Integer

        ' Both prompts are always shown. Entering 999 in either one cancels the whole move.
        xpixelshift = Val(InputBox("Enter pixels to move in the x direction (+ve=right), 0 for no move, or 999 to cancel", , "999"))
        ypixelshift = Val(InputBox("Enter pixels to move in the y direction (+ve=down), 0 for no move, or 999 to cancel", , "999"))
        If xpixelshift <> 999 And ypixelshift <> 999 Then
            'move the selected nodes by x pixels in each direction
            For i = 1 To igNodeCount + igInformationalNodes
                If bgNodeSelected(i) Then
                    ' A positive x shift moves right and a positive y shift moves down, in screen
                    ' coordinates. For example, a shift of 20 moves a node from 100 to 120.
                    igNodeX(i) += xpixelshift
                    igNodeY(i) += ypixelshift
                End If
            Next
            Invalidate()
        End If

    End Sub


    ''' <summary>
    ''' Scales the positions of the selected nodes about their top-left corner. The node with the
    ''' smallest X and the smallest Y coordinate stays put while the others move away from or
    ''' towards it.
    ''' </summary>
    Private Sub mnuStretchSelectedNodes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStretchSelectedNodes.Click

        'stretches the coordinates of the selected nodes by a certain factor

        Dim i As Integer
        Dim dXFactor As Double
        Dim dYFactor As Double
        Dim iMinX As Integer = Integer.MaxValue
        Dim iMinY As Integer = Integer.MaxValue
        Dim iMaxX As Integer
        Dim iMaxY As Integer

        ' The default of -1 cancels. The X factor must be greater than zero, while a Y factor of
        ' zero is accepted.
        dXFactor = Val(InputBox("Enter factor to stretch in the x direction, 1 for no stretch, or -1 to cancel", , "-1"))
        dYFactor = Val(InputBox("Enter factor to stretch in the y direction, 1 for no stretch, or -1 to cancel", , "-1"))
        If dXFactor <= 0 Then Exit Sub
        If dYFactor < 0 Then Exit Sub

        ' Finds the bounding box of the selected nodes. Its minimum corner is the fixed point of
        ' the stretch, and its maximum is used for the off-screen warning.
        For i = 1 To igNodeCount + igInformationalNodes
            If bgNodeSelected(i) Then
                'get min 
                If iMinX > igNodeX(i) Then iMinX = igNodeX(i)
                If iMinY > igNodeY(i) Then iMinY = igNodeY(i)
                'get max
                If iMaxX < igNodeX(i) Then iMaxX = igNodeX(i)
                If iMaxY < igNodeY(i) Then iMaxY = igNodeY(i)
            End If
        Next

        ' iMinX stays at its starting value of Integer.MaxValue when no selected node is found, and that value
        ' is taken to mean nothing is selected.
        If iMinX = Integer.MaxValue Then Exit Sub 'no nodes selected

        ' Predicts the stretched right edge and asks for confirmation if it passes the form width
        ' less a 50-pixel margin. For example, min 100, max 500 and factor 2 give 100 + 2 * 400 =
        ' 900.
        If iMinX + dXFactor * (iMaxX - iMinX) > (Width - 50) Then
            If MsgBox("The x coordinate of at least one point will cause it to be stretched off the screen! Are you sure you want to continue?", MsgBoxStyle.YesNoCancel, CStr(iMinX + dXFactor * (iMaxX - iMinX)) & "=new height: Screen height=" & CStr(Width - 50)) <> MsgBoxResult.Yes Then Exit Sub
        End If
        ' Makes the same check for the bottom edge against the form height less 50.
        If iMinY + dYFactor * (iMaxY - iMinY) > (Height - 50) Then
            If MsgBox("The Y coordinate of at least one point will cause it to be stretched off the screen! Are you sure you want to continue?", MsgBoxStyle.YesNoCancel, CStr(iMinY + dYFactor * (iMaxY - iMinY)) & "=new height: Screen height=" & CStr(Height - 50)) <> MsgBoxResult.Yes Then Exit Sub
        End If

        'do the stretching
        For i = 1 To igNodeCount + igInformationalNodes
            If bgNodeSelected(i) Then
                ' Each node keeps its offset from the minimum corner, multiplied by the factor.
                ' For example, min 100, node at 160 and factor 1.5 give 100 + 1.5 * 60 = 190. The
                ' Double result is then converted implicitly to Integer.
                igNodeX(i) = iMinX + dXFactor * (igNodeX(i) - iMinX)
                igNodeY(i) = iMinY + dYFactor * (igNodeY(i) - iMinY)
            End If
        Next

        Invalidate()

    End Sub


    ''' <summary>
    ''' Does for Y what mnuSetXCoord_Click does for X. It shows the mean Y of the selected nodes and
    ''' gives them all the entered value, with -1 cancelling.
    ''' </summary>
    Private Sub mnuSetNewYCoordSelectedNodes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSetNewYCoordSelectedNodes.Click

        Dim i As Integer
        Dim iNewCoord As Integer
        Dim iCurrentAverageY As Integer
        Dim iNodeCount As Integer

        'first, calculate the average
        For i = 1 To igNodeCount + igInformationalNodes
            If bgNodeSelected(i) Then
                iCurrentAverageY = iCurrentAverageY + igNodeY(i)
                iNodeCount = iNodeCount + 1
            End If
        Next
        If iNodeCount > 0 Then
            iNewCoord = Val(InputBox("Enter new Y coordinate for ALL selected nodes (av. is " & CStr(iCurrentAverageY / iNodeCount) & "), or -1 to cancel", , "-1"))
        Else
            iNewCoord = Val(InputBox("Enter new Y coordinate for ALL selected nodes, or -1 to cancel", , "-1"))
        End If
        If iNewCoord >= 0 Then
            For i = 1 To igNodeCount + igInformationalNodes
                If bgNodeSelected(i) Then igNodeY(i) = iNewCoord
            Next
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Shows the form size, the screen bounds and the network's extent in one message box. The four
    ''' screen values and five network values are filled in by the two helper calls.
    ''' </summary>
    Private Sub mnuShowScreenAndNetworkDimensions2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuShowScreenAndNetworkDimensions2.Click

        Dim iScreenTopMinY As Integer
        Dim iScreenLeftMinX As Integer
        Dim iScreenBottomMaxY As Integer
        Dim iScreenRightMaxX As Integer
        Dim iNetworkMinX As Integer
        Dim iNetworkMinY As Integer
        Dim iNetworkMaxX As Integer
        Dim iNetworkMaxY As Integer
        Dim iExtraX As Integer


        GetScreenDimensions(iScreenLeftMinX, iScreenTopMinY, iScreenRightMaxX, iScreenBottomMaxY, False)
        ' iExtraX receives the extra width needed for the node text, which is reported separately
        ' from the network's minimum and maximum X.
        GetNetworkDimensionsRelativeToScreen(iNetworkMinX, iNetworkMinY, iNetworkMaxX, iNetworkMaxY, iExtraX)
        MsgBox("Form Width (dots) " & Width & "Form Height (dots) " & Height _
        & vbCrLf & "SCREEN     Min x (dots) " & CStr(iScreenLeftMinX) & " Max x (dots) " & CStr(iScreenRightMaxX) _
        & " Min y (dots) " & CStr(iScreenTopMinY) & " Max y (dots) " & CStr(iScreenBottomMaxY) _
        & vbCrLf & "NETWORK  Min x (dots) " & CStr(iNetworkMinX) & " Max x (dots) " & CStr(iNetworkMaxX) _
        & " Min y (dots) " & CStr(iNetworkMinY) & " Max y (dots) " & CStr(iNetworkMaxY) _
        & vbCrLf & "WIDTH DUE TO TEXT  Extra x (dots) " & CStr(iExtraX) _
        )

    End Sub

    ''' <summary>
    ''' Reads a partition file containing one group number per line, in node order, and applies the
    ''' groups as node shapes, boundary colours or fill colours.
    ''' </summary>
    Private Sub mnuLoadPajekPartition_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLoadPajekPartition.Click

        'load the cluster labels for each node and colour the nodes accordingly automatically

        Dim sFileName As String
        Dim sSearchString As String
        Dim sr As StreamReader
        Dim sReadLine As String
        Dim iGroupAlloc() As Integer
        Dim iGroup As Integer
        Dim iNodes As Integer
        Dim iNumberOfGroups As Integer
        Dim iStartingJournal As Integer

        ' Group numbers are stored by node position, so a network must already exist to give
        ' igNodeCount and the array size.
        If igNodeCount = 0 Then
            MsgBox("A network must be loaded before the cluster file!")
            Exit Sub
        End If

        ' iGroupAlloc runs from 0 to igNodeCount. Slot 0 is never filled because nodes count from
        ' 1.
        ReDim iGroupAlloc(igNodeCount)

        ofdOpen.Title = "Select Pajek partition to load (automatically coloured by partition)"
        ' Saves the dialog's filter so the .clu-only filter can be undone on the exit paths that
        ' restore it.
        sSearchString = ofdOpen.Filter
        ofdOpen.Filter = "Pajek Partition (*.clu)|*.clu"
        If ofdOpen.ShowDialog <> Windows.Forms.DialogResult.OK Then
            ofdOpen.Filter = sSearchString
            Exit Sub
        End If

        If ofdOpen.FileName = "" Then
            ofdOpen.Filter = sSearchString
            Exit Sub
        End If
        Try
            sr = New StreamReader(ofdOpen.FileName)
        Catch excep As Exception
            MsgBox("Can't read from file " & ofdOpen.FileName)
            Exit Sub
        End Try

        'get nodes and partition info
        sReadLine = sr.ReadLine 'headings
        ' The first line is a heading and is discarded. If the file is empty, sReadLine stays
        ' Nothing and the loop never runs.
        If Not sReadLine Is Nothing Then sReadLine = sr.ReadLine
        Do Until sReadLine Is Nothing
            If sReadLine <> "" Then
                ' Val reads the leading number of the line. Blank lines, and lines whose value is
                ' zero or less, are skipped without advancing iNodes, so the next positive value
                ' is given to the same node position.
                iGroup = Val(sReadLine)
                If iGroup > 0 Then
                    iNodes = iNodes + 1
                    ' Stops as soon as there are more group entries than nodes, closing the file
                    ' and restoring the filter first.
                    If iNodes > igNodeCount Then
                        MsgBox("More nodes in partition than in network! Giving up!")
                        sr.Close()
                        ofdOpen.Filter = sSearchString
                        Exit Sub
                    End If
                    iGroupAlloc(iNodes) = iGroup
                    If iGroup > iNumberOfGroups Then iNumberOfGroups = iGroup
                End If
            End If
            sReadLine = sr.ReadLine
        Loop

        sr.Close()
        ofdOpen.Filter = sSearchString

        ' With only one group there is nothing to tell apart. With exactly two, shapes are offered
        ' first. If shapes are declined, or there are more than two groups, boundary colouring is
        ' offered, and fill colouring is the fallback.
        If iNumberOfGroups <= 1 Then
            MsgBox("Less than 2 partitions, nothing to do!")
        ElseIf iNumberOfGroups = 2 AndAlso MsgBox("There are 2 partitions - do you wish to use shapes instead of colours?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            ShapeNodes(iGroupAlloc, iNumberOfGroups)
        ElseIf MsgBox("Do you wish to colour the edges of the nodes instead of the centres?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            ColourNodeBoundaries(iGroupAlloc, iNumberOfGroups)
        Else
            ColourNodes(iGroupAlloc, iNumberOfGroups)
        End If


        Invalidate()

    End Sub

    ''' <summary>
    ''' Asks for an output text file, then writes arrow counts between node fill colours, with a
    ''' wait cursor shown during the work.
    ''' </summary>
    Private Sub mnuCountArrowsWithinAndBetweenGroups_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCountArrowsWithinAndBetweenGroups.Click

        'counts arrows within and between two different colours of node

        Dim sFileName As String
        Dim sSearchString As String

        sfdSave.Title = "Enter text file name for results"
        sSearchString = sfdSave.Filter
        sfdSave.Filter = "Text file (*.txt)|*.txt"

        If sfdSave.ShowDialog() <> Windows.Forms.DialogResult.OK Then
            sfdSave.Filter = sSearchString
            Exit Sub
        End If

        ' An empty file name writes nothing, but the saved filter is still restored.
        If sfdSave.FileName <> "" Then 'output a text file
            Cursor = Cursors.WaitCursor
            CountArrowsByNodeColour(sfdSave.FileName)
            Cursor = Cursors.Default
        End If
        sfdSave.Filter = sSearchString

    End Sub

    ''' <summary>
    ''' Groups nodes by fill colour name and writes three tab-separated tables: nodes per colour,
    ''' raw arrow counts from colour to colour, and those counts normalised by the number of
    ''' possible node pairs.
    ''' </summary>
    Private Sub CountArrowsByNodeColour(ByVal sOutput As String)


        Dim sw As StreamWriter
        ' sColours, iNum and iArrow are indexed by colour slot from 1 upward, in order of first
        ' appearance. Slot 0 is unused.
        Dim sColours(40) As String
        Dim sColour As String
        Dim iNode As Integer
        Dim iNum(40) As Integer
        Dim iSource As Integer
        Dim iArrow(40, 40) As Integer
        Dim iColourCount As Integer
        Dim ic As Integer
        Dim jc As Integer
        Dim i As Integer
        Dim bFound As Boolean
        Dim iSourceI As Integer
        Dim iTargetI As Integer

        'get a unique list for all the colours
        'and the numbers of nodes in each colour
        For iSource = 1 To igArrowCount
            ' Color.Name gives the known colour name for a named colour, or a hexadecimal ARGB
            ' string otherwise. Two fills therefore share a group only when these strings match.
            sColour = cgNodeFill(igArrowSource(iSource)).Name
            bFound = False
            ' Looks up the source colour's slot by linear search and appends a new slot when it is
            ' missing.
            For i = 1 To iColourCount
                If sColour = sColours(i) Then
                    iSourceI = i
                    bFound = True
                End If
            Next
            If Not bFound Then
                iColourCount = iColourCount + 1
                sColours(iColourCount) = sColour
                iSourceI = iColourCount
            End If
            sColour = cgNodeFill(igArrowTarget(iSource)).Name
            bFound = False
            For i = 1 To iColourCount
                If sColour = sColours(i) Then
                    iTargetI = i
                    bFound = True
                End If
            Next
            If Not bFound Then
                iColourCount = iColourCount + 1
                sColours(iColourCount) = sColour
                iTargetI = iColourCount
            End If

            ' Counts the arrow in the source-colour row and target-colour column, so the matrix is
            ' directed.
            iArrow(iSourceI, iTargetI) += 1
        Next

        ' Counts nodes per colour over all regular nodes. This also adds colours that no arrow
        ' touches, so they still get rows in the output.
        For iNode = 1 To igNodeCount
            sColour = cgNodeFill(iNode).Name
            bFound = False
            For i = 1 To iColourCount
                If sColour = sColours(i) Then
                    iNum(i) += 1
                    bFound = True
                End If
            Next
            If Not bFound Then
                iColourCount = iColourCount + 1
                sColours(iColourCount) = sColour
                iNum(iColourCount) += 1
            End If
        Next

        Try
            ' Opening the writer replaces any existing file. If opening fails, the user is told
            ' and nothing is written.
            sw = New StreamWriter(sOutput)
        Catch excep As Exception
            MsgBox("Can't write to file! " & sOutput)
            Exit Sub
        End Try

        'output the nodes
        sw.WriteLine("Colour" & vbTab & "Nodes")
        For ic = 1 To iColourCount
            sw.WriteLine(sColours(ic) & vbTab & CStr(iNum(ic)))
        Next
        sw.WriteLine() 'blank line

        'output raw arrows
        sw.Write("From\To")
        For jc = 1 To iColourCount
            sw.Write(vbTab & sColours(jc))
        Next
        sw.WriteLine()
        For ic = 1 To iColourCount
            sw.Write(sColours(ic))
            For jc = 1 To iColourCount
                sw.Write(vbTab & CStr(iArrow(ic, jc)))
            Next
            sw.WriteLine()
        Next
        sw.WriteLine() 'blank line

        'output normalised arrows
        sw.Write("From\To")
        For jc = 1 To iColourCount
            sw.Write(vbTab & sColours(jc))
        Next
        sw.WriteLine()
        For ic = 1 To iColourCount
            sw.Write(sColours(ic))
            For jc = 1 To iColourCount
                If ic <> jc Then
                    ' For different colours, the count is divided by the number of ordered
                    ' source-target pairs. For example, 4 arrows from 3 red to 2 blue nodes give 4
                    ' / 6 = 0.6667.
                    sw.Write(vbTab & Format((iArrow(ic, jc) / iNum(ic)) / (iNum(jc)), "0.0000"))
                Else
                    ' Within one colour, self-pairs are excluded, so the divisor is n squared
                    ' minus n. For example, 3 arrows among 3 red nodes give 3 / (9 - 3) = 0.5000.
                    sw.Write(vbTab & Format(iArrow(jc, jc) / ((iNum(jc) ^ 2) - (iNum(jc))), "0.0000"))
                End If
            Next
            sw.WriteLine()
        Next
        sw.WriteLine() 'blank

        sw.Close()

    End Sub

    Private Sub mnuNodesCanHaveDifferentSizes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNodesCanHaveDifferentSizes.Click
        ' Only flips the menu check mark. Nothing is redrawn here.
        mnuNodesCanHaveDifferentSizes.Checked = Not mnuNodesCanHaveDifferentSizes.Checked
    End Sub

    Private Sub cmdChangeNodeProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdChangeNodeProperties.Click

        'user wants to update the node name and URL
        UpdateNodeNameAndURL()

    End Sub

    Private Sub mnuDrawNodeURLs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDrawNodeURLs.Click

        ' Flips whether URLs are drawn and repaints so the change shows straight away.
        mnuDrawNodeURLs.Checked = Not (mnuDrawNodeURLs.Checked)
        Invalidate()

    End Sub

    Private Sub mnuGetLabelsForNodesFromWebPageTitles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGetLabelsForNodesFromWebPageTitles.Click

        'Gets the labels for nodes from their webpage if one has not already been manually entered.
        GetLabelsForNodesFromWebPageTitles(False, False)
        Invalidate()

    End Sub

    ''' <summary>
    ''' Fetches a web-page title label for each regular node with a non-empty name, showing a
    ''' progress bar as it goes. The first flag forces existing labels to be replaced. The second
    ''' flag skips the whole run if any node already has a label.
    ''' </summary>
    Private Sub GetLabelsForNodesFromWebPageTitles(ByVal bOverrideCurrentLabel As Boolean, ByVal bDontGetLabelsIfAnyLabelExists As Boolean)
        'Gets the labels for nodes from their webpage if one has not already been manually entered.
        'With the option of forcing a new label to be loaded.

        Dim iNode As Integer

        Cursor = Cursors.WaitCursor

        If bDontGetLabelsIfAnyLabelExists Then
            'don't try to load name if (a) at least one label exists (maybe didn't load properly)
            For iNode = 1 To igNodeCount
                ' A node counts as labelled when its name contains a tab and the label part is not
                ' empty, which is the same test b_NoLabelsExist uses.
                If sgNodeName(iNode).IndexOf(vbTab) > -1 AndAlso s_NodeNameOnly(iNode) <> "" Then
                    ' The wait cursor is reset before this early exit. Otherwise it would stay
                    ' set, because the reset at the end is never reached.
                    Cursor = Cursors.Default
                    Exit Sub
                End If
            Next
        End If

        prgProgress.Maximum = igNodeCount
        prgProgress.Value = 0
        prgProgress.Visible = True
        For iNode = 1 To igNodeCount

            If sgNodeName(iNode) <> "" Then
                GetLabelFromNodeFromWebPage(iNode, bOverrideCurrentLabel)
            End If
            prgProgress.Value += 1 'increase progress
            ' Each node may wait on a download, so DoEvents lets the form repaint the progress bar
            ' and handle input between nodes.
            Application.DoEvents()
        Next

        Cursor = Cursors.Default
        prgProgress.Visible = False

    End Sub


    ''' <summary>
    ''' Returns True only when no regular node has a tab-separated, non-empty label. With zero nodes
    ''' it returns True.
    ''' </summary>
    Private Function b_NoLabelsExist() As Boolean
        Dim iNode As Integer
        For iNode = 1 To igNodeCount
            If sgNodeName(iNode).IndexOf(vbTab) > -1 AndAlso s_NodeNameOnly(iNode) <> "" Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns False as soon as any node's URL part has no dot, or has its first dot at index 0.
    ''' With zero nodes it returns True.
    ''' </summary>
    Private Function b_NodeNamesAreWebAddresses() As Boolean
        Dim iNode As Integer
        For iNode = 1 To igNodeCount
            If s_NodeURLOnly(iNode).IndexOf(".") < 1 Then
                Return False
            End If
        Next
        Return True
    End Function


    Private Sub GetLabelFromNodeFromWebPage(ByVal iNode As Integer, ByVal bOverrideCurrentLabel As Boolean)
        'with the option of forcing a new label to be loaded
        'Get all webpage labels or just get a new webpage label for this node.

        If bOverrideCurrentLabel = False AndAlso sgNodeName(iNode).IndexOf(vbTab) > -1 AndAlso s_NodeNameOnly(iNode) <> "" Then Exit Sub

        ' When overriding is off, a node that already has a label is left untouched, so a
        ' hand-entered label survives an automatic run.
        Dim sSite As String
        Dim sTitle As String
        Dim enc As System.Text.Encoding

        sSite = s_NodeURLOnly(iNode)
        If sSite = "" Then Exit Sub

        ' Switches the shared download encoding to UTF-8 for the title fetch. The previous value
        ' is kept in enc and put back on both exit paths after this point.
        enc = httpClass.egDownloadTextEncoding
        httpClass.egDownloadTextEncoding = System.Text.Encoding.UTF8

        ' A name that is already a full URL (with "://") is downloaded as it is.
        WebDownload.Download(If(sSite.IndexOf("://") < 1, zPARSEURL.s_GetFullURL(sSite), sSite))
        ' The title passes through character tidying, space tidying and PrunePageTitle in that
        ' order before it is tested for being empty.
        sTitle = WebDownload.s_PageTitle(50)
        zPARSEURL.TidyCharactersInHTML(sTitle)
        zPARSEURL.TidySpacesInHTML(sTitle)
        PrunePageTitle(sTitle)

        If sTitle <> "" Then
            ' The stored label is cleaned of non-ASCII characters, and the URL part keeps the
            ' node's original text rather than the expanded full URL.
            sgNodeName(iNode) = sSite & vbTab & zPARSEURL.s_CleanTextFromNonASCII(sTitle)
            httpClass.egDownloadTextEncoding = enc
            Exit Sub
        End If

        If sSite.IndexOf("/") < 0 AndAlso sSite.IndexOf("www.") < 0 Then 'otherwise try again with www
            WebDownload.Download(zPARSEURL.s_GetFullURL("www." & sSite))
            sTitle = WebDownload.s_PageTitle(50)
            zPARSEURL.TidyCharactersInHTML(sTitle)
            zPARSEURL.TidySpacesInHTML(sTitle)
            PrunePageTitle(sTitle)
            ' If the retry also gives no title, the node name stays as it was.
            If sTitle <> "" Then sgNodeName(iNode) = sSite & vbTab & zPARSEURL.s_CleanTextFromNonASCII(sTitle)
        End If

        ' Ensure original encoding is restored
        httpClass.egDownloadTextEncoding = enc
    End Sub

    Private Sub mnuChangeNodeNameColour_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuChangeNodeNameColour.Click

        'change the colour of the text for all nodes
        If cdgColor.ShowDialog <> Windows.Forms.DialogResult.OK Then Exit Sub
        ' Changes the single default colour used for node name text on every node, not for each
        ' node separately.
        cgDefaultNodeNameColour = cdgColor.Color
        Invalidate()

    End Sub

    Private Sub mnuChangeURLColour_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuChangeURLColour.Click

        If cdgColor.ShowDialog <> Windows.Forms.DialogResult.OK Then Exit Sub
        ' Changes the single default colour used when drawing node URLs.
        cgDefaultNodeURLColour = cdgColor.Color
        Invalidate()

    End Sub

    Private Sub mnuAutoGetNodeNames_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAutoGetNodeNames.Click
        ' Only flips the menu check mark. Whether names are fetched automatically depends on code
        ' that reads it.
        mnuAutoGetNodeNames.Checked = Not (mnuAutoGetNodeNames.Checked)
    End Sub

    ''' <summary>
    ''' Pressing Enter in the URL box applies both text boxes at once, just like the change button
    ''' does.
    ''' </summary>
    Private Sub txtNodeURL_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtNodeURL.KeyPress

        'look for enter key press
        If e.KeyChar = Chr(13) Then UpdateNodeNameAndURL()

    End Sub

    Private Sub txtNodeName_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtNodeName.KeyPress

        'look for enter key press
        If e.KeyChar = Chr(13) Then UpdateNodeNameAndURL()

    End Sub

    ''' <summary>
    ''' Writes the two text boxes back into the name of the node whose ID is shown in lblNodeID.
    ''' </summary>
    Private Sub UpdateNodeNameAndURL()

        'updates the node name and URL
        Dim iChosenNode As Integer

        ' Val of the label text gives 0 when no numeric ID is shown, and the sub then returns
        ' without changing anything.
        iChosenNode = Val(lblNodeID.Text)
        If iChosenNode < 1 Then Exit Sub

        ' An empty name stores the URL alone with no tab. This matters because a node only counts
        ' as labelled when a tab is present.
        If txtNodeName.Text = "" Then
            sgNodeName(iChosenNode) = txtNodeURL.Text
        Else
            sgNodeName(iChosenNode) = txtNodeURL.Text & vbTab & txtNodeName.Text
        End If
        Invalidate()

    End Sub

    ''' <summary>
    ''' Re-fetches the label for the first selected node only, because Exit For stops after one.
    ''' Overriding is on, so an existing label is replaced.
    ''' </summary>
    Private Sub mnuGetNodeNameFromHomePage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGetNodeNameFromHomePage.Click

        'gets the name for selected nodes from their homepage
        Dim iNode As Integer

        For iNode = 1 To igNodeCount
            If bgNodeSelected(iNode) Then
                'just get the selected ones
                GetLabelFromNodeFromWebPage(iNode, True)
                Invalidate()
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Shortens a page title in place by removing filler words, turning bars into spaces,
    ''' collapsing doubled spaces and trimming trailing punctuation. Titles that are Nothing or
    ''' shorter than six characters are left alone.
    ''' </summary>
    Private Sub PrunePageTitle(ByRef sTitle As String)
        'edit the page title to get rid of silly strings
        If sTitle Is Nothing OrElse sTitle.Length < 6 Then Exit Sub
        ' The replacements are case-sensitive and remove the text wherever it appears, even inside
        ' longer words.
        If sTitle.IndexOf("Front") >= 0 Then sTitle = sTitle.Replace("Front", "")
        If sTitle.IndexOf("home") >= 0 Then sTitle = sTitle.Replace("home", "")
        If sTitle.IndexOf("Home") >= 0 Then sTitle = sTitle.Replace("Home", "")
        If sTitle.IndexOf("page") >= 0 Then sTitle = sTitle.Replace("page", "")
        If sTitle.IndexOf("Page") >= 0 Then sTitle = sTitle.Replace("Page", "")
        ' "Welcome to" is removed before "Welcome" so the "to" goes with it. For example, "Welcome
        ' to Acme." becomes " Acme." here and " Acme" after the trim below, keeping the leading
        ' space.
        If sTitle.IndexOf("Welcome to") >= 0 Then sTitle = sTitle.Replace("Welcome to", "")
        If sTitle.IndexOf("Welcome") >= 0 Then sTitle = sTitle.Replace("Welcome", "")
        If sTitle.IndexOf("|") >= 0 Then sTitle = sTitle.Replace("|", " ")
        ' Two passes of replacing double spaces with single ones reduce runs of up to four spaces
        ' to one.
        If sTitle.IndexOf("  ") >= 0 Then
            sTitle = sTitle.Replace("  ", " ")
            If sTitle.IndexOf("  ") >= 0 Then sTitle = sTitle.Replace("  ", " ")
        End If

        ' Strips trailing spaces and punctuation one character at a time. It stops at the first
        ' other character, or once the title is two characters long.
        Do While sTitle.Length > 2
            Select Case sTitle.Substring(sTitle.Length - 1)
                Case " ", ",", ".", ":", ";", "-"
                    sTitle = sTitle.Substring(0, sTitle.Length - 1)
                Case Else
                    Exit Sub
            End Select
        Loop

    End Sub

    ''' <summary>
    ''' Asks for an HTML file name and writes an image map for the current layout, restoring the
    ''' dialog filter afterwards.
    ''' </summary>
    Private Sub mnuSaveHTMLImageMap_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSaveHTMLImageMap.Click

        'Saves an html image map for this network (with the network included)
        Dim sSearchString As String

        sfdSave.Title = "Enter HTML file name for ImageMap page"
        sSearchString = sfdSave.Filter
        sfdSave.Filter = "Web page (*.htm)|*.htm"

        If sfdSave.ShowDialog <> Windows.Forms.DialogResult.OK Then
            sfdSave.Filter = sSearchString
            Exit Sub
        End If

        If sfdSave.FileName <> "" Then
            Cursor = Cursors.WaitCursor
            MakeImageMap(sfdSave.FileName)
            Cursor = Cursors.Default
        End If
        sfdSave.Filter = sSearchString

    End Sub

    ''' <summary>
    ''' Writes an XHTML page with one circular clickable area per regular node, centred on the
    ''' node's coordinates and linking to its full URL, followed by an image tag that uses the map.
    ''' </summary>
    Private Sub MakeImageMap(ByRef sSaveFileName As String)
        'makes the html image map for the network

        Dim sw As StreamWriter
        Dim e As Exception
        Dim iNode As Integer
        Dim sName As String
        Dim sLink As String
        Dim iRadius As Integer

        Try
            ' If the file cannot be created, the error message is shown and nothing is written.
            sw = New StreamWriter(sSaveFileName)
        Catch e
            MsgBox("Can't save web page! " & vbCrLf & sSaveFileName, MsgBoxStyle.Critical, e.Message)
            Exit Sub
        End Try
        sw.WriteLine("<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf _
            & "<html xmlns=""http://www.w3.org/1999/xhtml"" xml:lang=""en"" lang=""en"" dir=""ltr"">" & vbCrLf _
            & "<head>" & vbCrLf _
            & "<title>Image map example from PelneRel Network</title>" & vbCrLf _
            & "<body>" & vbCrLf)

        'Write out the HTML image map code
        sw.WriteLine("<map name=" & Chr(34) & "Network_1" & Chr(34) & ">" & vbCrLf)
        For iNode = 1 To igNodeCount

            'get display and link names for this page
            sName = s_NodeNameOnly(iNode)
            sLink = s_NodeURLOnly(iNode)
            ' Nodes without a label use their URL as the hover text.
            If sName = "" Then sName = sLink
            sLink = zPARSEURL.s_GetFullURL(sLink)

            'get radius of node (rounded down) & do not allow too small radius
            iRadius = Int(f_NodeRadiusDrawn(iNode))
            If iRadius < 10 Then iRadius = 10

            'construct the HTML for the image map url
            sLink = System.Net.WebUtility.HtmlEncode(sLink)
            sName = System.Net.WebUtility.HtmlEncode(sName)
            sw.WriteLine("<area href=" & Chr(34) & sLink & Chr(34) & " shape=" & Chr(34) & "circle" & Chr(34) & " coords=" & Chr(34) & igNodeX(iNode) & "," & igNodeY(iNode) & "," & iRadius & Chr(34) & " alt=" & Chr(34) & sName & Chr(34) & " title=" & Chr(34) & sName & Chr(34) & " />")

        Next
        sw.WriteLine("</map>" & vbCrLf)
        ' The image source is the fixed relative name network.jpg, so the areas only line up with
        ' an image of that name next to the page, drawn at the same coordinates.
        sw.WriteLine("<img src=" & Chr(34) & "network.jpg" & Chr(34) & " usemap=" & Chr(34) & "#Network_1" & Chr(34) & " />" & vbCrLf)
        sw.WriteLine(ResultsFilesProcessing.sgBingBottomPageDisclaimer & "</body>" & vbCrLf & "</html>")
        sw.Close()


    End Sub

    Private Sub mnuDeletePopularSearchEnginesStats_Click(sender As Object, e As EventArgs) Handles mnuDeletePopularSearchEnginesStats.Click

        ' The removal routine does not repaint, so the handler calls Invalidate itself.
        DeletePopularSearchEnginesStats()
        Invalidate()

    End Sub


    ''' <summary>
    ''' Replaces the current selection with every node whose name contains any of a fixed list of
    ''' host-name fragments, then deletes those nodes and their arrows.
    ''' </summary>
    Private Sub DeletePopularSearchEnginesStats()


        Dim iNode As Integer
        Dim bChangesMade As Boolean

        ' The selection is cleared first so that only matching nodes are removed. Without this,
        ' anything the user had selected would be deleted too.
        UnselectAllNodes()
        For iNode = 1 To igNodeCount
            'check the name
            If sgNodeName(iNode).IndexOf("google.co") >= 0 Then bgNodeSelected(iNode) = True
            If sgNodeName(iNode).IndexOf("yahoo.co") >= 0 Then bgNodeSelected(iNode) = True
            If sgNodeName(iNode).IndexOf("dmoz.or") >= 0 Then bgNodeSelected(iNode) = True
            If sgNodeName(iNode).IndexOf("webcrawler.co") >= 0 Then bgNodeSelected(iNode) = True
            If sgNodeName(iNode).IndexOf("lycos.co") >= 0 Then bgNodeSelected(iNode) = True
            If sgNodeName(iNode).IndexOf("bing.co") >= 0 Then bgNodeSelected(iNode) = True
            If sgNodeName(iNode).IndexOf("technorati.co") >= 0 Then bgNodeSelected(iNode) = True
            If sgNodeName(iNode).IndexOf("blogcatalog.co") >= 0 Then bgNodeSelected(iNode) = True
            If sgNodeName(iNode).IndexOf("feedburner.") >= 0 Then bgNodeSelected(iNode) = True
            If sgNodeName(iNode).IndexOf("feedproxy.") >= 0 Then bgNodeSelected(iNode) = True
            If sgNodeName(iNode).IndexOf(".bp.blogspot.co") >= 0 Then bgNodeSelected(iNode) = True
            If sgNodeName(iNode).IndexOf("validator.w3.org") >= 0 Then bgNodeSelected(iNode) = True
            If sgNodeName(iNode).IndexOf("jigsaw.w3.org") >= 0 Then bgNodeSelected(iNode) = True
            If sgNodeName(iNode).IndexOf("quantcast.com") >= 0 Then bgNodeSelected(iNode) = True
            If sgNodeName(iNode).IndexOf("statcounter.co") >= 0 Then bgNodeSelected(iNode) = True
            If sgNodeName(iNode).IndexOf("webgozar.co") >= 0 Then bgNodeSelected(iNode) = True
            If sgNodeName(iNode).IndexOf("creativecommons.org") >= 0 Then bgNodeSelected(iNode) = True
        Next

        RemoveSelectedNodesAndArrows()

    End Sub

    Private Sub mnuDeletePopularBlogsSocialNetworks_Click(sender As Object, e As EventArgs) Handles mnuDeletePopularBlogsSocialNetworks.Click

        ' Calls the removal routine, then repaints the form to show the result.
        DeletePopularBlogsSocialNetworks()
        Invalidate()

    End Sub

End Class
