Imports PelneRel

''' <summary>
''' The YouTube jobs (YouTubeV3): each test writes its input in a temp folder and the YouTube
''' stand-in's data store under PELNEREL_WEB_ROOT/www.googleapis.com/youtube.json, and runs the
''' job's Sub with a real Search form.
''' </summary>
Public Class YouTubeTests
    Implements IDisposable

    Private ReadOnly sFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "yt" & Guid.NewGuid.ToString("N"))).FullName
    Private ReadOnly dlg As New DialogAnswers

    Public Sub New()
        Dim sFile As String = Path.Combine(Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT"), "www.googleapis.com", "youtube.json")
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.WriteAllText(sFile, ("{'videos': [" &
            "{'id': 'aaaaaaaaaaa', 'channelId': 'UCaaaaaaaaaaaaaaaaaaaaaa', 'channelTitle': 'Cat TV', 'title': 'Black cats', 'description': 'cats at night', 'publishedAt': '2020-01-02T00:00:00Z', 'categoryId': '15', 'viewCount': 10, 'likeCount': 1, 'commentCount': 3, 'topicIds': ['/m/068hy', '/m/0zzz'], 'captions': ['Hello cats', 'bye']}," &
            "{'id': 'bbbbbbbbbbb', 'channelId': 'UCaaaaaaaaaaaaaaaaaaaaaa', 'channelTitle': 'Cat TV', 'title': 'More cats', 'description': '', 'publishedAt': '2021-01-02T00:00:00Z', 'categoryId': '15', 'viewCount': 99, 'likeCount': 5, 'commentCount': 0}," &
            "{'id': 'ccccccccccc', 'channelId': 'UCbbbbbbbbbbbbbbbbbbbbbb', 'channelTitle': 'Dogs', 'title': 'Dogs', 'description': 'no felines', 'publishedAt': '2022-01-02T00:00:00Z', 'categoryId': '15', 'viewCount': 500}]," &
            "'channels': [{'id': 'UCaaaaaaaaaaaaaaaaaaaaaa', 'username': 'cattv', 'viewCount': 109, 'subscriberCount': 7, 'videoCount': 2, 'subscriptions': [{'channelId': 'UCbbbbbbbbbbbbbbbbbbbbbb', 'title': 'Dogs', 'description': 'dog channel', 'publishedAt': '2019-05-05T00:00:00Z'}]}]," &
            "'comments': [{'id': 'c1', 'videoId': 'aaaaaaaaaaa', 'authorDisplayName': 'Ann', 'authorChannelUrl': 'http://www.youtube.com/channel/UCann', 'textDisplay': 'Nice', 'publishedAt': '2020-01-03T00:00:00Z', 'likeCount': 2}," &
            "{'id': 'c1.r1', 'parentId': 'c1', 'videoId': 'aaaaaaaaaaa', 'authorDisplayName': 'Bob', 'authorChannelUrl': 'http://www.youtube.com/channel/UCbob', 'textDisplay': 'Agreed', 'publishedAt': '2020-01-04T00:00:00Z'}," &
            "{'id': 'c2', 'videoId': 'aaaaaaaaaaa', 'authorDisplayName': 'Bob', 'authorChannelUrl': 'http://www.youtube.com/channel/UCbob', 'textDisplay': 'Meow', 'publishedAt': '2020-01-05T00:00:00Z'}]}").Replace("'", """"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        dlg.Dispose()
    End Sub

    Private Function s_In(ByVal sName As String, ByVal ParamArray sLines() As String) As String
        Dim sFile As String = Path.Combine(sFolder, sName)
        File.WriteAllLines(sFile, sLines)
        Return sFile
    End Function

    <Fact>
    Public Sub VideoSearchKeepsMatchingVideosInViewOrder()
        Dim sOut As String = Path.Combine(sFolder, "search.txt")
        Dim iGot As Integer
        YouTubeV3.SearchForYouTubeVideosQuery("cats", "", "viewCount", False, 50, False, False, False, sOut, iGot, New Search)
        Dim sLines() As String = File.ReadAllLines(sOut)
        Assert.Equal(3, sLines.Length)
        Assert.Equal("cats" & vbTab & "bbbbbbbbbbb", String.Join(vbTab, sLines(1).Split(vbTab).Take(2)))
        Assert.Contains("aaaaaaaaaaa", sLines(2))
    End Sub

    <Fact>
    Public Sub VideoDetailsGiveStatisticsAndTopicNames()
        Dim sIn As String = s_In("ids.txt", "YouTube video", "https://www.youtube.com/watch?v=aaaaaaaaaaa", "zzzzzzzzzzz")
        Dim sOut As String = Path.Combine(sFolder, "videos.txt")
        YouTubeV3.GetYouTubeVideoInfoForAllIDsInFile(sIn, 0, False, 0, False, "snippet,statistics,topicDetails", sOut, New Search)
        Dim sAll As String = File.ReadAllText(sOut)
        Assert.Contains("Black cats", sAll)
        Assert.Contains("Pets,/m/0zzz", sAll)
    End Sub

    <Fact>
    Public Sub ChannelStatisticsForChannelIDs()
        Dim sIn As String = s_In("channels.txt", "UCaaaaaaaaaaaaaaaaaaaaaa")
        Dim sOut As String = Path.Combine(sFolder, "channelstats.txt")
        YouTubeV3.GetYouTubeChannelInfoForAllUsernamesInFile(sIn, 1, False, False, 0, "statistics", sOut, New Search)
        Dim sLines() As String = File.ReadAllLines(sOut)
        Assert.StartsWith("UCaaaaaaaaaaaaaaaaaaaaaa" & vbTab & "UCaaaaaaaaaaaaaaaaaaaaaa" & vbTab & "109", sLines(1))
    End Sub

    <Fact>
    Public Sub CommentsWithRepliesThenReplyNetwork()
        Dim sIn As String = s_In("vids.txt", "aaaaaaaaaaa", "bbbbbbbbbbb")
        Dim sOut As String = Path.Combine(sFolder, "comments.txt")
        YouTubeV3.GetCommentThreads(sIn, 0, 100, False, 0, sOut, New Search)
        Dim sLines() As String = File.ReadAllLines(sOut)
        Assert.Equal(4, sLines.Length)
        Assert.Contains("c1.r1", sLines(2))
        Dim iCount As Integer
        Dim sNet As String = YouTubeV3.s_MakeReplyNetworksFromComments(sOut, iCount)
        Assert.Equal({"*Vertices 2", "1 ""Ann""", "2 ""Bob""", "*Arcs", "2 1 1"}, File.ReadAllLines(sNet))
    End Sub

    <Fact>
    Public Sub SubscriptionsOfChannels()
        Dim sIn As String = s_In("subs.txt", "ChannelID", "UCaaaaaaaaaaaaaaaaaaaaaa")
        Dim sOut As String = Path.Combine(sFolder, "subscriptions.txt")
        YouTubeV3.GetYouTubeChannelSubcriptionsForAllIdsInFile(sIn, 0, False, 0, sOut, New Search)
        Assert.Contains("UCbbbbbbbbbbbbbbbbbbbbbb" & vbTab & "Dogs", File.ReadAllText(sOut))
    End Sub

    <Fact>
    Public Sub ClosedCaptionsJoinTheTimedTexts()
        Dim sIn As String = s_In("cc.txt", "aaaaaaaaaaa")
        Dim sOut As String = Path.Combine(sFolder, "captions.txt")
        YouTubeV3.GetYouTubeClosedCaptionsAllIDsInFile(sIn, 0, False, False, 0, sOut, New Search)
        Assert.Contains("Hello cats", File.ReadAllText(sOut))
    End Sub

    <Fact>
    Public Sub OnlyCommentsOfListedVideosAreKept()
        Dim sIDs As String = s_In("keep.txt", "aaaaaaaaaaa")
        Dim sIn As String = s_In("all.txt", "aaaaaaaaaaa" & vbTab & "c1", "bbbbbbbbbbb" & vbTab & "c9")
        Dim sOut As String = Path.Combine(sFolder, "valid.txt")
        YouTubeV3.SelectOnlyValidComments(sIDs, sIn, sOut)
        Assert.Equal({"aaaaaaaaaaa" & vbTab & "c1"}, File.ReadAllLines(sOut))
        Assert.Equal({"bbbbbbbbbbb" & vbTab & "c9"}, File.ReadAllLines(sOut & "_bad.txt"))
    End Sub

End Class
