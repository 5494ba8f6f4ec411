' Menu handlers for the network drawing form edit the node and arrow arrays shared across the
' partial class. Nodes are parallel arrays indexed from 1, with regular nodes in 1..igNodeCount
' followed by igInformationalNodes extra entries. Arrows are source, target and width entries in
' 1..igArrowCount. Most edits act on nodes flagged in bgNodeSelected and end with Me.Invalidate so
' the form repaints. Crawling runs from the download menu items into DownloadSelectedNodes, which
' seeds a trie of known URLs, then into DownloadURLsAndAddToNetwork, which fetches each queued URL
' and calls AddLinkedNode to create nodes and arrows. Inserting a node shifts the informational
' entries up one slot so that regular nodes stay contiguous.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.IO

Partial Public Class Network
	Inherits System.Windows.Forms.Form

	'Node-drawing data
	
	'Arrow variables
	Private Sub mnuNewman4_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuNewman4.Click
		' The first argument is the power of two for the target number of communities, as the
		' prompt in mnuNewmanN_Click describes, so 2 aims at 2^2 = 4 communities; 0.0001 is the
		' threshold used by every item except the threshold menu.
		NewmanPartition(2, 0.0001)
	End Sub
	
	Private Sub mnuNewman8_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuNewman8.Click
		' A power of 3 aims at 2^3 = 8 communities.
		NewmanPartition(3, 0.0001)
	End Sub
	
	Private Sub mnuNewmanN_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuNewmanN.Click
		Dim iIterations As Integer
		
		' Val turns Cancel or non-numeric text into 0, and that value is passed on unchecked.
		iIterations = Val(InputBox("Enter the power of 2 for the target number of communities (e.g., enter 4 to get 2^4=16 communities", , "4"))
		NewmanPartition(iIterations, 0.0001)
	End Sub
	
	Private Sub mnuNewmanMax_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuNewmanMax.Click
		' Passing the node count as the power makes the target 2^igNodeCount, which is larger than
		' the number of nodes whenever there are any.
		NewmanPartition(igNodeCount, 0.0001)
	End Sub
	
	Private Sub mnuNewmanThreshold_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuNewmanThreshold.Click
		Dim igMinThreshold As Double
		
		' The power is fixed at the node count, so only the entered threshold limits the
		' splitting; Cancel gives a threshold of 0.
		igMinThreshold = Val(InputBox("Enter the minimum threshold >0 for community formation (eigenvalue)", , "2"))
		NewmanPartition(igNodeCount, igMinThreshold)
	End Sub
	
	Private Sub mnuSaveAsSocSciBotNetwork_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuSaveAsSocSciBotNetwork.Click
		Dim bSaveNodesWithoutLinks As Boolean
		
		sfdSave.Title = "Enter Web Network file name to save"
		sfdSave.Filter = "Web Network (*.web)|*.web"
		
		If sfdSave.ShowDialog() = System.Windows.Forms.DialogResult.Cancel Then Exit Sub
		If sfdSave.FileName = "" Then Exit Sub
		
		' A file written while informational nodes exist must keep nodes that have no links,
		' because informational nodes never take part in arrows.
		bSaveNodesWithoutLinks = False
		If igInformationalNodes > 0 Then
			bSaveNodesWithoutLinks = True
		End If
		
		' The arrays are passed whole with their counts, together with the current check state of
		' the draw-arrows menu item.
		SaveMatrixAsPajekFileF(sfdSave.FileName, sgNodeName, igNodeX, igNodeY, fgNodeSize, cgNodeFill, cgNodeBoundary, sgNodeShape, igNodeCount, igArrowSource, igArrowTarget, fgArrowWidth, igArrowCount, mnuDrawArrowsOnLines.Checked, True, bSaveNodesWithoutLinks)
	End Sub
	
	Private Sub mnuChangeNodeShape_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuChangeNodeShape.Click
		Dim iNode As Integer
		Dim sNewShape As String
		
		sNewShape = InputBox("Enter the name of a shape to change the settings to (either Square or Circle)", , "Square")
		' Cancel or an empty entry exits here, which also ensures that Substring(0, 1) has a
		' character to read.
		If sNewShape = "" Then Exit Sub
		
		' Any entry beginning with s or S becomes Square and anything else becomes Circle, so "sq"
		' gives Square and "box" gives Circle.
		If sNewShape.Substring(0, 1).ToLower = "s" Then
			sNewShape = "Square"
		Else
			sNewShape = "Circle"
		End If
		
		' The loop runs through the informational nodes as well as the regular ones.
		For iNode = 1 To igNodeCount + igInformationalNodes
			If bgNodeSelected(iNode) Then
				sgNodeShape(iNode) = sNewShape
			End If
		Next iNode
		
		Me.Invalidate()
	End Sub
	
	Private Sub mnuVisitWebPageOfOneSelectedNode_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuVisitWebPageOfOneSelectedNode.Click
		Dim i_Node As Integer
		Dim s_URL As String
		Dim iSeparatorAt As Integer
		
		' Only the first selected regular node is opened; every path out of the selected branch
		' exits the sub.
		For i_Node = 1 To igNodeCount
			If bgNodeSelected(i_Node) Then
				s_URL = s_NodeURLOnly(i_Node)
				' Double quotes are encoded so that they cannot end the quoted argument passed to
				' explorer.exe.
				s_URL = s_URL.Replace(Chr(34), "%22")
				iSeparatorAt = s_URL.IndexOf(".")
				
				'If no period then cannot be a valid domain name, so use search engine
				If iSeparatorAt < 0 Then GoTo google
				'If period is last character, then is not valid, so Google it - use search engine
				If iSeparatorAt >= s_URL.Length - 1 Then GoTo google
				
				'If valid separator is not a space, then it is a domain name so visit page
				If Not (s_URL.Substring(iSeparatorAt, 1)) = " " Then
					If s_URL.IndexOf("http://www") = 0 Then
					ElseIf iSeparatorAt = 0 Then 'the period is at the start
						s_URL = "http://www" & s_URL
					Else
						s_URL = "http://" & s_URL
					End If
					' Shell starts explorer.exe with the quoted address, minimised with focus, and
					' does not wait for it.
					Shell("explorer.exe " & Chr(34) & s_URL & Chr(34), AppWinStyle.MinimizedFocus)
					Exit Sub
				End If
google: 
				' Text that does not look like a domain is appended unencoded as the q parameter
				' of a web search.
				Shell("explorer.exe " & Chr(34) & "http://www.google.co.uk/search?sourceid=navclient&ie=UTF-8&rls=HPEA,HPEA:2006-31,HPEA:en&q=" & s_URL & Chr(34), AppWinStyle.MinimizedFocus)
				Exit Sub
			End If
		Next i_Node
	End Sub

	Private Sub mnuAddNewNode_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuAddNewNode.Click
		Dim iNewNode As Integer
		Dim iNode As Integer
		Dim x1 As Integer
		Dim y1 As Integer
		Dim x2 As Integer
		Dim y2 As Integer
		
		' Informational nodes count towards the limit because one of them moves up a slot to make
		' room.
		If igNodeCount + igInformationalNodes >= MAX_NODES Then
			MsgBox("Sorry, no room for more nodes")
			Exit Sub
		End If

		'Create space for informational new node
		If igInformationalNodes > 0 Then
			' Copying runs from the top down so that each entry is moved before it is overwritten;
			' name, position, size, fill and border arrays move up one slot.
			For iNode = igNodeCount + igInformationalNodes To igNodeCount + 1 Step -1
				sgNodeName(iNode + 1) = sgNodeName(iNode)
				igNodeX(iNode + 1) = igNodeX(iNode)
				igNodeY(iNode + 1) = igNodeY(iNode)
				fgNodeSize(iNode + 1) = fgNodeSize(iNode)
				cgNodeFill(iNode + 1) = cgNodeFill(iNode)
				igNodeBorderWidth(iNode + 1) = igNodeBorderWidth(iNode)
				cgNodeBoundary(iNode + 1) = cgNodeBoundary(iNode)
			Next iNode
		End If

		' The freed slot igNodeCount + 1 becomes the new regular node.
		iNewNode = igNodeCount + 1
		If iNewNode > 1 Then
			' The new node sits 10 pixels right of and below the previous regular node and copies
			' its style, so a node at (100, 200) gives (110, 210).
			igNodeX(iNewNode) = igNodeX(iNewNode - 1) + 10
			igNodeY(iNewNode) = igNodeY(iNewNode - 1) + 10
			fgNodeSize(iNewNode) = fgNodeSize(iNewNode - 1)
			cgNodeFill(iNewNode) = cgNodeFill(iNewNode - 1)
			igNodeBorderWidth(iNewNode) = igNodeBorderWidth(iNewNode - 1)
			cgNodeBoundary(iNewNode) = cgNodeBoundary(iNewNode - 1)
		Else
			' With no regular nodes there is no style to copy, so the node gets a random position
			' from the screen dimensions, a size of 20, red fill and a black border of width 1.
			Call GetScreenDimensions(x1, y1, x2, y2, False)
			igNodeX(iNewNode) = x1 + (x2 - x1) * Rnd()
			igNodeY(iNewNode) = x1 + (y2 - y1) * Rnd()
			fgNodeSize(iNewNode) = 20
			cgNodeFill(iNewNode) = System.Drawing.Color.Red
			igNodeBorderWidth(iNewNode) = 1
			cgNodeBoundary(iNewNode) = System.Drawing.Color.Black
		End If
		' Cancel returns an empty string, which becomes the node's name.
		sgNodeName(iNewNode) = InputBox("Enter name of new node", , "New node")
		igNodeCount = iNewNode
		
		Call ShowGraphInfo()
		Me.Invalidate()
	End Sub

	''' <summary>
	''' Older way of adding a node: it increments igNodeCount first and writes into that slot,
	''' without shifting informational nodes or setting border values.
	''' </summary>
	Private Sub AddNewNode_old()
		Dim x1 As Integer
		Dim y1 As Integer
		Dim x2 As Integer
		Dim y2 As Integer
		
		If igNodeCount >= MAX_NODES Then
			MsgBox("Sorry, no room for more nodes")
			Exit Sub
		End If
		
		igNodeCount = igNodeCount + 1
		If igNodeCount > 1 Then
			igNodeX(igNodeCount) = igNodeX(igNodeCount - 1) + 10
			igNodeY(igNodeCount) = igNodeY(igNodeCount - 1) + 10
			fgNodeSize(igNodeCount) = fgNodeSize(igNodeCount - 1)
			cgNodeFill(igNodeCount) = cgNodeFill(igNodeCount - 1)
		Else
			Call GetScreenDimensions(x1, y1, x2, y2, False)
			igNodeX(igNodeCount) = x1 + (x2 - x1) * Rnd()
			igNodeY(igNodeCount) = x1 + (y2 - y1) * Rnd()
			fgNodeSize(igNodeCount) = 20
			cgNodeFill(igNodeCount) = System.Drawing.Color.Red
		End If
		
		sgNodeName(igNodeCount) = InputBox("Enter name of new node", , "New node")
		
		Me.Invalidate()
	End Sub

	Private Sub mnuAddNewArrow_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuAddNewArrow.Click
		
		If igArrowCount >= MAX_ARROWS Then
			MsgBox("Sorry, no room for more arrows")
			Exit Sub
		End If
		' The count is raised before the prompts so that the answers go straight into the new
		' slot; each failed check lowers it again.
		igArrowCount = igArrowCount + 1
		
		igArrowSource(igArrowCount) = Val(InputBox("Enter number of source node", , "1"))
		' Only regular nodes 1..igNodeCount can be endpoints; Cancel gives 0 and is rejected here.
		If igArrowSource(igArrowCount) < 1 Or igArrowSource(igArrowCount) > igNodeCount Then
			MsgBox("Sorry, node number out of range")
			igArrowCount = igArrowCount - 1
			Exit Sub
		End If
		
		igArrowTarget(igArrowCount) = Val(InputBox("Enter number of target node", , "2"))
		If igArrowTarget(igArrowCount) < 1 Or igArrowTarget(igArrowCount) > igNodeCount Then
			MsgBox("Sorry, node number out of range")
			igArrowCount = igArrowCount - 1
			Exit Sub
		End If
		fgArrowWidth(igArrowCount) = Val(InputBox("Enter width of arrow", , "10"))
		
		' A width of 0, which is also what Cancel gives, is accepted; only negative widths are
		' refused.
		If fgArrowWidth(igArrowCount) < 0 Then
			MsgBox("Sorry, arrow width must be positive")
			igArrowCount = igArrowCount - 1
			Exit Sub
		End If
		
		Call ShowGraphInfo()
		Me.Invalidate()
	End Sub
	
	Private Sub mnuRenameNode_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuRenameNode.Click
		Dim iNode As Integer
		
		'Goes through all nodes until find the selected one and renames it.
		'If multiple are selected then renames first.
		For iNode = 1 To igNodeCount + igInformationalNodes
			If bgNodeSelected(iNode) Then
				' Str puts a leading space before a positive number, so the prompt reads "node 5";
				' the default is the current name, and Cancel replaces it with an empty string.
				sgNodeName(iNode) = InputBox("Enter new name for node" & Str(iNode), , sgNodeName(iNode))
				Me.Invalidate()
				Exit For
			End If
		Next iNode
	End Sub
	
	Private Sub mnuChangeSizesOfSelectedNodes_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuChangeSizesOfSelectedNodes.Click
		Dim iNode As Integer
		Dim fNewSize As Single
		
		fNewSize = Val(InputBox("Enter new size for ALL selected nodes, or -1 to cancel", , "-1"))
		' Negative entries, including the default -1, leave all sizes as they were.
		If fNewSize < 0 Then Exit Sub
		
		For iNode = 1 To igNodeCount + igInformationalNodes
			If bgNodeSelected(iNode) Then
				fgNodeSize(iNode) = fNewSize
			End If
		Next iNode
		
		Me.Invalidate()
	End Sub
	
	Private Sub mnuRemoveArrow_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuRemoveArrow.Click
		Dim iSource As Integer
		Dim iTarget As Integer
		Dim iArrow As Integer
		Dim iFoundArrows As Integer
		' Flags are indexed by arrow number from 0 to igArrowCount, one slot for each existing
		' arrow.
		Dim bkArrowToDelete(igArrowCount) As Boolean
		
		iSource = Val(InputBox("Enter number of source node", , "1"))
		If iSource < 1 Or iSource > igNodeCount Then
			MsgBox("Sorry, node number out of range")
			Exit Sub
		End If
		
		iTarget = Val(InputBox("Enter number of target node", , "2"))
		If iTarget < 1 Or iTarget > igNodeCount Then
			MsgBox("Sorry, node number out of range")
			Exit Sub
		End If
		
		For iArrow = 1 To igArrowCount
			' Every arrow with the given source and target is flagged, so duplicate arrows between
			' the same pair are removed together.
			If igArrowSource(iArrow) = iSource AndAlso igArrowTarget(iArrow) = iTarget Then
				bkArrowToDelete(iArrow) = True
				iFoundArrows = iFoundArrows + 1
			End If
		Next iArrow
		
		If iFoundArrows > 0 Then
			' The flag array passes the whole set of arrows to delete to RemoveSelectedArrows in a
			' single call.
			Call RemoveSelectedArrows(bkArrowToDelete)
			
			Call ShowGraphInfo()
			Me.Invalidate()
		Else
			MsgBox("Sorry, could not find arrow to delete.")
		End If
	End Sub
	
	Private Sub mnuHelpAbout_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuHelpAbout.Click
		' The version shown is the major and minor file version read from the running assembly.
		MsgBox("PelneRel Network is a graph drawing package designed for Web networks." & Chr(13) & Chr(10) & "It is part of the SocSciBot and PelneRel suite of software created by Jordan Example" & Chr(13) & Chr(10) & System.Reflection.Assembly.GetExecutingAssembly.GetName().Name & " Version " & System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMajorPart & "." & System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMinorPart)
	End Sub
	
	Private Sub mnuHelpQuick_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuHelpQuick.Click
		' Chr(13) & Chr(10) pairs give the line breaks of the message box.
		MsgBox("**Node editing** is mainly via the right-click context menus." & Chr(13) & Chr(10) & Chr(13) & Chr(10) & "For right-click context menus, first select one or more nodes by left clicking on one or clicking and dragging across several (creating an invisible rectangle of selected nodes). Selected nodes will then be highlighted in green." & Chr(13) & Chr(10) & Chr(13) & Chr(10) & "Next right-click anywhere and select an option from the right-click menu" & Chr(13) & Chr(10) & Chr(13) & Chr(10) & "To unselect nodes, left-click anywhere." & Chr(13) & Chr(10) & Chr(13) & Chr(10) & _
			Chr(13) & Chr(10) & Chr(13) & Chr(10) & "Individual nodes can also be dragged around; Move selected nodes with the arrow keys only. Arrows cannot be edited.")
	End Sub
	
	Private Sub mnuChangeBorderColours_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuChangeBorderColours.Click
		Dim iNode As Integer
		
		' The chosen colour is applied to every selected node, informational ones included;
		' cancelling the dialog changes nothing.
		cdgColor.AnyColor = False
		If cdgColor.ShowDialog = System.Windows.Forms.DialogResult.OK Then
			For iNode = 1 To igNodeCount + igInformationalNodes
				If bgNodeSelected(iNode) Then
					cgNodeBoundary(iNode) = cdgColor.Color
				End If
			Next iNode
			Me.Invalidate()
		End If
	End Sub
	
	Private Sub mnuChangeBorderWidthOfSelectedNodes_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuChangeBorderWidthOfSelectedNodes.Click
		Dim iNode As Integer
		Dim iNewSize As Integer
		
		' Negative entries cancel; only regular nodes 1..igNodeCount are changed.
		iNewSize = Val(InputBox("Enter new border size for ALL selected nodes, or -1 to cancel (note: 1 is the standard size, don't try more than 5!", , "-1"))
		If iNewSize >= 0 Then
			For iNode = 1 To igNodeCount
				If bgNodeSelected(iNode) Then
					igNodeBorderWidth(iNode) = iNewSize
				End If
			Next iNode
			Me.Invalidate()
		End If
	End Sub

	Private Sub mnuColourAllNodesMatchingText_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuColourAllNodesMatchingText.Click
		Dim sMatchText As String
		Dim iNode As Integer
		
		' Matching is a case-sensitive substring search over the whole node name, including any
		' tab-separated data after the URL.
		sMatchText = InputBox("Enter the text - all nodes with descriptions containing this will be coloured the same", , "")
		If sMatchText = "" Then Exit Sub
		
		cdgColor.AnyColor = False
		If cdgColor.ShowDialog = System.Windows.Forms.DialogResult.OK Then
			' Only regular nodes are recoloured.
			For iNode = 1 To igNodeCount
				If sgNodeName(iNode).IndexOf(sMatchText) >= 0 Then
					cgNodeFill(iNode) = cdgColor.Color
				End If
			Next iNode
			Me.Invalidate()
		End If
	End Sub
	
	Private Sub mnuColourBordersOfAllNodesMatchingText_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuColourBordersOfAllNodesMatchingText.Click
		Dim sMatchText As String
		Dim iNode As Integer
		
		sMatchText = InputBox("Enter the text - borders of all nodes with descriptions containing this will be coloured the same", , "")
		If sMatchText = "" Then Exit Sub
		
		' Same matching as the fill version, but the chosen colour goes to the node borders.
		cdgColor.AnyColor = False
		If cdgColor.ShowDialog = System.Windows.Forms.DialogResult.OK Then
			For iNode = 1 To igNodeCount
				If sgNodeName(iNode).IndexOf(sMatchText) >= 0 Then
					cgNodeBoundary(iNode) = cdgColor.Color
				End If
			Next iNode
			Me.Invalidate()
		End If
	End Sub
	
	Private Sub mnuResizeBorderOfAllNodesMatchingText_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuResizeBorderOfAllNodesMatchingText.Click
		Dim sMatchText As String
		Dim iNode As Integer
		Dim iNewSize As Integer
		
		sMatchText = InputBox("Enter the text - borders of all nodes with descriptions containing this will be coloured the same", , "")
		If sMatchText = "" Then Exit Sub
		
		' The numeric default -1 is shown as text; entries below 0, and Cancel only if the default
		' is kept, skip the change.
		iNewSize = Val(InputBox("Enter the new boundary width - a whole number normally less than 10. Enter -1 to cancel.", , -1))
		If iNewSize >= 0 Then
			For iNode = 1 To igNodeCount
				If sgNodeName(iNode).IndexOf(sMatchText) >= 0 Then
					igNodeBorderWidth(iNode) = iNewSize
				End If
			Next iNode
			Me.Invalidate()
		End If
	End Sub
	
	Private Sub mnuSelectNodesMatchingText_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuSelectNodesMatchingText.Click
		Dim sMatchText As String
		Dim iNode As Integer
		Dim iMatches As Integer
		
		sMatchText = InputBox("Enter the text - all nodes with descriptions containing this will be selected", , "")
		If sMatchText <> "" Then
			' The selection is replaced rather than extended: every non-matching regular node is
			' deselected.
			For iNode = 1 To igNodeCount
				If sgNodeName(iNode).IndexOf(sMatchText) >= 0 Then
					bgNodeSelected(iNode) = True
					iMatches = iMatches + 1
				Else
					bgNodeSelected(iNode) = False
				End If
			Next iNode
			Me.Invalidate()
		End If
		' The count is reported even when the text was empty, in which case it reads 0 and the
		' selection is unchanged.
		sbpInfo.Text = iMatches & " nodes found and selected"
	End Sub

	Private Sub mnuSelectAllNodes_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuSelectAllNodes.Click
		Dim iNode As Integer
		' Only regular nodes are selected; informational nodes keep their flags.
		For iNode = 1 To igNodeCount
			bgNodeSelected(iNode) = True
		Next iNode
		Me.Invalidate()
	End Sub
	
	Private Sub mnuDownloadSelectedNodes_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuDownloadSelectedNodes.Click
		Dim iMaxDepth As Integer
		
		Dim sMatchTextURL As String
		Dim sMatchTextPage As String
		
		' Cancel or text that is not a number gives 0, so nothing is crawled.
		iMaxDepth = Val(InputBox("Enter maximum depth of crawl (1=follow just links from nodes, 2=also follow links from pages linked to by selected nodes, etc. Please don't try n>3!", , "1"))
		sMatchTextURL = InputBox("Enter string of text that *URLs* must match to be crawled, or leave blank to include all URLs")
		sMatchTextPage = InputBox("Enter string of text that *PAGES* must match to be crawled, or leave blank to include all pages")
		
		' Blank match strings mean no filtering in the crawl.
		Call DownloadSelectedNodes(iMaxDepth, sMatchTextURL, sMatchTextPage)
		Call Me.ShowGraphInfo()
	End Sub
	
	''' <summary>
	''' Seeds the crawl queue from the current nodes and runs it. The trie arrays serve as both a
	''' set of known URLs and a queue in slot order: unselected nodes go in first and are marked as
	''' already crawled, and selected nodes follow as the entries to fetch.
	''' </summary>
	Private Sub DownloadSelectedNodes(ByVal iMaxDepth As Integer, ByRef sURLMatchText As String, ByRef sPageMatchText As String)
		
		'Array limit
		Dim iURLsMax As Integer
		Dim sURLs() As String 'the URLs themselves
		Dim iURLsLessPtr() As Integer 'trie pointers
		Dim iURLsMorePtr() As Integer 'trie pointers
		Dim iURLsLevel() As Integer 'level in the crawl
		Dim iURLsNodeID() As Integer 'node corresponding to URL
		Dim iURLLastCrawled As Integer 'link to last crawled URL
		
		Dim sNodeName As String
		Dim sOldTitle As String
		Dim iNode As Integer
		Dim iPtrValue As Integer
		
		iURLsMax = 1000
		' The URL store starts with 1000 entries, or ten per node for larger networks. For example,
		' 1500 nodes gives 15000 entries.
		If iURLsMax < igNodeCount Then iURLsMax = igNodeCount * 10
		' The five arrays are parallel and indexed by trie slot, so each slot holds one URL with
		' its trie pointers, crawl level and node number.
		ReDim sURLs(0 To iURLsMax)
		ReDim iURLsLessPtr(0 To iURLsMax)
		ReDim iURLsMorePtr(0 To iURLsMax)
		ReDim iURLsLevel(0 To iURLsMax)
		ReDim iURLsNodeID(0 To iURLsMax)
		
		Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
		
		' The title is saved because the crawl loop overwrites it with progress text; it is
		' restored at the end.
		sOldTitle = Me.Text
		'Set up a trie (tree) of known URLs - if a URL can be continued down the tree to a terminating node, then it is already known
		
		'First put the existing nodes into the trie, but all are classed as already searched.
		For iNode = 1 To igNodeCount
			If Not bgNodeSelected(iNode) Then
				'Get URL of node
				sNodeName = s_NodeShortURL(iNode)
				'Check that there is some text - if so then check it is not already in the trie - get a pointer if it is there before adding if necessary
				If sNodeName <> "" Then
					' iPtrValue is passed by reference and, as the crawl loop relies on, moves to
					' the new entry's slot when a string is added.
					Call Trie.i_GetTriePositionForString(sNodeName, sURLs, iURLsLessPtr, iURLsMorePtr, iPtrValue, False)
				End If
			End If
		Next iNode
		' Every slot up to here belongs to unselected nodes and is skipped by the crawl. For
		' example, three unselected URLs fill slots 1 to 3, so crawling starts at slot 4.
		iURLLastCrawled = iPtrValue
		
		'Now add the selected nodes at the end of the queue (so that they won't be re-searched)
		For iNode = 1 To igNodeCount
			If bgNodeSelected(iNode) Then
				'Get URL of node
				sNodeName = s_NodeShortURL(iNode)
				'Check that there is some text - if so then check it is not already in the trie - get a pointer if it is there before adding if necessary
				If sNodeName <> "" Then
					Call Trie.i_GetTriePositionForString(sNodeName, sURLs, iURLsLessPtr, iURLsMorePtr, iPtrValue, False)
					' Each seed slot records its node so that links found on that page become
					' arrows from it; seeds keep level 0 because the array starts zeroed.
					iURLsNodeID(iPtrValue) = iNode
				End If
			End If
		Next iNode
		
		' iPtrValue is passed as the URL count, and the arrays may be enlarged and replaced inside
		' the call.
		Call DownloadURLsAndAddToNetwork(sURLs, iURLsLessPtr, iURLsMorePtr, iURLsLevel, iURLsNodeID, iPtrValue, iURLLastCrawled, iURLsMax, iMaxDepth, sURLMatchText, sPageMatchText)
		
		Me.Invalidate()
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Text = sOldTitle
	End Sub
	
	''' <summary>
	''' Breadth-first crawl over the trie slots. The loop bound iURLsCount grows as new links are
	''' added, so newly found URLs are queued behind the current ones and visited in level order
	''' until the queue is empty.
	''' </summary>
	Private Sub DownloadURLsAndAddToNetwork(ByRef sURLs() As String, ByRef iURLsLessPtr() As Integer, ByRef iURLsMorePtr() As Integer, ByRef iURLsLevel() As Integer, ByRef iURLsNodeID() As Integer, ByRef iURLsCount As Integer, ByRef iURLLastCrawled As Integer, ByRef iURLsMax As Integer, ByVal iMaxDepth As Integer, ByRef sURLMatchText As String, ByRef sPageMatchText As String)
		
		Dim iNewCount As Integer
		Dim sFullURL As String
		Dim iLink As Integer
		Dim iSourceNode() As Integer
		Dim iURL As Integer
		Dim sNodeName As String
		
		' This array grows together with the trie arrays.
		ReDim iSourceNode(0 To iURLsMax)
		
		iURL = iURLLastCrawled + 1
		Do While iURL <= iURLsCount
			' A depth of 1 fetches only the level-0 seeds; the links found on them get level 1 and
			' are added as nodes but never fetched.
			If iURLsLevel(iURL) < iMaxDepth Then
				If sURLMatchText = "" OrElse sURLs(iURL).IndexOf(sURLMatchText) >= 0 Then 'Is blank or match text is found in URL so download
					sFullURL = sURLs(iURL)
					' A URL without a scheme, meaning "://" is not found at position 1 or later,
					' is expanded by zPARSEURL.s_GetFullURL before download.
					If sFullURL.IndexOf("://") < 1 Then sFullURL = zPARSEURL.s_GetFullURL(sFullURL)
					Call WebDownload.Download(sFullURL)
					' The downloaded page is read from httpClass.sgHTML, so the page filter and
					' the link listing both see the page just fetched.
					If sPageMatchText = "" OrElse _
							httpClass.sgHTML.IndexOf(sPageMatchText) >= 0 _
							Then
						' ListLinks fills WebDownload.sgLink from 1 to LinkCount with the links of
						' the page.
						Call WebDownload.ListLinks(httpClass.sgHTML, sFullURL)
						For iLink = 1 To WebDownload.LinkCount
							' The count is saved so that a change after the trie call shows that
							' the link was new.
							iNewCount = iURLsCount
							' The trie needs a free slot after its last entry, so a full store is doubled.
							If iURLsCount >= iURLsMax Then
								iURLsMax = iURLsMax * 2
								ReDim Preserve sURLs(iURLsMax)
								ReDim Preserve iURLsLessPtr(iURLsMax)
								ReDim Preserve iURLsMorePtr(iURLsMax)
								ReDim Preserve iURLsLevel(iURLsMax)
								ReDim Preserve iURLsNodeID(iURLsMax)
								ReDim Preserve iSourceNode(iURLsMax)
							End If
							Call Trie.i_GetTriePositionForString(WebDownload.sgLink(iLink), sURLs, iURLsLessPtr, iURLsMorePtr, iURLsCount, False)
							' Links to URLs already in the trie add no nodes and no arrows.
							If iNewCount <> iURLsCount Then
								' The new slot is one level deeper than the page that linked to
								' it.
								iURLsLevel(iURLsCount) = iURLsLevel(iURL) + 1
								iSourceNode(iURLsCount) = iURLsNodeID(iURL)
								sNodeName = s_MakeCanonicalURL(zPARSEURL.s_PartialURL(WebDownload.sgLink(iLink)))
								' A parent slot with node 0 makes AddLinkedNode treat the link as
								' informational, so no arrow is drawn.
								Call AddLinkedNode(iURLsNodeID(iURL), sNodeName)
								' This URL's node is the one of its name, new or already in the
								' network; at the node limit there is none (0).
								iURLsNodeID(iURLsCount) = Math.Max(0, Array.IndexOf(sgNodeName, sNodeName, 1, igNodeCount))
							End If
						Next iLink
						Me.Invalidate()
					End If
				End If
			End If
			' The progress title and DoEvents keep the form updating and responsive during the
			' long-running loop.
			Me.Text = "Done " & iURL & " of " & iURLsCount & " URLs: " & sURLs(iURL)
			System.Windows.Forms.Application.DoEvents()
			
			iURL = iURL + 1
		Loop 
	End Sub
	
	''' <summary>
	''' Adds the node named sNodeName if it is not already present and, for a positive source node,
	''' an arrow to it. A source of 0 adds only the node.
	''' </summary>
	Private Sub AddLinkedNode(ByVal iSourceNode As Integer, ByRef sNodeName As String)
		Dim iXMin As Integer
		Dim iYMin As Integer
		Dim iXMax As Integer
		Dim iYMax As Integer
		Dim iColumn As Integer
		Dim iNode As Integer
		Dim bNodeAlreadyDefined As Boolean
		Dim bLinkAlreadyDefined As Boolean
		
		'Check if node already exists
		Call GetScreenDimensions(iXMin, iYMin, iXMax, iYMax, False)
		' Nodes are matched by exact name; a node that links to itself exits here without adding
		' anything.
		For iNode = 1 To igNodeCount
			If sgNodeName(iNode) = sNodeName Then
				If iSourceNode = iNode Then Exit Sub
				
				bNodeAlreadyDefined = True
				Exit For
			End If
		Next iNode
		
		If Not bNodeAlreadyDefined Then
			' At the node limit the link is dropped silently. Informational nodes count towards
			' the limit because they are shifted up by one slot to free slot igNodeCount + 1.
			If igNodeCount + igInformationalNodes >= MAX_NODES Then Exit Sub
			' Copying from the top down moves the informational entries up one slot, as in
			' mnuAddNewNode_Click, freeing slot igNodeCount + 1.
			For iNode = igNodeCount + igInformationalNodes To igNodeCount + 1 Step -1
				sgNodeName(iNode + 1) = sgNodeName(iNode)
				igNodeX(iNode + 1) = igNodeX(iNode)
				igNodeY(iNode + 1) = igNodeY(iNode)
				fgNodeSize(iNode + 1) = fgNodeSize(iNode)
				cgNodeFill(iNode + 1) = cgNodeFill(iNode)
				igNodeBorderWidth(iNode + 1) = igNodeBorderWidth(iNode)
				cgNodeBoundary(iNode + 1) = cgNodeBoundary(iNode)
			Next iNode
			igNodeCount = igNodeCount + 1
			sgNodeName(igNodeCount) = sNodeName
			fgNodeSize(igNodeCount) = 50
			' iNode now points to the new node; when the name was found, the loop above left it on
			' the match.
			iNode = igNodeCount
		End If
		
		If iSourceNode > 0 Then 'ie this is a regular link
			'Check to see if an arrow already exists
			If bNodeAlreadyDefined Then
				For iColumn = 1 To igArrowCount
					If igArrowSource(iColumn) = iSourceNode AndAlso igArrowTarget(iColumn) = iNode Then
						bLinkAlreadyDefined = True
						Exit For
					End If
				Next iColumn
			End If
			
			' At the arrow limit the link is dropped without a message.
			If Not bLinkAlreadyDefined AndAlso igArrowCount < MAX_ARROWS Then
				igArrowCount = igArrowCount + 1
				igArrowSource(igArrowCount) = iSourceNode
				igArrowTarget(igArrowCount) = iNode
				fgArrowWidth(igArrowCount) = 1
			End If
			
			If Not bNodeAlreadyDefined Then
				' New linked nodes are placed at random within the screen dimensions.
				igNodeX(iNode) = iXMin + Rnd() * (iXMax - iXMin)
				igNodeY(iNode) = iYMin + Rnd() * (iYMax - iYMin)
			End If
			
			' The target takes the source's fill colour, and this also recolours a node that
			' already existed.
			cgNodeFill(iNode) = cgNodeFill(iSourceNode)
		Else 'i.e. informational node
			If Not bNodeAlreadyDefined Then
				igNodeX(iNode) = iXMin + Rnd() * (iXMax - iXMin)
				igNodeY(iNode) = iYMin + Rnd() * (iYMax - iYMin)
				' An informational new node copies the fill of the regular node just before it.
				cgNodeFill(iNode) = cgNodeFill(igNodeCount - 1)
			End If
		End If
	End Sub
	''' <summary>
	''' Tests run in order and the first match wins; a match must come after the first character.
	''' For example, "example.org/dir/index.html" becomes "example.org/dir", because "/index.htm"
	''' also matches ".html". Otherwise one trailing slash is removed, so "example.org/" becomes
	''' "example.org", and strings of one character are returned unchanged.
	''' </summary>
	Public Function s_MakeCanonicalURL(ByVal sPartialURL As String) As String
		'Takes a link string and returns it in a simplified form so that duplicates are removed
		'Currently removes the index.htm/index.php3 trailing file names, domain name trailing slashes, 'welcome', 'home' and 'main' pages
		If sPartialURL.IndexOf("/index.htm") > 0 Then
			s_MakeCanonicalURL = sPartialURL.Substring(0, sPartialURL.IndexOf("/index.htm"))
		ElseIf sPartialURL.IndexOf("/index.php3") > 0 Then
			s_MakeCanonicalURL = sPartialURL.Substring(0, sPartialURL.IndexOf("/index.php3"))
		ElseIf sPartialURL.IndexOf("/welcome.htm") > 0 Then
			s_MakeCanonicalURL = sPartialURL.Substring(0, sPartialURL.IndexOf("/welcome.htm"))
		ElseIf sPartialURL.IndexOf("/home.htm") > 0 Then
			s_MakeCanonicalURL = sPartialURL.Substring(0, sPartialURL.IndexOf("/home.htm"))
		ElseIf sPartialURL.IndexOf("/main.htm") > 0 Then
			s_MakeCanonicalURL = sPartialURL.Substring(0, sPartialURL.IndexOf("/main.htm"))
		ElseIf sPartialURL.IndexOf("/default.htm") > 0 Then
			s_MakeCanonicalURL = sPartialURL.Substring(0, sPartialURL.IndexOf("/default.htm"))
		ElseIf sPartialURL.IndexOf("/default.asp") > 0 Then
			s_MakeCanonicalURL = sPartialURL.Substring(0, sPartialURL.IndexOf("/default.asp"))
		ElseIf sPartialURL.Length > 1 Then
			If sPartialURL.LastIndexOf("/") = sPartialURL.Length - 1 Then
				s_MakeCanonicalURL = sPartialURL.Substring(0, sPartialURL.Length - 1)
			Else
				s_MakeCanonicalURL = sPartialURL
			End If
		Else
			s_MakeCanonicalURL = sPartialURL
		End If
	End Function
	
	''' <summary>
	''' Derives a crawlable short URL from the node name, or returns "" when the name does not look
	''' like one.
	''' </summary>
	Private Function s_NodeShortURL(ByVal iNode As Integer) As String
		'Returns the URL to display for a node, in full or simplified form
		Dim sURL As String
		Dim iDomainPos As Integer
		
		If sgNodeName(iNode) = "" Then
			s_NodeShortURL = ""
			Exit Function
		End If
		
		'Grab URL only if followed by tab (i.e. tab + other data like PageRank)
		If Not (sgNodeName(iNode).IndexOf(vbTab) < 0) Then
			' Any text after the first tab is dropped, so "example.org<tab>0.5" keeps only
			' "example.org".
			sURL = sgNodeName(iNode).Substring(0, sgNodeName(iNode).IndexOf(vbTab))
		Else
			sURL = sgNodeName(iNode)
		End If
		
		'If URL has http:// then look to remove this
		iDomainPos = sURL.IndexOf("http://www.")
		If Not iDomainPos < 0 Then
			s_NodeShortURL = sURL.Substring(iDomainPos + 10)
		Else
			iDomainPos = sURL.IndexOf("http://")
			If Not iDomainPos < 0 Then
				s_NodeShortURL = sURL.Substring(iDomainPos + 7)
			Else
				If Not sURL.IndexOf(".") < 0 Then
					' A period followed by a space suggests ordinary prose rather than a domain,
					' so no URL is returned.
					If sURL.IndexOf(". ") < 0 Then
						If sgNodeName(iNode).IndexOf("www.") = 0 Then
							s_NodeShortURL = sURL.Substring(3)
						Else
							s_NodeShortURL = sURL
						End If
					Else
						s_NodeShortURL = ""
					End If
				Else
					s_NodeShortURL = ""
				End If
			End If
		End If
	End Function
	
	Private Sub mnuDownloadSelectedNode_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuDownloadSelectedNode.Click
		Dim iMaxDepth As Integer
		Dim sMatchTextURL As String
		Dim sMatchTextPage As String
		
		' Depth 1 with no filters fetches only the selected pages and adds their links.
		iMaxDepth = 1
		sMatchTextURL = ""
		sMatchTextPage = ""
		Call DownloadSelectedNodes(iMaxDepth, sMatchTextURL, sMatchTextPage)
		Call Me.ShowGraphInfo()
	End Sub
	
	Private Sub mnuSelectAllNodesOfAColour_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuSelectAllNodesOfAColour.Click
		Dim iNode As Integer
		
		cdgColor.AnyColor = False
		If cdgColor.ShowDialog = System.Windows.Forms.DialogResult.OK Then
			For iNode = 1 To igNodeCount
				' Colours are compared by Color.Name, so two colours match only if their names are
				' equal.
				If cgNodeFill(iNode).Name = cdgColor.Color.Name Then
					bgNodeSelected(iNode) = True
				Else
					bgNodeSelected(iNode) = False
				End If
			Next iNode
			Me.Invalidate()
		End If
	End Sub
	
	Private Sub mnuSelectAllNodesWithSameColourAsSelectedNode_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuSelectAllNodesWithSameColourAsSelectedNode.Click
		Dim iNode As Integer
		Dim sColourText As String
		
		' The reference colour comes from the first selected regular node.
		For iNode = 1 To igNodeCount
			If bgNodeSelected(iNode) Then
				sColourText = cgNodeFill(iNode).Name
				Exit For
			End If
		Next iNode
		' With no selected node the name stays Nothing, which VB treats as equal to "", so the sub
		' exits.
		If sColourText = "" Then Exit Sub
		
		For iNode = 1 To igNodeCount
			If cgNodeFill(iNode).Name = sColourText Then
				bgNodeSelected(iNode) = True
			Else
				bgNodeSelected(iNode) = False
			End If
		Next iNode
		
		Me.Invalidate()
	End Sub
	
	Private Sub mnuArrowsHaveDifferentWidths_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuArrowsHaveDifferentWidths.Click
		' Flips the check mark and repaints so the change shows at once.
		If mnuArrowsHaveDifferentWidths.Checked Then
			mnuArrowsHaveDifferentWidths.Checked = False
		Else
			mnuArrowsHaveDifferentWidths.Checked = True
		End If
		Me.Invalidate()
	End Sub
	
	Private Sub mnuChangeArrowColour_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuChangeArrowColour.Click
		'This is a weak feature because it doesn't let the user change the colour of existing arrows - only of new arrows
		If cdgColor.ShowDialog = System.Windows.Forms.DialogResult.OK Then
			cgDefaultArrowColour = cdgColor.Color
			Me.Invalidate()
		End If
	End Sub
	
End Class
