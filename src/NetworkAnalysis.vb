Imports System.IO

Module NetworkAnalysis

    ''' <summary>
    ''' Writes four node tables (inlinking nodes, inlinks, outlinked nodes, outlinks), then both
    ''' networks as full matrices over a shared node list, then cell agreement counts. The output
    ''' file is overwritten, not appended to.
    ''' </summary>
    Public Sub CompareTwoSmallNetworks(ByRef sPajek1 As String, ByRef sPajek2 As String, ByRef sOutputFile As String)
        Dim sLoadText As String
        Dim graphMatrix1 As New GraphStructureAnalysisEnvironment
        Dim graphMatrix2 As New GraphStructureAnalysisEnvironment
        graphMatrix1.LoadMatrixFromFile(sPajek1, Nothing, sLoadText)
        graphMatrix2.LoadMatrixFromFile(sPajek2, Nothing, sLoadText)
        ' The inlink and outlink counts must be computed before ListMatchingValues reads the stat
        ' arrays.
        graphMatrix1.CalculateInlinkAndOutlinkCountsForMatrix()
        graphMatrix2.CalculateInlinkAndOutlinkCountsForMatrix()
        Dim swOutput As New StreamWriter(sOutputFile)
        Try
        ListMatchingValues(
                graphMatrix1.sgNodeLabels,
                graphMatrix1.igInlinkingNodes,
                graphMatrix1.igNodeCount,
                graphMatrix1.sgNetworkName,
                graphMatrix2.sgNodeLabels,
                graphMatrix2.igInlinkingNodes,
                graphMatrix2.igNodeCount,
                graphMatrix2.sgNetworkName,
                "Inlinking Nodes",
                swOutput
                )
        ListMatchingValues(
                graphMatrix1.sgNodeLabels,
                graphMatrix1.igInlinkCount,
                graphMatrix1.igNodeCount,
                graphMatrix1.sgNetworkName,
                graphMatrix2.sgNodeLabels,
                graphMatrix2.igInlinkCount,
                graphMatrix2.igNodeCount,
                graphMatrix2.sgNetworkName,
                "Inlinks",
                swOutput
                )
        ListMatchingValues(
                graphMatrix1.sgNodeLabels,
                graphMatrix1.igOutlinkedNodes,
                graphMatrix1.igNodeCount,
                graphMatrix1.sgNetworkName,
                graphMatrix2.sgNodeLabels,
                graphMatrix2.igOutlinkedNodes,
                graphMatrix2.igNodeCount,
                graphMatrix2.sgNetworkName,
                "Outlinked Nodes",
                swOutput
                )
        ListMatchingValues(
                graphMatrix1.sgNodeLabels,
                graphMatrix1.igOutlinkCount,
                graphMatrix1.igNodeCount,
                graphMatrix1.sgNetworkName,
                graphMatrix2.sgNodeLabels,
                graphMatrix2.igOutlinkCount,
                graphMatrix2.igNodeCount,
                graphMatrix2.sgNetworkName,
                "Outlinks",
                swOutput
                )


        CompareMatrices(
                graphMatrix1.igLinkMatrix,
                graphMatrix1.sgNodeLabels,
                graphMatrix1.igNodeCount,
                graphMatrix1.sgNetworkName,
                graphMatrix2.igLinkMatrix,
                graphMatrix2.sgNodeLabels,
                graphMatrix2.igNodeCount,
                graphMatrix2.sgNetworkName,
                swOutput
                )
        Finally
            swOutput.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Nodes are matched by exact label equality. Arrays are used from index 1, so index 0 is
    ''' ignored. A node found in only one network is written with 0 for the other network.
    ''' </summary>
    Private Sub ListMatchingValues(ByRef sNodeLabels1() As String, ByRef iNodeStat1() As Integer, ByRef iNodeCount1 As Integer, ByRef sNetworkName1 As String, ByRef sNodeLabels2() As String, ByRef iNodeStat2() As Integer, ByRef iNodeCount2 As Integer, ByRef sNetworkName2 As String, ByRef sStatName As String, ByRef swOutput As StreamWriter)
        Dim i, j As Integer
        Dim bMatchFound As Boolean
        Dim bMatchUsed(iNodeCount2 + 1) As Boolean

        swOutput.WriteLine("Name" & vbTab & sNetworkName1 & " " & sStatName & vbTab & sNetworkName2 & " " & sStatName)
        For i = 1 To iNodeCount1
            bMatchFound = False
            ' Only the first equal label in network 2 is used. A later duplicate in network 2 is
            ' never flagged as used, so it appears again in the unmatched list below.
            For j = 1 To iNodeCount2
                If sNodeLabels1(i) = sNodeLabels2(j) Then
                    ' write out the 2 values
                    swOutput.WriteLine(sNodeLabels1(i).Replace(vbTab, " - ") & vbTab & iNodeStat1(i) & vbTab & iNodeStat2(j))
                    bMatchUsed(j) = True
                    bMatchFound = True
                    Exit For
                End If
            Next j
            If Not bMatchFound Then
                swOutput.WriteLine(sNodeLabels1(i).Replace(vbTab, " - ") & vbTab & iNodeStat1(i) & vbTab & "0")
            End If
        Next i
        ' Network 2 nodes with no label match in network 1 are appended after all network 1 rows.
        For j = 1 To iNodeCount2
            If Not bMatchUsed(j) Then
                swOutput.WriteLine(sNodeLabels2(j).Replace(vbTab, " - ") & vbTab & "0" & vbTab & iNodeStat2(j))
            End If
        Next j
        swOutput.WriteLine()
    End Sub

    ''' <summary>
    ''' Builds one node list covering both networks so the two matrices can be compared cell by
    ''' cell. Positions 1 to iMatrixDim2 follow network 2's order, and network-1-only nodes are
    ''' appended after them. Example: network 1 is A,B,C and network 2 is B,D, giving idim = 3 + 1 =
    ''' 4 and the order B,D,A,C.
    ''' </summary>
    Public Sub CompareMatrices(ByRef iMatrix1(,) As Integer, ByRef sMatrix1Labels() As String, ByVal iMatrixDim1 As Integer, ByRef sNetworkName1 As String, ByRef iMatrix2(,) As Integer, ByRef sMatrix2Labels() As String, ByVal iMatrixDim2 As Integer, ByRef sNetworkName2 As String, ByRef swOutput As StreamWriter)
        ' Write outputs to file
        Dim i, j As Integer
        Dim bCol2Used(iMatrixDim2 + 1) As Boolean
        Dim iCol1MatchCount As Integer
        Dim iCol1Match(iMatrixDim1 + 1) As Integer
        Dim iCol2MatchCount As Integer
        Dim iCol2Match(iMatrixDim2 + 1) As Integer
        Dim idim As Integer
        Dim jdim As Integer
        Dim iCol2OnlyCount As Integer
        Dim iCol1OnlyCount As Integer
        Dim sAllCases() As String
        Dim iMatrix1ALL(,) As Integer
        Dim iMatrix2ALL(,) As Integer

        ' Figure out which nodes in matrix 1 are also in matrix 2, and vice versa
        For i = 1 To iMatrixDim1
            ' -1 marks a network 1 node whose label is absent from network 2.
            iCol1Match(i) = -1
            For j = 1 To iMatrixDim2
                If sMatrix1Labels(i) = sMatrix2Labels(j) Then
                    bCol2Used(j) = True
                    iCol1Match(i) = j
                    Exit For
                End If
            Next j
        Next i

        For j = 1 To iMatrixDim2
            If Not bCol2Used(j) Then
                iCol2OnlyCount = iCol2OnlyCount + 1
                iCol2Match(iCol2OnlyCount) = j
            End If
        Next j

        ' Create label and row/column comparison lists
        idim = iMatrixDim1 + iCol2OnlyCount
        ' iMatrix1Row and iMatrix2Row map a combined position to the original node index, with -1
        ' where that network lacks the node. In the example, iMatrix1Row = 2,-1,1,3 and
        ' iMatrix2Row = 1,2,-1,-1.
        Dim iMatrix1Row(idim + 1) As Integer
        Dim iMatrix2Row(idim + 1) As Integer
        For j = 1 To iMatrixDim2
            iMatrix2Row(j) = j
        Next j
        For j = iMatrixDim2 + 1 To idim
            iMatrix2Row(j) = -1
        Next j
        For i = 1 To iMatrixDim1
            If iCol1Match(i) > 0 Then
                iMatrix1Row(iCol1Match(i)) = i
            Else
                iCol1OnlyCount = iCol1OnlyCount + 1
                iMatrix1Row(iMatrixDim2 + iCol1OnlyCount) = i
            End If
        Next i
        For i = 1 To idim
            ' A 0 left here means no network 1 node landed on this network-2-only position, since
            ' real node indices start at 1.
            If iMatrix1Row(i) = 0 Then
                iMatrix1Row(i) = -1
            End If
        Next i

        ReDim sAllCases(idim + 1)
        ReDim iMatrix1ALL(idim + 1, idim + 1)
        ReDim iMatrix2ALL(idim + 1, idim + 1)

        For i = 1 To idim
            If iMatrix1Row(i) > 0 Then
                sAllCases(i) = sMatrix1Labels(iMatrix1Row(i))
            Else
                ' Positions with no network 1 node all lie within 1..iMatrixDim2, so iMatrix2Row
                ' is valid for them.
                sAllCases(i) = sMatrix2Labels(iMatrix2Row(i))
            End If
        Next i
        ' Cells involving a node missing from one network stay 0 in that network's combined
        ' matrix.
        For i = 1 To idim
            For j = 1 To idim
                If iMatrix1Row(i) > 0 AndAlso iMatrix1Row(j) > 0 Then
                    iMatrix1ALL(i, j) = iMatrix1(iMatrix1Row(i), iMatrix1Row(j))
                End If
                If iMatrix2Row(i) > 0 AndAlso iMatrix2Row(j) > 0 Then
                    iMatrix2ALL(i, j) = iMatrix2(iMatrix2Row(i), iMatrix2Row(j))
                End If
            Next j
        Next i

        WriteMatrix(sAllCases, iMatrix1ALL, idim, sNetworkName1, swOutput)
        WriteMatrix(sAllCases, iMatrix2ALL, idim, sNetworkName2, swOutput)

        CompareMatrices(iMatrix1ALL, iMatrix2ALL, idim, swOutput)

    End Sub

    ''' <summary>
    ''' The diagonal (self links) is excluded, so iTotal = iDim * (iDim - 1). For example, iDim 4
    ''' gives 12 cells.
    ''' </summary>
    Public Sub CompareMatrices(ByRef iMatrix1(,) As Integer, ByRef iMatrix2(,) As Integer, ByVal iDim As Integer, ByRef swOutput As StreamWriter)
        Dim i As Integer
        Dim j As Integer
        Dim iIdenticalNZ As Integer
        Dim iIdenticalZero As Integer
        Dim iTotal As Integer
        Dim iMatchingNZ As Integer

        For i = 1 To iDim
            For j = 1 To iDim
                If i <> j Then
                    iTotal += 1
                    If iMatrix1(i, j) = iMatrix2(i, j) Then
                        If iMatrix1(i, j) = 0 Then
                            iIdenticalZero += 1
                        Else
                            iIdenticalNZ += 1
                        End If
                    End If
                    ' Counts cells where both values are positive, whether or not the two values
                    ' are equal.
                    If iMatrix1(i, j) > 0 AndAlso iMatrix2(i, j) > 0 Then
                        iMatchingNZ += 1
                    End If
                End If
            Next j
        Next i

        swOutput.WriteLine(iIdenticalNZ & " identical non-zero values")
        swOutput.WriteLine(iIdenticalZero & " identical zeros values")
        ' Everything not identical, including pairs of different non-zero values.
        swOutput.WriteLine((iTotal - iIdenticalZero - iIdenticalNZ) & " non-identical values")
        swOutput.WriteLine(iTotal & " total values")
        swOutput.WriteLine()
        swOutput.WriteLine(iMatchingNZ & " matching (not necessarily identical) non-zero values")
        swOutput.WriteLine(iIdenticalZero & " identical zero values")
        ' With non-negative weights, this is the number of cells where exactly one network has a
        ' non-zero value.
        swOutput.WriteLine((iTotal - iIdenticalZero - iMatchingNZ) & " zeros matching non-zeros")
        swOutput.WriteLine(iTotal & " total values")
        swOutput.WriteLine()
    End Sub

    Public Sub WriteMatrix(ByRef sLabel() As String, ByRef iMatrix(,) As Integer, ByVal iDim As Integer, ByRef sNetworkName As String, ByRef swOutput As StreamWriter)
        Dim i As Integer
        Dim j As Integer

        swOutput.WriteLine(sNetworkName)
        ' The header row starts each label with a tab, so labels sit above their value columns and
        ' the first column holds row labels.
        For j = 1 To iDim
            swOutput.Write(vbTab & sLabel(j).Replace(vbTab, " - "))
        Next j
        swOutput.WriteLine()
        For i = 1 To iDim
            swOutput.Write(sLabel(i).Replace(vbTab, " - "))
            For j = 1 To iDim
                swOutput.Write(vbTab & iMatrix(i, j))
            Next j
            swOutput.WriteLine()
        Next i
        swOutput.WriteLine()
    End Sub

    ''' <summary>
    ''' Merges files iFirstFile..iLastFile in order. Each step merges the result so far with the
    ''' next file through a temporary file. Size method 5 means a count of networks containing each
    ''' node.
    ''' </summary>
    Public Sub MergeSetOfPajekNetworks(ByRef sPajekFile() As String, ByVal iFirstFile As Integer, ByVal iLastFile As Integer, ByVal iNodeSizeCombinationMethod As Integer, ByVal bAddArrowWidths As Boolean, ByRef sMergedFile As String, ByRef frmSearch As Search)
        Dim sTempFile As String
        Dim iCurrentFile As Integer
        Dim iInitialMerge As Integer

        ' 13/5/2018:
        ' This is identical to MergeTwoPajekNetworks except that it accepts a range and saves a single file.
        ' If iFirstFile% and iLastFile% = iFirstFile% then simply copy the file and skip the rest.

        If iLastFile = iFirstFile Then
            ' File.Copy without overwrite throws if sMergedFile already exists.
            File.Copy(sPajekFile(iFirstFile), sMergedFile)
        Else

            sTempFile = sMergedFile & ".temp"
            iInitialMerge = iNodeSizeCombinationMethod
            ' Method 5 counts the first pair with method 3, giving each node 1 per network. Later
            ' steps use method 4, which keeps those counts and adds 1. Example: a node in three
            ' files gets 2 after the first merge, then 3.
            If iNodeSizeCombinationMethod = 5 Then
                iNodeSizeCombinationMethod = 4
                iInitialMerge = 3
            End If

            ' do first
            LookBusyAgain("merging " & sPajekFile(iFirstFile) & " and " & sPajekFile(iFirstFile + 1), frmSearch, 0, 0)
            MergeTwoPajekNetworks(sPajekFile(iFirstFile), sPajekFile(iFirstFile + 1), iInitialMerge, bAddArrowWidths, sMergedFile)

            For iCurrentFile = iFirstFile + 2 To iLastFile
                ' The merged file is moved aside so it can be read as input while sMergedFile is
                ' rewritten. File.Move throws if sTempFile already exists.
                If Right(sMergedFile, 4) = ".mat" Then
                    File.Move(Mid(sMergedFile, 1, Len(sMergedFile) - 3) & "net", sTempFile)
                Else
                    File.Move(sMergedFile, sTempFile)
                End If
                LookBusyAgain("Adding " & sPajekFile(iCurrentFile), frmSearch, 0, 0)
                MergeTwoPajekNetworks(sTempFile, sPajekFile(iCurrentFile), iNodeSizeCombinationMethod, bAddArrowWidths, sMergedFile)
                ' Keeps the form responsive between file operations on long merges.
                Application.DoEvents()
                File.Delete(sTempFile)
                Application.DoEvents()
            Next iCurrentFile
        End If

    End Sub

    ''' <summary>
    ''' Always writes the merged network in condensed *Arcs form.
    ''' </summary>
    Public Sub MergeTwoPajekNetworks(ByRef sPajekFile1 As String, ByRef sPajekFile2 As String, ByVal iNodeSizeCombinationMethod As Integer, ByVal bAddArrowWidths As Boolean, ByRef sMergedFile As String)
        Dim fMatrix1(,) As Single
        Dim sNodeLabels1() As String
        Dim fNodeSize1() As Single
        Dim sNodeInfo1() As String
        Dim iNodeCount1 As Integer
        Dim sNetworkName1 As String

        Dim fMatrix2(,) As Single
        Dim sNodeLabels2() As String
        Dim fNodeSize2() As Single
        Dim sNodeInfo2() As String
        Dim iNodeCount2 As Integer
        Dim sNetworkName2 As String

        Dim fMatrix3(,) As Single
        Dim sNodeLabels3() As String
        Dim fNodeSize3() As Single
        Dim sNodeInfo3() As String
        Dim iNodeCount3 As Integer
        Dim sNetworkName3 As String

        Call LoadPajekFileIntoMatrix(sPajekFile1, fMatrix1, sNodeLabels1, fNodeSize1, sNodeInfo1, iNodeCount1, sNetworkName1)
        Call LoadPajekFileIntoMatrix(sPajekFile2, fMatrix2, sNodeLabels2, fNodeSize2, sNodeInfo2, iNodeCount2, sNetworkName2)
        Call MergeMatrices(fMatrix1, sNodeLabels1, fNodeSize1, sNodeInfo1, iNodeCount1, sNetworkName1, fMatrix2, sNodeLabels2, fNodeSize2, sNodeInfo2, iNodeCount2, sNetworkName2, iNodeSizeCombinationMethod, bAddArrowWidths, fMatrix3, sNodeLabels3, fNodeSize3, sNodeInfo3, iNodeCount3, sNetworkName3)
        Call SaveMatrixAsPajekFile(sMergedFile, fMatrix3, sNodeLabels3, fNodeSize3, sNodeInfo3, iNodeCount3, True)

    End Sub

    Friend Sub LoadPajekFileIntoMatrix(ByRef sFileName As String, ByRef fMatrix(,) As Single, ByRef sNodeLabels() As String, ByRef fNodeSize() As Single, ByRef sNodeInfo() As String, ByRef iNodeCount As Integer, ByRef sNetworkName As String)
        ' NEW VERSION CAPABILITIES
        ' EXTRACTS NODE#, LABEL, INFO FIELD, AND SIZE (X_FACT)
        ' Reads the file in stages:
        '   (1) Read the number of nodes from the *Vertices line.
        '   (2) Establish the labels, info, and size
        '   (3) Read in values.

        ' Specifications of Pajek File Structure
        '   1.  The 1st line must contain the string "*Vertices" followed by the number of nodes.  (This is checked, case sensitive)
        '   2.  The following "Vertices" lines contain node numbers and text labels.
        '       a.  There must be one row for each node, in numerical order, without missing nodes.
        '       b.  Each line contains a node number, a space, a text label for the node.
        '       c.  Text labels with internal spaces must be in quotes, as in X "This label" ...
        '       d.  Text labels with internal quotation marks may behave unpredictably.
        '   3.  The next line must begin with "*Arcs" (or "*Edges", or "*Matrix"), ...
        '   4a. If the next line(s) begin with "*Arcs" or “*Edges” then following lines correspond to data cells (but not necessary every possible cell).  Each contains:
        '       a.  Row#, a space, and column#
        '       b.  Cell value (optionally a space followed by a cell value of 1 if not specified in the input data).
        '       c.  Text strings after the cell value are ignored.
        '   4b. If the next line begins with "*Matrix" of any other code ...
        '       a.  The lines starting with "*Matrix" or other code are ignored
        '       b.  Subsequent lines correspond to sequential matrix rows.
        '       c.  Cell values within rows are separated by Tabs (or spaces).

        ' Local Variables
        Dim xx As Integer = 0
        Dim yy As Integer = 0
        Dim iRowDataStart As Integer
        Dim iDataTabPos As Integer
        Dim iDataLabelPosStart As Integer
        Dim iDataLabelPosEnd As Integer
        Dim iNodeNumber As Integer
        Dim iFrom As Integer
        Dim iTo As Integer
        Dim sDataValue As String
        Dim sData() As String
        Dim sTempRead As String
        Dim rsMatrix As System.IO.StreamReader
        Dim Data() As String
        Dim data1 As String
        Dim iLineSlash As Integer
        Dim sValue As String
        Dim iNodeInfo As Integer
        Dim iParameters As Integer
        Dim iSize2 As Integer


        'Open the ".mat" file for reading
        rsMatrix = New System.IO.StreamReader(sFileName)
        Try

        'Read and parse the initial lines
        data1 = rsMatrix.ReadLine  'Read the first line
        ' On an empty file the output arrays stay unassigned and iNodeCount is unchanged.
        If data1 Is Nothing Then
            MsgBox("This Pajek Matrix seems to be empty, sorry!")
            rsMatrix.Close()
            Return
        End If
        If InStr(data1, "*Vertices") > 0 Then                       'There exists a "vertices" line

            ' Mid$ from position 11 skips "*Vertices " (nine characters plus a space). Val then
            ' reads the leading number.
            iNodeCount = Val(Mid$(data1, 11))                       'extract the number of nodes
            ' Node arrays are sized iNodeCount + 1 and used from index 1. A node with no vertex
            ' line keeps size 0 and no label.
            ReDim sNodeLabels(iNodeCount)                           'for 6.76 and earlier lists start at zero
            ReDim fNodeSize(iNodeCount)                             'for 6.76 and earlier lists start at zero
            ReDim sNodeInfo(iNodeCount)                             'NEW: for 9.40 and earlier lists start at zero

            While ((InStr(data1, "*Arcs") < 1) And (InStr(data1, "*Matrix") < 1) And (InStr(data1, "*Edges") < 1))
                If Len(data1) > 2 Then
                    ' The node number is the text before the first space at or after the second
                    ' character.
                    iLineSlash = InStr(2, data1, " ")
                    If iLineSlash > 0 Then
                        iDataLabelPosStart = data1.IndexOf("""")
                        If iDataLabelPosStart > 0 Then
                            iDataLabelPosEnd = data1.IndexOf("""", iDataLabelPosStart + 1)
                        End If
                        ' Node numbers above iNodeCount make the array assignments below throw.
                        iNodeNumber = Val(Left(data1, iLineSlash - 1))     'Pick out the node number such as "1 cantaloupe"
                        If iNodeNumber > 0 Then
                            If iDataLabelPosStart > 0 AndAlso iDataLabelPosEnd > 0 Then
                                ' for 6.61 or later, data values are in a quoted string
                                sNodeLabels(iNodeNumber) = data1.Substring(iDataLabelPosStart + 1, iDataLabelPosEnd - iDataLabelPosStart - 1)
                            Else
                                sNodeLabels(iNodeNumber) = Mid$(data1, iLineSlash + 2)
                            End If
                            ' The search is case sensitive, so "X_FACT" is not found and the size
                            ' defaults to 10.
                            iNodeInfo = data1.IndexOf("x_fact")
                            If iNodeInfo > 0 Then
                                ' if X_FACT present, then assume the info1 field follows the "quote", ...
                                If ((iDataLabelPosEnd > 0) AndAlso (iDataLabelPosEnd < iNodeInfo)) Then
                                    ' Info1 field bounded by 2nd quotation mark and x_fact, minus the initial " and tab.
                                    sNodeInfo(iNodeNumber) = data1.Substring(iDataLabelPosEnd + 2, iNodeInfo - iDataLabelPosEnd - 3)
                                End If
                                ' Assume the first entry after the x_fact specifier is the node size value
                                iNodeInfo = iNodeInfo + 7 ' length of "x_fact" + 1
                                ' The size is the token between "x_fact " and the next space. A
                                ' size at the very end of the line has no following space and
                                ' falls back to 10.
                                iSize2 = data1.IndexOf(" ", iNodeInfo + 1)
                                If iSize2 > 0 Then
                                    fNodeSize(iNodeNumber) = Val(data1.Substring(iNodeInfo, iSize2 - iNodeInfo))
                                Else
                                    ' error case reset to default value
                                    fNodeSize(iNodeNumber) = 10
                                End If
                            Else
                                ' if X_FACT not present, use the default value (Changed 13/12/2015)
                                fNodeSize(iNodeNumber) = 10
                            End If
                        End If
                    End If
                End If
                data1 = rsMatrix.ReadLine  'Read the  next line

                ' End stops the whole application, not just this load.
                If data1 Is Nothing Then
                    MsgBox("Can't find *Edges or *Arcs or *Matrix in Pajek file!" & vbCrLf & sFileName)
                    End
                End If
            End While

            ' A later arc for the same cell overwrites an earlier one.
            ReDim fMatrix(iNodeCount, iNodeCount)

            'Parse "ARCS/EDGES" or "MATRIX" data
            If (InStr(data1, "*Arcs") > 0) OrElse (InStr(data1, "*Edges") > 0) Then
                data1 = rsMatrix.ReadLine  'Read the  next line
                While data1 IsNot Nothing
                    Data = Split(Trim(data1), " ")
                    ' Lines with fewer than two space-separated fields are skipped; a line without a width is 1.
                    If UBound(Data) > 0 Then
                        If UBound(Data) > 1 Then
                            iFrom = Val(Data(0))
                            iTo = Val(Data(1))
                            sValue = Val(Data(2))
                        Else
                            iFrom = Val(Data(0))
                            iTo = Val(Data(1))
                            sValue = 1
                        End If
                        fMatrix(iFrom, iTo) = sValue
                    End If
                    data1 = rsMatrix.ReadLine  'Read the  next line
                End While
            Else
                ' process the file as if it were a matrix
                data1 = rsMatrix.ReadLine  'Read the  next line
                While data1 IsNot Nothing
                    ' Tab separation is used when any tab is present. Otherwise cells are split on
                    ' single spaces.
                    If InStr(data1, Chr(9)) > 0 Then
                        Data = Split(data1, Chr(9))
                    Else
                        Data = Split(data1, " ")
                    End If
                    ' Lines with a single field are skipped and do not advance the row counter xx.
                    ' Row numbering starts at 1.
                    If UBound(Data) > 0 Then
                        xx = xx + 1
                        For yy = 0 To UBound(Data)
                            fMatrix(xx, yy + 1) = Val(Data(yy))
                        Next yy
                    End If
                    data1 = rsMatrix.ReadLine  'Read the  next line
                End While
            End If
        Else
            MsgBox("Cannot process this type of Pajek Matrix or file error, sorry!")
        End If

        Finally
            rsMatrix.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Network 1 labels are placed first, so network 1's positions are assigned before network 2's.
    ''' If either network has no nodes, the result has 0 nodes and no arrays are built.
    ''' </summary>
    Private Sub MergeMatrices(ByRef fMatrix1(,) As Single, ByRef sNodeLabels1() As String, ByRef fNodeSize1() As Single, ByRef sNodeInfo1() As String, ByRef iNodeCount1 As Integer, ByRef sNetworkName1 As String, ByRef fMatrix2(,) As Single, ByRef sNodeLabels2() As String, ByRef fNodeSize2() As Single, ByRef sNodeInfo2() As String, ByRef iNodeCount2 As Integer, ByRef sNetworkName2 As String, ByVal iNodeSizeCombinationMethod As Integer, ByVal bAddArrowWidths As Boolean, ByRef fMatrix3(,) As Single, ByRef sNodeLabels3() As String, ByRef fNodeSize3() As Single, ByRef sNodeInfo3() As String, ByRef iNodeCount3 As Integer, ByRef sNetworkName3 As String)
        ' fNodeSize1() and fNodeSize2() are treated as node sizes or (alternatively, weights).
        ' iNodeSizeCombinationMethod% specifies how to combine items in node size1&2 into node size3:
        '   0 = maximum.  Take the larger of the two numbers for each node.
        '   1 = pythagorean.  Take the square root of the sum of the squares of each value.  (This is a bit weird.)
        '   2 = addition.  Add values together.
        '   3 = count.  Each network containing the node adds 1.
        '   4 = count, keeping the sizes of the first network as the counts so far.

        If iNodeCount1 = 0 Or iNodeCount2 = 0 Then
            iNodeCount3 = 0
        Else
            ' Create Spreadsheet of All Cases
            Dim iPos1(iNodeCount1) As Integer           ' positions in the trie of nodes in 1
            Dim iPos2(iNodeCount2) As Integer           ' positions in the trie of nodes in 2
            Dim iNode3To1(iNodeCount1 + iNodeCount2) As Integer
            Dim iNode3To2(iNodeCount1 + iNodeCount2) As Integer
            Dim i As Integer
            Dim j As Integer
            Dim bNewAddition As Boolean

            ' fix the node numbers of network 3
            ReDim sNodeLabels3(iNodeCount1 + iNodeCount2)
            iNodeCount3 = 0
            For i = 1 To iNodeCount1
                iPos1(i) = i_GetTriePositionForString(sNodeLabels1(i), sNodeLabels3, iNode3To1, iNode3To2, iNodeCount3, False)
            Next i
            For i = 1 To iNodeCount2
                iPos2(i) = i_GetTriePositionForString(sNodeLabels2(i), sNodeLabels3, iNode3To1, iNode3To2, iNodeCount3, False)
            Next i

            ' The square matrix grows with the square of the node count and can fail to allocate.
            ' The message cites about 46341, the square root of Int32.MaxValue - 1.
            Try
                ReDim fNodeSize3(iNodeCount3)
                ReDim fMatrix3(iNodeCount3, iNodeCount3)
                ReDim sNodeInfo3(iNodeCount3)
            Catch ex As Exception
                MsgBox("Sorry, there are too many nodes in the merged network: " & iNodeCount3 & " but the maximum is " & Math.Round(System.Math.Sqrt(System.Int32.MaxValue - 1)) & vbCrLf & ex.Message)
                End
            End Try

            ' write out all of the network 1 data
            For i = 1 To iNodeCount1
                Select Case iNodeSizeCombinationMethod
                    ' Method 3 starts every network 1 node at a count of 1. Every other method
                    ' copies network 1's size, so method 4 keeps incoming counts.
                    Case 3
                        fNodeSize3(iPos1(i)) = 1
                    Case Else
                        fNodeSize3(iPos1(i)) = fNodeSize1(i)
                End Select

                sNodeInfo3(iPos1(i)) = sNodeInfo1(i)

                For j = 1 To iNodeCount1
                    fMatrix3(iPos1(i), iPos1(j)) = fMatrix1(i, j)
                Next j
            Next i

            ' write out all of network 2's data (as appropriate)
            For i = 1 To iNodeCount2
                sNodeInfo3(iPos2(i)) = sNodeInfo2(i)
                ' A non-zero size means the slot already holds a value, so the two sizes are
                ' combined. Method 0 always takes the other branch and keeps the larger value.
                If iNodeSizeCombinationMethod > 0 AndAlso (fNodeSize3(iPos2(i)) <> 0) Then
                    Select Case iNodeSizeCombinationMethod
                        Case 1
                            ' Example: sizes 3 and 4 give 5.
                            fNodeSize3(iPos2(i)) = System.Math.Sqrt((fNodeSize3(iPos2(i)) ^ 2) + (fNodeSize2(i) ^ 2))
                        Case 2
                            fNodeSize3(iPos2(i)) += fNodeSize2(i)
                        Case 3, 4
                            fNodeSize3(iPos2(i)) += 1
                    End Select
                Else
                    Select Case iNodeSizeCombinationMethod
                        Case 0
                            If fNodeSize3(iPos2(i)) < fNodeSize2(i) Then
                                fNodeSize3(iPos2(i)) = fNodeSize2(i)
                            End If
                        Case 1, 2
                            fNodeSize3(iPos2(i)) = fNodeSize2(i)
                        Case 3, 4
                            fNodeSize3(iPos2(i)) = 1
                    End Select
                End If

                For j = 1 To iNodeCount2
                    ' Links present in both networks are either summed or set to the larger
                    ' weight. Links found only in network 1 are copied unchanged.
                    If bAddArrowWidths Then
                        fMatrix3(iPos2(i), iPos2(j)) += fMatrix2(i, j)
                    Else
                        If fMatrix3(iPos2(i), iPos2(j)) < fMatrix2(i, j) Then fMatrix3(iPos2(i), iPos2(j)) = fMatrix2(i, j)
                    End If
                Next j

            Next i
        End If
    End Sub

    Public Sub SaveMatrixAsPajekFile(ByRef sFileName As String, ByRef fMatrix(,) As Single, ByRef sNodeLabels() As String, ByRef fNodeSize() As Single, ByRef sNodeInfo() As String, ByVal iNodeCount As Integer, ByRef bCondense As Boolean)
        Dim swOutput As System.IO.StreamWriter
        Dim i As Integer
        Dim j As Integer
        Dim xx As Integer
        Dim intSaveNet As Integer
        Dim sWriteLine As String
        Dim iActalNodeCount As Integer
        ' Every node maps to itself, so all nodes and cells pass the iNodeMap > 0 checks.
        Dim iNodeMap(iNodeCount) As Integer
        Dim bCompressedVersionPossible As Boolean = False

        For j = 1 To iNodeCount
            iNodeMap(j) = j
        Next j
        iActalNodeCount = iNodeCount
        If bCondense Then
            ' In condensed form a ".mat" name is written as ".net" instead.
            If Right(sFileName, 4) = ".mat" Then
                swOutput = New StreamWriter(Mid(sFileName, 1, Len(sFileName) - 3) & "net", False)
            Else
                swOutput = New StreamWriter(sFileName, False)
            End If
        Else
            swOutput = New StreamWriter(sFileName, False)
        End If
        ' Str puts a leading space before a positive number, giving "*Vertices 12" in the form the
        ' loader reads from position 11.
        swOutput.WriteLine("*Vertices" & Str(iActalNodeCount))
        For j = 1 To iNodeCount
            If iNodeMap(j) > 0 Then
                ' x_fact and y_fact are both set to the node size with one decimal place, which
                ' the loader reads back as the size.
                swOutput.WriteLine(Str$(iNodeMap(j)) & " """ & sNodeLabels(j) & """ " & sNodeInfo(j) & " x_fact " & Format(fNodeSize(j), "0.0") & " y_fact " & Format(fNodeSize(j), "0.0"))
            End If
        Next j
        If bCondense Then
            swOutput.WriteLine("*Arcs")
            For i = 1 To iNodeCount
                If iNodeMap(i) > 0 Then
                    For j = 1 To iNodeCount
                        If iNodeMap(j) > 0 Then
                            ' Condensed output lists only positive-weight arcs. Zero cells are
                            ' omitted.
                            If fMatrix(i, j) > 0 Then
                                swOutput.WriteLine(Str$(i) & Str$(j) & " " & Format(fMatrix(i, j), ""), "0.0")
                            End If
                        End If
                    Next j
                End If
            Next i
        Else
            swOutput.WriteLine("*Matrix")
            'Write matrix rows
            For i = 1 To iNodeCount
                If iNodeMap(i) > 0 Then
                    xx = 0
                    For j = 1 To iNodeCount
                        If iNodeMap(j) > 0 Then
                            ' xx is 0 before the first cell of a row and -1 (True) afterwards, so
                            ' a tab is written between cells but not before the first.
                            If xx Then
                                swOutput.Write(vbTab & Format(fMatrix(i, j), "0.0"))
                            Else
                                swOutput.Write(Format(fMatrix(i, j), "0.0"))
                                xx = -1
                            End If
                        End If
                    Next j
                    swOutput.WriteLine()
                End If
            Next i
        End If

        swOutput.Close()

    End Sub

End Module
