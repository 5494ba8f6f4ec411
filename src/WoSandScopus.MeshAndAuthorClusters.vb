' Builds a MeSH descriptor table from a tab-separated N-Triples dump, tags article rows with their
' matched descriptors and the nested broader descriptors above them, and groups Scopus articles
' whose author ID lists overlap. MeshSummariseHeadingsAboveTerms loads the dump through
' MeshReadRDFFile into arrays addressed by i_GetTriePositionForString positions. It then writes a
' superheadings file whose nested column comes from s_MeshBroaderDescriptorsList.
' MeshAnnotateHeadingsWithNestedDescriptors reads that file back through
' MeshReadHeadingsWithNestedDescriptors, so the column numbers it is given must match that file's
' layout. ClusterScopusAuthorIDs walks a folder tree to fill a matrix of sorted author IDs per
' article, links every pair that passes b_ArticlesHaveSimilarAuthors1, merges the linked pairs
' into clusters and writes the clusters that reach a size floor.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.IO
Partial Module WoSandScopus
    ''' <summary>
    ''' Copies each article row that has a non-empty heading column and appends three columns:
    ''' matched descriptor IDs plus their nested broader IDs, the names of those IDs, and tree
    ''' numbers. Rows whose heading column is missing or empty are not written to the output at all.
    ''' </summary>
    Public Sub MeshAnnotateHeadingsWithNestedDescriptors(ByRef sArticlesWithMeshHeadingsFile As String, ByVal iArticleMeshHeadingsCol As Integer, _
      ByRef sSuperheadingsFile As String, ByVal iMeshIdCol As Integer, ByVal iMeshTypeCol As Integer, ByVal iMeshActiveCol As Integer, ByVal iMeshDescriptorCol As Integer, _
      ByVal iMeshBroaderIdsCol As Integer, ByVal iMeshBroaderIdDescriptorCol As Integer, ByVal iMeshBroaderIdsNestedCol As Integer, ByVal iMeshTreeCol As Integer, _
      ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim iDescriptorCount As Integer, i As Integer, ii As Integer
        Dim iDescriptorIdx() As Integer, iDescriptorInverseIdx() As Integer
        Dim sDescriptorId() As String, sDescriptor() As String, sDescriptorDescriptor() As String
        Dim sDescriptorBroaderIds() As String, sDescriptorBroaderIdsDescriptors() As String, sDescriptorBroaderIdsNested() As String, sDescriptorTrees() As String
        Dim sLine As String, sHeadings() As String
        Dim iPtr As Integer
        Dim sDescriptorString As String, sIdString As String
        Dim r As StreamReader, w As StreamWriter
        Dim sHeading() As String, sDescriptorList As String, sDescList() As String, sIDList As String, sIDArray() As String

        frmSearch.Text = "Loading descriptors from " & sSuperheadingsFile
        Application.DoEvents()
        Call MeshReadHeadingsWithNestedDescriptors(sSuperheadingsFile, iMeshIdCol, iMeshTypeCol, iMeshDescriptorCol, iMeshBroaderIdsCol, iMeshBroaderIdDescriptorCol, iMeshBroaderIdsNestedCol, iMeshTreeCol, sDescriptorId, sDescriptor, sDescriptorBroaderIds, sDescriptorBroaderIdsDescriptors, sDescriptorBroaderIdsNested, sDescriptorTrees, iDescriptorCount)

        ' Both index arrays start as the identity permutation 1..n. Lookups then go through them,
        ' so the descriptor arrays themselves are always read as array(index(position)).
        ReDim iDescriptorIdx(iDescriptorCount), iDescriptorInverseIdx(iDescriptorCount)

        For i = 1 To iDescriptorCount
            iDescriptorIdx(i) = i
            iDescriptorInverseIdx(i) = i
        Next i

        ' One index is ordered via descriptor names for matching headings by name. The other is
        ' ordered via IDs for turning the collected IDs back into names. Each lookup call below
        ' must be given the index that matches the array it searches.
        Call QuickSortStringsViaIndex(sDescriptor, iDescriptorInverseIdx, 1, iDescriptorCount)
        Call QuickSortStringsViaIndex(sDescriptorId, iDescriptorIdx, 1, iDescriptorCount)

        r = New StreamReader(sArticlesWithMeshHeadingsFile)
        w = New StreamWriter(sSaveFile)
        frmSearch.Text = "Matching descriptors with " & sArticlesWithMeshHeadingsFile
        Application.DoEvents()

        sLine = r.ReadLine()
        ' The header row is copied once, with the three new column names appended, before the data
        ' loop starts.
        w.WriteLine(sLine & vbTab & "DescriptorIDListNested" & vbTab & "DescriptorNameListNested" & vbTab & "Trees")
        sLine = r.ReadLine
        Do Until sLine Is Nothing
            sHeading = sLine.Split(vbTab)

            If UBound(sHeading) >= iArticleMeshHeadingsCol AndAlso sHeading(iArticleMeshHeadingsCol) <> "" Then
                sDescriptorList = ""
                sIDList = ""
                sDescriptorString = ""

                ' Headings are split on "|", and anything from the first ";" onward is cut off
                ' before matching. A ";" at position 0 is left in place because the cut needs iPtr
                ' > 0.
                sHeadings = sHeading(iArticleMeshHeadingsCol).Split("|")
                For i = 0 To UBound(sHeadings)
                    iPtr = sHeadings(i).IndexOf(";")
                    If iPtr > 0 Then sHeadings(i) = sHeadings(i).Substring(0, iPtr)

                    ' A positive result is a position in name-sorted order. It is mapped through
                    ' iDescriptorInverseIdx to reach the descriptor's own slot in the parallel
                    ' arrays.
                    iPtr = i_FastFindStringInIndexSortedList(sHeadings(i), sDescriptor, iDescriptorInverseIdx, 1, iDescriptorCount)

                    If iPtr > 0 Then
                        sDescriptorString += "|" & sDescriptorTrees(iDescriptorInverseIdx(iPtr))

                        If sDescriptorList = sDescriptorId(iDescriptorInverseIdx(iPtr)) Then
                            sDescriptorList = ""
                        Else
                            sDescriptorList += "|" & sDescriptorId(iDescriptorInverseIdx(iPtr))
                        End If
                        ' The precomputed nested broader IDs of the matched descriptor are
                        ' appended as one "|" block. They are split apart again only after
                        ' deduplication.
                        If sDescriptorBroaderIdsNested(iDescriptorInverseIdx(iPtr)) <> "" Then sDescriptorList += "|" & sDescriptorBroaderIdsNested(iDescriptorInverseIdx(iPtr))

                    End If
                Next i

                If sDescriptorString <> "" Then
                    ' Headings can share tree numbers or broader IDs, so both lists are
                    ' deduplicated before output.
                    sDescriptorString = s_RemoveDuplicatesInList(sDescriptorString, "|")
                End If

                If sDescriptorList <> "" Then
                    sDescriptorList = s_RemoveDuplicatesInList(sDescriptorList, "|")

                    sDescList = sDescriptorList.Split("|")

                    For i = 0 To UBound(sDescList)
                        ' Each surviving ID is looked up in the ID-ordered index to get its name.
                        ' An ID with no matching descriptor row adds nothing, so the name column
                        ' can be shorter than the ID column.
                        ii = i_FastFindStringInIndexSortedList(sDescList(i), sDescriptorId, iDescriptorIdx, 1, iDescriptorCount)

                        If ii > 0 Then
                            sIDList = sIDList & "|" & sDescriptor(iDescriptorIdx(ii))
                        End If
                    Next i
                End If

                ' Every list was built with a leading "|", which Trim removes. A row whose
                ' headings matched nothing still gets written, with three empty columns.
                w.WriteLine(sLine & vbTab & sDescriptorList.Trim("|") & vbTab & sIDList.Trim("|") & vbTab & sDescriptorString.Trim("|"))

            End If
            sLine = r.ReadLine
        Loop
        r.Close()
        w.Close()
    End Sub

    ''' <summary>
    ''' Fills parallel arrays from index 1 with the rows of the superheadings file whose type column
    ''' equals vocab#TopicalDescriptor. iMeshTermsCount returns the number of rows kept.
    ''' </summary>
    Public Sub MeshReadHeadingsWithNestedDescriptors(ByRef sSuperheadingsFile As String, ByVal iMeshIdCol As Integer, ByVal iMeshTypeCol As Integer, _
       ByVal iMeshDescriptorCol As Integer, ByVal iMeshBroaderIdsCol As Integer, ByVal iMeshBroaderIdDescriptorCol As Integer, _
       ByVal iMeshBroaderIdsNestedCol As Integer, ByVal iMeshTreeCol As Integer, ByRef sMeshId() As String, ByRef sMeshDescriptor() As String, _
       ByRef sMeshBroaderIds() As String, ByRef sMeshBroaderIdsDescriptors() As String, ByRef sMeshBroaderIdsNested() As String, ByRef sMeshTrees() As String, ByRef iMeshTermsCount As Integer)
        Dim r As StreamReader, sLine As String, sHeading() As String
        iMeshTermsCount = i_CountLinesInFile(sSuperheadingsFile, False)
        Application.DoEvents()

        ' The arrays are sized from the file's line count before any filtering. The count is then
        ' reset to 0 and reused as the fill pointer.
        ReDim sMeshId(iMeshTermsCount), sMeshDescriptor(iMeshTermsCount), sMeshBroaderIds(iMeshTermsCount), sMeshBroaderIdsDescriptors(iMeshTermsCount), _
            sMeshBroaderIdsNested(iMeshTermsCount), sMeshTrees(iMeshTermsCount)
        iMeshTermsCount = 0

        r = New StreamReader(sSuperheadingsFile)
        sLine = r.ReadLine()
        ' The first line is a header and is skipped.
        If Not sLine Is Nothing Then sLine = r.ReadLine()
        Do Until sLine Is Nothing
            sHeading = sLine.Split(vbTab)
            ' Rows with fewer columns than the nested-broader column are skipped rather than read
            ' out of range.
            If Not UBound(sHeading) < iMeshBroaderIdsNestedCol Then
                ' MeshReadRDFFile strips the shared mesh prefix and the closing bracket from type
                ' values. A topical descriptor's type is therefore stored as exactly this text,
                ' which is what this comparison relies on.
                If sHeading(iMeshTypeCol) = "vocab#TopicalDescriptor" Then
                    iMeshTermsCount += 1
                    sMeshId(iMeshTermsCount) = sHeading(iMeshIdCol)
                    sMeshDescriptor(iMeshTermsCount) = sHeading(iMeshDescriptorCol)
                    sMeshBroaderIds(iMeshTermsCount) = sHeading(iMeshBroaderIdsCol)
                    sMeshBroaderIdsDescriptors(iMeshTermsCount) = sHeading(iMeshBroaderIdDescriptorCol)
                    sMeshBroaderIdsNested(iMeshTermsCount) = sHeading(iMeshBroaderIdsNestedCol)
                    sMeshTrees(iMeshTermsCount) = sHeading(iMeshTreeCol)
                End If
            End If
            sLine = r.ReadLine
        Loop
        r.Close()
    End Sub
    ''' <summary>
    ''' Writes one tab-separated row per loaded topic, in position order 1..count. Each row holds
    ''' the ID, type, active flag, label, direct broader IDs, the labels of those IDs, up to 30
    ''' nested broader IDs, and tree numbers.
    ''' </summary>
    Public Sub MeshSummariseHeadingsAboveTerms(ByRef sMeshNtFile As String, ByRef sSuperheadingsSaveFile As String, ByRef frmSearch As Search)
        Dim iBroaderCount As Integer, i, ii As Integer, iPtr As Integer, iRowPtr As Integer
        Const iMeshCount As Integer = 200000
        ' 200000 is only the starting capacity. MeshReadRDFFile doubles it through the ByRef limit
        ' argument when topics run out of room.
        Dim sTopic(iMeshCount) As String, iTopicLessPtr(iMeshCount) As Integer, iTopicMorePtr(iMeshCount) As Integer, iTopicCount As Integer
        Dim sTopicDescriptor(iMeshCount) As String
        Dim sTopicType(iMeshCount) As String
        Dim sBroaderDescriptors(iMeshCount) As String
        Dim sTopicTrees(iMeshCount) As String
        Dim bTopicActive(iMeshCount) As Boolean
        Dim r As StreamWriter
        Call MeshReadRDFFile(sMeshNtFile, sTopic, iTopicLessPtr, iTopicMorePtr, sTopicDescriptor, sTopicType, sBroaderDescriptors, sTopicTrees, bTopicActive, iTopicCount, iMeshCount, frmSearch)

        r = New System.IO.StreamWriter(sSuperheadingsSaveFile)
        r.WriteLine("ID" & vbTab & "Type" & vbTab & "Active" & vbTab & "Descriptor" & vbTab & "BroaderIDs" & vbTab _
          & "BroaderIdDescriptors" & vbTab & "BroaderIDsNested30" & vbTab & "Trees[not nested]")
        Dim sID As String, sBroaderIDs3() As String, sID2() As String, sID3 As String
        For iRowPtr = 1 To iTopicCount
            sID = ""
            If sBroaderDescriptors(iRowPtr) <> "" Then
                sBroaderIDs3 = sBroaderDescriptors(iRowPtr).Split("|")
                For iBroaderCount = 0 To UBound(sBroaderIDs3)
                    ' The final True argument is used for lookups of existing topics. The loader
                    ' passes False when it registers subjects.
                    i = i_GetTriePositionForString(sBroaderIDs3(iBroaderCount), sTopic, iTopicLessPtr, iTopicMorePtr, iTopicCount, True)
                    sID &= "|" & sTopicDescriptor(i)
                Next iBroaderCount
                sID = sID.Trim("|")
            End If
            ' The nested column expands the direct broader IDs upward through the hierarchy,
            ' capped at 30 entries, as the header name says.
            r.WriteLine(sTopic(iRowPtr) & vbTab & sTopicType(iRowPtr) & vbTab & bTopicActive(iRowPtr) & vbTab & sTopicDescriptor(iRowPtr) & vbTab & sBroaderDescriptors(iRowPtr) & vbTab _
              & sID & vbTab & s_MeshBroaderDescriptorsList(sBroaderDescriptors(iRowPtr), 30, sTopic, iTopicLessPtr, iTopicMorePtr, sBroaderDescriptors, iTopicCount) & vbTab & sTopicTrees(iRowPtr))
        Next iRowPtr
        r.Close()
    End Sub

    ''' <summary>
    ''' Expands a "|" list of topic IDs breadth-first by appending each topic's broader IDs that are
    ''' not already present. It stops when iMaxTopics entries are collected or no unprocessed topic
    ''' remains. Example: input A|B, with A's broader set C and B's set C|D, gives A|B|C|D. C is
    ''' added while A is processed and skipped as a duplicate under B, and D is added under B.
    ''' </summary>
    Private Function s_MeshBroaderDescriptorsList(ByRef sTopicList As String, ByVal iMaxTopics As Integer, _
      ByRef sTopic() As String, ByRef iTopicLessPtr() As Integer, ByRef iTopicMorePtr() As Integer, ByRef sBroaderDescriptors() As String, ByRef iTopicCount As Integer) As String
        'On input this variable contains an ordered (based on frequency) and unique list of topics

        If sTopicList = "" Then
            Return ""
        Else
            Dim sTopics() As String = sTopicList.Split("|")
            Dim sAllTopics(iMaxTopics) As String
            Dim iInputTopics As Integer = 0
            ' At most iMaxTopics input topics are copied into 1-based slots. Any extra input
            ' topics are dropped.
            Do While iInputTopics < UBound(sTopics) + 1
                iInputTopics += 1
                sAllTopics(iInputTopics) = sTopics(iInputTopics - 1)
                If iInputTopics = iMaxTopics Then
                    Exit Do
                End If
            Loop
            Dim iCurrentPtr As Integer = 0
            Dim iNewPtr As Integer
            Dim i As Integer, ii As Integer
            Dim iPtr As Integer
            Dim bUnique As Boolean

            ' iCurrentPtr walks the list as a queue, while newly found broader IDs are appended at
            ' iInputTopics. If the input alone already fills iMaxTopics, no expansion happens.
            Do While iCurrentPtr < iMaxTopics AndAlso iCurrentPtr < iInputTopics AndAlso iInputTopics < iMaxTopics
                iCurrentPtr += 1
                iPtr = i_GetTriePositionForString(sAllTopics(iCurrentPtr), sTopic, iTopicLessPtr, iTopicMorePtr, iTopicCount, True)

                If iPtr > 0 AndAlso sBroaderDescriptors(iPtr) <> "" Then
                    sTopics = sBroaderDescriptors(iPtr).Split("|")
                    For i = 0 To UBound(sTopics)
                        bUnique = True
                        ' The duplicate check scans every collected entry linearly. The cost per
                        ' candidate therefore grows with the list, which is bounded by iMaxTopics.
                        For ii = 1 To iInputTopics
                            If sTopics(i) = sAllTopics(ii) Then
                                bUnique = False
                                Exit For
                            End If
                        Next ii
                        If bUnique Then
                            iInputTopics += 1
                            sAllTopics(iInputTopics) = sTopics(i)
                            If iInputTopics = iMaxTopics Then
                                Exit Do
                            End If
                        End If
                    Next i
                End If
            Loop
            ' Only slots 1..iInputTopics are joined, so the unused tail of sAllTopics never
            ' reaches the output.
            Return s_ConvertArrayToList(sAllTopics, 1, iInputTopics, "|")

        End If
    End Function
    ''' <summary>
    ''' Reads a tab-separated triples file line by line. It registers each subject through
    ''' i_GetTriePositionForString with False, then stores the object according to the predicate:
    ''' active flag, broader descriptor IDs, label, type, or tree numbers.
    ''' </summary>
    Private Sub MeshReadRDFFile(ByRef sMeshNtFile As String, ByRef sTopic() As String, ByRef iTopicLessPtr() As Integer, ByRef iTopicMorePtr() As Integer, _
      ByRef sTopicDescriptor() As String, ByRef sTopicType() As String, ByRef sBroaderDescriptors() As String, ByRef sTopicTrees() As String, ByRef bTopicActive() As Boolean, ByRef iTopicCount As Integer, _
      ByRef iTopicCountMax As Integer, ByRef frmSearch As Search)
        Dim r As StreamReader
        Dim sLine As String
        Dim sTerms() As String
        Dim iPtr As Integer, iPtr2 As Integer, iPtr3 As Integer
        Dim sTopic1 As String, sBroaderDescriptor As String, sTopicDescriptor1 As String, sTopicTree As String
        Dim iCount As Integer, i As Integer
        ' The total line count is read only to show percentage progress, which is refreshed every
        ' 1000 lines.
        i = i_CountLinesInFile(sMeshNtFile, False)
        r = New StreamReader(sMeshNtFile)
        sLine = r.ReadLine
        Do Until sLine Is Nothing
            sTerms = sLine.Split(vbTab)
            iCount += 1
            If iCount Mod 1000 = 0 Then
                frmSearch.Text = Format(iCount / i, "0.0%") & ": " & iCount & "/" & i
                Application.DoEvents()
            End If
            If UBound(sTerms) > 1 Then
                ' Only lines with at least three fields are used. Subjects containing "Q"
                ' anywhere, or "mesh/T", are skipped.
                If sTerms(0).IndexOf("Q") < 0 AndAlso sTerms(0).IndexOf("mesh/T") < 0 Then
                    ' Capacity is checked before every handled line, whether or not it adds a
                    ' topic. This guarantees room for the one new subject a line can register.
                    ' iTopicCountMax is ByRef, so the caller sees the doubled size.
                    If iTopicCount = iTopicCountMax Then
                        iTopicCountMax *= 2
                        ReDim Preserve sTopic(iTopicCountMax), sTopicType(iTopicCountMax), iTopicLessPtr(iTopicCountMax), iTopicMorePtr(iTopicCountMax), _
                          sTopicDescriptor(iTopicCountMax), sBroaderDescriptors(iTopicCountMax), sTopicTrees(iTopicCountMax), bTopicActive(iTopicCountMax)
                    End If
                    If sTerms(1).IndexOf("vocab#active>") > 0 Then
                        sTopic1 = sTerms(0).Replace("<http://id.nlm.nih.gov/mesh/", "").Trim(">")
                        iPtr = i_GetTriePositionForString(sTopic1, sTopic, iTopicLessPtr, iTopicMorePtr, iTopicCount, False)
                        ' A topic becomes active when its object contains "true". No line ever
                        ' clears the flag back to False.
                        If sTerms(2).IndexOf("true") >= 0 Then
                            bTopicActive(iPtr) = True
                        End If
                    ElseIf sTerms(1).IndexOf("vocab#broaderDescriptor>") > 0 Then
                        sTopic1 = sTerms(0).Replace("<http://id.nlm.nih.gov/mesh/", "").Trim(">")
                        iPtr = i_GetTriePositionForString(sTopic1, sTopic, iTopicLessPtr, iTopicMorePtr, iTopicCount, False)
                        ' The broader ID is the last path segment of the object, cut at the
                        ' closing ">". Repeated broaderDescriptor lines for one subject accumulate
                        ' as a "|" list.
                        iPtr2 = sTerms(2).LastIndexOf("/")
                        If iPtr2 > 0 Then
                            sBroaderDescriptor = sTerms(2).Substring(iPtr2 + 1)
                            iPtr3 = sBroaderDescriptor.IndexOf(">")
                            If iPtr3 > 0 Then sBroaderDescriptor = sBroaderDescriptor.Substring(0, iPtr3)

                            If sBroaderDescriptors(iPtr) = "" Then
                                sBroaderDescriptors(iPtr) = sBroaderDescriptor
                            Else
                                sBroaderDescriptors(iPtr) &= "|" & sBroaderDescriptor
                            End If
                        End If
                    ElseIf sTerms(1).IndexOf("/rdf-schema#label>") > 0 Then
                        sTopic1 = sTerms(0).Replace("<http://id.nlm.nih.gov/mesh/", "").Trim(">")
                        iPtr = i_GetTriePositionForString(sTopic1, sTopic, iTopicLessPtr, iTopicMorePtr, iTopicCount, False)
                        ' The label is the text before the "@" language tag with surrounding
                        ' quotes trimmed. A later label line for the same subject overwrites the
                        ' earlier one.
                        iPtr2 = sTerms(2).IndexOf("@")
                        If iPtr2 > 0 Then
                            sTopicDescriptor1 = sTerms(2).Substring(0, iPtr2).Trim("""")
                            sTopicDescriptor(iPtr) = sTopicDescriptor1
                        End If
                    ElseIf sTerms(1).IndexOf("-rdf-syntax-ns#type>") > 0 Then
                        sTopic1 = sTerms(0).Replace("<http://id.nlm.nih.gov/mesh/", "").Trim(">")
                        iPtr = i_GetTriePositionForString(sTopic1, sTopic, iTopicLessPtr, iTopicMorePtr, iTopicCount, False)
                        sTopicType(iPtr) = sTerms(2).Replace("<http://id.nlm.nih.gov/mesh/", "")
                        iPtr2 = sTopicType(iPtr).IndexOf(">")
                        If iPtr2 > 0 Then sTopicType(iPtr) = sTopicType(iPtr).Substring(0, iPtr2)
                    ElseIf sTerms(1).IndexOf("vocab#treeNumber>") > 0 Then
                        sTopic1 = sTerms(0).Replace("<http://id.nlm.nih.gov/mesh/", "").Trim(">")
                        iPtr = i_GetTriePositionForString(sTopic1, sTopic, iTopicLessPtr, iTopicMorePtr, iTopicCount, False)
                        sTopicTree = sTerms(2).Replace("<http://id.nlm.nih.gov/mesh/", "")
                        iPtr2 = sTopicTree.IndexOf(">")
                        If iPtr2 > 0 Then sTopicTree = sTopicTree.Substring(0, iPtr2)
                        ' Tree numbers accumulate as a "|" list, one per treeNumber line, in file
                        ' order.
                        If sTopicTrees(iPtr) = "" Then
                            sTopicTrees(iPtr) = sTopicTree
                        Else
                            sTopicTrees(iPtr) &= "|" & sTopicTree
                        End If
                    End If
                End If
            End If
            sLine = r.ReadLine
        Loop
        r.Close()

    End Sub


    ''' <summary>
    ''' Loads articles and their author IDs, clusters them by author overlap, and saves clusters
    ''' having at least iMinArticles members. Shared arrays are passed ByRef through each stage, so
    ''' growth in the loader carries over.
    ''' </summary>
    Public Sub ClusterScopusAuthorIDs(ByRef sScopusFolder As String, ByVal iMinAuthors As Integer, ByVal fMinAuthorOverlap As Double, ByVal iMinArticles As Integer, _
      ByRef sSaveFile As String, ByRef frmSearch As Search)
        Const iMax As Integer = 100000
        Dim sScopusID(iMax) As String
        Dim iScopusIDLessPtr(iMax) As Integer, iScopusIDMorePtr(iMax) As Integer, iScopusIDCount As Integer
        ' In each column, row 0 holds the author count and rows 1..100 hold that article's author
        ' IDs in ascending order.
        Dim iArticleAuthorIDs1(100, iMax) As Long
        'First collect articles' Scopus IDs & author IDs
        Call AddArticlesInFolderAndSubfolders1(sScopusFolder, iMinAuthors, sScopusID, iScopusIDLessPtr, iScopusIDMorePtr, iArticleAuthorIDs1, iScopusIDCount, iMax, frmSearch)

        ' iClusterNumber is sized after loading so it covers every article. An article linked to
        ' no other keeps cluster 0.
        Dim iClusterNumber(iScopusIDCount) As Integer, i As Integer
        frmSearch.Text = "Clustering " & iScopusIDCount & " articles"
        Application.DoEvents()

        'Now let us first find article clusters based on matching
        Call ClusterArticlesByAuthor1(iArticleAuthorIDs1, iScopusIDCount, fMinAuthorOverlap, iClusterNumber, frmSearch)

        'OK, now we have clusters of articles. Let us save to file.
        Call SaveClusters1(sScopusID, iArticleAuthorIDs1, iScopusIDCount, iClusterNumber, iMinArticles, sSaveFile)

    End Sub

    ''' <summary>
    ''' Discards clusters with fewer than iMinArticles members, then writes each remaining article's
    ''' Scopus ID, author count and cluster number.
    ''' </summary>
    Private Sub SaveClusters1(ByRef sScopusID() As String, ByRef iArticleAuthorIDs1(,) As Long, ByRef iScopusIDCount As Integer, ByVal iClusterNumber() As Integer, ByVal iMinArticles As Integer, ByRef sSaveFile As String)
        Dim i, ii As Integer
        Dim iOrder(iScopusIDCount) As Integer
        ' After the decrement, the test i - iStartPtr < iMinArticles means a group size below the
        ' original minimum. Example: with a minimum of 3 it becomes 2, and a group at sorted
        ' positions 5..6 gives 1 < 2, so the group is zeroed.
        iMinArticles -= 1
        For i = 1 To iScopusIDCount
            iOrder(i) = i
        Next i
        ' Values are always read as iClusterNumber(iOrder(i)), so equal cluster numbers lie next
        ' to each other in iOrder order. Each change of value ends one group.
        Call QuickSortNumbersViaIndex(iClusterNumber, iOrder, 1, iScopusIDCount)
        Dim iStartPtr As Integer = 1
        For i = 1 To iScopusIDCount - 1
            If iClusterNumber(iOrder(i)) <> iClusterNumber(iOrder(i + 1)) Then
                If i - iStartPtr < iMinArticles Then
                    For ii = iStartPtr To i
                        iClusterNumber(iOrder(ii)) = 0
                    Next ii
                End If
                iStartPtr = i + 1
            End If
        Next i
        ' The last group has no following value to end it, so it is checked after the loop.
        If iScopusIDCount - iStartPtr < iMinArticles Then
            For ii = iStartPtr To iScopusIDCount
                iClusterNumber(iOrder(ii)) = 0
            Next ii
        End If

        Dim w As New IO.StreamWriter(sSaveFile)
        w.WriteLine("ScopusID" & vbTab & "Authors" & vbTab & "Cluster")
        For i = 1 To iScopusIDCount
            If iClusterNumber(iOrder(i)) > 0 Then
                ' Column 0 of the author matrix is the author count, so the Authors column holds a
                ' number, not IDs.
                w.WriteLine(sScopusID(iOrder(i)) & vbTab & iArticleAuthorIDs1(0, iOrder(i)) & vbTab & iClusterNumber(iOrder(i)))
            End If
        Next i
        w.Close()
    End Sub
    ''' <summary>
    ''' Compares every pair of articles, which is quadratic in the article count, and records each
    ''' similar pair. Linked pairs are then merged into connected groups. Although iClusterNumber is
    ''' passed ByVal, an array still shares its elements, so the numbers written here reach the
    ''' caller.
    ''' </summary>
    Public Sub ClusterArticlesByAuthor1(ByRef iArticleAuthorIDs1(,) As Long, ByRef iScopusIDCount As Integer, ByVal fMinAuthorOverlap As Double, _
      ByVal iClusterNumber() As Integer, ByRef frmSearch As Search)
        Dim iMaxArticleMatches As Integer = 100000
        Dim iFirstArticle(iMaxArticleMatches) As Integer, iSecondArticle(iMaxArticleMatches) As Integer
        Dim iCounter, ii As Integer, iMatchCount, iRowPtr, iRowPtr2 As Integer
        Dim iClusterCount As Integer, iMembers() As Integer, iMembersMax As Integer, iMemberCount As Integer, iCurrentMember As Integer
        For iRowPtr = 1 To iScopusIDCount
            If iRowPtr Mod 100 = 0 Then
                frmSearch.Text = Format(iRowPtr / iScopusIDCount, "0.0%") & ": " & iRowPtr & "/" & iScopusIDCount & " article matching"
                Application.DoEvents()
            End If
            For iRowPtr2 = iRowPtr + 1 To iScopusIDCount
                If b_ArticlesHaveSimilarAuthors1(iArticleAuthorIDs1, iRowPtr, iRowPtr2, fMinAuthorOverlap) Then
                    If iMatchCount = iMaxArticleMatches Then
                        iMaxArticleMatches *= 2
                        ReDim Preserve iFirstArticle(iMaxArticleMatches), iSecondArticle(iMaxArticleMatches)
                    End If
                    iMatchCount += 1
                    iFirstArticle(iMatchCount) = iRowPtr
                    iSecondArticle(iMatchCount) = iRowPtr2
                End If
            Next iRowPtr2
        Next iRowPtr
        frmSearch.Text = "Merging clusters..."
        Application.DoEvents()
        iMembersMax = 10000
        ReDim iMembers(iMembersMax)
        For iCounter = 1 To iMatchCount
            If iFirstArticle(iCounter) > 0 Then
                iClusterCount += 1
                iMembers(1) = iFirstArticle(iCounter)
                iMembers(2) = iSecondArticle(iCounter)
                iMemberCount = 2
                Dim iCurrentMemberPtr As Integer = 1
                ' iMembers works as a queue. Every member is scanned against the remaining pairs,
                ' and partners found are appended for later scanning, so chains such as A-B, B-C,
                ' C-D end up in one cluster.
                Do Until iCurrentMemberPtr > iMemberCount
                    iCurrentMember = iMembers(iCurrentMemberPtr)
                    For iRowPtr2 = iCounter + 1 To iMatchCount
                        ' Capacity is checked before each possible append, so iMembers always has
                        ' room for one more member.
                        If iMembersMax = iMemberCount Then
                            iMembersMax *= 2
                            ReDim Preserve iMembers(iMembersMax)
                        End If
                        If iFirstArticle(iRowPtr2) = iCurrentMember Then
                            iMemberCount += 1
                            iMembers(iMemberCount) = iSecondArticle(iRowPtr2)
                            iSecondArticle(iRowPtr2) = 0
                            iFirstArticle(iRowPtr2) = 0
                        ElseIf iSecondArticle(iRowPtr2) = iCurrentMember Then
                            iMemberCount += 1
                            iMembers(iMemberCount) = iFirstArticle(iRowPtr2)
                            iSecondArticle(iRowPtr2) = 0
                            iFirstArticle(iRowPtr2) = 0
                        End If
                    Next iRowPtr2
                    iCurrentMemberPtr += 1
                Loop
                frmSearch.Text = "Merged cluster " & iClusterCount & " of " & iMemberCount & " members. Progress: " & iCounter & "/" & iMatchCount
                Application.DoEvents()
                ' An article reached through two different pairs appears twice in iMembers. That
                ' only repeats the same assignment.
                For iRowPtr2 = 1 To iMemberCount
                    iClusterNumber(iMembers(iRowPtr2)) = iClusterCount
                Next iRowPtr2
                iFirstArticle(iCounter) = 0
            End If
        Next iCounter
    End Sub

    ''' <summary>
    ''' Decides whether two articles share enough authors. Each article's count times
    ''' fMinAuthorOverlap is rounded to an Integer. The smaller of the two is the minimum number of
    ''' shared authors, and either article falling below the other's threshold fails at once.
    ''' Example: 6 and 8 authors at 0.5 give thresholds 3 and 4, with 3 as the minimum.
    ''' </summary>
    Private Function b_ArticlesHaveSimilarAuthors1(ByRef iArticleAuthorIDs1(,) As Long, ByRef iArticle1 As Integer, ByRef iArticle2 As Integer, ByVal fMinAuthorOverlap As Double) As Boolean
        Dim iArticle1Authors As Integer = iArticleAuthorIDs1(0, iArticle1)
        Dim iArticle2Authors As Integer = iArticleAuthorIDs1(0, iArticle2)
        Dim iTmp1 As Integer = iArticle1Authors * fMinAuthorOverlap
        Dim iTmp2 As Integer = iArticle2Authors * fMinAuthorOverlap
        Dim iMinAuthor As Integer = Min(iTmp1, iTmp2)
        If iArticle2Authors < iTmp1 Then Return False
        If iArticle1Authors < iTmp2 Then Return False

        Dim ii As Integer, iii As Integer
        ' Each author of the first article is searched for in the second article's sorted column,
        ' and a negative result counts as a miss. The search stops early once the remaining
        ' possible matches fall below the minimum. With 6 authors and a minimum of 3, the fourth
        ' miss returns False.
        For ii = 1 To iArticle1Authors
            If i_FindInt64PositionInSortedMatrixCol(iArticleAuthorIDs1(ii, iArticle1), iArticleAuthorIDs1, iArticle2, 1, iArticle2Authors) < 0 Then
                iii += 1
                If iArticle1Authors - iii < iMinAuthor Then
                    Return False
                End If
            End If
        Next ii
        'OK, the 2 articles have enough authors in common.
        Return True
    End Function
    ''' <summary>
    ''' Loads every file matching *Results.txt in the folder, then recurses into each subfolder,
    ''' depth first. The same arrays and count grow across all files.
    ''' </summary>
    Private Sub AddArticlesInFolderAndSubfolders1(ByRef sScopusFolder As String, ByVal iMinAuthors As Integer, ByRef sScopusID() As String, ByRef iScopusIDLessPtr() As Integer, _
         ByRef iScopusIDMorePtr() As Integer, ByRef iArticleAuthorIDs1(,) As Long, ByRef iScopusIDCount As Integer, _
         ByRef iArticleMax As Integer, ByRef frmSearch As Search)
        Dim sFiles() As String = Directory.GetFiles(sScopusFolder, "*Results.txt")
        Dim iFile As Integer, sSubFolders() As String, i As Integer
        For iFile = 0 To UBound(sFiles)
            frmSearch.Text = iScopusIDCount & " " & sFiles(iFile)
            Application.DoEvents()
            Call AddArticlesInFile1(sFiles(iFile), iMinAuthors, sScopusID, iScopusIDLessPtr, iScopusIDMorePtr, iArticleAuthorIDs1, iScopusIDCount, iArticleMax)
        Next iFile

        'And now we add in subfolders
        sSubFolders = System.IO.Directory.GetDirectories(sScopusFolder, "*.*")
        For i = 0 To UBound(sSubFolders)
            Call AddArticlesInFolderAndSubfolders1(sSubFolders(i), iMinAuthors, sScopusID, iScopusIDLessPtr, iScopusIDMorePtr, iArticleAuthorIDs1, iScopusIDCount, iArticleMax, frmSearch)
        Next i
    End Sub
    Private Sub AddArticlesInFile1(ByRef sScopusFile As String, ByVal iMinAuthors As Integer, ByRef sScopusID() As String, ByRef iScopusIDLessPtr() As Integer, _
         ByRef iScopusIDMorePtr() As Integer, ByRef iArticleUniqueAuthorIDs(,) As Long, ByRef iScopusIDCount As Integer, _
         ByRef iArticleMax As Integer)
        Dim r As StreamReader, sHeading() As String, sLine As String
        ' 99 caps the highest split index, so at most 100 author IDs fill rows 1..100 of the
        ' matrix.
        Const iAUColIdx As Integer = 99
        Const iAU_UID_ColIdx As Integer = 16
        Dim sAuthorUIDs() As String, iPtr As Integer, i As Integer, iStop As Integer

        r = New StreamReader(sScopusFile)
        sLine = r.ReadLine
        ' The first line of each file is a header and is skipped.
        If Not sLine Is Nothing Then sLine = r.ReadLine()

        Do Until sLine Is Nothing
            sHeading = sLine.Split(vbTab)
            Dim iUID_Count As Integer = 0
            ' Column 16 holds the "|"-separated author IDs. Rows lacking that column or a Scopus
            ' ID in column 0 keep a count of 0.
            If UBound(sHeading) >= iAU_UID_ColIdx AndAlso sHeading(0) <> "" Then
                iUID_Count = i_CountUniqueAuthorsAndRemoveDuplicates(sHeading(iAU_UID_ColIdx))
            End If

            If iUID_Count >= iMinAuthors Then
                ' The matrix can be enlarged with ReDim Preserve because only its last dimension,
                ' the article index, changes.
                If iScopusIDCount = iArticleMax Then
                    iArticleMax *= 2
                    ReDim Preserve sScopusID(iArticleMax), iScopusIDLessPtr(iArticleMax), iScopusIDMorePtr(iArticleMax), iArticleUniqueAuthorIDs(100, iArticleMax)
                End If
                iPtr = i_GetTriePositionForString(sHeading(0), sScopusID, iScopusIDLessPtr, iScopusIDMorePtr, iScopusIDCount, False)
                ' Author rows are filled only when the returned position equals the running count.
                ' An ID already seen in an earlier row or file therefore keeps its first author
                ' list.
                If iPtr = iScopusIDCount Then
                    sAuthorUIDs = sHeading(iAU_UID_ColIdx).Split("|")
                    iUID_Count = UBound(sAuthorUIDs)
                    If (iUID_Count > iAUColIdx) Then iUID_Count = iAUColIdx
                    For i = 0 To iUID_Count
                        ' Val converts each ID's leading numeric text, so non-numeric text becomes
                        ' 0.
                        iArticleUniqueAuthorIDs(i + 1, iPtr) = Val(sAuthorUIDs(i))
                    Next i
                    iArticleUniqueAuthorIDs(0, iPtr) = iUID_Count + 1
                    ' Sorting rows 1..count makes the column searchable by the sorted-column
                    ' lookup in b_ArticlesHaveSimilarAuthors1.
                    Call QuickSortInt64InMatrixCol(iArticleUniqueAuthorIDs, iPtr, 1, iUID_Count + 1)
                End If
            End If
            sLine = r.ReadLine
        Loop
        r.Close()
    End Sub


End Module
