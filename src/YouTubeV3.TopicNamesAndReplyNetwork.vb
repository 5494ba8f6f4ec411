Imports System.IO
Partial Module YouTubeV3

    ''' <summary>
    ''' Loads the topic ID to name list (YouTubeTopicIDs.txt beside the program, one "ID tab Name" a
    ''' line) into sgYouTubeTopicID and sgYouTubeTopicName, from index 1, and sets igYouTubeTopicCount.
    ''' </summary>
    Public Sub LoadYouTubeTopicIDLists()
        Dim sLines() As String = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "YouTubeTopicIDs.txt"))
        Dim sParts() As String
        ReDim sgYouTubeTopicID(sLines.Length)
        ReDim sgYouTubeTopicName(sLines.Length)
        igYouTubeTopicCount = 0
        For Each sLine As String In sLines
            sParts = sLine.Split(vbTab)
            If sParts.Length > 1 AndAlso sParts(0).Trim <> "" Then
                igYouTubeTopicCount += 1
                sgYouTubeTopicID(igYouTubeTopicCount) = sParts(0).Trim
                sgYouTubeTopicName(igYouTubeTopicCount) = sParts(1).Trim
            End If
        Next
    End Sub

    ''' <summary>
    ''' Replaces each ID of a comma-separated topic ID list by its name, spaces trimmed; an unknown ID stays.
    ''' </summary>
    Public Sub YouTubeReplaceTopicIDsWithNames(ByRef sTopicIDList As String)
        Dim iTopic As Integer
        If igYouTubeTopicCount = 0 Then LoadYouTubeTopicIDLists()
        Dim sIDs() As String = sTopicIDList.Split(","c)
        For iID As Integer = 0 To UBound(sIDs)
            sIDs(iID) = sIDs(iID).Trim
            For iTopic = 1 To igYouTubeTopicCount
                If sIDs(iID) = sgYouTubeTopicID(iTopic) Then
                    sIDs(iID) = sgYouTubeTopicName(iTopic)
                    Exit For
                End If
            Next
        Next
        sTopicIDList = String.Join(",", sIDs)
    End Sub

    ''' <summary>
    ''' Writes a Pajek network of the replies among comments iFirstComment to iLastComment: a node
    ''' for each author of one of them, an arc from the author of a reply to the author of the
    ''' comment replied to, weighted by the number of such replies. No file when there is no reply.
    ''' </summary>
    Public Sub MakePajekCommentNetwork(ByRef sAuthorUsername() As String, ByRef sAuthorDisplayName() As String,
                                       ByRef iAuthorUsernameLessPtr() As Integer, ByRef iAuthorUsernameMorePtr() As Integer,
                                       ByRef iAuthorComments() As Integer, ByVal iAuthorCount As Integer,
                                       ByRef sCommentID() As String, ByRef dCommentDate() As Date, ByRef sCommentVideoID() As String,
                                       ByRef bIsReply() As Boolean, ByRef iCommentIDLessPtr() As Integer, ByRef iCommentIDMorePtr() As Integer,
                                       ByRef sCommentText() As String, ByRef iCommentAuthor() As Integer, ByRef iCommentLikes() As Integer,
                                       ByRef iCommentIsReplyToComment() As Integer, ByVal iCommentCount As Integer,
                                       ByVal iFirstComment As Integer, ByVal iLastComment As Integer, ByRef sNetworkFile As String)
        Dim iNode(iAuthorCount) As Integer
        Dim iNodeAuthor(iAuthorCount) As Integer
        Dim iNodeCount As Integer
        Dim dicArcs As New Dictionary(Of String, Integer)
        Dim iComment, iAuthor, iParent As Integer
        For iComment = iFirstComment To iLastComment
            iAuthor = iCommentAuthor(iComment)
            If iNode(iAuthor) = 0 Then
                iNodeCount += 1
                iNode(iAuthor) = iNodeCount
                iNodeAuthor(iNodeCount) = iAuthor
            End If
        Next
        For iComment = iFirstComment To iLastComment
            iParent = iCommentIsReplyToComment(iComment)
            If bIsReply(iComment) AndAlso iParent > 0 Then
                iAuthor = iCommentAuthor(iParent)
                If iNode(iAuthor) = 0 Then
                    iNodeCount += 1
                    iNode(iAuthor) = iNodeCount
                    iNodeAuthor(iNodeCount) = iAuthor
                End If
                Dim sArc As String = iNode(iCommentAuthor(iComment)) & " " & iNode(iAuthor)
                If dicArcs.ContainsKey(sArc) Then dicArcs(sArc) += 1 Else dicArcs.Add(sArc, 1)
            End If
        Next
        If dicArcs.Count = 0 Then Exit Sub
        Using swNet As New StreamWriter(sNetworkFile)
            swNet.WriteLine("*Vertices " & iNodeCount)
            For iAuthor = 1 To iNodeCount
                swNet.WriteLine(iAuthor & " """ & sAuthorDisplayName(iNodeAuthor(iAuthor)).Replace("""", "'") & """")
            Next
            swNet.WriteLine("*Arcs")
            For Each kvArc As KeyValuePair(Of String, Integer) In dicArcs
                swNet.WriteLine(kvArc.Key & " " & kvArc.Value)
            Next
        End Using
    End Sub

End Module
