' Drives the network window and the classic search window through their menus, each test on its
' own small Pajek file, and checks the loaded counts, coordinates, names, colours and written
' files. Each test first writes its input into a private temporary folder and loads it with
' frm_LoadNetwork. s_Click then queues the answers the menu's dialogs are expected to take and
' returns the messages shown. Every form a test opens goes into frmOpened, and Dispose closes them
' and deletes the folder. The crawling tests instead write web pages under the folder named by the
' PELNEREL_WEB_ROOT variable.
Imports System.Windows.Forms
Imports PelneRel

''' <summary>
''' The network window's jobs on a small Pajek file: two triangles of web sites (a.com, b.com,
''' c.com and d.org, e.org, f.org) joined by the arc c.com -> d.org, given without a width.
''' </summary>
Public Class NetworkTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh folder with a GUID in its name is created when the class is constructed. xUnit
    ''' builds a new instance for every test, so files such as triangles.net or matrix.net, written
    ''' by several tests, never meet.
    ''' </summary>
    Private ReadOnly sFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "nettest" & Guid.NewGuid().ToString("N"))).FullName
    ''' <summary>
    ''' Every form a test creates or finds is added here so Dispose can close it; a form missing
    ''' from this list would outlive its test.
    ''' </summary>
    Private ReadOnly frmOpened As New List(Of Form)

    ''' <summary>
    ''' Writes six vertices and seven arcs: 1→2→3→1, 4→5→6→4 and the width-less 3→4. sExtraArcs goes
    ''' after the last line break, so each extra arc must end with its own vbCrLf, as "1 4 1" &amp;
    ''' vbCrLf does to make eight arcs.
    ''' </summary>
    Private Function s_WriteTriangles(ByVal sName As String, Optional ByVal sExtraArcs As String = "") As String
        Dim sFile As String = Path.Combine(sFolder, sName)
        File.WriteAllText(sFile, "*Vertices 6" & vbCrLf & "1 ""a.com""" & vbCrLf & "2 ""b.com""" & vbCrLf & "3 ""c.com""" & vbCrLf &
                          "4 ""d.org""" & vbCrLf & "5 ""e.org""" & vbCrLf & "6 ""f.org""" & vbCrLf & "*Arcs" & vbCrLf &
                          "1 2 1" & vbCrLf & "2 3 1" & vbCrLf & "3 1 1" & vbCrLf & "4 5 1" & vbCrLf & "5 6 1" & vbCrLf & "6 4 1" & vbCrLf & "3 4" & vbCrLf & sExtraArcs)
        Return sFile
    End Function

    ''' <summary>
    ''' Opens a network window and loads the file through its File menu. The dialogs start in this
    ''' test's folder: Mono's file dialog stops answering when the folder it showed last is gone.
    ''' </summary>
    Private Function frm_LoadNetwork(ByVal sPajekFile As String) As Network
        Dim frmNetwork As New Network
        frmOpened.Add(frmNetwork)
        ' Switched off before loading so loading these offline names asks nothing; the web-title
        ' test switches it back on itself.
        frmNetwork.mnuAutoGetNodeNames.Checked = False
        frmNetwork.Show()
        ' Set after Show and before the click, so the open dialog starts in this test's folder.
        frmNetwork.ofdOpen.InitialDirectory = sFolder
        Using dlg As New DialogAnswers
            ' The file name is queued before the click, in place for the open dialog the load menu
            ' raises.
            dlg.FileNames.Enqueue(sPajekFile)
            frmNetwork.mnuLoadPajekOrWebNetwork.PerformClick()
        End Using
        Return frmNetwork
    End Function

    ''' <summary>
    ''' Straight-line distance between two nodes' drawn positions; layout tests compare a
    ''' same-triangle pair (1, 2) with a cross-triangle pair (1, 5).
    ''' </summary>
    Private Function f_Distance(ByVal frmNetwork As Network, ByVal iNode1 As Integer, ByVal iNode2 As Integer) As Double
        Return Math.Sqrt((frmNetwork.igNodeX(iNode1) - frmNetwork.igNodeX(iNode2)) ^ 2 + (frmNetwork.igNodeY(iNode1) - frmNetwork.igNodeY(iNode2)) ^ 2)
    End Function

    ''' <summary>
    ''' Each answer is sorted by prefix: "file:" (five characters) goes to FileNames, "reply:" (six
    ''' characters) to Replies, anything else to Texts. So "file:C:\x.net" becomes C:\x.net,
    ''' "reply:No" becomes No and "12" stays as typed. Answers of one kind must be listed in the
    ''' order the menu asks for them.
    ''' </summary>
    Private Function s_Click(ByVal mnuItem As MenuItem, ParamArray sAnswers() As String) As String
        Using dlg As New DialogAnswers
            For Each sAnswer As String In sAnswers
                If sAnswer.StartsWith("file:") Then dlg.FileNames.Enqueue(sAnswer.Substring(5)) Else If sAnswer.StartsWith("reply:") Then dlg.Replies.Enqueue(sAnswer.Substring(6)) Else dlg.Texts.Enqueue(sAnswer)
            Next
            mnuItem.PerformClick()
            ' Every message shown during the click is joined with line feeds, so tests can search
            ' it with Contains or Matches.
            Return String.Join(vbLf, dlg.Messages)
        End Using
    End Function

    <Fact>
    Public Sub TheClassicInterfaceOpensTheNetworkWindow()
        Dim frmSearch As New Search
        frmOpened.Add(frmSearch)
        ' The Search form is never shown; the diagram menu is expected to open a Network form,
        ' which is then the last one in Application.OpenForms.
        frmSearch.mnuNetworkDiagram.PerformClick()
        Dim frmNetwork As Network = Application.OpenForms.OfType(Of Network)().Last()
        ' The window opened by the menu is added here too, so Dispose closes it.
        frmOpened.Add(frmNetwork)
        Assert.True(frmNetwork.Visible)
        Assert.True(frmNetwork.igNodeCount > 0)
    End Sub

    <Fact>
    Public Sub ALoadedNetworkIsLaidOutAndSavedAsPajek()
        Dim frmNetwork As Network = frm_LoadNetwork(s_WriteTriangles("triangles.net"))
        Assert.Equal(6, frmNetwork.igNodeCount)
        Assert.Equal(7, frmNetwork.igArrowCount)
        ' Both triangles are closed loops joined by one arc, so a force layout should put node 1
        ' nearer to node 2 than to node 5.
        frmNetwork.mnuFruchtermanReingoldLayout.PerformClick()
        Assert.True(f_Distance(frmNetwork, 1, 2) < f_Distance(frmNetwork, 1, 5))

        ' The save dialog gets a full path, and the file is reloaded into a second window to
        ' compare names, arc count and X coordinates.
        Dim sSaved As String = Path.Combine(sFolder, "saved.net")
        s_Click(frmNetwork.mnuSaveAsPajek, "file:" & sSaved)
        Dim frmReloaded As Network = frm_LoadNetwork(sSaved)
        Assert.Equal("d.org", frmReloaded.sgNodeName(4))
        Assert.Equal(7, frmReloaded.igArrowCount)
        ' Equal X values for nodes 1 to 6 show that saving keeps the laid-out positions.
        Assert.Equal(Enumerable.Range(1, 6).Select(Function(i) frmNetwork.igNodeX(i)), Enumerable.Range(1, 6).Select(Function(i) frmReloaded.igNodeX(i)))
    End Sub

    <Theory>
    <InlineData("", " ")>
    <InlineData("", vbTab)>
    <InlineData(" ", " ")>
    Public Sub AMatrixRowsFirstColumnIsNodeOne(ByVal sRowStart As String, ByVal sSeparator As String)
        ' The three InlineData cases cover a space separator, a tab separator, and rows that begin
        ' with a space.
        Dim sPajek As String = Path.Combine(sFolder, "matrix.net")
        ' Each "|" in the rows is replaced by the separator. Row 1 "0 0 1" has its 1 in column 3,
        ' and row 2 "1 0 0" has its 1 in column 1, giving arrows 1→3 and 2→1. A leading space must
        ' not shift these columns.
        File.WriteAllText(sPajek, "*Vertices 3" & vbCrLf & "1 ""a""" & vbCrLf & "2 ""b""" & vbCrLf & "3 ""c""" & vbCrLf & "*Matrix" & vbCrLf &
                          String.Join(vbCrLf, {"0|0|1", "1|0|0", "0|0|0"}.Select(Function(s) sRowStart & s.Replace("|", sSeparator))) & vbCrLf)
        Dim frmNetwork As Network = frm_LoadNetwork(sPajek)
        Assert.Equal(2, frmNetwork.igArrowCount)
        Assert.Equal({1, 3, 2, 1}, {frmNetwork.igArrowSource(1), frmNetwork.igArrowTarget(1), frmNetwork.igArrowSource(2), frmNetwork.igArrowTarget(2)})
    End Sub

    <Fact>
    Public Sub AMatrixWithMoreArrowsThanTheLimitKeepsTheArrowsStored()
        Dim sPajek As String = Path.Combine(sFolder, "big.net")
        ' One row of 448 ones; 448 such rows hold 448 × 448 = 200,704 ones, above the 200,000
        ' arrows the test expects to be kept.
        Dim sRow As String = String.Join(vbTab, Enumerable.Repeat("1", 448))
        File.WriteAllText(sPajek, "*Vertices 448" & vbCrLf & String.Join(vbCrLf, Enumerable.Range(1, 448).Select(Function(i) i & " ""n" & i & """")) & vbCrLf &
                          "*Matrix" & vbCrLf & String.Join(vbCrLf, Enumerable.Repeat(sRow, 448)) & vbCrLf)
        ' The small file is loaded first so the large one arrives through the menu of a window
        ' that already holds a network.
        Dim frmNetwork As Network = frm_LoadNetwork(s_WriteTriangles("triangles.net"))
        ' The "No" answers the single yes/no question the large load is expected to raise.
        s_Click(frmNetwork.mnuLoadPajekOrWebNetwork, "file:" & sPajek, "reply:No")
        Assert.Equal(200000, frmNetwork.igArrowCount)
    End Sub

    <Fact>
    Public Sub NewmanCommunitiesAreTheTwoTrianglesAndTheirModularityIsShown()
        Dim frmNetwork As Network = frm_LoadNetwork(s_WriteTriangles("triangles.net"))
        frmNetwork.mnuNewman2.PerformClick()
        ' Newman's split should give each triangle one fill colour: 1 with 3, 4 with 6, and 1
        ' unlike 4.
        Assert.Equal(frmNetwork.cgNodeFill(1), frmNetwork.cgNodeFill(3))
        Assert.Equal(frmNetwork.cgNodeFill(4), frmNetwork.cgNodeFill(6))
        Assert.NotEqual(frmNetwork.cgNodeFill(1), frmNetwork.cgNodeFill(4))
        ' Taking the seven arcs as undirected links gives each triangle 3 of 7 links and degree 7
        ' of 14, and 2 × (3/7 − (1/2)²) ≈ 0.357 agrees with the expected text.
        Assert.Contains("modularity is 0.357", s_Click(frmNetwork.mnuCalculateNetworkModularity))
    End Sub

    <Fact>
    Public Sub TheNodesReachableFromASelectedNodeAreSelected()
        Dim frmNetwork As Network = frm_LoadNetwork(s_WriteTriangles("triangles.net"))
        ' Following arcs forward from d.org gives 4→5→6→4. The only arc between the triangles,
        ' 3→4, points into it, so nodes 1 to 3 should stay unselected.
        frmNetwork.bgNodeSelected(4) = True
        s_Click(frmNetwork.mnuSelectAllReachableNodes)
        Assert.Equal({4, 5, 6}, Enumerable.Range(1, 6).Where(Function(i) frmNetwork.bgNodeSelected(i)))
    End Sub

    <Fact>
    Public Sub TheNetworkIsExportedAsATextMatrix()
        Dim frmNetwork As Network = frm_LoadNetwork(s_WriteTriangles("triangles.net"))
        Dim sMatrix As String = Path.Combine(sFolder, "matrix.txt")
        s_Click(frmNetwork.mnuExportNetworkToTextMatrix, "file:" & sMatrix)
        Dim sLines() As String = File.ReadAllLines(sMatrix)
        Assert.Equal(vbTab & "a.com" & vbTab & "b.com" & vbTab & "c.com" & vbTab & "d.org" & vbTab & "e.org" & vbTab & "f.org", sLines(0))
        Assert.Equal("c.com" & vbTab & "1.000" & vbTab & "0.000" & vbTab & "0.000" & vbTab & "1.000" & vbTab & "0.000" & vbTab & "0.000", sLines(3))
    End Sub

    <Fact>
    Public Sub TheClassicInterfaceComparesTwoNetworks()
        Dim sPajek1 As String = s_WriteTriangles("one.net")
        ' The second file differs only by the arc 1→4. d.org then has two incoming arcs in the
        ' first file (3 and 6) and three in the second, matching the expected "2" and "3".
        Dim sPajek2 As String = s_WriteTriangles("two.net", "1 4 1" & vbCrLf)
        Dim sOutput As String = Path.Combine(sFolder, "compare.txt")
        Dim frmSearch As New Search
        frmOpened.Add(frmSearch)
        frmSearch.ofdOpenFileDialog.InitialDirectory = sFolder
        s_Click(frmSearch.mnuCompareTwoNetworks, "file:" & sPajek1, "file:" & sPajek2, "file:" & sOutput)
        Dim sText As String = File.ReadAllText(sOutput)
        Assert.Contains("d.org" & vbTab & "2" & vbTab & "3", sText)
        ' 22 matches the 30 ordered pairs of distinct nodes less the 8 arcs of the second file,
        ' the cells that are zero in both.
        Assert.Contains("22 identical zeros values", sText)
    End Sub

    <Fact>
    Public Sub TheTestNetworksAreMade()
        Dim frmNetwork As Network = frm_LoadNetwork(s_WriteTriangles("triangles.net"))
        ' "12" and "20" are the node and arrow counts the random-graph menu asks for, in that
        ' order.
        s_Click(frmNetwork.mnuLoadRandomGraph, "12", "20")
        Assert.Equal(12, frmNetwork.igNodeCount)
        Assert.Equal(20, frmNetwork.igArrowCount)
        ' The star graph is expected to replace the random graph with one hub and five spokes: 6
        ' nodes and 5 arrows.
        frmNetwork.mnuStarGraph.PerformClick()
        Assert.Equal(6, frmNetwork.igNodeCount)
        Assert.Equal(5, frmNetwork.igArrowCount)
    End Sub

    <Fact>
    Public Sub TheCircularLayoutPutsTheNodesOnACircle()
        Dim frmNetwork As Network = frm_LoadNetwork(s_WriteTriangles("triangles.net"))
        frmNetwork.mnuCircular.PerformClick()
        ' For six points evenly spaced on a circle, their mean position is the centre, so the
        ' distances computed below are radii.
        Dim fX As Double = Enumerable.Range(1, 6).Average(Function(i) frmNetwork.igNodeX(i)), fY As Double = Enumerable.Range(1, 6).Average(Function(i) frmNetwork.igNodeY(i))
        Dim fRadius() As Double = Enumerable.Range(1, 6).Select(Function(i) Math.Sqrt((frmNetwork.igNodeX(i) - fX) ^ 2 + (frmNetwork.igNodeY(i) - fY) ^ 2)).ToArray()
        ' All radii must agree within 3 units, and the smallest must exceed 20, so the nodes do
        ' not collapse into one point.
        Assert.True(fRadius.Max() - fRadius.Min() < 3 AndAlso fRadius.Min() > 20)
    End Sub

    <Fact>
    Public Sub TheKamadaKawaiLayoutPutsLinkedNodesCloserThanUnlinkedOnes()
        Dim frmNetwork As Network = frm_LoadNetwork(s_WriteTriangles("triangles.net"))
        ' The circular layout gives Kamada-Kawai a set starting position, independent of the
        ' positions left by loading.
        frmNetwork.mnuCircular.PerformClick()
        s_Click(frmNetwork.mnuKamadaKawai)
        Assert.True(f_Distance(frmNetwork, 1, 2) < f_Distance(frmNetwork, 1, 5))
    End Sub

    <Fact>
    Public Sub TheKamadaKawaiLayoutRunsWithTwoNodesInOnePlace()
        Dim frmNetwork As Network = frm_LoadNetwork(s_WriteTriangles("triangles.net"))
        frmNetwork.mnuCircular.PerformClick()
        ' Node 2 is moved onto node 1 so the layout starts with two nodes at zero distance; it
        ' must still finish and pull the triangle together.
        frmNetwork.igNodeX(2) = frmNetwork.igNodeX(1)
        frmNetwork.igNodeY(2) = frmNetwork.igNodeY(1)
        s_Click(frmNetwork.mnuKamadaKawai)
        Assert.True(f_Distance(frmNetwork, 1, 2) < f_Distance(frmNetwork, 1, 5))
    End Sub

    <Fact>
    Public Sub ChildNodesAreArrangedAroundTheirParent()
        Dim frmNetwork As Network = frm_LoadNetwork(s_WriteTriangles("triangles.net"))
        frmNetwork.mnuStarGraph.PerformClick()
        frmNetwork.mnuArrangeChildNodesEquallyAroundParentNodes.PerformClick()
        ' The five children's angles around hub node 1 are sorted, so consecutive differences are
        ' the gaps between neighbours.
        Dim fAngles() As Double = Enumerable.Range(2, 5).Select(Function(i) Math.Atan2(frmNetwork.igNodeY(i) - frmNetwork.igNodeY(1), frmNetwork.igNodeX(i) - frmNetwork.igNodeX(1))).OrderBy(Function(a) a).ToArray()
        ' Only the four inner gaps are checked, each within 0.05 of 2π/5 ≈ 1.2566; the fifth gap
        ' wraps past ±π.
        Assert.All(Enumerable.Range(1, 4), Sub(i) Assert.InRange(fAngles(i) - fAngles(i - 1), 2 * Math.PI / 5 - 0.05, 2 * Math.PI / 5 + 0.05))
    End Sub

    <Fact>
    Public Sub SelectedNodesAreHiddenMergedAndDeleted()
        Dim frmNetwork As Network = frm_LoadNetwork(s_WriteTriangles("triangles.net"))
        frmNetwork.bgNodeSelected(1) = True
        frmNetwork.bgNodeSelected(2) = True
        ' Only selected nodes 1 and 2 should lose their names; c.com stays named.
        frmNetwork.mnuHideSelectedNodeNames.PerformClick()
        Assert.False(frmNetwork.bgShowNodeName(1))
        Assert.True(frmNetwork.bgShowNodeName(3))
        ' "Yes" confirms the merge, which joins the two selected nodes into one, leaving 5.
        s_Click(frmNetwork.mnuMergeSelectedNodes, "reply:Yes")
        Assert.Equal(5, frmNetwork.igNodeCount)
        ' f.org is found by name because merging moves the remaining nodes to other slots.
        frmNetwork.bgNodeSelected(Array.IndexOf(frmNetwork.sgNodeName, "f.org")) = True
        s_Click(frmNetwork.mnuDeleteSelectedNodes, "reply:Yes")
        Assert.Equal(4, frmNetwork.igNodeCount)
        ' Take(5) covers slot 0 and slots 1 to 4, where the four remaining nodes are expected.
        Assert.DoesNotContain("f.org", frmNetwork.sgNodeName.Take(5))
    End Sub

    <Fact>
    Public Sub DeletingTheUnselectedNodesKeepsTheKey()
        Dim frmNetwork As Network = frm_LoadNetwork(s_WriteTriangles("triangles.net"))
        ' The Newman split gives two communities, so the key added next has two entries, named "1"
        ' and "2".
        frmNetwork.mnuNewman2.PerformClick()
        frmNetwork.mnuAddKey.PerformClick()
        For i As Integer = 4 To 6
            frmNetwork.bgNodeSelected(i) = True
        Next
        s_Click(frmNetwork.mnuDeleteUnselectedNodes, "reply:Yes")
        Assert.Equal(3, frmNetwork.igNodeCount)
        ' After keeping nodes 4 to 6, the kept nodes are expected in slots 1 to 3 with the key
        ' entries right after them. Those entries are not counted in igNodeCount.
        Assert.Equal({"d.org", "e.org", "f.org", "1", "2"}, frmNetwork.sgNodeName.Skip(1).Take(5))
    End Sub

    <Fact>
    Public Sub NodesAreColouredByTopLevelDomainAndByWebSite()
        Dim frmNetwork As Network = frm_LoadNetwork(s_WriteTriangles("triangles.net"))
        ' The two replies answer the questions the TLD menu is expected to ask, in order.
        s_Click(frmNetwork.mnuColourURLsByTLD, "reply:Yes", "reply:No")
        ' a.com and c.com share .com, so they should share a fill colour, while d.org (.org) gets
        ' a different one.
        Assert.Equal(frmNetwork.cgNodeFill(1), frmNetwork.cgNodeFill(3))
        Assert.NotEqual(frmNetwork.cgNodeFill(3), frmNetwork.cgNodeFill(4))
        frmNetwork.mnuColourNodesBySiteName.PerformClick()
        ' Colouring by site should give each of the six distinct names its own colour.
        Assert.Equal(6, Enumerable.Range(1, 6).Select(Function(i) frmNetwork.cgNodeFill(i)).Distinct().Count())
    End Sub

    <Fact>
    Public Sub GenericSitesNamedAfterACountryGetItsTopLevelDomain()
        Dim sPajek As String = Path.Combine(sFolder, "countries.net")
        File.WriteAllText(sPajek, "*Vertices 3" & vbCrLf & "1 ""germany.com""" & vbCrLf & "2 ""romania.com""" & vbCrLf & "3 ""china.com""" & vbCrLf & "*Arcs" & vbCrLf & "1 2 1" & vbCrLf)
        Dim frmNetwork As Network = frm_LoadNetwork(sPajek)
        Assert.Equal("3 TLD replacements made.", s_Click(frmNetwork.mnuEstimateTLDsOfGenericNames))
        Assert.Equal({"www.de/./germany.com" & vbTab & "germany.com", "www.ro/./romania.com" & vbTab & "romania.com", "www.cn/./china.com" & vbTab & "china.com"}, frmNetwork.sgNodeName.Skip(1).Take(3))
    End Sub

    <Fact>
    Public Sub NodesAreSizedByTheirInlinks()
        Dim frmNetwork As Network = frm_LoadNetwork(s_WriteTriangles("triangles.net"))
        ' With the answer "0", each node's size is expected to equal its inlink count: d.org has
        ' two (from c.com and f.org), e.org one.
        s_Click(frmNetwork.mnuSizeNodesProportionalToInlinks, "0")
        Assert.Equal(2.0F, frmNetwork.fgNodeSize(4))
        Assert.Equal(1.0F, frmNetwork.fgNodeSize(5))
    End Sub

    <Fact>
    Public Sub CancellingTheMaximumNodeSizeKeepsTheNodeSizes()
        Dim frmNetwork As Network = frm_LoadNetwork(s_WriteTriangles("triangles.net"))
        s_Click(frmNetwork.mnuSetMaximumNodeWidth, "50")
        Dim iSize As Integer = frmNetwork.hsbNodeSize.Value
        ' The empty answer cancels the second prompt, so both the maximum of 50 and the slider
        ' value must stay as they were.
        s_Click(frmNetwork.mnuSetMaximumNodeWidth, "")
        Assert.Equal({50, iSize}, {frmNetwork.hsbNodeSize.Maximum, frmNetwork.hsbNodeSize.Value})
    End Sub

    <Fact>
    Public Sub TheColourKeyIsSavedWithTheNetwork()
        Dim frmNetwork As Network = frm_LoadNetwork(s_WriteTriangles("triangles.net"))
        frmNetwork.mnuNewman2.PerformClick()
        frmNetwork.mnuAddKey.PerformClick()
        Dim sSaved As String = Path.Combine(sFolder, "key.net")
        ' The file name goes to the save dialog, and "Yes" answers the question expected about
        ' saving the key.
        s_Click(frmNetwork.mnuSaveAsPajek, "file:" & sSaved, "reply:Yes")
        Dim sLines() As String = File.ReadAllLines(sSaved)
        ' The six nodes plus the two key entries make eight vertices. sLines(8) is the last vertex
        ' line, holding the second key entry.
        Assert.Equal("*Vertices 8", sLines(0))
        Assert.Contains("""[KEY]2"" ", sLines(8))
    End Sub

    <Fact>
    Public Sub CentralitiesAreSavedForTheLoadedNetworkAFileAndAFolder()
        Dim sPajek As String = Path.Combine(sFolder, "diamond.net")
        ' A diamond: a reaches d through b or through c, then d leads to e.
        File.WriteAllText(sPajek, "*Vertices 5" & vbCrLf & "1 ""a""" & vbCrLf & "2 ""b""" & vbCrLf & "3 ""c""" & vbCrLf & "4 ""d""" & vbCrLf & "5 ""e""" & vbCrLf & "*Arcs" & vbCrLf & "1 2 1" & vbCrLf & "1 3 1" & vbCrLf & "2 4 1" & vbCrLf & "3 4 1" & vbCrLf & "4 5 1" & vbCrLf)
        Dim frmNetwork As Network = frm_LoadNetwork(sPajek)
        Dim sTable As String = Path.Combine(sFolder, "loaded_table.txt")
        ' The table for the loaded network is the reference that the single-file and folder routes
        ' must reproduce line for line.
        s_Click(frmNetwork.mnuCalculateCentralitiesForLoadedNetwork, "file:" & sTable)
        Dim sLoaded() As String = File.ReadAllLines(sTable)
        s_Click(frmNetwork.mnuCalculateCentralitiesForNetworkFromFile, "file:" & sPajek, "file:" & Path.Combine(sFolder, "file_cent.txt"))
        Assert.Equal(sLoaded, File.ReadAllLines(Path.Combine(sFolder, "file_cent.txt")))
        ' Shortest-path betweenness gives these values. b lies on one of two paths for a→d and for
        ' a→e (0.5 + 0.5 = 1), and so does c. d lies on every path from a, b and c to e, giving 3.
        Assert.Contains(sLoaded, Function(sLine) sLine.StartsWith("b" & vbTab) AndAlso sLine.EndsWith(vbTab & "1.000"))
        Assert.Contains(sLoaded, Function(sLine) sLine.StartsWith("c" & vbTab) AndAlso sLine.EndsWith(vbTab & "1.000"))
        Assert.Contains(sLoaded, Function(sLine) sLine.StartsWith("d" & vbTab) AndAlso sLine.EndsWith(vbTab & "3.000"))
        ' The folder dialog starts in the test folder, and the folder path is also queued as the
        ' dialog's answer.
        frmNetwork.fbdFolders.SelectedPath = sFolder
        s_Click(frmNetwork.mnuCalculateCentralitiesForNetworksInFolder, "file:" & sFolder)
        ' The folder run is expected to name each output after its input, so diamond.net gives
        ' diamond_cent.txt.
        Assert.Equal(sLoaded, File.ReadAllLines(Path.Combine(sFolder, "diamond_cent.txt")))
    End Sub

    <Fact>
    Public Sub NodesNamedByURLOnlyGetTheirNamesFromWebPageTitles()
        ' The page goes in a folder named after its host under PELNEREL_WEB_ROOT, as index.html;
        ' the test expects the title to be read from there.
        Dim sWeb As String = Path.Combine(Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT"), "www.nettitles.org")
        Directory.CreateDirectory(sWeb)
        File.WriteAllText(Path.Combine(sWeb, "index.html"), "<html><head><title>Beta Org</title></head><body></body></html>")
        Dim sPajek As String = Path.Combine(sFolder, "titles.net")
        File.WriteAllText(sPajek, "*Vertices 1" & vbCrLf & "1 ""http://www.nettitles.org/""" & vbCrLf & "*Arcs" & vbCrLf)
        Dim frmNetwork As Network = frm_LoadNetwork(sPajek)
        ' frm_LoadNetwork turned title fetching off, so it is switched on here and the same file
        ' is loaded again with "Yes".
        frmNetwork.mnuAutoGetNodeNames.Checked = True
        s_Click(frmNetwork.mnuLoadPajekOrWebNetwork, "file:" & sPajek, "reply:Yes")
        Assert.Equal("http://www.nettitles.org/" & vbTab & "Beta Org", frmNetwork.sgNodeName(1))
    End Sub

    <Fact>
    Public Sub CrawlingASelectedNodeAddsItsLinkedPagesBeforeTheTitle()
        Dim sWeb As String = Path.Combine(Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT"), "www.netcrawl.org")
        Directory.CreateDirectory(sWeb)
        File.WriteAllText(Path.Combine(sWeb, "index.html"), "<html><body><a href=""http://www.netcrawled.net/page.html"">p</a></body></html>")
        Dim sPajek As String = Path.Combine(sFolder, "crawl.net")
        File.WriteAllText(sPajek, "*Vertices 2" & vbCrLf & "1 ""http://www.netcrawl.org/""" & vbCrLf & "2 ""b.com""" & vbCrLf & "*Arcs" & vbCrLf & "2 1 1" & vbCrLf)
        Dim frmNetwork As Network = frm_LoadNetwork(sPajek)
        ' The title is added before crawling and starts out after the two nodes.
        s_Click(frmNetwork.mnuAddTitle, "Crawl title")
        frmNetwork.bgNodeSelected(1) = True
        frmNetwork.mnuDownloadSelectedNode.PerformClick()
        ' The crawl adds the one linked page as node 3, and the test expects the title to move
        ' after it, to slot 4.
        Assert.Equal(3, frmNetwork.igNodeCount)
        Assert.Contains("netcrawled.net", frmNetwork.sgNodeName(3))
        Assert.Equal("Crawl title", frmNetwork.sgNodeName(4))
    End Sub

    <Fact>
    Public Sub ACrawledLinkToAnExistingNodeHasItsLinksDrawnFromThatNode()
        Dim sWebRoot As String = Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT")
        Directory.CreateDirectory(Path.Combine(sWebRoot, "www.netdeep.org"))
        File.WriteAllText(Path.Combine(sWebRoot, "www.netdeep.org", "index.html"), "<html><body><a href=""http://www.netknown.org/index.html"">k</a></body></html>")
        Directory.CreateDirectory(Path.Combine(sWebRoot, "www.netknown.org"))
        File.WriteAllText(Path.Combine(sWebRoot, "www.netknown.org", "index.html"), "<html><body><a href=""http://www.netchild.org/"">c</a></body></html>")
        Dim sPajek As String = Path.Combine(sFolder, "deep.net")
        ' Node 1 names the host netknown without a scheme. The deep page links to netknown's
        ' index.html, which should match node 1 rather than add a node.
        File.WriteAllText(sPajek, "*Vertices 2" & vbCrLf & "1 ""www.netknown.org""" & vbCrLf & "2 ""http://www.netdeep.org/""" & vbCrLf & "*Arcs" & vbCrLf)
        Dim frmNetwork As Network = frm_LoadNetwork(sPajek)
        frmNetwork.bgNodeSelected(1) = False
        frmNetwork.bgNodeSelected(2) = True
        ' "2" is the crawl depth, and the two empty texts answer the later prompts.
        s_Click(frmNetwork.mnuDownloadSelectedNodes, "2", "", "")
        Assert.Equal("www.netchild.org", frmNetwork.sgNodeName(3))
        ' The link from the deep page should become arrow 2→1 onto the existing node. At depth
        ' two, node 1's own link to netchild then becomes arrow 1→3.
        Assert.Equal({2, 1, 1, 3}, {frmNetwork.igArrowSource(1), frmNetwork.igArrowTarget(1), frmNetwork.igArrowSource(2), frmNetwork.igArrowTarget(2)})
        ' A cancelled depth crawls nothing.
        s_Click(frmNetwork.mnuDownloadSelectedNodes, "", "", "")
        ' An empty depth answer cancels, so the count stays at the three nodes from the first
        ' crawl.
        Assert.Equal(3, frmNetwork.igNodeCount)
    End Sub

    <Fact>
    Public Sub CrawlingAPageWithAThousandLinksAddsThemAll()
        Dim sWeb As String = Path.Combine(Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT"), "www.netmany.org")
        Directory.CreateDirectory(sWeb)
        ' One page with 1000 links to distinct hosts netmany1.net to netmany1000.net.
        File.WriteAllText(Path.Combine(sWeb, "index.html"), "<html><body>" & String.Concat(Enumerable.Range(1, 1000).Select(Function(i) "<a href=""http://www.netmany" & i & ".net/"">p</a>")) & "</body></html>")
        Dim sPajek As String = Path.Combine(sFolder, "many.net")
        File.WriteAllText(sPajek, "*Vertices 1" & vbCrLf & "1 ""http://www.netmany.org/""" & vbCrLf & "*Arcs" & vbCrLf)
        Dim frmNetwork As Network = frm_LoadNetwork(sPajek)
        frmNetwork.bgNodeSelected(1) = True
        frmNetwork.mnuDownloadSelectedNode.PerformClick()
        ' The starting node plus all 1000 linked pages gives 1001 nodes.
        Assert.Equal(1001, frmNetwork.igNodeCount)
    End Sub

    <Fact>
    Public Sub TheStressOfTheLayoutIsShown()
        Dim frmNetwork As Network = frm_LoadNetwork(s_WriteTriangles("triangles.net"))
        ' Only a number in the shown message is checked; its value depends on the layout left by
        ' loading.
        Assert.Matches("[0-9]", s_Click(frmNetwork.mnuCalculateNetworkStress))
    End Sub

    <Fact>
    Public Sub TheSymmetricCommunityOfASeedNodeFollowsArrowsBothWays()
        Dim frmNetwork As Network = frm_LoadNetwork(s_WriteTriangles("triangles.net"))
        frmNetwork.bgNodeSelected(4) = True
        ' Starting from d.org with "100", following arcs both ways crosses 3→4 backwards into the
        ' other triangle, so all six nodes are expected.
        s_Click(frmNetwork.mnuSelectCommunityOfSelectedNodeSymmetric, "100")
        Assert.Equal(6, Enumerable.Range(1, 6).Count(Function(i) frmNetwork.bgNodeSelected(i)))
    End Sub

    <Fact>
    Public Sub TheClassicInterfaceMergesPajekNetworks()
        Dim sPajek1 As String = s_WriteTriangles("one.net")
        Dim sPajek2 As String = Path.Combine(sFolder, "two.net")
        ' The second file shares a.com with the first and adds z.net, linked by an arc of width 3.
        File.WriteAllText(sPajek2, "*Vertices 2" & vbCrLf & "1 ""a.com""" & vbCrLf & "2 ""z.net""" & vbCrLf & "*Arcs" & vbCrLf & "1 2 3" & vbCrLf)
        Dim sMerged As String = Path.Combine(sFolder, "merged.net")
        Dim frmSearch As New Search
        frmOpened.Add(frmSearch)
        frmSearch.ofdOpenFileDialog.InitialDirectory = sFolder
        ' Both names are quoted in one file answer and resolved from the dialog's initial folder.
        ' "5" and "Yes" answer the merge prompts, and the last file is the output.
        s_Click(frmSearch.mnuMergePajekNetworks, "file:""one.net"" ""two.net""", "5", "reply:Yes", "file:" & sMerged)
        Dim sLines() As String = File.ReadAllLines(sMerged)
        ' Seven vertices: the six from the first file plus z.net, with a.com merged into node 1.
        Assert.Equal("*Vertices 7", sLines(0))
        Assert.Contains(" 1 7 3", sLines)
        ' a.com's vertex line is expected to carry "x_fact 2.0", matching that it occurs in both
        ' files.
        Assert.Contains(sLines, Function(sLine) sLine.Contains("""a.com""") AndAlso sLine.Contains("x_fact 2.0"))
    End Sub

    ''' <summary>
    ''' Forms are disposed before the folder is deleted, and the delete is recursive, so every file
    ''' a test wrote goes with it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each frmForm As Form In frmOpened
            frmForm.Dispose()
        Next
        Directory.Delete(sFolder, True)
    End Sub

End Class
