Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.IO
Partial Public Class Network
    Inherits System.Windows.Forms.Form

#Region "MenusUsedToControlPreferences"

    ''' <summary>
    ''' The menu's checked state is read when painting, so a repaint is all that is needed.
    ''' </summary>
    Private Sub mnuDrawNodeNames_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDrawNodeNames.Click
        'Toggles whether or not node names or shapes are drawn (in the case of square and ellipse shapes)
        mnuDrawNodeNames.Checked = Not (mnuDrawNodeNames.Checked)
        Me.Invalidate()
    End Sub

    Private Sub mnuChangeNodeFont_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuChangeNodeFont.Click
        'Changes the font the user wishes to use to write node names
        Dim Response As Long
        Dim a As Integer
        Response = fdgFont.ShowDialog
        If Response = 0 Then
            Exit Sub
        End If
        ' Informational nodes are included, so they get the font too.
        For a = 1 To igNodeCount + igInformationalNodes
            If bgNodeSelected(a) Then
                fngNodeFont(a) = fdgFont.Font
            End If
        Next a
        Me.Invalidate()
    End Sub

    Private Sub mnuChangeDefaultFont_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuChangeDefaultFont.Click
        fdgFont.ShowDialog()
        fntgDefaultFont = fdgFont.Font
        Me.Invalidate()
    End Sub

#End Region

    Private Sub mnuLoadRandomGraph_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLoadRandomGraph.Click

        'Randomly loads a graph
        Dim iNodes As Integer
        Dim iArrows As Integer
        Dim sInputBoxPrompt As String
        sInputBoxPrompt = "how many nodes?"
        iNodes = VB.Val(VB.InputBox(sInputBoxPrompt, "Make Random Graph", "50"))

        If iNodes > MAX_NODES Then
            VB.MsgBox("Sorry, the maximum number of nodes is:" & VB.Str(MAX_NODES))
            Exit Sub
        End If

        sInputBoxPrompt = "how many arrows?"
        iArrows = VB.Val(VB.InputBox(sInputBoxPrompt, "Make Random Graph", "50"))

        If iArrows > MAX_ARROWS Then
            VB.MsgBox("Sorry, the maximum number of arrows is:" & VB.Str(MAX_ARROWS))
            Exit Sub
        End If

        ' A random graph has no [KEY] or [TITLE] entries.
        igInformationalNodes = 0

        bgUseTitle = False 'Tells the program to show node numbers and not node titles when ShowNodeInfo() is used

        LoadRandomGraph(iNodes, iArrows)

        Me.Invalidate()
    End Sub

    Private Sub mnuUseWhiteTextBackround_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuUseWhiteTextBackround.Click
        'Toggles whether or not node names have a white text background surrounding them
        If mnuUseWhiteTextBackround.Checked = True Then
            mnuUseWhiteTextBackround.Checked = False
        Else
            mnuUseWhiteTextBackround.Checked = True
        End If
        Me.Invalidate()
    End Sub

    Private Sub mnuLoadPajekOrWebNetwork_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLoadPajekOrWebNetwork.Click
        'Loads a Pajek network from file ready for exploring

        ofdOpen.Title = "Select Pajek graph or Web network to load"
        If ofdOpen.ShowDialog() = Windows.Forms.DialogResult.OK Then
            LoadPajekOrWebNetworkFromFile(ofdOpen.FileName)
        End If
    End Sub

    Private Sub LoadPajekOrWebNetworkFromFile(ByVal sFileName As String)
        'A graph has 4 components: screen nodes, edges (referred to as arrows), node titles and edge labels

        Dim Xmin As Integer
        Dim Ymin As Integer
        Dim Xmax As Integer
        Dim Ymax As Integer

        GetScreenDimensions(Xmin, Ymin, Xmax, Ymax, False)

        Me.Cursor = Windows.Forms.Cursors.WaitCursor

        Dim bArrows, bLoadWebNetwork As Boolean

        If sFileName.LastIndexOf(".web") = sFileName.Length - 4 Then
            'This is a web network
            bLoadWebNetwork = True
        End If

        ' Acts as a marker: if node 1 still has X = 0 after loading, the file is treated as having
        ' no coordinates and a layout is made below.
        igNodeX(1) = 0

        ' The form's own arrays are passed ByRef, so the load writes straight into the displayed
        ' graph.
        LoadNetworkFromPajekFileF(sFileName, sgNodeName, _
        igNodeX, igNodeY, fgNodeSize, cgNodeFill, cgNodeBoundary, _
        sgNodeShape, igNodeCount, igArrowSource, _
        igArrowTarget, fgArrowWidth, cgArrowColor, igArrowCount, _
        bArrows, bgUseTitle, igInformationalNodes, bLoadWebNetwork, True)
        mnuDrawArrowsOnLines.Checked = bArrows
        sgGraphName = sFileName

        If igNodeX(1) = 0 Then
            MakeRandomLayout(igNodeX, igNodeY, bgPinNode, igNodeCount, Xmin, Ymin, Xmax, Ymax)
            ' OrElse means networks under 100 nodes are laid out without asking; larger ones ask
            ' first, as the layout can be slow.
            If igNodeCount < 100 OrElse VB.MsgBox("Automatically layout nodes in network?", vbYesNo) = MsgBoxResult.Yes Then
                FruchtermanReingoldLayoutAndExtraFeatures(mnuFruchtermanReingoldLayoutSelectedNodesOnly.Checked, mnuFRDisconnectedNodesInCorner.Checked, mnuPutNetworkInCircle.Checked, mnuFruchtermanReingoldLayoutMoveParentsOnly.Checked, mnuFRVerbose.Checked, mnuHideChildNodeNameAndInfo.Checked)
            End If
        End If

        mnuLoadRandomGraph.Enabled = False
        mnuLoadSmallishNetwork.Enabled = False
        mnuLoadSmallNetwork.Enabled = False

        If mnuAutoGetNodeNames.Checked AndAlso b_NodeNamesAreWebAddresses() AndAlso b_NoLabelsExist() Then
            ' Only Yes fetches titles; No and Cancel both skip.
            If VB.MsgBox("Do you wish to look check for the names of each web site online (slow process)", vbYesNoCancel) = MsgBoxResult.Yes Then
                GetLabelsForNodesFromWebPageTitles(False, False)
            End If
        End If

        LoadNodeInfo(s_ChopFileNameExtension(sFileName) & ".NodeInfo.txt")
        LoadArrowInfo(s_ChopFileNameExtension(sFileName) & ".ArrowInfo.txt", mnuAssumeSymmetricNetworkForArrowColours.Checked)
        ShowGraphInfo()
        AutomaticallyAdjustNodeSizesOnScreen()

        Me.Invalidate()

        Me.Cursor = Windows.Forms.Cursors.Default
    End Sub

    Public Sub LoadPajekNetworkNodesAndArrowsFromFile(ByRef sPajekFile As String, ByRef sNodeName() As String, _
                                    ByRef fNodeSize() As Single, ByRef iNodeCount As Integer, _
                                    ByRef iArrowSource() As Integer, ByRef iArrowTarget() As Integer, _
                                    ByRef fArrowWidth() As Single, ByRef iArrowCount As Integer)
        ' Passing False for bLoadDrawingInfo fills only names, sizes and arrows. The literals and
        ' Nothing given to ByRef parameters become temporaries, so the bArrows, bUseTitle and
        ' informational node results are discarded.
        LoadNetworkFromPajekFileF(sPajekFile, sNodeName, Nothing, Nothing, fNodeSize, Nothing, Nothing, Nothing, iNodeCount, _
        iArrowSource, iArrowTarget, fArrowWidth, Nothing, _
        iArrowCount, True, True, Nothing, True, False)
    End Sub


    ''' <summary>
    ''' Every write to iNodeX, iNodeY, cNodeFill, cNodeBoundary, sNodeShape and cArrowColor is
    ''' guarded by bLoadDrawingInfo, so callers that pass False may pass Nothing for those arrays.
    ''' </summary>
    Private Sub LoadNetworkFromPajekFileF(ByRef sFileName As String, ByRef sNodeName() As String, _
                                        ByRef iNodeX() As Integer, ByRef iNodeY() As Integer, ByRef fNodeSize() As Single, _
                                        ByRef cNodeFill() As System.Drawing.Color, _
                                        ByRef cNodeBoundary() As System.Drawing.Color, _
                                        ByRef sNodeShape() As String, _
                                        ByRef iNodeCount As Integer, _
                                        ByRef iArrowSource() As Integer, ByRef iArrowTarget() As Integer, _
                                        ByRef fArrowWidth() As Single, _
                                        ByRef cArrowColor() As Color, _
                                        ByRef iArrowCount As Integer, ByRef bArrows As Boolean, _
                                        ByRef bUseTitle As Boolean, _
                                        ByRef iInformationalNodes As Integer, _
                                        ByVal bLoadWebNetwork As Boolean, _
                                        Optional ByVal bLoadDrawingInfo As Boolean = True)
        'DESCRIPTION: Loads a network into PelneRel. Note that this assumes the network has top
        'left corner nodes in the "top left corner" on screen, whereas other Pajek/Netdraw procedures
        'assume that the Netdraw screen corresponds in the middle of the screen


        'INPUTS: -sNodeName(), iNodeX(), iNodeY(), iNodeCount - a set of nodes which should be existing in the
        'particular screen and window you want to load the network into. These vectors must be big enough
        'to store all the nodes in the network to be loaded. iArrowSource(), iArrowTarget(),
        'iArrowCount should be clear and at least as large as the number of arrows to be loaded
        'sFileName is the full filename of the Pajek matrix or web network to be loaded

        'OUTPUTS: sNodeName() etc loaded with extra nodes
        'iArrowSource(), iArrowTarget(), fArrowWidth()


        Dim iPreviousArrowCount As Integer 'Number of arrows in the network file

        Dim iCounter, iNodeUnderConstruction As Integer 'These variables are used to say which
        'node a command beginning with a number statement such as "0 0 10" refers to. In this example
        'the 0 would refer to the X distance, the 1 to Y distance and the 0 again to the diameter,
        'all of which refer to node 1
        Dim iNodeNumber As Integer 'The number of the node described by the current command line
        Dim iRunningSourceNode As Integer
        Dim iTargetNode As Integer
        Dim fWidth As Single
        Dim iMinX, iMinY, iMaxX, iMaxY As Integer 'The dimensions of the screen
        Dim iScreenWidth, iScreenHeight As Integer
        Dim sLineRead As String 'This string will store each line of the Pajek matrix or web network file


        'Check if graph is too big for arrays
        iPreviousArrowCount = i_CountArrowsInNetworkFileNotMatrix(sFileName)

        If iPreviousArrowCount > MAX_ARROWS Then
            ' End stops the whole application if the arrays cannot be grown.
            If b_IncreaseNetworkSizeIfPossible(MAX_NODES, iPreviousArrowCount + 1, True, False) = False Then
                VB.MsgBox("System error, sorry. Not enough memory to load all " & iPreviousArrowCount & " network arrows on this computer")
                End
            End If
        End If

        ' Errors from here on show a message, and Resume Next then carries on at the statement
        ' after the one that failed.
        On Error GoTo ErrDump
        ' Static keeps the user's "don't show again" choice across later loads.
        Static bShowedOnceOnly As Boolean = True 'Used to make sure error message only shows up once

        iInformationalNodes = 0 'Reset this
        bUseTitle = False 'Tells the program to show node numbers and not node titles when ShowNodeInfo() is used

        ShowNodeInfoAllNodes() 'As the network loaded in shows all nodes

        If bLoadDrawingInfo = True Then
            ' Screen extents are needed only to turn file proportions into pixels, so they are
            ' read only when drawing.
            GetScreenDimensions(iMinX, iMinY, iMaxX, iMaxY, False)
            iScreenWidth = iMaxX - iMinX
            iScreenHeight = iMaxY - iMinY
        End If

        Dim Flocal As New System.IO.StreamReader(sFileName)

        'Reads the first line of the Pajek matrix file
        sLineRead = Flocal.ReadLine()

        If sLineRead Is Nothing Then 'No file
            VB.MsgBox("This Pajek Matrix seems to be empty, sorry!")
            Flocal.Close()
            Exit Sub
        End If


        iArrowCount = 0

        'Checks if first line indicates number of nodes in matrix
        If VB.InStr(sLineRead, "*Vertices") > 0 Then
            'Reads a string such as "*Vertices 150" then sets iNodeCount to equal
            'the value 150 (or whatever number of vertices there are in the graph)
            iNodeCount = VB.Val(VB.Mid(sLineRead, 11))

            ' Checked before any node is indexed, since node numbers index the arrays directly.
            If iNodeCount > MAX_NODES Then
                VB.MsgBox("Sorry, the maximum number of nodes is:" & VB.Str(MAX_NODES))
                Exit Sub
            ElseIf iNodeCount = 0 Then
                If bShowedOnceOnly Then
                    If VB.MsgBox("Sorry, no nodes in Pajek network." & vbCrLf & sFileName & vbCrLf & "Show this message again?", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                        bShowedOnceOnly = False 'Show it first time only
                    End If
                End If
                Exit Sub
            End If

            'Reads the next line which may be the first command line, e.g. "0 0 3 ic Black bc Red", 
            'an arrow command such as "1 2" or an empty line (in the case of section one)
            sLineRead = Flocal.ReadLine()

            'Keep reading node description commands until "*Arcs" or "*Edges" is found which indicates
            'the section that details the arrows in the graph has been reached

            Do Until sLineRead Is Nothing OrElse InStr(sLineRead, "*Arcs") >= 1 OrElse InStr(sLineRead, "*Edges") >= 1 OrElse InStr(sLineRead, "*Matrix") >= 1

                ' Lines of two characters or fewer, such as blank lines, are skipped.
                If VB.Len(sLineRead) > 2 Then
                    iCounter = 1 'Start reading a command line which describes a particular node
                    iNodeUnderConstruction = 0

                    Dim sNodeNumber As String 'Nodes are given numbers in pajek network files            
                    Dim sTempReader As String

                    ' The first entity is the node number, used directly as the array index, so
                    ' arrays must reach the highest number in the file.
                    sNodeNumber = s_NextEntityInLine(sLineRead, iCounter)
                    iNodeNumber = VB.Val(sNodeNumber)

                    ' Defaults are set before the attributes on the line are parsed, so any
                    ' attribute present overrides them and absent ones keep red fill, black
                    ' boundary and size 10.
                    If bLoadDrawingInfo = True Then
                        'Set default node properties
                        cNodeFill(iNodeNumber) = System.Drawing.Color.Red

                        cNodeBoundary(iNodeNumber) = System.Drawing.Color.Black
                        igNodeBorderWidth(iNodeNumber) = 1
                        bgPinNode(iNodeNumber) = False 'Nodes are not pinned by default in Pajek
                    End If

                    'Set default node properties
                    fNodeSize(iNodeNumber) = 10

                    sNodeName(iNodeNumber) = s_NextEntityInLine(sLineRead, iCounter)
                    ' May strip a [TITLE] or [KEY] prefix from the name and count the node as
                    ' informational.
                    CheckIfNodeIsKeyEntry(sNodeName(iNodeNumber), iInformationalNodes, bUseTitle)

                    While iCounter < VB.Len(sLineRead)

                        sTempReader = s_NextEntityInLine(sLineRead, iCounter)
                        Select Case sTempReader
                            Case "box"
                                If bLoadDrawingInfo = True Then sNodeShape(iNodeNumber) = "Square"
                            Case "ellipse"
                                If bLoadDrawingInfo = True Then sNodeShape(iNodeNumber) = "Circle"
                            Case "bc" 'Followed by the boundary colour
                                If bLoadDrawingInfo = True Then
                                    sTempReader = s_NextEntityInLine(sLineRead, iCounter)
                                    cNodeBoundary(iNodeNumber) = c_GetColorFromNameOrHex(sTempReader)
                                End If
                            Case "ic", "c" 'Followed by the fill colour
                                If bLoadDrawingInfo = True Then
                                    sTempReader = s_NextEntityInLine(sLineRead, iCounter)
                                    cNodeFill(iNodeNumber) = c_GetColorFromNameOrHex(sTempReader)
                                End If
                            ' Both keywords set the one size value, so the last one on the line
                            ' wins.
                            Case "x_fact", "y_fact" 'Followed by the node size
                                sTempReader = s_NextEntityInLine(sLineRead, iCounter)
                                fNodeSize(iNodeNumber) = VB.Val(sTempReader)
                            Case "x" 'Sets the distance of the node from the left hand edge of the screen
                                'as a proportion of the screen width
                                If bLoadDrawingInfo = True Then
                                    sTempReader = s_NextEntityInLine(sLineRead, iCounter)
                                    iNodeX(iNodeNumber) = CInt(iMinX + iScreenWidth * VB.Val(sTempReader))
                                End If
                            Case "y" 'Sets the distance of the node from the top edge of the screen
                                'as a proportion of the screen height
                                If bLoadDrawingInfo = True Then
                                    sTempReader = s_NextEntityInLine(sLineRead, iCounter)


                                    iNodeY(iNodeNumber) = CInt(iMinY + iScreenHeight * VB.Val(sTempReader))
                                End If

                            ' The value is consumed so it is not read as an unknown command. When
                            ' not drawing it falls to Case Else, which does nothing in that mode.
                            Case "z" 'Third dimension, read and ignored

                                If bLoadDrawingInfo = True Then
                                    sTempReader = s_NextEntityInLine(sLineRead, iCounter)
                               
                                End If


                            Case Else
                                If bLoadDrawingInfo = True Then

                                    ' Bare numbers are positional: the first is x, the second y,
                                    ' the third z, and a fourth asks the user. In "1 "A" 0.2 0.5
                                    ' 0" x is 0.2 and y is 0.5. A minus sign fails
                                    ' b_IsNumberString, so negative coordinates go to the unknown
                                    ' command prompt.
                                    If b_IsNumberString(sTempReader) Then
                                        Select Case iNodeUnderConstruction


                                            Case 0 'Set the X coordinate of the node being defined
                                                ' The proportion maps onto the screen, e.g. iMinX
                                                ' 10, iMaxX 810 and 0.25 give 10 + 800 * 0.25 = 210.
                                                iNodeX(iNodeNumber) = CInt(iMinX + iScreenWidth * VB.Val(sTempReader))


                                            Case 1 'Set the Y coordinate of the node being defined
                                                iNodeY(iNodeNumber) = CInt(iMinY + iScreenHeight * VB.Val(sTempReader))

                                            Case 2 'Z coordinate, ignored


                                            Case Else
                                                If VB.MsgBox("Unknown command in line: " _
                                                & sLineRead & vbCrLf & "Do you wish to give up?", MsgBoxStyle.YesNo) = VB.MsgBoxResult.Yes Then
                                                    Flocal.Close()
                                                    Exit Sub
                                                End If
                                        End Select


                                        ' This runs even after the user declines to give up, so
                                        ' each later number on the line prompts again.
                                        iNodeUnderConstruction += 1
                                    Else
                                        If VB.MsgBox("Unknown command in line: " _
                                        & sLineRead & vbCrLf & "Do you wish to give up?", MsgBoxStyle.YesNo) = VB.MsgBoxResult.Yes Then
                                            Flocal.Close()
                                            Exit Sub
                                        End If
                                    End If

                                End If

                        End Select


                    End While 'Checking each entity of the command line


                End If 'Finished reading a single command line

                'Read the next line
               
                sLineRead = Flocal.ReadLine()
            Loop 'Finished reading all the command characteristic lines


            ' The header count includes informational nodes. Code that must reach every loaded
            ' entry loops to iNodeCount + iInformationalNodes, as the font menu does.
            iNodeCount -= iInformationalNodes

            ' *Edges means undirected lines without arrowheads; *Arcs and *Matrix draw arrows.
            If Not sLineRead.IndexOf("*Edges") < 0 Then
                bArrows = False
            Else
                bArrows = True
            End If

            If InStr(sLineRead, "*Arcs") > 0 Or InStr(sLineRead, "*Edges") > 0 Then
                'Reached beginning of
                'arrow generation stage, just keep reading till end

                'Reads the next line which contains the first arrow, e.g."1 2"
                sLineRead = Flocal.ReadLine()

                'OK, starting to read first arrow. iArrowCount shows how many arrows have been read in so far
                Do Until sLineRead Is Nothing

                    Dim sReadArrowLine() As String
                    Dim iArrAddress As Integer
                    sReadArrowLine = VB.Split(sLineRead, " ")

                    ' A line is read as an arrow when splitting on single spaces gives at
                    ' least two pieces, e.g. "1 2" or "1 2 1". Runs of spaces add empty pieces that are
                    ' skipped below.
                    If UBound(sReadArrowLine) > 0 Then

                        'OK, next line of arrow read in shows arrow source, target, and width; may be space separated
                        iArrAddress = 0
                        iRunningSourceNode = 0
                        iTargetNode = 0
                        fWidth = 0

                        'Loop while finding entities in text which can be turned into numbers
                        While iArrAddress <= UBound(sReadArrowLine) _
                                     AndAlso fWidth = 0

                            If sReadArrowLine(iArrAddress) <> "" Then
                                If iRunningSourceNode = 0 Then
                                    iRunningSourceNode = VB.Val(sReadArrowLine(iArrAddress))
                                ElseIf iTargetNode = 0 Then
                                    iTargetNode = VB.Val(sReadArrowLine(iArrAddress))
                                ElseIf fWidth = 0 Then
                                    fWidth = VB.Val(sReadArrowLine(iArrAddress))

                                End If
                            End If
                            iArrAddress += 1
                        End While

                        ' The count rises before the limit check. On overflow it is put back, so
                        ' iArrowCount equals the number of arrows stored.
                        iArrowCount += 1

                        If iArrowCount > MAX_ARROWS Then
                            VB.MsgBox("Sorry, too many arrows loaded, aborting load mid way through: " & iArrowCount & "." & vbCrLf & sFileName)
                            Flocal.Close()
                            iArrowCount -= 1
                            Exit Sub
                        End If


                        'If no arrow width, default to 1
                        If fWidth = 0 Then
                            fWidth = 1
                        End If

                        'If zeros, flag up an error
                        If iRunningSourceNode = 0 Or iTargetNode = 0 Then
                            VB.MsgBox("Error! Zero source or target node for arrow! " & vbCrLf & sLineRead & vbCrLf & sFileName)
                        End If

                        iArrowSource(iArrowCount) = iRunningSourceNode
                        iArrowTarget(iArrowCount) = iTargetNode
                        fArrowWidth(iArrowCount) = fWidth

                        If bLoadDrawingInfo = True Then
                            'Set drawing attributes
                            'Each line of a Pajek file contains information about a directed arrrow
                            cArrowColor(iArrowCount) = cgDefaultArrowColour

                        End If

                    End If

                    sLineRead = Flocal.ReadLine()

                Loop 'end of reading all arrow info lines


            Else ' "*Matrix" Pajek network

                'Reads the network details into arrays
                sLineRead = Flocal.ReadLine()

                Dim sReadArrowLine() As String

                'Loop reading every row of the matrix until the end of the file. Rows correspond to the
                'source node and the columns correspond to target nodes.
                Do Until sLineRead Is Nothing

                    Dim iCombinedArraysArrowPosition As Integer


                    'Check if Pajek matrix is saved in tab-delimited or space separated format
                    If InStr(sLineRead, vbTab) > 0 Then
                        'OK, a new tab delimited text format used by PelneRel
                        sReadArrowLine = VB.Split(sLineRead, vbTab)
                    Else
                        ' Leading and trailing spaces are trimmed first. Repeated spaces inside
                        ' produce empty fields. Val makes these 0, so no arrow is added, but they
                        ' still shift later column positions.
                        sReadArrowLine = VB.Split(Trim(sLineRead), " ")
                    End If

                    ' Rows with a single field are not counted. iRunningSourceNode starts at 0, so
                    ' the first counted row is source node 1.
                    If UBound(sReadArrowLine) > 0 Then

                        iRunningSourceNode = iRunningSourceNode + 1

                        'For each row find every column entry which is non zero.
                        'When such a column is found there is an arrow between the row and the column.

                        For iCombinedArraysArrowPosition = 0 To UBound(sReadArrowLine)

                            'It must be non zero to be an arrow
                            fWidth = VB.Val(sReadArrowLine(iCombinedArraysArrowPosition))

                            'When a new Arrow is found increase the Arrow count
                            If fWidth <> 0 Then


                                iArrowCount += 1


                                'Checks if more arrows have been found than the current maximum array size
                                'allows
                                'The count is put back first, so the window drawn behind the message
                                'shows only the arrows stored.
                                If iArrowCount > MAX_ARROWS Then
                                    iArrowCount -= 1
                                    VB.MsgBox("Sorry, too many arrows, aborting " & iArrowCount)
                                    Flocal.Close()
                                    Exit Sub
                                End If

                                iArrowSource(iArrowCount) = iRunningSourceNode
                                ' The first field of the row is the arrow to node 1.
                                iArrowTarget(iArrowCount) = iCombinedArraysArrowPosition + 1
                                fArrowWidth(iArrowCount) = fWidth

                                'Set arrow color
                                If bLoadDrawingInfo = True Then
                                    cArrowColor(iArrowCount) = cgDefaultArrowColour
                                End If
                            End If
                        Next iCombinedArraysArrowPosition

                    End If


                    'Reads next line and then repeats the above until the end of the matrix file is reached
                    sLineRead = Flocal.ReadLine()
                Loop

            End If
        Else
            'OK, not a Pajek file
            VB.MsgBox("Cannot process this type of Pajek Matrix or file error, sorry!")
        End If

        'OK, read in the arrows
        Flocal.Close()

        Exit Sub
ErrDump:
        VB.MsgBox("Pajek file empty or network too large?", , Err.Description)
        Resume Next
        Flocal.Close()
    End Sub

    Private Sub CheckIfNodeIsKeyEntry(ByRef sNodeName As String, ByRef iInformationalNodes As Integer, ByRef bUseTitle As Boolean)
        ' In VB string comparison Nothing equals "", so both return here without counting.
        If sNodeName = vbNullString Then Exit Sub
        'Adjust for the addition of key entries, in SocSciNetwork the node names can contain
        'a key entry: [KEY]myKey[END KEY], specifically
        'if a node starts [KEY] the following characters until the next space are the node type
        'if a node starts [TITLE] the following text until a new line is the title to use for the node
        'which overrides node numbers or names in the label, if showing node names
        If sNodeName.IndexOf("[TITLE]") = 0 Then
            bUseTitle = True 'Tells the program to show node titles when ShowNodeInfo() is used
            iInformationalNodes += 1 'one less node for drawing, arranging and so on
            sNodeName = sNodeName.Substring(7)
        ElseIf sNodeName.IndexOf("[KEY]") = 0 Then
            iInformationalNodes += 1 'one less node for drawing, arranging and so on
            sNodeName = sNodeName.Substring(5)
        End If
    End Sub

    Public Function c_GetColorFromNameOrHex(ByRef sColorName As String) As System.Drawing.Color
        'DESCRIPTION: Returns a colour given its name e.g. "Blue" or "FFFFFFFF" as hex
        'ARGUMENTS: String
        'RETURNS: Color, e.g. Black
        'CALLS: Convert.toInt32

        Try
            Dim cColor As Color = color.FromName(sColorName)
            ' A name that is not a known colour is parsed as base-16 ARGB. "FF0000FF" is opaque
            ' blue; six digits such as "FF0000" leave alpha at 0 and give a fully transparent
            ' colour. Eight digits from "80000000" up become negative Int32 values, which FromArgb
            ' reads as the same bits.
            If cColor.IsKnownColor = False Then
                Dim iHexValue As Integer = Convert.ToInt32(sColorName, 16)
                cColor = System.Drawing.Color.FromArgb(iHexValue)
            End If

            Return cColor
        Catch Err As Exception
            ' Any parse failure shows a message and gives White, so loading continues.
            VB.MsgBox("Problem reading colour: " & sColorName & vbCrLf & Err.Message, MsgBoxStyle.Exclamation)
            Return color.White
        End Try
    End Function

    ''' <summary>
    ''' Accepts digits, dots and spaces only, so "-1" and "1e3" fail, while "" and "1.2.3" pass.
    ''' </summary>
    Private Function b_IsNumberString(ByRef sText As String) As Boolean
        'DESCRIPTION: Determines if a string is composed only of numbers
        'ARGUMENTS: Strings
        'RETURNS: Boolean
        Dim i1 As Integer
        For i1 = 0 To sText.Length - 1

            Select Case sText.Substring(i1, 1)
                Case "0" To "9", "."

                Case " "

                Case Else
                    Return False
            End Select
        Next i1

        Return True
    End Function

    ''' <summary>
    ''' iCharPos is 1-based, as Mid is. Only spaces separate entities; tabs do not. After an
    ''' unquoted entity iCharPos points at the following space, and after a quoted one it points
    ''' past the closing quote. For `1 "A B" 0.3` the calls return "1" (position 2), then "A B"
    ''' (position 8), then "0.3".
    ''' </summary>
    Private Function s_NextEntityInLine(ByRef sLine As String, ByRef iCharPos As Integer) As String
        'DESCRIPTION: reads the next entity in a line separated by spaces and quotes. E.g. the
        'next word or group of words surrounded by quotes. This is used when reading Pajek network
        'files which are typically tab or space separated and contain quotes.

        'INPUTS: line and starting place to start reading line

        'OUTPUTS: Next entity, and next position in text to start parsing from

        'EFFECTS: replaces quotes and doesn't store quotes as part of the element

        Dim i1, i2, i3 As Integer

        i1 = Len(sLine)

        If iCharPos > i1 Then
            'No more entities!
            Return ""
        Else
            'Loops to find the first non space character
            For i2 = iCharPos To i1
                If Mid(sLine, i2, 1) <> " " Then
                    Exit For
                End If
            Next i2


            If i2 > i1 Then
                'Nothing is left except spaces, the end as far as we are concerned
                iCharPos = i1 + 1

                Return ""
            ElseIf Mid(sLine, i2, 1) <> """" Then

                'Now i2 contains the numerical location of the next non space character

                'Find next space
                For i3 = i2 To i1
                    If Mid(sLine, i3, 1) = " " Then
                        iCharPos = i3
                        Return Mid(sLine, i2, i3 - i2)
                    End If
                Next i3

                iCharPos = i1 + 1
                Return Mid(sLine, i2)
                'found at the end, never mind

            Else
                'OK, found a quote mark as the next character, there may or may not be spaces before it

                'Dealing with a quote mark
                i2 += 1

                'Find next quote
                For i3 = i2 To i1
                    If Mid(sLine, i3, 1) = """" Then
                        'End quote
                        iCharPos = i3 + 1
                        Return Mid(sLine, i2, i3 - i2)
                    End If
                Next i3

                ' An unclosed quote returns the rest of the line.
                iCharPos = i1 + 1
                'Return rest of string
                Return Mid(sLine, i2)
            End If



        End If


    End Function

    ''' <summary>
    ''' The scrollbar value is read when painting, so only a repaint is needed.
    ''' </summary>
    Private Sub hsbNodeSize_Scroll(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles hsbNodeSize.Scroll
        'Redraws graph and changes all node sizes to those currently indicated by the scrollbar
        Me.Invalidate()
    End Sub

    Private Sub mnuSetMaximumNodeWidth_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSetMaximumNodeWidth.Click
        'Allows the user to change the maximum node size available from the scroll bar
        Dim sText As String
        Dim iNewMax As Integer

        sText = VB.InputBox("Enter maximum node size - must be a whole number", , VB.Format(hsbNodeSize.Maximum))
        ' Cancel, or text that is not a number, gives 0 and leaves the maximum unchanged.
        iNewMax = VB.Val(sText)

        If iNewMax > 0 Then hsbNodeSize.Maximum = iNewMax
    End Sub

    Private Sub hsbArrowWidth_Scroll(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles hsbArrowWidth.Scroll
        'Redraws graph and changes arrow widths to those currently indicated by the scroll bar
        Me.Invalidate()
    End Sub


    Private Sub mnuFruchtermanReingoldLayout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFruchtermanReingoldLayout.Click
        FruchtermanReingoldLayoutAndExtraFeatures(mnuFruchtermanReingoldLayoutSelectedNodesOnly.Checked, mnuFRDisconnectedNodesInCorner.Checked, mnuPutNetworkInCircle.Checked, mnuFruchtermanReingoldLayoutMoveParentsOnly.Checked, mnuFRVerbose.Checked, mnuHideChildNodeNameAndInfo.Checked)
    End Sub
    Private Sub FruchtermanReingoldLayoutAndExtraFeatures(ByVal bMoveSelectedNodesOnly As Boolean, ByVal bDisconnectedNodesInCorner As Boolean, ByVal bPutNetworkInCircle As Boolean, ByVal bMoveParentsOnly As Boolean, ByVal bVerbose As Boolean, ByVal bHideChildNodeNameAndInfo As Boolean)
        ' Moving parents only forces selected-only mode and replaces the current selection with
        ' parent nodes.
        If bMoveParentsOnly Then
            bMoveSelectedNodesOnly = True
            'Unselect all nodes
            UnselectAllNodes()
            'Select all nodes which are "parent" nodes, not child minor nodes
            SelectAllParentNodesAndRandomNodeFromNodePairs(bgNodeSelected, igNodeCount, True)

            'Show the selected nodes
            If bVerbose Then
                ' Invalidate before the modal MsgBox so the new selection is painted while the box
                ' is open.
                Me.Invalidate() 'Show moved nodes in MainForm
                MsgBox("Ignoring minor nodes and aligning just the main nodes selected", , "Fruchterman Reingold")
            End If
        End If
        'Run the Fruchterman Reingold layout algorithm
        RunFruchtermanReingoldLayoutOnCurrentGraph(bDisconnectedNodesInCorner, bMoveSelectedNodesOnly, bPutNetworkInCircle)

        ' Children are placed after the layout because they are arranged around the parents' new
        ' positions.
        If bMoveParentsOnly Then
            'Run the ShrinkLinesConnectingOtherwiseIsolatedNodes
            ShrinkLinesConnectingOtherwiseIsolatedNodes(30, True, bVerbose)
            'Assign a 2D coordinates to child nodes
            ArrangeChildNodesEquallyAroundParentNodes(bVerbose)


            If bHideChildNodeNameAndInfo Then
                ' A local array is used, so hiding child names leaves the parent selection in
                ' bgNodeSelected unchanged.
                Dim bNodeSelected(igNodeCount + 1) As Boolean
                SelectChildNodes(bNodeSelected)
                HideSelectedNodeInfo(bNodeSelected)
                HideSelectedNodeNames(bNodeSelected)
            End If
        End If

        ' Disconnected nodes are handled after the layout so the layout does not move them again.
        If bDisconnectedNodesInCorner Then
            PutUnconnectedNodesInCorners()
        Else
            MoveDisconnectedNodesToNetworkMiddle()
        End If

        ' Stretching comes last so the final positions fill the screen.
        StretchNetworkToFillScreen(0, 0, False)

    End Sub

    ''' <summary>
    ''' Runs the same steps as the Fruchterman Reingold version, except that the network is never
    ''' put in a circle.
    ''' </summary>
    Private Sub KamadaKawaiLayoutAndExtraFeatures(ByVal bMoveSelectedNodesOnly As Boolean, ByVal bDisconnectedNodesInCorner As Boolean, ByVal bMoveParentsOnly As Boolean, ByVal bVerbose As Boolean, ByVal bHideChildNodeNameAndInfo As Boolean)
        If bMoveParentsOnly Then
            bMoveSelectedNodesOnly = True
            'Unselect all nodes
            UnselectAllNodes()
            'Select all nodes which are "parent" nodes, not child minor nodes
            SelectAllParentNodesAndRandomNodeFromNodePairs(bgNodeSelected, igNodeCount, True)

            'Show the selected nodes
            If bVerbose Then
                Me.Invalidate() 'Show moved nodes in MainForm
                MsgBox("Ignoring minor nodes and aligning just the main nodes selected", , "Kamada Kawai")
            End If
        End If
        'Run the Kamada Kawai layout algorithm
        RunKamadaKawaiLayoutOnCurrentGraph(bDisconnectedNodesInCorner, bMoveSelectedNodesOnly)

        If bMoveParentsOnly Then
            'Run the ShrinkLinesConnectingOtherwiseIsolatedNodes
            ShrinkLinesConnectingOtherwiseIsolatedNodes(30, True, bVerbose)
            'Assign a 2D coordinates to child nodes
            ArrangeChildNodesEquallyAroundParentNodes(bVerbose)


            If bHideChildNodeNameAndInfo Then
                Dim bNodeSelected(igNodeCount + 1) As Boolean
                SelectChildNodes(bNodeSelected)
                HideSelectedNodeInfo(bNodeSelected)
                HideSelectedNodeNames(bNodeSelected)
            End If
        End If

        If bDisconnectedNodesInCorner Then
            PutUnconnectedNodesInCorners()
        Else
            MoveDisconnectedNodesToNetworkMiddle()
        End If

        StretchNetworkToFillScreen(0, 0, False)


    End Sub
End Class
