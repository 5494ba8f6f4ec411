' Cleans up, annotates and measures the network shown on this form. Node data lives in parallel
' 1-based arrays up to igNodeCount, and arrows live in igArrowSource/igArrowTarget up to
' igArrowCount; every routine here reads or edits those shared arrays directly. The tidying
' routines clear the selection, mark nodes whose names contain listed domain fragments, and then
' pass them to RemoveSelectedNodesAndArrows. LoadNodeInfo and LoadArrowInfo first build a
' lowercase name trie with LoadNodeNamesIntoTrie, then map tab-separated file rows to node
' numbers, filling sgNodeInfo, the igArrowInfo lists and arrow colours. The density functions
' divide an arrow count by the maximum possible for the node count, and a title is kept as an
' extra informational node just past igNodeCount.
Partial Public Class Network
    Inherits System.Windows.Forms.Form

#Region " Common Variables "

    'for other information (e.g. on relationships) that is stored for network information but cannot be used in analyses.

#End Region

    Private Sub DeletePopularBlogsSocialNetworks()

        'deletes any popular blogging or social networking sites from a network
        Dim i As Integer
        Dim bChanged As Boolean = False

        ' Clearing first means only nodes matched below are removed, never whatever the user had
        ' selected before.
        UnselectAllNodes()
        For i = 1 To igNodeCount
            If sgNodeName(i).IndexOf("blogger.co") = 0 Then bgNodeSelected(i) = True
            If sgNodeName(i).IndexOf("digg.com") = 0 Then bgNodeSelected(i) = True
            If sgNodeName(i).IndexOf("disqus.com") = 0 Then bgNodeSelected(i) = True
            If sgNodeName(i).IndexOf("wordpress.com") = 0 Then bgNodeSelected(i) = True
            If sgNodeName(i).IndexOf("wordpress.org") = 0 Then bgNodeSelected(i) = True
            If sgNodeName(i).IndexOf("myspace.co") >= 0 Then bgNodeSelected(i) = True
            If sgNodeName(i).IndexOf("facebook.co") >= 0 Then bgNodeSelected(i) = True
            If sgNodeName(i).IndexOf("geocities.co") >= 0 Then bgNodeSelected(i) = True
            If sgNodeName(i).IndexOf("twitter.co") >= 0 Then bgNodeSelected(i) = True
            If sgNodeName(i).IndexOf("linkedin.co") >= 0 Then bgNodeSelected(i) = True
            If sgNodeName(i).IndexOf("newsgator.co") >= 0 Then bgNodeSelected(i) = True
            If sgNodeName(i).IndexOf("bloglines.co") = 0 Then bgNodeSelected(i) = True
            If sgNodeName(i).IndexOf("blogspot.co") = 0 Then bgNodeSelected(i) = True
            If sgNodeName(i).IndexOf("flickr.co") = 0 Then bgNodeSelected(i) = True
            If sgNodeName(i).IndexOf("pinterest.com") = 0 Then bgNodeSelected(i) = True
            If sgNodeName(i).IndexOf("youtube.co") = 0 Then bgNodeSelected(i) = True
            If sgNodeName(i).IndexOf("stumbleupon.co") = 0 Then bgNodeSelected(i) = True
            If sgNodeName(i).IndexOf("delicious.com") = 0 Then bgNodeSelected(i) = True
            If sgNodeName(i).IndexOf("del.icio.us") = 0 Then bgNodeSelected(i) = True
            If sgNodeName(i).IndexOf("reddit.co") = 0 Then bgNodeSelected(i) = True
            If sgNodeName(i).IndexOf("tumblr.com") = 0 Then bgNodeSelected(i) = True
        Next i
        ' Acts on every node marked above in one pass, after the loop has finished marking.
        RemoveSelectedNodesAndArrows()
    End Sub

#Region " mnuDeleteNewsSites_Click "

    Private Sub mnuDeleteNewsSites_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDeleteNewsSites.Click
        'removes major news sites from the network
        DeleteNewsSites()
        ' Forces a repaint so the removed nodes disappear at once.
        Invalidate()

    End Sub

    ''' <summary>
    ''' All five tests accept a match anywhere in the name. Only the first lowercases the name
    ''' before testing, so the others are case-sensitive.
    ''' </summary>
    Private Sub DeleteNewsSites()
        Dim i As Integer
        Dim bChanged As Boolean = False

        UnselectAllNodes()
        For i = 1 To igNodeCount
            If sgNodeName(i).ToLower.IndexOf("digg.co") >= 0 Then bgNodeSelected(i) = True
            If sgNodeName(i).IndexOf("nytimes.co") >= 0 Then bgNodeSelected(i) = True
            If sgNodeName(i).IndexOf("bbc.co") >= 0 Then bgNodeSelected(i) = True
            If sgNodeName(i).IndexOf("guardian.co.uk") >= 0 Then bgNodeSelected(i) = True
            If sgNodeName(i).IndexOf("cnn.com") >= 0 Then bgNodeSelected(i) = True
        Next i

        ' Removes the nodes marked by the loop above.
        RemoveSelectedNodesAndArrows()
    End Sub

#End Region

#Region " mnuNamePopularSites_Click "

    Private Sub mnuNamePopularSites_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNamePopularSites.Click
        NamePopularSites()
        ' Repaints so the new labels show.
        Invalidate()

    End Sub

    ''' <summary>
    ''' Replaces each matching name with its URL part (from s_NodeURLOnly), a tab, and a readable
    ''' label. The tests run in order on the already rewritten name, so a later match can replace an
    ''' earlier label. Because the rewritten name still begins with the URL, the prefix ("= 0")
    ''' tests still see the address.
    ''' </summary>
    Private Sub NamePopularSites()
        Dim i As Integer

        ' Clears the selection; no node is removed in this routine, only renamed.
        UnselectAllNodes()
        For i = 1 To igNodeCount
            If sgNodeName(i).IndexOf("google.co") >= 0 Then sgNodeName(i) = s_NodeURLOnly(i) & Chr(9) & "Google"
            If sgNodeName(i).IndexOf("facebook.co") >= 0 Then sgNodeName(i) = s_NodeURLOnly(i) & Chr(9) & "Facebook"
            If sgNodeName(i).IndexOf("news.bbc.co") >= 0 Then
                sgNodeName(i) = s_NodeURLOnly(i) & Chr(9) & "BBC News"
            ElseIf sgNodeName(i).IndexOf("bbc.co") >= 0 Then
                sgNodeName(i) = s_NodeURLOnly(i) & Chr(9) & "BBC"
            End If
            ' Same pattern as above: the more specific "my." subdomain is checked before the
            ' general domain.
            If sgNodeName(i).IndexOf("my.yahoo.co") >= 0 Then
                sgNodeName(i) = s_NodeURLOnly(i) & Chr(9) & "My Yahoo!"
            ElseIf sgNodeName(i).IndexOf("yahoo.co") >= 0 Then
                sgNodeName(i) = s_NodeURLOnly(i) & Chr(9) & "Yahoo!"
            End If
            If sgNodeName(i).IndexOf("wikipedia.") >= 0 Then sgNodeName(i) = s_NodeURLOnly(i) & Chr(9) & "Wikipedia"
            If sgNodeName(i).IndexOf("flickr.co") >= 0 Then sgNodeName(i) = s_NodeURLOnly(i) & Chr(9) & "Flickr - Pictures"
            If sgNodeName(i).IndexOf("youtube.co") >= 0 Then sgNodeName(i) = s_NodeURLOnly(i) & Chr(9) & "YouTube"
            If sgNodeName(i).IndexOf("guardian.co.uk") >= 0 Then sgNodeName(i) = s_NodeURLOnly(i) & Chr(9) & "The Guardian"
            If sgNodeName(i).IndexOf("nytimes.com") >= 0 Then sgNodeName(i) = s_NodeURLOnly(i) & Chr(9) & "New York Times"
            If sgNodeName(i).IndexOf("digg.com") >= 0 Then sgNodeName(i) = s_NodeURLOnly(i) & Chr(9) & "Digg - News"
            If sgNodeName(i).IndexOf("del.icio.us") = 0 Then sgNodeName(i) = s_NodeURLOnly(i) & Chr(9) & "del.icio.us - Bookmarks"
            If sgNodeName(i).IndexOf("stumbleupon.com") = 0 Then sgNodeName(i) = s_NodeURLOnly(i) & Chr(9) & "StumbleUpon - Bookmarks"
            If sgNodeName(i).IndexOf("amazon.co") = 0 Then sgNodeName(i) = s_NodeURLOnly(i) & Chr(9) & "Amazon"
            If sgNodeName(i).IndexOf("archive.org") = 0 Then sgNodeName(i) = s_NodeURLOnly(i) & Chr(9) & "Internet Archive"
            If sgNodeName(i).IndexOf("linkedin") = 0 Then sgNodeName(i) = s_NodeURLOnly(i) & Chr(9) & "LinkedIn"
            If sgNodeName(i).IndexOf("twitter.com") >= 0 Then sgNodeName(i) = s_NodeURLOnly(i) & Chr(9) & "Twitter"
            If sgNodeName(i).IndexOf("berr.gov.uk") >= 0 Then sgNodeName(i) = s_NodeURLOnly(i) & Chr(9) & "Business, Enterprise and Regulatory Reform"
            If sgNodeName(i).IndexOf("dti") = 0 Then sgNodeName(i) = s_NodeURLOnly(i) & Chr(9) & "DTI"
            If sgNodeName(i).IndexOf("blogger.com") = 0 Then sgNodeName(i) = s_NodeURLOnly(i) & Chr(9) & "Blogger"
            If sgNodeName(i).IndexOf("britishcouncil.org") >= 0 Then sgNodeName(i) = s_NodeURLOnly(i) & Chr(9) & "British Council"
            If sgNodeName(i).IndexOf("businesslink") >= 0 Then sgNodeName(i) = s_NodeURLOnly(i) & Chr(9) & "Business Link"
            If sgNodeName(i).IndexOf("awardsforall") >= 0 Then sgNodeName(i) = s_NodeURLOnly(i) & Chr(9) & "Awards For All"
            If sgNodeName(i).IndexOf("hlf.org.uk") >= 0 Then sgNodeName(i) = s_NodeURLOnly(i) & Chr(9) & "Heritage Lottery Fund"

        Next i
    End Sub

#End Region

#Region " frmNetwork_DragEnter, frmNetwork_DragDrop "

    Private Sub frmNetwork_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        ' Only file drops get an allowed effect; any other dragged data shows the no-drop cursor.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.All
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub


    ''' <summary>
    ''' Only the first dropped path is considered. It is loaded only if it contains ".net" after its
    ''' first character, and only after the user confirms. Any exception, including one raised while
    ''' loading, is swallowed without a message.
    ''' </summary>
    Private Sub frmNetwork_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        Dim fileList As String()
        fileList = e.Data.GetData("FileDrop", False)
        Try
            If fileList(0).IndexOf(".net") > 0 Then

                ' Only Yes proceeds; No and Cancel both leave the current network untouched.
                If MsgBox("Are you sure you want to load " & fileList(0) & "? All current work will be lost.", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then

                    LoadPajekOrWebNetworkFromFile(fileList(0))

                End If
            End If


        Catch exp As Exception
            'do nothing
        End Try
    End Sub

#End Region

#Region "  mnuAllGraphTidying_Click "

    Private Sub mnuAllGraphTidying_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAllGraphTidying.Click
        'deletes news sites, popular blogs and social networks, popular search engines, and labels many popular websites, e.g. Google and Facebook.
        DeleteNewsSites()
        DeletePopularBlogsSocialNetworks()
        DeletePopularSearchEnginesStats()
        NamePopularSites()
        Invalidate()
    End Sub

#End Region

#Region " SelectAllDisconnectedNodes, SelectAllConnectedNodes "

    Private Sub mnuSelectAllDisconnectedNodes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectAllDisconnectedNodes.Click
        SelectAllDisconnectedNodes()
        Invalidate()

    End Sub

    ''' <summary>
    ''' Works on the form's own selection array, which the menu handler then repaints.
    ''' </summary>
    Private Sub SelectAllDisconnectedNodes()
        'selects any nodes not joined to any others
        SelectAllDisconnectedNodes(bgNodeSelected)
    End Sub

    ''' <summary>
    ''' Marks every node, then unmarks both ends of each arrow that is not a self-loop. A node whose
    ''' only arrow points to itself therefore stays selected. For example, with nodes 1 to 3 and
    ''' arrows 1→2 and 3→3, only node 3 ends up selected. Every entry from 1 to igNodeCount is
    ''' overwritten.
    ''' </summary>
    Private Sub SelectAllDisconnectedNodes(ByRef bNodeSelected() As Boolean)

        Dim i As Integer
        Dim j As Integer

        For i = 1 To igNodeCount
            bNodeSelected(i) = True
        Next
        For j = 1 To igArrowCount
            If igArrowSource(j) <> igArrowTarget(j) Then
                bNodeSelected(igArrowSource(j)) = False
                bNodeSelected(igArrowTarget(j)) = False
            End If
        Next

    End Sub

    ''' <summary>
    ''' The exact inverse of SelectAllDisconnectedNodes: clears all, then marks both ends of each
    ''' non-self-loop arrow.
    ''' </summary>
    Private Sub SelectAllConnectedNodes(ByRef bNodeSelected() As Boolean)

        Dim i As Integer
        Dim j As Integer

        For i = 1 To igNodeCount
            bNodeSelected(i) = False
        Next
        For j = 1 To igArrowCount
            If igArrowSource(j) <> igArrowTarget(j) Then
                bNodeSelected(igArrowSource(j)) = True
                bNodeSelected(igArrowTarget(j)) = True
            End If
        Next

    End Sub


#End Region

#Region " frmNetwork_KeyPress, frmNetwork_KeyDown "

    Private Sub frmNetwork_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

    End Sub

    ''' <summary>
    ''' Leaves early while either text box has focus, so Delete and the arrow keys edit the text
    ''' instead of moving or deleting nodes.
    ''' </summary>
    Private Sub frmNetwork_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        'Using the arrow keys moves nodes by 1 px. in a relevant cardinal direction
        If Me.ActiveControl Is txtNodeURL Then Exit Sub
        If Me.ActiveControl Is txtNodeName Then Exit Sub

        Select Case e.KeyCode
            Case Keys.Delete
                DeleteSelectedNodes()
            Case Keys.Left
                ' Each key press shifts the selected nodes by one unit along one axis; screen Y
                ' grows downward, so Up is -1.
                MoveSelectedNodes(-1, 0, True)
            Case Keys.Right
                MoveSelectedNodes(1, 0, True)
            Case Keys.Up
                MoveSelectedNodes(0, -1, True)
            Case Keys.Down
                MoveSelectedNodes(0, 1, True)
        End Select
    End Sub

#End Region

#Region " NodeDegrees,  "

    ''' <summary>
    ''' Uses one flag array per direction, indexed by neighbour, so repeated arrows to the same
    ''' neighbour count once. Self-loops are skipped: the source test catches them first and ignores
    ''' the target, and the ElseIf stops them being counted as incoming. For node 1 with arrows 1→2,
    ''' 1→2, 2→1 and 1→3, out = 2, in = 1 and degree = 2.
    ''' </summary>
    Private Sub NodeDegrees(ByVal iSelectedNode As Integer, ByRef iInDegree As Integer, ByRef iOutDegree As Integer, ByRef iDegree As Integer)

        'returns the in-degree, out-degree and degree (number of unique nodes joined) for any node
        Dim i As Integer
        ' Sized igNodeCount so neighbour numbers 1 to igNodeCount can index it directly; slot 0 is
        ' unused.
        Dim bOut(igNodeCount) As Boolean
        Dim bIn(igNodeCount) As Boolean

        For i = 1 To igArrowCount
            If igArrowSource(i) = iSelectedNode Then
                If igArrowTarget(i) <> iSelectedNode Then bOut(igArrowTarget(i)) = True
            ElseIf igArrowTarget(i) = iSelectedNode Then
                bIn(igArrowSource(i)) = True
            End If
        Next

        iInDegree = 0
        iOutDegree = 0
        iDegree = 0
        For i = 1 To igNodeCount
            If bOut(i) Then iOutDegree = iOutDegree + 1
            If bIn(i) Then iInDegree = iInDegree + 1
            ' A neighbour linked in both directions adds one to the degree, not two.
            If bOut(i) Or bIn(i) Then iDegree = iDegree + 1
        Next

    End Sub


#End Region

#Region " f_DirectedNetworkDensity, f_UndirectedNetworkDensity "

    Private Function f_DirectedNetworkDensity() As Double
        'works out the density of the network.

        'the maximum number of arrows is determined by the number of nodes
        Dim iMaxArrows As Integer = igNodeCount * igNodeCount - igNodeCount
        ' With 0 or 1 node there are no possible arrows, so 0 is returned instead of dividing by
        ' zero.
        If iMaxArrows = 0 Then Return 0.0
        Return igArrowCount / iMaxArrows

    End Function

    ''' <summary>
    ''' Same calculation for a node and arrow count passed in, so it can score a network not held in
    ''' the shared arrays.
    ''' </summary>
    Private Function f_DirectedNetworkDensity(ByVal iNodeCount As Integer, ByVal iArrowCount As Integer) As Double
        'works out the density of the network.

        'the maximum number of arrows is determined by the number of nodes
        Dim iMaxArrows As Integer = iNodeCount * iNodeCount - iNodeCount
        If iMaxArrows = 0 Then Return 0.0
        Return iArrowCount / iMaxArrows

    End Function

    Private Function f_UndirectedNetworkDensity() As Double

        'assuming a directed network, the density of the network is 
        '2m(m-1)/(2n(2n-1))
        'where m is the number of arrows, n is the number of nodes

        'a better formula is probably derived from:
        'n(n-1)/2
        'where n is the number of nodes. This allows for conflation of double positive arows.

        Dim i As Integer
        ' Counts unordered pairs of distinct nodes, n(n-1)/2. For 3 nodes that gives 3.
        Dim iMaxArrows As Integer = CInt((igNodeCount * igNodeCount - igNodeCount) / 2)

        ' Returning early with no arrows also keeps the distinct-pair count below, which starts at
        ' 1, from counting a pair that does not exist.
        If iMaxArrows = 0 OrElse igArrowCount = 0 Then Return 0.0

        Dim iFrom(igArrowCount) As Integer
        Dim iTo(igArrowCount) As Integer
        ' Puts the smaller endpoint first, so a→b and b→a become the same pair and reciprocal
        ' arrows collapse into one link.
        For i = 1 To igArrowCount
            If igArrowSource(i) < igArrowTarget(i) Then
                iFrom(i) = igArrowSource(i)
                iTo(i) = igArrowTarget(i)
            Else
                iFrom(i) = igArrowTarget(i)
                iTo(i) = igArrowSource(i)
            End If
        Next i
        ' The counting loop relies on identical pairs sitting next to each other after this sort
        ' of iFrom with iTo carried along.
        Sort.QuickSortNumbersWithNumbers(iFrom, iTo, 1, igArrowCount)
        ' Starts at 1 for the first pair and adds one each time a pair differs from the one before
        ' it. For arrows 1→2, 2→1 and 2→3 among 3 nodes, the pairs (1,2), (1,2), (2,3) give 2
        ' links, for a density of 2/3.
        Dim iUndirectedArrowCount As Integer = 1
        For i = 2 To igArrowCount
            If iFrom(i) <> iFrom(i - 1) OrElse iTo(i) <> iTo(i - 1) Then iUndirectedArrowCount += 1
        Next i

        Return iUndirectedArrowCount / iMaxArrows

    End Function

    ''' <summary>
    ''' Same method as the parameterless version but reads the arrays and counts passed in;
    ''' iNodeCount is only read.
    ''' </summary>
    Private Function f_UndirectedNetworkDensity(ByRef iArrowSource() As Integer,
                                                ByRef iArrowTarget() As Integer,
                                                ByRef iNodeCount As Integer,
                                                ByVal iArrowCount As Integer) As Double

        'assuming a directed network, the density of the network is 
        '2m(m-1)/(2n(2n-1))
        'where m is the number of arrows, n is the number of nodes

        'a better formula is probably derived from:
        'n(n-1)/2
        'where n is the number of nodes. This allows for conflation of double positive arows.

        Dim i As Integer
        Dim iMaxArrows As Integer = CInt((iNodeCount * iNodeCount - iNodeCount) / 2)

        If iMaxArrows = 0 OrElse iArrowCount = 0 Then Return 0.0

        Dim iFrom(iArrowCount) As Integer
        Dim iTo(iArrowCount) As Integer
        For i = 1 To iArrowCount
            If iArrowSource(i) < iArrowTarget(i) Then
                iFrom(i) = iArrowSource(i)
                iTo(i) = iArrowTarget(i)
            Else
                iFrom(i) = iArrowTarget(i)
                iTo(i) = iArrowSource(i)
            End If
        Next i
        Sort.QuickSortNumbersWithNumbers(iFrom, iTo, 1, iArrowCount)
        Dim iUndirectedArrowCount As Integer = 1
        For i = 2 To iArrowCount
            If iFrom(i) <> iFrom(i - 1) OrElse iTo(i) <> iTo(i - 1) Then iUndirectedArrowCount += 1
        Next i

        Return iUndirectedArrowCount / iMaxArrows

    End Function

#End Region

    ''' <summary>
    ''' Returns silently if the file is missing. Each line holding a tab is split; its first column
    ''' is lowercased to match the lowercase trie and its second column becomes the node's info
    ''' text. Unmatched names, empty text and extra columns are ignored. A later line for the same
    ''' node overwrites an earlier one.
    ''' </summary>
    Private Sub LoadNodeInfo(ByRef sNodeInfoFile As String)

        'scans through the information text file and adds new text after nodes specified in the .NodeInfo.txt 

        Dim i As Integer
        If System.IO.File.Exists(sNodeInfoFile) = False Then Exit Sub
        Dim sTextFromFile As String      'the variable to read each line into
        Dim sLinePieces() As String        'the line read split into tab-separated elements
        Dim sTrieString() As String = Nothing
        Dim iTrieLessPtr() As Integer = Nothing
        Dim iTrieMorePtr() As Integer = Nothing
        Dim iTrieCount As Integer
        ' Builds the lookup from the current node names in lowercase, so it must run after the
        ' network is loaded.
        LoadNodeNamesIntoTrie(sTrieString, iTrieLessPtr, iTrieMorePtr, iTrieCount, True)

        Dim iNodeNumber As Integer      'the node number from the site data file
        Dim sr As System.IO.StreamReader = New System.IO.StreamReader(sNodeInfoFile)
        sTextFromFile = sr.ReadLine()
        Dim sNodeName As String
        Do Until sTextFromFile Is Nothing
            'read the line from the .siteinfo.txt file
            If sTextFromFile <> "" AndAlso sTextFromFile.IndexOf(Chr(9)) >= 0 Then       'only use lines with text
                sLinePieces = sTextFromFile.Split(Chr(9)) 'split the line into its two components
                sNodeName = sLinePieces(0).ToLower
                ' The returned trie position is used as the node number; a result of 0 or less
                ' skips the line.
                iNodeNumber = Trie.i_GetTriePositionForString(sNodeName, sTrieString, iTrieLessPtr, iTrieMorePtr, iTrieCount, True)    'find which node number the URL is associated with

                If iNodeNumber > 0 Then
                    If sLinePieces(1) <> "" Then sgNodeInfo(iNodeNumber) = sLinePieces(1)
                End If
            End If
            sTextFromFile = sr.ReadLine()      'get a new line from the text file
        Loop
        sr.Close()      'close the .siteinfo.txt file

    End Sub

    ''' <summary>
    ''' Reads rows of source, tab, target, tab, text, with an optional fourth column. The text is
    ''' stored in the igArrowInfo lists. A short fourth column is added to a per-arrow score, and a
    ''' longer one colours the arrow directly. After reading, the net scores recolour arrows. When
    ''' bSymmetricNetwork is set, each score or colour is applied to the reverse arrow as well.
    ''' </summary>
    Private Sub LoadArrowInfo(ByRef sArrowInfoFile As String,
                              Optional ByVal bSymmetricNetwork As Boolean = True)

        'reads in extra information about relationships between node pairs.
        If System.IO.File.Exists(sArrowInfoFile) = False Then Exit Sub
        ' The line count plus one is only an upper bound for sizing; the real count of kept rows
        ' is rebuilt below.
        igArrowInfoCount = modBasicFileOperations.i_CountLinesInFile(sArrowInfoFile, False) + 1
        ' Indexed by arrow number. i_FindArrow returns 0 when no arrow exists, so scores for
        ' missing arrows land in slot 0, which the final loop never reads.
        Dim iArrowInfoColourScore(igArrowCount + 1) As Integer

        ' Storage is only grown, never shrunk, so rows from an earlier, larger file may remain
        ' beyond igArrowInfoCount.
        If sgArrowInfo Is Nothing OrElse UBound(sgArrowInfo) < igArrowInfoCount Then
            ReDim sgArrowInfo(igArrowInfoCount)
            ReDim igArrowInfoSource(igArrowInfoCount)
            ReDim igArrowInfoTarget(igArrowInfoCount)
        End If

        'load in the list of nodes and their positions
        Dim sTrieString() As String = Nothing
        Dim iTrieLessPtr() As Integer = Nothing
        Dim iTrieMorePtr() As Integer = Nothing
        Dim iTrieCount As Integer = Nothing
        Dim iResponse As Integer
        LoadNodeNamesIntoTrie(sTrieString, iTrieLessPtr, iTrieMorePtr, iTrieCount, True)

        Dim i As String      'for a row number
        ' Reset here because it now counts accepted rows instead of file lines.
        igArrowInfoCount = 0
        Dim j As Integer     'for the arrow for link
        Dim iAnInteger As Integer
        Dim iSourceNode As Integer
        Dim iTargetNode As Integer

        Dim sTextFromFile As String      'the variable to read each line into
        Dim sLinePieces() As String        'the line read split into tab-separated elements

        'open the file for reading
        Dim srReader As System.IO.StreamReader = New System.IO.StreamReader(sArrowInfoFile)

        'read the first line of data
        sTextFromFile = srReader.ReadLine()

        Do Until sTextFromFile Is Nothing
            If sTextFromFile <> "" AndAlso sTextFromFile.IndexOf(Chr(9)) >= 0 Then       'only use lines with text
                sLinePieces = sTextFromFile.Split(Chr(9)) 'split the line into its two components
                ' Rows need at least source, target and text columns; shorter rows are skipped.
                If UBound(sLinePieces) >= 2 Then
                    iSourceNode = Trie.i_GetTriePositionForString(sLinePieces(0).ToLower, sTrieString, iTrieLessPtr, iTrieMorePtr, iTrieCount, True)
                    iTargetNode = Trie.i_GetTriePositionForString(sLinePieces(1).ToLower, sTrieString, iTrieLessPtr, iTrieMorePtr, iTrieCount, True)
                    ' A row is kept if at least one end names a known node. An unknown end is
                    ' stored as 0, which mnuListTextForTwoNodes treats as matching either chosen
                    ' node.
                    If (iSourceNode > 0 OrElse iTargetNode > 0) AndAlso sLinePieces(2) <> "" Then
                        igArrowInfoCount += 1
                        igArrowInfoSource(igArrowInfoCount) = iSourceNode
                        igArrowInfoTarget(igArrowInfoCount) = iTargetNode
                        sgArrowInfo(igArrowInfoCount) = sLinePieces(2)
                        If UBound(sLinePieces) >= 3 Then
                            ' A fourth column under three characters is treated as a numeric
                            ' score. Val gives 0 for non-numeric text, so such a value adds
                            ' nothing.
                            If sLinePieces(3).Length < 3 Then
                                'is a number (hopefully)
                                Try
                                    iAnInteger = CInt(Val(sLinePieces(3)))
                                    iArrowInfoColourScore(i_FindArrow(iSourceNode, iTargetNode)) += iAnInteger
                                    If bSymmetricNetwork Then
                                        iArrowInfoColourScore(i_FindArrow(iTargetNode, iSourceNode)) += iAnInteger
                                    End If
                                Catch exp As Exception
                                    'must be a text string
                                End Try
                            Else
                                Try
                                    ' Colours only the first arrow with these exact ends; a colour
                                    ' string that cannot be parsed is skipped.
                                    ColorArrow(iSourceNode, iTargetNode, c_GetColorFromNameOrHex(sLinePieces(3)))
                                    If bSymmetricNetwork Then ColorArrow(iTargetNode, iSourceNode, c_GetColorFromNameOrHex(sLinePieces(3)))
                                Catch exp As Exception
                                    'must be a text string
                                End Try
                            End If

                        End If

                    End If

                End If
            End If
            sTextFromFile = srReader.ReadLine()      'get a new line from the text file
        Loop
        srReader.Close()      'close the file

        'add color score to some of the lines.

        For j = 1 To igArrowCount
            If iArrowInfoColourScore(j) > 0 Then
                cgArrowColor(j) = System.Drawing.Color.Crimson
            ElseIf iArrowInfoColourScore(j) < 0 Then
                cgArrowColor(j) = System.Drawing.Color.Black
            End If
        Next j

    End Sub

    ''' <summary>
    ''' Linear search that stops at the first arrow with these exact ends. If none matches, nothing
    ''' changes. cColor is only read.
    ''' </summary>
    Private Sub ColorArrow(ByVal iSourceNode As Integer, ByVal iTargetNode As Integer, ByRef cColor As Drawing.Color)
        'colors a line in the array (so that it can display as red, or whatever)
        Dim iArrow As Integer
        For iArrow = 1 To igArrowCount
            If igArrowSource(iArrow) = iSourceNode AndAlso igArrowTarget(iArrow) = iTargetNode Then
                cgArrowColor(iArrow) = cColor
                Exit For
            End If
        Next iArrow
    End Sub

    ''' <summary>
    ''' Returns the first matching arrow index, or 0 (the function's default value) when there is
    ''' none. Each call scans all arrows.
    ''' </summary>
    Private Function i_FindArrow(ByVal iSourceNode As Integer, ByVal iTargetNode As Integer) As Integer
        Dim iArrow As Integer
        For iArrow = 1 To igArrowCount
            If igArrowSource(iArrow) = iSourceNode AndAlso igArrowTarget(iArrow) = iTargetNode Then
                i_FindArrow = iArrow
                Exit For
            End If
        Next iArrow
    End Function

    ''' <summary>
    ''' Resets the count to 0 and reinserts every node in order 1 to igNodeCount, so the trie is
    ''' rebuilt from scratch while reusing any storage that is large enough. A node with an empty
    ''' name gets a generated name from a fixed prefix plus its index, so it still takes an
    ''' insertion. When bLowerCase is set, callers must lowercase their lookup strings too, as both
    ''' loaders do.
    ''' </summary>
    Private Sub LoadNodeNamesIntoTrie(ByRef sName() As String, ByRef iNameLessPtr() As Integer, ByRef iNameMorePtr() As Integer, ByRef iNameTrieCount As Integer, ByVal bLowerCase As Boolean)
        'adds the names of the vertices into the trie
        Dim i As Integer

        If sName Is Nothing OrElse UBound(sName) < igNodeCount Then
            ReDim sName(igNodeCount)
            ReDim iNameLessPtr(igNodeCount)
            ReDim iNameMorePtr(igNodeCount)
        End If

        iNameTrieCount = 0
        Dim sNodeName As String
        For i = 1 To igNodeCount
            If sgNodeName(i) = "" Then    'no name specified
                sNodeName = "z0z0z" & i
                Trie.i_GetTriePositionForString(sNodeName, sName, iNameLessPtr, iNameMorePtr, iNameTrieCount, False)
            Else
                sNodeName = s_NodeNameOnly(i)
                If bLowerCase Then sNodeName = sNodeName.ToLower
                Trie.i_GetTriePositionForString(sNodeName, sName, iNameLessPtr, iNameMorePtr, iNameTrieCount, False)
            End If
        Next i
    End Sub

#Region "  mnuListTextForTwoNodes_Click "

    Private Sub mnuListTextForTwoNodes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuListTextForTwoNodes.Click

        'algorithm to lists text for two nodes (e.g. what people write that account for the relationship)

        Dim iFromNode As Integer
        Dim iToNode As Integer
        Dim i As Integer
        Dim sb As New System.Text.StringBuilder

        ' Arrow info only exists after LoadArrowInfo has accepted at least one row.
        If igArrowInfoCount < 1 Then
            MsgBox("Sorry, no information is loaded. [no .ArrowInfo.txt file exists]")
            Exit Sub
        End If

        ' Val turns non-numeric input into 0, which fails the range check and ends the command
        ' silently; so does Cancel.
        iFromNode = CInt(Val(InputBox("Enter first node number", , "1")))
        If iFromNode < 1 Or iFromNode > igNodeCount Then Exit Sub
        iToNode = CInt(Val(InputBox("Enter second node number", , "2")))
        If iToNode < 1 Or iToNode > igNodeCount Then Exit Sub

        For i = 1 To igArrowInfoCount
            ' Node order does not matter, and a stored source or target of 0 matches either node.
            If (igArrowInfoSource(i) = iFromNode And (igArrowInfoTarget(i) = iToNode Or igArrowInfoTarget(i) = 0)) Or (igArrowInfoSource(i) = iToNode And (igArrowInfoTarget(i) = iFromNode Or igArrowInfoTarget(i) = 0)) Or (igArrowInfoSource(i) = 0 And (igArrowInfoTarget(i) = iFromNode Or igArrowInfoTarget(i) = iToNode)) Then
                sb.Append(s_NodeNameOnly(igArrowInfoSource(i)))
                sb.Append("-")
                sb.Append(s_NodeNameOnly(igArrowInfoTarget(i)))
                sb.Append(": ")
                sb.Append(sgArrowInfo(i))
                sb.Append(ControlChars.CrLf)
                sb.Append(ControlChars.CrLf)
            End If
        Next i
        txtNodeInfo.Text = sb.ToString
        ' The box is shown only when at least one row matched.
        If txtNodeInfo.Text <> "" Then
            txtNodeInfo.Visible = True
        Else
            txtNodeInfo.Visible = False
        End If

    End Sub

#End Region

    Private Sub mnuShowExtraTextOnNodeClick_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuShowExtraTextOnNodeClick.Click
        'simple menu option to show or hide extra text when a node is clicked
        mnuShowExtraTextOnNodeClick.Checked = Not mnuShowExtraTextOnNodeClick.Checked
    End Sub

    ''' <summary>
    ''' Nodes 1 to 26 get the single letters A to Z. After that, the letter comes from i Mod 26 and
    ''' the suffix from i \ 26. For example, node 27 becomes "B1", node 51 becomes "Z1", and node 52
    ''' becomes "A2", so names stay distinct.
    ''' </summary>
    Private Sub mnuNameNodesAlphabetically_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNameNodesAlphabetically.Click
        'labels all nodes A, B, C... to help interpretation
        Dim i As Integer
        Dim iMinChar As Integer = 65      'character code of "A"
        If MsgBox("Are you sure you want to label nodes alphabetically? Existing labels will be lost if you save the file with the same name.", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
            Dim iNoInSeries As Integer

            ' i starts at 0 and is incremented before use, so the loop covers nodes 1 to
            ' igNodeCount.
            While i < igNodeCount
                i = i + 1
                If i <= 26 Then
                    sgNodeName(i) = Chr(iMinChar - 1 + i)
                Else
                    sgNodeName(i) = Chr(iMinChar + (i Mod 26)) & Format(i \ 26, "")
                End If
            End While

            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' An overflowing entry raises an error that restores the old value. Non-numeric or empty input
    ''' gives 0 through Val, which the positive check then rejects and restores; for example, "abc"
    ''' becomes 0 and the old value is kept.
    ''' </summary>
    Private Sub mnuChangePixelsPerInch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuChangePixelsPerInch.Click
        'some people may want to change the number of pixels per inch when saving pictures
        Dim iOldValue As Integer = igPxIn

        Try
            igPxIn = CInt(Val(InputBox("Enter number of pixels per inch", , igPxIn.ToString)))
        Catch exp As Exception
            MsgBox("Sorry, could not change value from " & iOldValue & vbCrLf & exp.Message)
            igPxIn = iOldValue
        End Try

        If igPxIn <= 0 Then
            igPxIn = iOldValue
            MsgBox("Sorry, value must be positive. Could not change from " & iOldValue)
        End If

    End Sub

    ''' <summary>
    ''' The click only flips the check state; nothing is recoloured here.
    ''' </summary>
    Private Sub mnuArrowsCanHaveDifferentColors_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuArrowsCanHaveDifferentColors.Click
        mnuArrowsCanHaveDifferentColors.Checked = Not mnuArrowsCanHaveDifferentColors.Checked
    End Sub

    ''' <summary>
    ''' Only the check state changes here.
    ''' </summary>
    Private Sub mnuAssumeSymmetricNetworkForArrowColours_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAssumeSymmetricNetworkForArrowColours.Click
        mnuAssumeSymmetricNetworkForArrowColours.Checked = Not mnuAssumeSymmetricNetworkForArrowColours.Checked
    End Sub

#Region " mnuPreventArrowOverlap_Click "


    ''' <summary>
    ''' Turning the option off zeroes every arrow's offset so arrows go back to straight paths.
    ''' Turning it on leaves the stored offsets as they are.
    ''' </summary>
    Private Sub mnuPreventArrowOverlap_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPreventArrowOverlap.Click

        mnuPreventArrowOverlap.Checked = Not mnuPreventArrowOverlap.Checked

        'if arrow overlap prevention is turned off then reset each arrow to have no displacement
        Dim i As Integer
        If mnuPreventArrowOverlap.Checked = False Then
            For i = 1 To igArrowCount
                igArrowDisplaceX(i) = 0
                igArrowDisplaceY(i) = 0
            Next
        End If

    End Sub


#End Region

#Region " mnuArrowChangeColour_Click "

    ''' <summary>
    ''' Also recolours the arrow found by i_GetArrowTwin, when one exists, so both directions
    ''' between the pair show the same colour.
    ''' </summary>
    Private Sub mnuArrowChangeColour_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuArrowChangeColour.Click
        'allows the user to change the colour of an arrow
        Dim iTwinArrow As Integer
        If igSelectedArrow < 1 Then
            MsgBox("No arrow selected!")
        Else
            cdgColor.AnyColor = False
            If cdgColor.ShowDialog() <> DialogResult.Cancel Then
                cgArrowColor(igSelectedArrow) = cdgColor.Color
                iTwinArrow = i_GetArrowTwin(igSelectedArrow)
                If iTwinArrow > 0 Then cgArrowColor(iTwinArrow) = cdgColor.Color
                Invalidate()
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' The title is stored as a node at igNodeCount + 1, outside the counted nodes, and bgUseTitle
    ''' records whether it exists. An empty entry removes an existing title, and a non-empty one
    ''' either edits it in place or inserts it.
    ''' </summary>
    Private Sub mnuAddTitle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAddTitle.Click
        Dim sTitle As String

        If bgUseTitle Then
            sTitle = InputBox("Enter new modified title for network", , sgNodeName(igNodeCount + 1))
        Else
            sTitle = InputBox("Enter new title for network")
        End If

        Dim iNewActualPosition As Integer = igNodeCount + 1
        If sTitle = "" Then
            If bgUseTitle Then
                ' Removal routines act up to igNodeCount, so the count is enlarged to cover the
                ' informational nodes while the title slot is selected and removed. The
                ' subtraction afterwards restores igNodeCount to the regular nodes only if the
                ' removal itself lowered it by one.
                If igInformationalNodes > 1 Then
                    'should increase number of nodes so the old text node can be selected and removed.
                    igNodeCount += igInformationalNodes
                    SelectNode(iNewActualPosition)

                    RemoveSelectedOrphanNodes()
                    UnselectAllNodes()
                    igNodeCount -= (igInformationalNodes - 1)

                End If

                ' With the title as the only informational node, lowering this count alone takes
                ' it out of the drawn range.
                igInformationalNodes -= 1
                bgUseTitle = False
            End If

        Else
            'add the title at minimum space.

            If bgUseTitle Then
                sgNodeName(igNodeCount + 1) = sTitle
            Else
                ' The position lies past igNodeCount, so InsertNode increases igInformationalNodes
                ' rather than the node count. The title node has size 0, white colours and no
                ' border.
                InsertNode(iNewActualPosition, sTitle, 0.0F, 1, 7, Color.White, 0, Color.White)
                bgUseTitle = True
            End If

        End If

        Invalidate()
    End Sub

    ''' <summary>
    ''' Moves every entry from the last informational node down to iNewNode up one slot, working
    ''' from the top down so no entry is overwritten before it is copied. The seven node arrays must
    ''' hold at least igNodeCount + igInformationalNodes + 1 entries.
    ''' </summary>
    Private Sub InsertNode(ByVal iNewNode As Integer, ByRef sNodeName As String, ByVal fNodeSize As Single, ByVal iNodeX As Integer, ByVal iNodeY As Integer, ByVal cNodeFill As System.Drawing.Color, ByVal iNodeBorderWidth As Integer, ByVal cNodeBoundary As System.Drawing.Color)
        'lets you insert a node into the arrays at a given position, shunting up the old as needed.
        Dim i As Integer

        For i = igNodeCount + igInformationalNodes To iNewNode Step -1
            sgNodeName(i + 1) = sgNodeName(i)
            igNodeX(i + 1) = igNodeX(i)
            igNodeY(i + 1) = igNodeY(i)
            fgNodeSize(i + 1) = fgNodeSize(i)
            cgNodeFill(i + 1) = cgNodeFill(i)
            igNodeBorderWidth(i + 1) = igNodeBorderWidth(i)
            cgNodeBoundary(i + 1) = cgNodeBoundary(i)
        Next
        sgNodeName(iNewNode) = sNodeName
        igNodeX(iNewNode) = iNodeX
        igNodeY(iNewNode) = iNodeY
        fgNodeSize(iNewNode) = fNodeSize
        cgNodeFill(iNewNode) = cNodeFill
        igNodeBorderWidth(iNewNode) = iNodeBorderWidth
        cgNodeBoundary(iNewNode) = cNodeBoundary
        ' Inserting inside the regular range adds a counted node; inserting beyond it adds an
        ' informational node.
        If iNewNode <= igNodeCount Then
            igNodeCount += 1
        Else
            igInformationalNodes += 1
        End If

    End Sub

End Class
