Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Math

Partial Public Class Network
	Inherits System.Windows.Forms.Form

#Region "Variables - node"
#End Region

#Region "Variables - arrows"
#End Region

#Region "Variables - user-defined settings"
#End Region

#Region "Menu - Set node colours - merge nodes with same colour"
	Private Sub MergeNodesWithSameColour()
        ' This should really work in the NodeColour.vb file, 
        ' but I was obviously getting an "access to a form's components..." error,
        ' so I moved it here, where it seems to be working
        If Me.igNodeCount < 2 Then Exit Sub

		'Sort nodes by colour - then select all nodes of a particular colour, and total arrows to make one node
		'Select all arrows attached to those nodes and attach them to the one node, deleting the other one.
		'this may end up with lots of arrows comnected in parallel, but we can probably deal with that next
		
        Dim i, j As Integer
        Dim iSimilarColourNode() As Integer ' ranking:['n' is equivalent colour]
        Dim cColour(), cBoundaryColour() As Color
        Dim iMaxColour As Integer = 0
		
        ' These arrays are indexed from 1, like the node arrays. iSimilarColourNode(i) holds the
        ' colour group of node i, with groups numbered in the order they are first met. Index 1 is
        ' read below, so at least one node must exist.
        ReDim iSimilarColourNode(Me.igNodeCount) 'Colours rankings
        ReDim cColour(Me.igNodeCount) : ReDim cBoundaryColour(Me.igNodeCount)
        iMaxColour = 1 : cColour(iMaxColour) = Me.cgNodeFill(1) : cBoundaryColour(iMaxColour) = Me.cgNodeBoundary(1) : iSimilarColourNode(1) = iMaxColour
		
		For i = 2 To Me.igNodeCount 'For the rest of the nodes
			
            For j = 1 To iMaxColour 'For each colour found so far
                If Me.cgNodeFill(i) = cColour(j) And Me.cgNodeBoundary(i) = cBoundaryColour(j) Then 'See if i-th node has already been used
                    iSimilarColourNode(i) = j 'If it has, pleace it in that grouping
                    Exit For 'Move onto next node
				End If
			Next 'increment j
			
            ' A For loop that runs to completion leaves j one past its upper bound. So j =
            ' iMaxColour + 1 means no group matched, and this fill and boundary pair opens a new
            ' group.
            If j = iMaxColour + 1 Then 'j didn't exit early from the last for...next loop, so this is a new colour
                iMaxColour += 1 : cColour(iMaxColour) = Me.cgNodeFill(i) : cBoundaryColour(iMaxColour) = Me.cgNodeBoundary(i) : iSimilarColourNode(i) = iMaxColour
            End If 'end check for new colour
			
		Next 'next node
		
        ' Each pass selects exactly one colour group, so every merge call sees only the nodes of
        ' that group.
        For j = 1 To iMaxColour 'For each colour 
            For i = 1 To Me.igNodeCount 'for each node 
                If iSimilarColourNode(i) = j Then 'Node has the colour we are now looking at
                    Me.bgNodeSelected(i) = True 'select it
                Else 'not the colour we are now looking at
                    Me.bgNodeSelected(i) = False 'unselect it
                End If 'end check for i-th node in this colour group
			Next 'next i
            Me.MergeSelectedNodesAndArrows(False) 'Merge selected nodes together, returning one node
        Next 'next j
		
        'Merging could well have connected up nodes which wern't previously connected (e.g., say an old UKHEIs network where every HEI had two nodes,
        'one for its subject-specific results, and one for all results. Putting all UEA results - eie and enu - and all Essex results in the same code
        'would map these two neworks to an inter-HEI network (that is, nodes represent HEIs, and there are links between the HEIS if they have
        'multi-article documents in common. However, if they did n't relate to any other HEIs, then there will end up being two nodes joined by an arrow
        'between themselves - which is a loop - which is pointless.
        'So delete this happening.
		
        Dim bDeleteNode() As Boolean
        ' bDeleteNode(g) records that group g has already kept a node. The first node met in each
        ' group stays unselected, and every later node of that group is selected for
        ' RemoveSelectedOrphanNodes.
        ReDim bDeleteNode(iMaxColour + 1)
        For i = 1 To Me.igNodeCount 'For each node 
            If bDeleteNode(iSimilarColourNode(i)) Then 'A node in the same colour group has already been selected for deletion
                bgNodeSelected(i) = True
            Else 'No node in the same colour group has been selected for deletion
                bgNodeSelected(i) = False
                bDeleteNode(iSimilarColourNode(i)) = True
            End If
        Next 'next node 
        Me.RemoveSelectedOrphanNodes() 'Delete nodes
        Me.UnselectAllNodes()
		
    End Sub
    Private Sub mnuReplaceURLsWithTLDs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuReplaceURLsWithTLDs.Click
        Dim n As Integer

        n = Val(InputBox("What do you want to replace URL with? TLD=4 (e.g., .uk), STLD=3 (e.g., .ac.uk), Site=2 (e.g., wlv.ac.uk), Domain=1 (e.g., www.wlv.ac.uk), cancel=0, ", "Automatic node colouring", "0"))

        Select Case MsgBox("Replace URLs in Names rather than URLs?", MsgBoxStyle.YesNoCancel)
            Case MsgBoxResult.Yes
                ReplaceURLsWithTLDs(1, igNodeCount, True, n)
                Me.Invalidate()
            Case MsgBoxResult.No
                ReplaceURLsWithTLDs(1, igNodeCount, False, n)
                Me.Invalidate()
        End Select
    End Sub
    Sub ReplaceURLsWithTLDs(ByVal iFirstNode As Integer, ByVal iLastNode As Integer, ByVal bUseNodeNames As Boolean, ByVal iSiteType As Integer)
        'Replaces URL with TLD
        Dim n As Integer
        Dim sTemp As String

        For n = iFirstNode To iLastNode

            If bUseNodeNames = True Then
                sTemp = s_NodeNameOnly(n)
            Else
                sTemp = s_NodeURLOnly(n)
            End If

            ' Nodes whose chosen part is empty are left untouched.
            If sTemp <> "" Then

                ' Any other iSiteType, such as 0 for cancel, leaves sTemp as read before it is
                ' written back.
                Select Case iSiteType
                    Case 1 ' "Domain"
                        sTemp = s_DomainNameOfURL(sTemp, False, False)
                    Case 2 ' "Site"
                        sTemp = s_SiteofURL(sTemp)
                    Case 3 ' STLD
                        sTemp = s_STLDofURL(sTemp)
                    Case 4 ' TLD
                        sTemp = s_TLDofURL(sTemp)
                End Select

                If bUseNodeNames = True Then
                    ' A node name is stored as the URL, a tab, then the name. Working on names
                    ' keeps the URL and puts the result in the name part. Working on URLs puts the
                    ' result in the URL part and keeps the name.
                    sgNodeName(n) = s_NodeURLOnly(n) & Chr(9) & sTemp
                Else
                    sgNodeName(n) = sTemp & Chr(9) & s_NodeNameOnly(n)
                End If

            End If

        Next
    End Sub
    Sub ReplaceTLDsWithNames(ByVal iFirstNode As Integer, ByVal iLastNode As Integer, ByVal bUseNodeNames As Boolean)
        Dim n As Integer
        Dim sTemp As String

        For n = iFirstNode To iLastNode

            If bUseNodeNames = True Then
                sTemp = s_NodeNameOnly(n)
            Else
                sTemp = s_NodeURLOnly(n)
            End If

            If sTemp <> "" Then
                If bUseNodeNames = True Then
                    sgNodeName(n) = s_NodeURLOnly(n) & Chr(9) & s_NameTLD(sTemp)
                Else
                    ' When working on URLs, the URL part is emptied and the country name goes into
                    ' the name part, replacing the old name.
                    sgNodeName(n) = Chr(9) & s_NameTLD(sTemp)
                End If
            End If

        Next
    End Sub
    Private Sub mnuReplaceTLDsWithCountryNames_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuReplaceTLDsWithCountryNames.Click
        'For each name, replase URL with name
        'Give the country names if possible for TLD nodes

        Select Case MsgBox("Change TLDs in Names rather than URLs?", MsgBoxStyle.YesNoCancel)
            Case MsgBoxResult.Yes
                ReplaceTLDsWithNames(1, igNodeCount, True)
                Me.Invalidate()
            Case MsgBoxResult.No
                ReplaceTLDsWithNames(1, igNodeCount, False)
                Me.Invalidate()
        End Select
    End Sub
    Private Sub mnuKeyReplaceTLDsWithNames_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuKeyReplaceTLDsWithNames.Click
        'Give the country names if possible for TLD nodes
        Dim n As Integer

        If bgUseTitle = True Then
            n = Me.igNodeCount + 2
        Else
            n = Me.igNodeCount + 1
        End If

        ' Key texts sit after the network nodes, from index n (past the title, if used) to
        ' igNodeCount + igInformationalNodes, and are always treated as names.
        ReplaceTLDsWithNames(n, igNodeCount + Me.igInformationalNodes, True)

        Me.Invalidate()
    End Sub
    Private Sub mnuLabelSelectedNodesOnly_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLabelSelectedNodesOnly.Click
        Me.mnuLabelSelectedNodesOnly.Checked = Not Me.mnuLabelSelectedNodesOnly.Checked
        ' Turning this on clears the URL and name label options, so only one labelling mode is
        ' checked.
        If Me.mnuLabelSelectedNodesOnly.Checked = True Then
            Me.mnuDrawNodeURLs.Checked = False
            Me.mnuDrawNodeNames.Checked = False
        End If
    End Sub
#End Region

#Region "Menu - Set arrow colours"

#Region "Replace Node URLs With TLDs Then URL - Gives TLDs to generic sites and prefixes all URLs with their TLD instead of www"
    Private Sub mnuEstimateTLDsOfGenericNames_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEstimateTLDsOfGenericNames.Click
        MsgBox(Me.i_ReplaceNodeURLsWithTLDThenURL & " TLD replacements made.")
    End Sub
    Private Function i_ReplaceNodeURLsWithTLDThenURL() As Integer
        'Loops through nodes, converting URLs to format TLD.URL
        'Returns the number of replacements made
        Dim n As Integer
        Dim sTemp As String
        Dim iReplacementCount As Integer


        For n = 1 To Me.igNodeCount

            sTemp = s_NodeURLOnly(n)
            If sTemp <> "" Then 'If the node is a valid URL

                ' All generic TLDs share one estimator, while "to" and "tv" each have their own.
                ' Only nodes for which an estimate is found are counted; the others are left
                ' unchanged.
                Select Case s_TLDofURL(sTemp)
                    Case "com", "net", "org", "info", "name" 'Generic TLDs - replcae URL with url.TLD.com etc.
                        If b_ReplaceGenericTLDNodeURLWithTLDThenURL(n, sTemp) = True Then _
                                iReplacementCount += 1
                    Case "to" 'Domain inital
                        If b_ReplaceToTLDNodeURLWithTLDThenURL(n, sTemp) = True Then _
                                iReplacementCount += 1
                    Case "tv" 'Domain inital
                        If b_ReplaceTvTLDNodeURLWithTLDThenURL(n, sTemp) = True Then _
                                iReplacementCount += 1
                End Select

            End If
        Next
        Return iReplacementCount
    End Function
    Private Function b_ReplaceGenericTLDNodeURLWithTLDThenURL(ByVal iNode As Integer, ByRef sURL As String) As Boolean
        'Given the URL (that is, that has no TLd because as it is generic it has ".com" before its ".TLD.com", and in any case 
        'it does not have a TLD). We calculate the URL of an associated page on the web which has this URL in it. If there is one, say usa then
        ' the URL replacement will be usa.url.com.

        Dim sNewTLD As String

        sNewTLD = s_EstimateTLDFromGenericURL(sURL)

        If sNewTLD <> "" Then 'TLD found for generic site

            If s_NodeNameOnly(iNode) <> "" Then 'Node already has a name - keep it - copy it to the arrowtip spot
                sgNodeName(iNode) = "www." & sNewTLD & "/./" & sURL & Chr(9) & s_NodeNameOnly(iNode)
            Else 'No name already - give it one, the URL
                sgNodeName(iNode) = "www." & sNewTLD & "/./" & sURL
            End If

            Return True

        Else 'TLD not found for generic site
            Return False
        End If

    End Function
    Private Function b_ReplaceToTLDNodeURLWithTLDThenURL(ByVal iNode As Integer, ByRef sURL As String) As Boolean
        'Given the URL (that is, that has no TLd because as it is generic it has ".com" before its ".TLD.com", and in any case 
        'it does not have a TLD). We calculate the URL of an associated page on the web which has this URL in it. If there is one, say usa then
        ' the URL replacement will be usa.url.com.

        Dim sNewTLD As String

        sNewTLD = s_EstimateTLDFromToURL(sURL)

        If sNewTLD <> "" Then 'TLD found for generic site

            If s_NodeNameOnly(iNode) <> "" Then 'Node already has a name - keep it - copy it to the arrowtip spot
                sgNodeName(iNode) = "www." & sNewTLD & "/./" & sURL & Chr(9) & s_NodeNameOnly(iNode)
            Else 'No name already - give it one, the URL
                sgNodeName(iNode) = "www." & sNewTLD & "/./" & sURL
            End If

            Return True

        Else 'TLD not found for generic site
            Return False
        End If

    End Function
    Private Function b_ReplaceTvTLDNodeURLWithTLDThenURL(ByVal iNode As Integer, ByRef sURL As String) As Boolean
        'Given the URL (that is, that has no TLd because as it is generic it has ".com" before its ".TLD.com", and in any case 
        'it does not have a TLD). We calculate the URL of an associated page on the web which has this URL in it. If there is one, say usa then
        ' the URL replacement will be usa.url.com.

        Dim sNewTLD As String

        sNewTLD = s_EstimateTLDFromTvURL(sURL)

        If sNewTLD <> "" Then 'TLD found for generic site

            If s_NodeNameOnly(iNode) <> "" Then 'Node already has a name - keep it - copy it to the arrowtip spot
                sgNodeName(iNode) = "www." & sNewTLD & "/./" & sURL & Chr(9) & s_NodeNameOnly(iNode)
            Else 'No name already - give it one, the URL
                sgNodeName(iNode) = "www." & sNewTLD & "/./" & sURL
            End If

            Return True

        Else 'TLD not found for generic site
            Return False
        End If

    End Function
#End Region

    Private Sub mnuShowInfoOnClickedArrows_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuShowInfoOnClickedArrows.Click
        Me.mnuShowInfoOnClickedArrows.Checked = Not Me.mnuShowInfoOnClickedArrows.Checked
    End Sub

    Private Sub mnuDivideArrowStrengthsByArrowCount_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDivideArrowStrengthsByArrowCount.Click
        'Divides the arrow strength by the numbe of arrows emanating from that arrow's source node
        'Useful as an arrow strength of 10 coming qfrom a single source is different to a strength of 10 coming out of 10 sources.
        If Me.mnuDrawArrowsOnLines.Checked = True Then
            If MsgBox("Arrows beteween nodes - only source nodes will be counted", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Exit Sub
        Else
            If MsgBox("Lines beteween nodes - source AND target nodes will be counted", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Exit Sub
        End If
        DivideArrowStrengthsByArrowCount()
        Me.Invalidate()
    End Sub
    Private Sub DivideArrowStrengthsByArrowCount()
        Dim a As Integer
        Dim iNodeArrowCount() As Integer

        ReDim iNodeArrowCount(Me.igNodeCount + 1)
        For a = 1 To Me.igArrowCount
            iNodeArrowCount(Me.igArrowSource(a)) += 1

            ' With lines, each arrow counts at both of its ends. A self-link counts twice for its
            ' one node, and its width is then divided by that count twice.
            If Me.mnuDrawArrowsOnLines.Checked = False Then 'lines on the network are being drawn
                iNodeArrowCount(Me.igArrowTarget(a)) += 1
            End If

        Next
        ' Counting must finish before any division, because each width is divided by totals taken
        ' over all arrows. Every node at an end of an arrow has a count of at least 1, so no
        ' division is by zero. Example: width 8 from a source with 4 arrows to a target with 2
        ' gives 8/4 = 2 with arrows drawn, and 8/4/2 = 1 with lines drawn.
        For a = 1 To Me.igArrowCount
            fgArrowWidth(a) /= iNodeArrowCount(igArrowSource(a))
            If Me.mnuDrawArrowsOnLines.Checked = False Then 'lines on the network are being drawn
                fgArrowWidth(a) /= iNodeArrowCount(igArrowTarget(a))
            End If
        Next
    End Sub
    Private Sub mnuSetAllArrowStrengthsConstant_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSetAllArrowStrengthsConstant.Click
        Dim fConstant As Single

        Try
            fConstant = Val(InputBox("Enter constant value for all arrows", , "2"))

        Catch ex As Exception
            MsgBox("A valid number is needed" & vbCrLf & ex.Message)
            Exit Sub
        End Try

        SetAllArrowStrengthsConstant(fConstant)
        Me.Invalidate()

    End Sub
    Public Sub SetAllArrowStrengthsConstant(ByVal fConstant As Single)
        Dim a As Integer

        For a = 1 To igArrowCount
            fgArrowWidth(a) = fConstant
        Next
    End Sub
    Private Sub mnuRemoveSelfLinks_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRemoveSelfLinks.Click
        Me.RemoveArrowSelfLinks()
    End Sub
#End Region

#Region "Menu - Select nodes - select nodes matching lines in a file"
    Private Sub mnuSelectNodesMatchingLinesInFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectNodesMatchingLinesInFile.Click
        'Open text file
        'Read file
        'For each line, see if it exists for a name in the network - if so, select that node

        Me.ofdOpen.Title = "File with node names, one per line"
        Dim sOldFilter As String = Me.ofdOpen.Filter
        Me.ofdOpen.Filter = "Text (*.txt)|*.txt|All files (*.*)|*.*"

        If Me.ofdOpen.ShowDialog = Windows.Forms.DialogResult.OK Then
            Me.SelectNodesMatchingLinesInFile(Me.ofdOpen.FileName)
            Me.Invalidate()
        End If
        ' ofdOpen serves other commands too. Its filter is put back after the dialog, whether or
        ' not a file was chosen.
        Me.ofdOpen.Filter = sOldFilter

    End Sub
    Private Sub SelectNodesMatchingLinesInFile(ByRef sFileName As String)
        'Given the file name, see if lines within it match any of the node names in this network
        Dim sLine As String
        Dim n As Integer
        Dim oInfile As StreamReader


        ' Selection is cleared first, so afterwards only matching nodes are selected.
        For n = 1 To igNodeCount
            bgNodeSelected(n) = False
        Next

        oInfile = New StreamReader(sFileName)
        sLine = oInfile.ReadLine

        Do While Not sLine Is Nothing

            If sLine <> "" Then
                'Try and find sLine in the various nodes - if found, select it
                For n = 1 To igNodeCount
                    ' Matching is by substring over the whole stored name, URL part included, and
                    ' is case-sensitive. So a line "uk" selects every node containing "uk"
                    ' anywhere. Empty lines are skipped because every string contains the empty
                    ' string, which would select all nodes.
                    If sgNodeName(n).IndexOf(sLine) >= 0 Then
                        bgNodeSelected(n) = True
                    End If
                Next
            End If
            sLine = oInfile.ReadLine
        Loop

        oInfile.Close()

    End Sub
#End Region

#Region "Menu - Change arrow width"
    Private Sub mnuChangeWidthOfArrowsBetweenSelectedNodes_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuChangeWidthOfArrowsBetweenSelectedNodes.Click
        'Chanegs the widths of all the arrows connecting the set of nodes selected 
        Dim fWidthChange As Single

        fWidthChange = Val(InputBox("Enter multiplier - e.g., 0.1 for 10% of current widths", , "0.1"))

        ' A multiplier of zero needs confirmation, and a negative one is ignored without a
        ' message.
        If fWidthChange = 0 Then
            If MsgBox("Are you sure you want to change widths to 0?", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.Yes Then Exit Sub
        ElseIf fWidthChange < 0 Then
            Exit Sub
        End If

        ChangeWidthOfArrowsBetweenSelectedNodes(fWidthChange)

    End Sub
    Private Sub ChangeWidthOfArrowsBetweenSelectedNodes(ByVal fWidthChange As Single)
        Dim a As Integer

        For a = 1 To Me.igArrowCount
            ' Only arrows with both ends selected change. Example: a multiplier of 0.1 turns width
            ' 20 into 2.
            If bgNodeSelected(igArrowSource(a)) = True Then
                If bgNodeSelected(igArrowTarget(a)) = True Then
                    fgArrowWidth(a) *= fWidthChange
                End If
            End If
        Next
    End Sub
#End Region

#Region "Menu - Arrange key"
    Private Sub mnuArrangeKeyInTwoColumns_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuArrangeKeyInTwoColumns.Click
        Try
            igKeyCols = Val(InputBox("Number of columns for key?", , "2"))
            If igKeyCols < 1 Then igKeyCols = 1
            ArrangeKeyIntoColumns()
            Me.Invalidate()
        Catch ex As Exception
            MsgBox("Key columns must be an integer!")
        End Try

    End Sub
    Private Sub ArrangeKeyIntoColumns()
        'Calculates the number of columns in the key based on the counts and orientation of key texts
        Dim iKeyMinIndex, iKeyMaxIndex As Integer
        Dim iNode, iArrow As Integer
        Dim iKeyTextCount As Integer
        Dim iNodesDown As Integer
        Dim iColNumber, iRowNumber As Integer

        iKeyMinIndex = Me.igNodeCount + 1 ' index of first piece of text in key
        iKeyMaxIndex = Me.igNodeCount + Me.igInformationalNodes 'index of last piece of text in key
        If bgUseTitle = True Then iKeyMinIndex += 1 'Skip the title if used
        ' Example: 6 informational nodes with a title give a first index of igNodeCount + 2 and a
        ' count of 5. Without a title the count is 6.
        iKeyTextCount = iKeyMaxIndex + 1 - iKeyMinIndex 'How many bits of text in the key other than the title?

        ' Fewer than four key texts leave the key as it is.
        If iKeyTextCount < 4 Then Exit Sub

        Dim iNodesAcross, iVerticalNodeSeparation As Integer

        ' The row spacing is taken from the first two key entries as they stand, so those two must
        ' already be one row apart.
        iVerticalNodeSeparation = Me.igNodeY(iKeyMinIndex + 1) - Me.igNodeY(iKeyMinIndex)

        'To get the key width, find the width of the text box with respect to the x direction
        iNodesAcross = Me.igKeyMaxX - Me.igKeyMinX + 10 'The 10 is nodes becoming unclipped on the left and right, and needs to match that in DrawOneNode()

        ' Rows per column is the text count divided by the columns, rounded down, so more columns
        ' than igKeyCols can result. Example: 11 texts in 2 columns give 5 rows, and the 11th
        ' entry starts a third column. More columns than texts count as one per text, so
        ' iNodesDown is at least 1 for the Mod below.
        iNodesDown = Int(iKeyTextCount / Min(Me.igKeyCols, iKeyTextCount))

        For iNode = iKeyMinIndex To iKeyMaxIndex
            ' iArrow is the entry's position in the key, counted from 0. Entries fill each column
            ' from top to bottom, then move right by the key width plus 10.
            iArrow = iNode - iKeyMinIndex
            iRowNumber = iArrow Mod iNodesDown
            iColNumber = Int(iArrow / iNodesDown)
            igNodeY(iNode) = Me.igKeyMinY + (iRowNumber * iVerticalNodeSeparation)
            igNodeX(iNode) = Me.igKeyMinX + (iColNumber * iNodesAcross)
        Next

    End Sub
#End Region

#Region "Menu - network space efficiency - put unconnected nodes in corners"
    Private Sub mnuPutUnconnectedNodesInCorners_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPutUnconnectedNodesInCorners.Click
        Me.PutUnconnectedNodesInCorners()
    End Sub
    Public Sub MoveDisconnectedNodesToNetworkMiddle()
        'Moves any disconnected node to the centre of the network
        Dim bNodeConnected(igNodeCount + 1) As Boolean
        SelectAllDisconnectedNodes(bNodeConnected)

        Dim iNode As Integer
        Dim iMiddleX, iMiddleY As Integer

        ' The first node flagged False in bNodeConnected gives the target point, and every node
        ' flagged True is moved onto it.
        For iNode = 1 To Me.igNodeCount
            If bNodeConnected(iNode) = False Then
                iMiddleX = Me.igNodeX(iNode) : iMiddleY = Me.igNodeY(iNode)
                Exit For
            End If
        Next

        ' An X of 0 stands for no such node, or for one sitting at X = 0, and the centre of the
        ' drawn area is used instead. Example: X running from 100 to 501 gives Int(300.5) = 300.
        If iMiddleX = 0 Then
            iMiddleX = Int((Me.igMinDrawnX + Me.igMaxDrawnX) / 2)
            iMiddleY = Int((Me.igMinDrawnY + Me.igMaxDrawnY) / 2)
        End If

        For iNode = 1 To Me.igNodeCount
            If bNodeConnected(iNode) = True Then
                Me.igNodeX(iNode) = iMiddleX
                Me.igNodeY(iNode) = iMiddleY
            End If
        Next
    End Sub
    Private Sub PutUnconnectedNodesInCorners()
        Dim n As Integer
        Dim i As Integer
        Dim iCurrentCorner As Integer, iInCorner As Integer
        Dim iColumn As Integer, iRow As Integer
        Dim iColumns, iCornerNodeCount As Integer

        Me.SelectAllDisconnectedNodes()

        ' Counts the nodes selected by SelectAllDisconnectedNodes; the placement below relies on
        ' that selection.
        For n = 1 To Me.igNodeCount
            If Me.bgNodeSelected(n) = True Then iCornerNodeCount += 1
        Next

        'Calculate how many columns
        iColumns = Sqrt(Int(iCornerNodeCount / 4 + 0.9) + 0.99)

        For n = 1 To Me.igNodeCount
            If bgNodeSelected(n) = True Then
                ' Nodes are dealt round the corners in the order 1, 2, 3, 0, so top right comes
                ' first. i is the node's slot within its corner. iRow steps 20 pixels along x and
                ' iColumn 20 pixels along y, inside a 5 pixel margin. Example: with 2 columns the
                ' 9th node gets corner 1, i = 2, iColumn 1 and iRow 0, so it lands 5 pixels in
                ' from the right and 25 down from the top.
                iInCorner += 1
                iCurrentCorner = iInCorner Mod 4
                i = Int(iInCorner / 4)
                iColumn = Int(i / iColumns)
                iRow = i - (iColumn * iColumns)
                Select Case iCurrentCorner
                    Case 0
                        'top left corner
                        Me.igNodeX(n) = Me.igMinDrawnX + (iRow * 20) + 5
                        Me.igNodeY(n) = Me.igMinDrawnY + (iColumn * 20) + 5
                    Case 1
                        'Top right corner
                        Me.igNodeX(n) = Me.igMaxDrawnX - (iRow * 20) - 5
                        Me.igNodeY(n) = Me.igMinDrawnY + (iColumn * 20) + 5
                    Case 2
                        'Bottom left corner
                        Me.igNodeX(n) = Me.igMinDrawnX + (iRow * 20) + 5
                        Me.igNodeY(n) = Me.igMaxDrawnY - (iColumn * 20) - 5
                    Case 3
                        'Botton right corner
                        Me.igNodeX(n) = Me.igMaxDrawnX - (iRow * 20) - 5
                        Me.igNodeY(n) = Me.igMaxDrawnY - (iColumn * 20) - 5
                End Select
            End If
        Next
    End Sub
#End Region

#Region "Menu - Clustering networks - FR Layout - selected nodes only"
    Private Sub mnuFruchtermanReingoldLayoutSelectedNodesOnly_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFruchtermanReingoldLayoutSelectedNodesOnly.Click
        Me.mnuFruchtermanReingoldLayoutSelectedNodesOnly.Checked = Not Me.mnuFruchtermanReingoldLayoutSelectedNodesOnly.Checked
    End Sub
    Private Sub mnuFruchtermanReingoldLayoutDisconnectedNodesInCorner_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFRDisconnectedNodesInCorner.Click
        Me.mnuFRDisconnectedNodesInCorner.Checked = Not Me.mnuFRDisconnectedNodesInCorner.Checked
    End Sub
    Private Sub mnuCalculateNetworkStress_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCalculateNetworkStress.Click
        MsgBox("Network stress (extent to which arrows are not the correct length) is " _
               & Format(Me.f_CalculateNetworkStress, "0.000") & vbCrLf _
               & "This is unreliable because the network gets stretched to fit the screen after the FR algorithm is applied")
    End Sub
    Private Function f_CalculateMinimumNetworkStress(ByRef iBestOptimalLength As Integer) As Double
        'Tries a few base arrow lengths, returning the lowest stress
        Dim bUseNode(Me.igNodeCount + 1) As Boolean
        Dim i, iLow, iHigh, iInt As Integer
        Dim fBestStress, fStress As Double
        Dim fOptimalArrowLength As Double

        For i = 1 To igNodeCount
            bUseNode(i) = True
        Next

        If Me.igNodeCount < 25 Then
            fOptimalArrowLength = 5
            ' The best length is passed back through iBestOptimalLength, and its stress is the
            ' return value.
            fBestStress = f_CalculateNetworkStress(bUseNode, fOptimalArrowLength, Me.chkUseArrowWidthsInFR.Checked)
            iBestOptimalLength = 5
            iLow = 10 : iHigh = 300 : iInt = 5

        ElseIf Me.igNodeCount < 50 Then
            fOptimalArrowLength = 5
            fBestStress = f_CalculateNetworkStress(bUseNode, fOptimalArrowLength, Me.chkUseArrowWidthsInFR.Checked)
            iBestOptimalLength = 5
            iLow = 10 : iHigh = 200 : iInt = 5
        Else
            fOptimalArrowLength = 5
            fBestStress = f_CalculateNetworkStress(bUseNode, fOptimalArrowLength, Me.chkUseArrowWidthsInFR.Checked)
            iBestOptimalLength = 5
            iLow = 10 : iHigh = 150 : iInt = 10

        End If

        ' Length 5 is always tried first. Only a strictly lower stress replaces the best, so on a
        ' tie the shorter length is kept. Larger networks search a shorter range of lengths.
        For i = iLow To iHigh Step iInt
            fOptimalArrowLength = i
            fStress = f_CalculateNetworkStress(bUseNode, fOptimalArrowLength, Me.chkUseArrowWidthsInFR.Checked)
            i = fOptimalArrowLength
            If fStress < fBestStress Then
                fBestStress = fStress
                iBestOptimalLength = i
            End If
        Next

        Return fBestStress

    End Function
    Private Function f_CalculateNetworkStress() As Double
        'Calculates the extent (in total) to which arrows are not the correct length.
        'Can be used to test how good the FR algorithm is at.
        '(A von Neumann Architecture for Regular Hierarchical Graphs)

        Dim bUseNode(Me.igNodeCount + 1) As Boolean
        Dim fArrowOptimalLen As Double
        Dim i As Integer

        fArrowOptimalLen = Me.i_OptimalFRArrowLength()
        For i = 1 To igNodeCount
            bUseNode(i) = True
        Next

        Return f_CalculateNetworkStress(bUseNode, fArrowOptimalLen, Me.chkUseArrowWidthsInFR.Checked)

    End Function
    Private Function f_CalculateNetworkStress(ByRef bUseNode() As Boolean, ByRef fOptimalArrowLen As Double, ByVal bUseArrowWidths As Boolean) As Double
        'Loops through all the arrows calculating how close each is to the ideal arrow length.

        Dim n As Integer
        Dim iSource, iTarget As Integer
        Dim iXdiff, iYdiff As Integer
        Dim iArrowCount As Integer = Me.igArrowCount
        Dim fActualLen, fThresholdArrowWidth, fStress As Double

        ' fThresholdArrowWidth starts at 0 and ends as the largest arrow width.
        If bUseArrowWidths = True Then
            For n = 1 To iArrowCount
                If Me.fgArrowWidth(n) > fThresholdArrowWidth Then _
                    fThresholdArrowWidth = Me.fgArrowWidth(n)
            Next
        End If

        ' Only arrows with both ends flagged in bUseNode count. The result is a total in pixels,
        ' not an average, so it grows with the arrow count and only compares layouts of the same
        ' network.
        For n = 1 To iArrowCount
            iSource = Me.igArrowSource(n)
            iTarget = Me.igArrowTarget(n)
            If bUseNode(iTarget) = True Then
                If bUseNode(iSource) = True Then

                    iXdiff = Me.igNodeX(iSource) - Me.igNodeX(iTarget)
                    iYdiff = Me.igNodeY(iSource) - Me.igNodeY(iTarget)

                    fActualLen = Sqrt(iXdiff * iXdiff + iYdiff * iYdiff)

                    If bUseArrowWidths = True Then
                        Try
                            ' With widths, the expected length is the optimal length times the
                            ' largest width divided by this arrow's width. The widest arrow
                            ' therefore expects exactly the optimal length, and narrower ones
                            ' expect longer. Example: optimal 50, largest width 10 and width 5
                            ' give 100, so an actual length of 80 adds 20.
                            If Me.fgArrowWidth(n) <> 0 Then fStress += Math.Abs(fActualLen - (fOptimalArrowLen * fThresholdArrowWidth) / Me.fgArrowWidth(n))
                        Catch ex As Exception

                        End Try
                    Else
                        fStress += Math.Abs(fActualLen - fOptimalArrowLen)
                    End If

                End If
            End If
        Next

        Return fStress

    End Function
    Private Sub txtFRvalue_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtFRvalue.TextChanged
        'Can't assume user is fully constoled by a slider. Just in case they want to enter the closest 5... 1822 say, rather than rolling around with the mouse to get a number
        If Me.igNodeCount > 1 Then
            Me.lblDistApart.Text = _
                i_OptimalFRArrowLength & "= opt. arrow length"
        Else
            Me.lblDistApart.Text = ""
        End If
    End Sub
    Private Function i_OptimalFRArrowLength() As Integer

        Dim xMin, yMin, xMax, yMax As Integer
        Dim iScreenArea As Integer

        ' Fewer than two nodes return 0, matching the blank label in txtFRvalue_TextChanged.
        If Me.igNodeCount > 1 Then
            GetScreenDimensions(xMin, yMin, xMax, yMax, False)
            iScreenArea = (xMax - xMin) * (yMax - yMin)
            ' Example: an 800 by 600 area with 48 nodes gives Sqrt(10000) = 100 pixels per node,
            ' and a factor of 0.5 in txtFRvalue makes 50. The Integer return rounds the result,
            ' and text with no leading number gives a factor of 0.
            Return Sqrt(iScreenArea / igNodeCount) * Val(Me.txtFRvalue.Text)
        Else
            Return 0
        End If

    End Function
    Private Sub mnuPutNetworkInCircle_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPutNetworkInCircle.Click
        Me.mnuPutNetworkInCircle.Checked = Not Me.mnuPutNetworkInCircle.Checked
    End Sub
    Private Sub mnuCalculateMinimumNetworkStress_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCalculateMinimumNetworkStress.Click
        Dim fTemp As Double
        Dim iOptimal As Integer
        fTemp = f_CalculateMinimumNetworkStress(iOptimal)
        MsgBox("Minimum network stress (extent to which arrows are not the correct length) is approx. " _
               & Format(fTemp, "#,###") & vbCrLf _
               & "at base arrow length: " & iOptimal)

    End Sub
#End Region

#Region "Menu - Shrink lines connected to nodes that only have one arrow"
    Private Sub mnuShrinkLinesConnectingOthewiseIsolatedNodes_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuShrinkLinesConnectingOthewiseIsolatedNodes.Click
        Try
            Dim fShrink As Single
            fShrink = Val(InputBox("How would you like to shrink the lines? e.g., 0: down to zero; 10: to 10 pixels", , "30"))
            ShrinkLinesConnectingOtherwiseIsolatedNodes(fShrink, True, Me.mnuFRVerbose.Checked)
            Me.Invalidate()
        Catch ex As Exception
            MsgBox("Operation cancelled. No change made.")
            Exit Sub
        End Try
    End Sub
    Private Sub ShrinkLinesConnectingOtherwiseIsolatedNodes(ByVal fShrinkAmount As Single, ByVal bMultiplierIsLength As Boolean, ByVal bVerbose As Boolean)
        'fShrinkAmount is eith the maximum length of the arrows, or the fraction they will be shortened (depending on bMultiplierIsLength)
        'Select nodes with exactly one arrow
        'Select (without deselecting, arrows with one end connected to a currently selected node)
        'stretch those arrows based on the multiplier 

        Dim bSelectNode(igNodeCount + 1) As Boolean
        Dim bSelectArrow(igArrowCount + 1) As Boolean

        SelectNodesWithExactlyOneNodeAttached(bSelectNode, Me.igNodeCount)

        ' In verbose mode the user's selection is cleared, the candidates are shown, and then all
        ' nodes are unselected, so no earlier selection survives. Otherwise bgNodeSelected is
        ' untouched, because the local bSelectNode array drives the stretch.
        If bVerbose = True Then
            'Show selected nodes
            UnselectAllNodes()
            Dim i As Integer
            For i = 1 To Me.igNodeCount
                bgNodeSelected(i) = bSelectNode(i)
            Next
            Me.Invalidate()
            MsgBox("Nodes with exactly one arrow attached selected", MsgBoxStyle.OkOnly, _
            "Shrink Lines Connecting Otherwise Isolated Nodes")
            UnselectAllNodes()
        End If

        StretchAllArrowsAttachedToAnySelectedNode(bSelectNode, igNodeCount, fShrinkAmount, bMultiplierIsLength)

    End Sub
    Private Sub SelectNodesWithExactlyOneNodeAttached(ByRef bSelectNode() As Boolean, ByVal iNodeCount As Integer)
        Dim a, n As Integer
        Dim iArrowsAttached(iNodeCount + 1) As Integer

        'Loop through the arrows, noting which nodes they are attached to
        For a = 1 To igArrowCount
            'Ignore self-arrows
            If igArrowSource(a) = igArrowTarget(a) Then GoTo NextArrow
            ' iArrowsAttached(n) is 0 while node n has no neighbour yet, the neighbour's index
            ' while it has exactly one, and -1 once a second, different neighbour appears. Node
            ' indices start at 1, so neither 0 nor -1 can be confused with a real neighbour, and a
            ' node at -1 stays there.
            If iArrowsAttached(igArrowSource(a)) = 0 Then
                iArrowsAttached(igArrowSource(a)) = igArrowTarget(a)
            ElseIf iArrowsAttached(igArrowSource(a)) = igArrowTarget(a) Then ' -> loop
                'do nowt
            Else 'The source is used more than once
                iArrowsAttached(igArrowSource(a)) = -1
            End If
            ' Parallel arrows, and arrows both ways between the same pair, keep the single
            ' neighbour. Example: arrows 1→2, 2→1 and 2→3 leave node 1 at 2, node 3 at 2 and node
            ' 2 at -1, so nodes 1 and 3 are selected.
            If iArrowsAttached(igArrowTarget(a)) = 0 Then
                iArrowsAttached(igArrowTarget(a)) = igArrowSource(a)
            ElseIf iArrowsAttached(igArrowTarget(a)) = igArrowSource(a) Then ' -> Both ways - loop
                'do nowt
            Else 'The target is used more than onces
                iArrowsAttached(igArrowTarget(a)) = -1
            End If
NextArrow:
        Next

        For n = 1 To iNodeCount
            If iArrowsAttached(n) > 0 Then bSelectNode(n) = True Else bSelectNode(n) = False
        Next
    End Sub
    Private Sub SelectNodesWithExactlyOneArrowAttached1(ByRef bSelectNode() As Boolean, ByVal iNodeCount As Integer)
        'Goes throyugh the arrows node by node, increasing the number of each end node, then selecting all nodes with only one (counting self loops as ok)
        Dim a, n As Integer
        Dim iArrowsAttached(iNodeCount + 1) As Integer

        'Loop through the arrows, adding to attachements for each node of that arrow. Self-arrows count for two.
        For a = 1 To igArrowCount
            ' Unlike SelectNodesWithExactlyOneNodeAttached, this counts arrow ends. A self-arrow
            ' adds 2 to its node and each parallel arrow adds 1, so a node whose only arrow is a
            ' self-loop or a doubled arrow is not selected.
            iArrowsAttached(igArrowSource(a)) += 1
            iArrowsAttached(igArrowTarget(a)) += 1
        Next

        'Select nodes with one attachement 
        For n = 1 To iNodeCount
            If iArrowsAttached(n) = 1 Then bSelectNode(n) = True Else bSelectNode(n) = False
        Next

    End Sub

#End Region

End Class
