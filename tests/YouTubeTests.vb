' Runs the YouTube collection and analysis routines end to end and checks the files they write.
' Each test writes tab-separated input into its own temporary folder, calls a YouTubeV3,
' YouTubeComments or SearchYouTube routine with a new Search form, and then reads the output back.
' The constructor rewrites youtube.json under the PELNEREL_WEB_ROOT folder with four videos, four
' channels and four comments, and most expected values are traced from those records. The helpers
' s_In and s_Com let rows be written with '|' in place of tabs. Every test shares that one JSON
' path, and PagesAreFollowedToTheLastPage replaces its contents for the rest of its own run.
Imports PelneRel

''' <summary>
''' The YouTube jobs (YouTubeV3, YouTubeComments, SearchYouTube's v2 feeds): each test writes its input
''' in a temp folder and the YouTube stand-in's data store under PELNEREL_WEB_ROOT/www.googleapis.com/youtube.json, and runs the
''' job's Sub with a real Search form.
''' </summary>
Public Class YouTubeTests
    Implements IDisposable

    ''' <summary>
    ''' A 32-hex-digit GUID ("N" format, no hyphens) makes the folder unique to each test instance.
    ''' Tests can therefore reuse input names such as chv.txt or pv.txt without reading another
    ''' test's leftovers.
    ''' </summary>
    Private ReadOnly sFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "yt" & Guid.NewGuid.ToString("N"))).FullName
    ''' <summary>
    ''' Collects the messages the routines show and supplies queued replies.
    ''' ChannelValuesShorterThanAnIDAreQueriedFirst enqueues "No" and then inspects Messages.
    ''' </summary>
    Private ReadOnly dlg As New DialogAnswers

    ''' <summary>
    ''' Runs before every test, so each test starts from the same JSON even after a test has
    ''' overwritten it. If PELNEREL_WEB_ROOT is unset, Path.Combine receives Nothing and throws, and
    ''' every test fails here.
    ''' </summary>
    Public Sub New()
        Dim sFile As String = Path.Combine(Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT"), "www.googleapis.com", "youtube.json")
        ' File.WriteAllText does not create missing folders, so the googleapis.com subfolder must
        ' exist before the write.
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        ' The JSON is written with single quotes to avoid doubled quotes in VB strings, then every
        ' ' becomes ". No value may contain an apostrophe. Video ddddddddddd lacks channelTitle,
        ' categoryId and viewCount, and video ccccccccccc lacks likeCount and commentCount, so
        ' missing fields are exercised.
        File.WriteAllText(sFile, ("{'videos': [" &
            "{'id': 'aaaaaaaaaaa', 'channelId': 'UCaaaaaaaaaaaaaaaaaaaaaa', 'channelTitle': 'Cat TV', 'title': 'Black cats', 'description': 'cats at night', 'publishedAt': '2020-01-02T00:00:00Z', 'categoryId': '15', 'viewCount': 10, 'likeCount': 1, 'commentCount': 3, 'topicIds': ['/m/068hy', '/m/0zzz'], 'captions': ['Hello cats', 'bye']}," &
            "{'id': 'bbbbbbbbbbb', 'channelId': 'UCaaaaaaaaaaaaaaaaaaaaaa', 'channelTitle': 'Cat TV', 'title': 'More cats', 'description': '', 'publishedAt': '2021-01-02T00:00:00Z', 'categoryId': '15', 'viewCount': 99, 'likeCount': 5, 'commentCount': 0}," &
            "{'id': 'ccccccccccc', 'channelId': 'UCbbbbbbbbbbbbbbbbbbbbbb', 'channelTitle': 'Dogs', 'title': 'Dogs', 'description': 'no felines', 'publishedAt': '2022-01-02T00:00:00Z', 'categoryId': '15', 'viewCount': 500}," &
            "{'id': 'ddddddddddd', 'channelId': 'UCbbbbbbbbbbbbbbbbbbbbbb', 'title': 'Dogs running', 'description': 'a dog', 'publishedAt': '2022-02-02T00:00:00Z', 'likeCount': 1}]," &
            "'channels': [{'id': 'UCaaaaaaaaaaaaaaaaaaaaaa', 'username': 'cattv', 'viewCount': 109, 'subscriberCount': 7, 'videoCount': 2, 'subscriptions': [{'channelId': 'UCbbbbbbbbbbbbbbbbbbbbbb', 'title': 'Dogs', 'description': 'dog channel', 'publishedAt': '2019-05-05T00:00:00Z'}]}," &
            "{'id': 'UCbbbbbbbbbbbbbbbbbbbbbb', 'username': 'dogs'}, {'id': 'UCbob', 'username': 'Bob', 'location': 'US', 'subscriptions': [{'channelId': 'UCaaaaaaaaaaaaaaaaaaaaaa', 'title': 'Cat TV'}]}," &
            "{'id': 'UCann', 'username': 'Ann', 'firstName': 'Ann', 'lastName': 'Lee', 'location': 'GB', 'publishedAt': '2010-01-01T00:00:00Z', 'subscriberCount': 3, 'subscriptions': [{'channelId': 'UCaaaaaaaaaaaaaaaaaaaaaa', 'title': 'Cat TV', 'publishedAt': '2012-01-01T00:00:00Z'}]}]," &
            "'comments': [{'id': 'c1', 'videoId': 'aaaaaaaaaaa', 'authorDisplayName': 'Ann', 'authorChannelUrl': 'http://www.youtube.com/channel/UCann', 'textDisplay': 'Nice', 'publishedAt': '2020-01-03T00:00:00Z', 'likeCount': 2}," &
            "{'id': 'c1.r1', 'parentId': 'c1', 'videoId': 'aaaaaaaaaaa', 'authorDisplayName': 'Bob', 'authorChannelUrl': 'http://www.youtube.com/channel/UCbob', 'textDisplay': 'Agreed', 'publishedAt': '2020-01-04T00:00:00Z'}," &
            "{'id': 'c2', 'videoId': 'aaaaaaaaaaa', 'authorDisplayName': 'Bob', 'authorChannelUrl': 'http://www.youtube.com/channel/UCbob', 'textDisplay': 'Meow', 'publishedAt': '2020-01-05T00:00:00Z'}," &
            "{'id': 'd1', 'videoId': 'ddddddddddd', 'authorDisplayName': 'Ann', 'textDisplay': 'Woof', 'publishedAt': '2022-02-03T00:00:00Z'}]}").Replace("'", """"))
    End Sub

    ''' <summary>
    ''' Only the dialog answers are released. The temporary folder and the JSON file stay on disk.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        dlg.Dispose()
    End Sub

    ''' <summary>A comments file line as GetCommentThreads writes it (two leading columns, 15 in all).</summary>
    Private Shared Function s_Com(ByVal sVideo As String, ByVal sName As String, ByVal sDate As String, Optional ByVal sText As String = "nice one") As String
        ' Column layout: 0 empty, 1 "q", 2 video ID, 3 "id", 4 date, 5 empty, 6 text, 7 author
        ' name, 8 channel URL, 9 to 14 fixed flags and counts. The URL is "UC" plus the name, so
        ' Ann becomes UCAnn (capital A), unlike the fixture's UCann. Pipes stay in the string
        ' until s_In or the caller turns them into tabs.
        Return "|q|" & sVideo & "|id|" & sDate & "||" & sText & "|" & sName & "|http://www.youtube.com/channel/UC" & sName & "|true|0|true|0|none|0"
    End Function

    ''' <summary>
    ''' Every '|' becomes a tab, so an input cell can never hold a literal pipe. Tests that need
    ''' one, such as the "cats|Dogs" query, write the file themselves. Returns the full path for
    ''' passing straight to a routine.
    ''' </summary>
    Private Function s_In(ByVal sName As String, ByVal ParamArray sLines() As String) As String
        Dim sFile As String = Path.Combine(sFolder, sName)
        File.WriteAllLines(sFile, sLines.Select(Function(l) l.Replace("|", vbTab)))
        Return sFile
    End Function

    <Fact>
    Public Sub VideoSearchKeepsMatchingVideosInViewOrder()
        ' Only titles or descriptions containing "cats" match: aaaaaaaaaaa ("Black cats", "cats at
        ' night") and bbbbbbbbbbb ("More cats"). ccccccccccc's "no felines" does not, so there are
        ' 2 rows plus a header.
        Dim sOut As String = Path.Combine(sFolder, "search.txt")
        Dim iGot As Integer
        YouTubeV3.SearchForYouTubeVideosQuery("cats", "", "viewCount", False, 50, False, False, False, sOut, iGot, New Search)
        Dim sLines() As String = File.ReadAllLines(sOut)
        Assert.Equal(3, sLines.Length)
        ' With viewCount ordering, bbbbbbbbbbb (99 views) precedes aaaaaaaaaaa (10 views). The
        ' row's first two columns are the query text and the video ID.
        Assert.Equal("cats" & vbTab & "bbbbbbbbbbb", String.Join(vbTab, sLines(1).Split(vbTab).Take(2)))
        Assert.Contains("aaaaaaaaaaa", sLines(2))
    End Sub

    <Fact>
    Public Sub VideoDetailsGiveStatisticsAndTopicNames()
        ' The file mixes a header-like line, a full watch URL and the unknown ID zzzzzzzzzzz. The
        ' URL must reduce to aaaaaaaaaaa for its title to appear, and the unknown ID must not stop
        ' the run.
        Dim sIn As String = s_In("ids.txt", "YouTube video", "https://www.youtube.com/watch?v=aaaaaaaaaaa", "zzzzzzzzzzz")
        Dim sOut As String = Path.Combine(sFolder, "videos.txt")
        YouTubeV3.GetYouTubeVideoInfoForAllIDsInFile(sIn, 0, False, 0, False, "snippet,statistics,topicDetails", sOut, New Search)
        Dim sAll As String = File.ReadAllText(sOut)
        Assert.Contains("Black cats", sAll)
        ' Topic /m/068hy is output as the name "Pets", while the unlisted /m/0zzz keeps its raw
        ' ID. The two are joined with a comma.
        Assert.Contains("Pets,/m/0zzz", sAll)
    End Sub

    <Fact>
    Public Sub ChannelStatisticsForChannelIDs()
        Dim sIn As String = s_In("channels.txt", "UCaaaaaaaaaaaaaaaaaaaaaa")
        Dim sOut As String = Path.Combine(sFolder, "channelstats.txt")
        YouTubeV3.GetYouTubeChannelInfoForAllUsernamesInFile(sIn, 1, False, False, 0, "statistics", sOut, New Search)
        Dim sLines() As String = File.ReadAllLines(sOut)
        ' Row 1 follows a header. It repeats the value read from the input, then the resolved
        ' channel ID, then the channel's viewCount of 109.
        Assert.StartsWith("UCaaaaaaaaaaaaaaaaaaaaaa" & vbTab & "UCaaaaaaaaaaaaaaaaaaaaaa" & vbTab & "109", sLines(1))
    End Sub

    <Fact>
    Public Sub CommentsWithRepliesThenReplyNetwork()
        Dim sIn As String = s_In("vids.txt", "aaaaaaaaaaa", "zzzzzzzzzzz", "bbbbbbbbbbb")
        Dim sOut As String = Path.Combine(sFolder, "comments.txt")
        ' aaaaaaaaaaa has threads c1 and c2 plus reply c1.r1. zzzzzzzzzzz is unknown and
        ' bbbbbbbbbbb has no comments, so the output is the header plus 3 rows.
        YouTubeV3.GetCommentThreads(sIn, 0, 100, False, 0, sOut, New Search)
        Dim sLines() As String = File.ReadAllLines(sOut)
        Assert.Equal(4, sLines.Length)
        ' Row 2, straight after c1 in row 1, holds the reply c1.r1, so replies follow their parent
        ' thread.
        Assert.Contains("c1.r1", sLines(2))
        Dim iCount As Integer
        Dim sNet As String = YouTubeV3.s_MakeReplyNetworksFromComments(sOut, iCount)
        ' Pajek layout: Ann is vertex 1 and Bob is vertex 2. Bob's reply to Ann's thread c1 is the
        ' single arc "2 1" with weight 1. Bob's own thread c2 adds no arc because nobody replied
        ' to it.
        Assert.Equal({"*Vertices 2", "1 ""Ann""", "2 ""Bob""", "*Arcs", "2 1 1"}, File.ReadAllLines(sNet))
    End Sub

    <Fact>
    Public Sub SubscriptionsOfChannels()
        Dim sIn As String = s_In("subs.txt", "ChannelID", "UCaaaaaaaaaaaaaaaaaaaaaa")
        Dim sOut As String = Path.Combine(sFolder, "subscriptions.txt")
        YouTubeV3.GetYouTubeChannelSubcriptionsForAllIdsInFile(sIn, 0, False, 0, sOut, New Search)
        ' UCaaaaaaaaaaaaaaaaaaaaaa's only subscription is to UCbbbbbbbbbbbbbbbbbbbbbb, titled
        ' Dogs. The header cell ChannelID in column 0 does not produce a row of its own.
        Assert.Contains("UCbbbbbbbbbbbbbbbbbbbbbb" & vbTab & "Dogs", File.ReadAllText(sOut))
    End Sub

    <Fact>
    Public Sub ClosedCaptionsJoinTheTimedTexts()
        Dim sIn As String = s_In("cc.txt", "aaaaaaaaaaa", "bbbbbbbbbbb")
        Dim sOut As String = Path.Combine(sFolder, "captions.txt")
        YouTubeV3.GetYouTubeClosedCaptionsAllIDsInFile(sIn, 0, False, False, 0, sOut, New Search)
        ' The caption texts ['Hello cats', 'bye'] are joined with single spaces. bbbbbbbbbbb has
        ' no captions, yet it still gets a row with an empty caption cell. The first input line is
        ' data here, and the output supplies its own header.
        Assert.Equal({"VideoID|Closed captions", "aaaaaaaaaaa|Hello cats bye", "bbbbbbbbbbb|"}, File.ReadAllLines(sOut).Select(Function(l) l.Replace(vbTab, "|")))
    End Sub

    <Fact>
    Public Sub ClosedCaptionsForTheIDsOfTheFirstColumn()
        Dim sIn As String = s_In("cc1.txt", "aaaaaaaaaaa|Cats at home")
        Dim sOut As String = Path.Combine(sFolder, "captions1.txt")
        YouTubeV3.GetYouTubeClosedCaptionsAllIDsInFile(sIn, 0, False, False, 0, sOut, New Search)
        ' Only column 0 is read as the video ID. The title "Cats at home" in column 1 is not
        ' copied to the output.
        Assert.Equal({"VideoID|Closed captions", "aaaaaaaaaaa|Hello cats bye"}, File.ReadAllLines(sOut).Select(Function(l) l.Replace(vbTab, "|")))
    End Sub

    <Fact>
    Public Sub OnlyCommentsOfListedVideosAreKept()
        Dim sIDs As String = s_In("keep.txt", "aaaaaaaaaaa")
        Dim sIn As String = s_In("all.txt", s_Com("aaaaaaaaaaa", "Ann", "2020"), s_Com("bbbbbbbbbbb", "Bob", "2020"))
        Dim sOut As String = Path.Combine(sFolder, "valid.txt")
        ' A comment is kept when its video ID is in the ID list and sent to sOut & "_bad.txt"
        ' otherwise. Neither input has a header, and each file receives exactly one line.
        YouTubeV3.SelectOnlyValidComments(sIDs, sIn, sOut)
        Assert.Equal({s_Com("aaaaaaaaaaa", "Ann", "2020").Replace("|", vbTab)}, File.ReadAllLines(sOut))
        Assert.Equal({s_Com("bbbbbbbbbbb", "Bob", "2020").Replace("|", vbTab)}, File.ReadAllLines(sOut & "_bad.txt"))
    End Sub

    <Fact>
    Public Sub CommentersReplacedByTheirVideosQuery()
        Dim sIn As String = s_In("q.comments.txt", "VideoID|Author", "aaaaaaaaaaa|UCann", "zzzzzzzzzzz|UCbob")
        Dim sVid As String = s_In("qvideos.txt", "Search|VideoID", """cats""|aaaaaaaaaaa")
        ' The author cell of a comment row is replaced by the search query of its video, with the
        ' surrounding quotes of ""cats"" removed. zzzzzzzzzzz has no video row, so UCbob stays as
        ' it was.
        YouTubeV3.YouTubeConvertCommentIDsToQueryNames({sIn}, 1, 2, sVid, 1, 2)
        Assert.Equal({"VideoID" & vbTab & "Author", "aaaaaaaaaaa" & vbTab & "cats", "zzzzzzzzzzz" & vbTab & "UCbob"}, File.ReadAllLines(sIn))
        ' The input is rewritten in place, and a copy is kept with .txt replaced by .bak.
        Assert.True(File.Exists(Path.Combine(sFolder, "q.comments.bak")))
    End Sub

    <Fact>
    Public Sub CommentsGetTheChannelOfTheirVideo()
        Dim sIn As String = s_In("ch.txt", "A|B|VideoID", "x|y|aaaaaaaaaaa", "x|y|zzzzzzzzzzz")
        Dim sVid As String = s_In("chv.txt", "VideoID|Date|ChannelId|Cat|Title|Descr|ChannelTitle", "aaaaaaaaaaa|2020|UCa|15|t|d|Cat TV")
        Dim sOut As String = Path.Combine(sFolder, "chout.txt")
        ' The video ID is read from input column 2. In the video file, the ID is column 0, the
        ' channel ID column 2 and the channel title column 6, matching the header in the row
        ' above.
        YouTubeV3.YouTubeMatchVideoIDsWithChannelNames(sIn, 2, sVid, 0, 2, 6, sOut, New Search)
        ' For a matched video, the first two cells become the channel ID and channel name, and the
        ' header cells are renamed the same way. The unmatched zzzzzzzzzzz row is written
        ' unchanged.
        Assert.Equal({"ChannelId|ChannelName|VideoID", "UCa|Cat TV|aaaaaaaaaaa", "x|y|zzzzzzzzzzz"}, File.ReadAllLines(sOut).Select(Function(l) l.Replace(vbTab, "|")))
    End Sub

    <Fact>
    Public Sub CommentLinesNumberedByTheirVideo()
        Dim sIn As String = s_In("num.txt", "x|aaaaaaaaaaa", "aaaaaaaaaaa|first", "y|bbbbbbbbbbb")
        Dim sNum As String = s_In("nums.txt", "7|aaaaaaaaaaa")
        Dim sOut As String = Path.Combine(sFolder, "numout.txt")
        ' The video ID is read from the second column of each line, and the number from the first
        ' column of the numbers file. A match gets the number prefixed: "x|aaaaaaaaaaa" becomes
        ' "7|x|aaaaaaaaaaa".
        YouTubeV3.NumberLinesInFileBasedOnVideoIDInLine(sIn, sNum, sOut)
        Assert.Equal({"7" & vbTab & "x" & vbTab & "aaaaaaaaaaa"}, File.ReadAllLines(sOut))
        ' "aaaaaaaaaaa|first" fails because its second column is not a listed ID, and
        ' "y|bbbbbbbbbbb" fails because bbbbbbbbbbb has no number. Both go to the _bad file.
        Assert.Equal(2, File.ReadAllLines(sOut & "_bad.txt").Length)
    End Sub

    <Fact>
    Public Sub OneCommentKeptPerCommenter()
        Dim sSub As String = Directory.CreateDirectory(Path.Combine(sFolder, "one")).FullName
        File.WriteAllLines(Path.Combine(sSub, "c.txt"), {"v1" & vbTab & "Ann", "v2" & vbTab & "Ann", "v3" & vbTab & "Bob"})
        ' For each matching file, only the first line per user in column 1 is kept. Ann's later
        ' line v2 is dropped.
        YouTubeV3.AllowOnlyOnePostFromEachUser(sSub, "*.txt", 1)
        Assert.Equal({"v1" & vbTab & "Ann", "v3" & vbTab & "Bob"}, File.ReadAllLines(Path.Combine(sSub, "c.txt")))
        ' The untouched input is kept beside it as c_original.txt with all 3 lines.
        Assert.Equal(3, File.ReadAllLines(Path.Combine(sSub, "c_original.txt")).Length)
    End Sub

    <Fact>
    Public Sub VideoStatisticsByCategoryTopicAndGender()
        Dim sIn As String = s_In("gt.txt", "ID|Gender|Cat|x|Title|Descr|Views|Likes|Dislikes|Comments|Topics|Related",
                                 "a|F|15|x|t|d|100|10|1|5|Pets|", "b|M|15|x|t|d|400|20|2|4||Pets", "c|F|10|x|t|d|0|0|0|0|Music|")
        Dim sOut As String = Path.Combine(sFolder, "gtout.txt")
        ' The gender is column 1 and the statistics start at column 6 (Views). Topics are read
        ' from column 10, and the Related column 11 also counts.
        YouTubeV3.YouTubeVideoInfoGenderByChannelTopicAnalysis(sIn, 1, 6, 10, 2, sOut, New Search)
        Dim sLines() As String = File.ReadAllLines(sOut)
        ' Category 15 over all genders comes first, with an empty gender cell, ahead of the
        ' per-gender rows.
        Assert.StartsWith("15" & vbTab & vbTab & "200.25" & vbTab, sLines(1))
        ' The F row for category 15 holds only video a, so its first statistic is a's 100 views.
        Assert.StartsWith("15" & vbTab & "F" & vbTab & "100.00", sLines(2))
        ' Video b lists Pets only in its Related column, yet it still forms a Pets row for M with
        ' its 400 views.
        Assert.StartsWith("Pets" & vbTab & "M" & vbTab & "400.00", sLines.First(Function(l) l.StartsWith("Pets" & vbTab & "M")))
        ' Category 10's only video, c, has zero in every statistic, and no row may start with that
        ' category.
        Assert.DoesNotContain(sLines, Function(l) l.StartsWith("10" & vbTab))
    End Sub

    <Fact>
    Public Sub CommenterGendersByVideo()
        Dim sIn As String = s_In("gc.txt", "Video|Name", "aaaaaaaaaaa|Ann Smith", "aaaaaaaaaaa|John X", "aaaaaaaaaaa|Zork", "bbbbbbbbbbb|Mary")
        Dim sOut As String = Path.Combine(sFolder, "gcout.txt")
        ' Names are read from column 1 and videos from column 0. The lower-case lists match
        ' capitalised first names such as "Ann Smith" and "John X". "Zork" matches neither list.
        YouTubeV3.GenderVideosByCommenters(sIn, 1, 0, s_In("male.txt", "john"), s_In("female.txt", "ann", "mary"), False, sOut, New Search)
        ' The columns are female, male, unknown, female plus male, and female share. For
        ' aaaaaaaaaaa: 1 female (Ann), 1 male (John), 1 unknown (Zork), so 2 gendered and a share
        ' of 1/2 = 0.5000. For bbbbbbbbbbb: Mary only, so 1/1.
        Assert.Equal({"aaaaaaaaaaa|1|1|1|2|0.5000", "bbbbbbbbbbb|1|0|0|1|1.0000"}, File.ReadAllLines(sOut).Skip(1).Select(Function(l) l.Replace(vbTab, "|")))
    End Sub

    <Fact>
    Public Sub PronounsByVideoThenTimeSeries()
        Dim sVid As String = s_In("pv.txt", "Search|VideoID|PublishedAt|ChannelId|ChannelTitle|Title|Description",
                                  "q|aaaaaaaaaaa|2020-01-02T00:00:00Z|UCa|Cat TV|t|d", "q|bbbbbbbbbbb|2020-02-02T00:00:00Z|UCa|Cat TV|t|d", "q|ccccccccccc|2020-03-02T00:00:00Z|UCa|Cat TV|t|d")
        Dim sCom As String = s_In("pc.txt", "h", s_Com("aaaaaaaaaaa", "Ann", "2020", "I like it"), s_Com("aaaaaaaaaaa", "Bob", "2020", "they are cats"),
                                  s_Com("bbbbbbbbbbb", "Ann", "2020", "I am here"), s_Com("ccccccccccc", "Ann", "2020", "we are cats"), s_Com("ccccccccccc", "Bob", "2020", "ok"))
        Dim sBase As String = Path.Combine(sFolder, "pron")
        YouTubeV3.YouTubePronounAnalysis({sCom}, sVid, 1, sBase, New Search)
        Dim sByVideo() As String = File.ReadAllLines(sBase & "ByVideo.txt")
        ' The output is a header plus one row per video in the video file, all three belonging to
        ' channel UCa.
        Assert.Equal(4, sByVideo.Length)
        ' Columns 0 and 5 are the video ID and channel title. Column 6 holds aaaaaaaaaaa's 2
        ' comments, and columns 16 and 23 both hold 0.50000.
        Assert.Equal({"aaaaaaaaaaa", "Cat TV", "2", "1", "0.50000", "0.50000"}, {0, 5, 6, 7, 16, 23}.Select(Function(i) sByVideo(1).Split(vbTab)(i)))
        ' The channel row counts its 3 videos.
        Assert.StartsWith("UCa" & vbTab & "Cat TV" & vbTab & "3" & vbTab, File.ReadAllLines(sBase & "ByChannel.txt")(1))
        YouTubeV3.YouTubePronounsTimeSeriesAnalysis(sBase & "ByVideo.txt", 1, sBase & "Series.txt")
        Assert.Equal("UCa" & vbTab & "Cat TV" & vbTab & "3" & vbTab & "-0.500000", File.ReadAllLines(sBase & "Series.txt")(1))
        ' The second argument changes the grouping, and the channel row's count drops from 3 to 1.
        YouTubeV3.YouTubePronounsTimeSeriesAnalysis(sBase & "ByVideo.txt", 2, sBase & "Series2.txt")
        Assert.StartsWith("UCa" & vbTab & "Cat TV" & vbTab & "1" & vbTab, File.ReadAllLines(sBase & "Series2.txt")(1))
        ' With no video file, the output name gets "ByVideo1Months.txt" appended, and rows are
        ' still built for the three commented videos.
        YouTubeV3.YouTubePronounAnalysis({sCom}, "", 1, sBase & "NoDates", New Search)
        Assert.Equal(4, File.ReadAllLines(sBase & "NoDatesByVideo1Months.txt").Length)
    End Sub

    <Fact>
    Public Sub FrequentCommentersSummarised()
        Dim sSub As String = Directory.CreateDirectory(Path.Combine(sFolder, "cs")).FullName
        File.WriteAllLines(Path.Combine(sSub, "a.comments.txt"), {"h", s_Com("aaaaaaaaaaa", "Ann", "2020-01-03"), s_Com("aaaaaaaaaaa", "Ann", "2020-01-04"),
                                                                  s_Com("bbbbbbbbbbb", "Ann", "2020-01-05"), s_Com("bbbbbbbbbbb", "Bob", "2020-01-05")}.Select(Function(l) l.Replace("|", vbTab)))
        ' Commenters are ranked across the folder's comment files. The 2 is passed alongside the
        ' base name Top.txt, whose stem prefixes each output name.
        YouTubeV3.YouTubeCommenterStats(sSub, 2, Path.Combine(sSub, "Top.txt"), New Search)
        ' Ann has 3 comments and is listed by her channel URL (UCAnn, from s_Com), ahead of Bob's
        ' 1.
        Assert.Equal("http://www.youtube.com/channel/UCAnn" & vbTab & "3", File.ReadAllLines(Path.Combine(sSub, "TopCommenterFreq.txt"))(1))
        ' Only Ann is summarised: 3 comments on 2 distinct videos (aaaaaaaaaaa and bbbbbbbbbbb),
        ' then a 1, then her first and last comment dates, 2020-01-03 and 2020-01-05.
        Assert.Equal({"http://www.youtube.com/channel/UCAnn|Ann|3|2|1|2020-01-03|2020-01-05"}, File.ReadAllLines(Path.Combine(sSub, "TopSelectedCommentersSummary.txt")).Skip(1).Select(Function(l) l.Replace(vbTab, "|")))
    End Sub

    <Fact>
    Public Sub LongTermCommenterStatisticsLeaveOutOwnChannel()
        ' Each line is an s_Com row followed by video date, title, description, channel ID and
        ' channel title. Ann's comment on ccccccccccc sits on channel UCAnn, which equals her own
        ' comment URL's channel.
        Dim sIn As String = s_In("lt.txt", "h", s_Com("aaaaaaaaaaa", "Ann", "2020-01-03") & "|2020-01-01|t|d|UCa|Cat TV", s_Com("bbbbbbbbbbb", "Ann", "2020-01-13") & "|2020-01-03|t|d|UCb|Dogs",
                                 s_Com("ccccccccccc", "Ann", "2020-02-13") & "|2020-01-03|t|d|UCAnn|Ann's", s_Com("aaaaaaaaaaa", "Bob", "2020-01-02") & "|2020-01-01|t|d|UCa|Cat TV")
        Dim sOut As String = Path.Combine(sFolder, "ltout.txt")
        YouTubeV3.YouTubeCommenterLongTermStats(sIn, sOut, New Search)
        ' Ann's own-channel comment is left out, leaving 2 comments, 2 videos and 2 channels. 10
        ' is the span from 01-03 to 01-13. 6.00 is the mean gap from video date to comment: (2 +
        ' 10) / 2. Bob has one comment, a 0 span and a 1-day gap.
        Assert.Equal({"Ann|UCAnn|Cat TV|2|2|2|10|6.00", "Bob|UCBob|Cat TV|1|1|1|0|1.00"}, File.ReadAllLines(sOut).Skip(1).Select(Function(l) l.Replace(vbTab, "|")))
    End Sub

    <Fact>
    Public Sub SummaryGetsVideoDateAndTitle()
        Dim sSub As String = Directory.CreateDirectory(Path.Combine(sFolder, "mv")).FullName
        File.WriteAllLines(Path.Combine(sSub, "catvideos.txt"), {"Search" & vbTab & "VideoID", "q|aaaaaaaaaaa|2020-01-02|UCa|Cat TV|Black cats|night".Replace("|", vbTab)})
        Dim sIn As String = s_In("sum.txt", "A|B|VideoID", "x|y|aaaaaaaaaaa", "x|y|bbbbbbbbbbb", "x|y|short")
        Dim sOut As String = Path.Combine(sFolder, "sumout.txt")
        YouTubeV3.YouTubeMergeSummaryVideoDateTitle(sIn, sSub, sOut, New Search)
        Assert.Equal({"A|B|VideoID|VidDate|Title|Descr|ChannelId|ChannelName", "x|y|aaaaaaaaaaa|2020-01-02|Black cats|night|UCa|Cat TV", "x|y|bbbbbbbbbbb"}, File.ReadAllLines(sOut).Select(Function(l) l.Replace(vbTab, "|")))
    End Sub

    <Fact>
    Public Sub CommenterReportsLeaveOutSelfComments()
        Dim sCom As String = Directory.CreateDirectory(Path.Combine(sFolder, "rc")).FullName
        Dim sVid As String = Directory.CreateDirectory(Path.Combine(sFolder, "rv")).FullName
        File.WriteAllLines(Path.Combine(sCom, "a.comments.txt"), {"h", s_Com("aaaaaaaaaaa", "Ann", "2020-01-03"), s_Com("aaaaaaaaaaa", "Ann", "2020-01-04"),
                                                                  s_Com("ccccccccccc", "Ann", "2020-01-05"), s_Com("aaaaaaaaaaa", "Cat", "2020-01-05")}.Select(Function(l) l.Replace("|", vbTab)))
        ' Video aaaaaaaaaaa belongs to UCCat and ccccccccccc to UCDog. Cat's comment URL is UCCat,
        ' so Cat's comment is on its own channel's video.
        File.WriteAllLines(Path.Combine(sVid, "catVideos.txt"), {"h", "q|aaaaaaaaaaa|2020-01-01T00:00:00|UCCat|Cat TV|Cats|d", "q|ccccccccccc|2020-01-02T00:00:00|UCDog|Dogs|Dogs|d"}.Select(Function(l) l.Replace("|", vbTab)))
        Dim clsComments As New YouTubeComments
        clsComments.Initialise(sCom, sVid, New Search)
        clsComments.ReportChannelsAndVideosPerUser(Path.Combine(sFolder, "users.txt"))
        ' Cat's only comment is on its own video, so it counts for nothing and Cat gets zeros.
        ' UCDog appears with zeros only because it owns a video. Ann gets 2 in each count:
        ' channels UCCat and UCDog, and videos aaaaaaaaaaa and ccccccccccc.
        Assert.Equal({"UCAnn|Ann|2|2|2", "UCCat|Cat|0|0|0", "UCDog|Dogs|0|0|0"}, File.ReadAllLines(Path.Combine(sFolder, "users.txt")).Skip(1).Select(Function(l) l.Replace(vbTab, "|")))
        clsComments.SaveGapFrequencyList(Path.Combine(sFolder, "gaps.txt"))
        ' Gaps are days from video publication to comment. Ann: 01-01 to 01-03 is 2, 01-01 to
        ' 01-04 is 3, and 01-02 to 01-05 is 3, giving 2 once and 3 twice. Cat's 4-day self comment
        ' is not counted.
        Assert.Equal({"2|1", "3|2"}, File.ReadAllLines(Path.Combine(sFolder, "gaps.txt")).Skip(1).Select(Function(l) l.Replace(vbTab, "|")))
        clsComments.SaveChannelCountFrequencyList(Path.Combine(sFolder, "chans.txt"))
        ' Users by number of channels commented on: Cat and UCDog with 0, Ann with 2.
        Assert.Equal({"0|2", "2|1"}, File.ReadAllLines(Path.Combine(sFolder, "chans.txt")).Skip(1).Select(Function(l) l.Replace(vbTab, "|")))
        clsComments.SaveCommentListPlusInfo(Path.Combine(sFolder, "list.txt"))
        ' The channel owner's name comes out as "Cat", the commenter name seen for UCCat, not the
        ' video file's "Cat TV".
        Assert.Equal("nice one|UCAnn|Ann|aaaaaaaaaaa|UCCat|Cat", File.ReadAllLines(Path.Combine(sFolder, "list.txt"))(1).Replace(vbTab, "|"))
        clsComments.SaveWatchBurstFrequencies(Path.Combine(sFolder, "bursts.txt"))
        Assert.Equal({"1|3|1|3|3", "2|0|1|0|0"}, File.ReadAllLines(Path.Combine(sFolder, "bursts.txt")).Skip(1).Select(Function(l) l.Replace(vbTab, "|")))
    End Sub

    <Fact>
    Public Sub V2CommentsOldestFirstWithCommenterProfiles()
        Dim sIn As String = s_In("v2ids.txt", "https://www.youtube.com/watch?v=aaaaaaaaaaa", "zzzzzzzzzzz")
        Dim sOut As String = Path.Combine(sFolder, "v2comments.txt")
        ' The True flags ask for commenter profiles, which is why Ann's first and last names and
        ' join date appear in the row.
        SearchYouTube.GetYouTubeComments(sIn, True, False, True, False, 0, sOut, sOut & ".info.txt", New Search)
        Dim sLines() As String = File.ReadAllLines(sOut)
        ' aaaaaaaaaaa's three comments (c1, c1.r1 and c2) follow a header. zzzzzzzzzzz has none.
        Assert.Equal(4, sLines.Length)
        ' The comment ID becomes a gdata-style comments URL, followed by the comment date.
        Assert.StartsWith("aaaaaaaaaaa" & vbTab & "http://gdata.youtube.com/feeds/api/videos/aaaaaaaaaaa/comments/c1" & vbTab & "2020-01-03", sLines(1))
        Assert.EndsWith("Nice" & vbTab & "Ann" & vbTab & "http://gdata.youtube.com/feeds/api/users/Ann" & vbTab & "Ann" & vbTab & "Ann" & vbTab & "Lee" & vbTab & "2010-01-01T00:00:00Z", String.Join(vbTab, sLines(1).Split(vbTab).Take(12)))
        ' The info file's title cell wraps the video title as "Comments on 'Black cats'", and the
        ' row ends with the commentCount of 3.
        Assert.Equal("aaaaaaaaaaa" & vbTab & "Comments on 'Black cats'", String.Join(vbTab, File.ReadAllLines(sOut & ".info.txt")(1).Split(vbTab).Take(2)))
        Assert.EndsWith(vbTab & "3", File.ReadAllLines(sOut & ".info.txt")(1))
        ' Only aaaaaaaaaaa gets an info row. The unknown zzzzzzzzzzz adds nothing after the
        ' header.
        Assert.Equal(2, File.ReadAllLines(sOut & ".info.txt").Length)
    End Sub

    <Fact>
    Public Sub V2SearchesSaveMatchingVideos()
        Dim sIn As String = s_In("v2q.txt", "cats", "", "nothing matches this")
        Dim sOut As String = Path.Combine(sFolder, "v2videos.txt")
        ' The three lines are a matching query, an empty line and a query that matches nothing.
        SearchYouTube.GetYouTubeVideosForAllSearchesInFile(sIn, False, False, False, False, 0, sOut & ".ids.txt", sOut, New Search)
        ' The ID list has no header and holds only the "cats" matches. Neither the empty line nor
        ' the non-matching query adds IDs.
        Assert.Equal({"aaaaaaaaaaa", "bbbbbbbbbbb"}, File.ReadAllLines(sOut & ".ids.txt"))
        ' The channel is given by its username, cattv, and its gdata user URL. 10 and 3 are
        ' aaaaaaaaaaa's viewCount and commentCount.
        Assert.Equal("cats|aaaaaaaaaaa|2020-01-02T00:00:00Z|2020-01-02T00:00:00Z|Black cats|http://www.youtube.com/watch?v=aaaaaaaaaaa|cattv|http://gdata.youtube.com/feeds/api/users/cattv|0|1|1|1|0|10|3|0|",
                     File.ReadAllLines(sOut)(1).Replace(vbTab, "|"))
    End Sub

    <Fact>
    Public Sub V2UserProfilesAndAnUnknownUser()
        Dim sIn As String = s_In("v2users.txt", "Ann", "nobody")
        Dim sOut As String = Path.Combine(sFolder, "v2users.out.txt")
        ' Ann's profile gives names Ann and Lee, the join date twice, location GB and
        ' subscriberCount 3. The unknown user "nobody" leaves an empty line rather than being
        ' skipped.
        SearchYouTube.PrintAllYouTubeUsersInfo(sIn, -1, False, False, 0, sOut, New Search)
        Assert.Equal({"Ann|Ann|Lee|2010-01-01T00:00:00Z|2010-01-01T00:00:00Z|Ann|GB|0|0|3||http://gdata.youtube.com/feeds/api/users/Ann", ""}, File.ReadAllLines(sOut).Skip(1).Select(Function(l) l.Replace(vbTab, "|")))
    End Sub

    <Fact>
    Public Sub V2SubscriptionsOfUsers()
        ' Only the first column names the user, so "x" is ignored.
        Dim sIn As String = s_In("v2subs.txt", "Ann" & vbTab & "x", "cattv")
        Dim sOut As String = Path.Combine(sFolder, "v2subs.out.txt")
        SearchYouTube.GetSubscriptionsForYouTubeUsers(sIn, sOut, New Search, 0)
        ' Subscribed channel IDs are replaced by the usernames from the channels list, so
        ' UCaaaaaaaaaaaaaaaaaaaaaa becomes cattv. The title is prefixed "Activity of: ".
        Assert.Equal({"Ann|cattv|2012-01-01T00:00:00Z|2012-01-01T00:00:00Z|Activity of: Cat TV", "cattv|dogs|2019-05-05T00:00:00Z|2019-05-05T00:00:00Z|Activity of: Dogs"}, File.ReadAllLines(sOut).Skip(1).Select(Function(l) l.Replace(vbTab, "|")))
    End Sub

    <Fact>
    Public Sub V2VideoDetailsAndABadVideoID()
        Dim sIn As String = s_In("v2vid.txt", "aaaaaaaaaaa", "zzzzzzzzzzz")
        Dim sOut As String = Path.Combine(sFolder, "v2vid.out.txt")
        ' The False, 0 arguments come before the output path. Only the unknown zzzzzzzzzzz is
        ' meant to fail.
        SearchYouTube.GetYouTubeVideoInfoForAllIDsInFile(sIn, False, 0, sOut, New Search)
        ' The unknown zzzzzzzzzzz still gets a row, with -1 in the numeric cells and empty text
        ' cells, so output rows stay aligned with input IDs.
        Assert.Equal({"aaaaaaaaaaa|10|3|1|2|3|5|Black cats|cats at night|15|cattv|1|0|0|2020-01-02T00:00:00Z|0", "zzzzzzzzzzz|-1|-1|0|0|0|0|||||-1|-1|-1||-1"},
                     File.ReadAllLines(sOut).Skip(1).Select(Function(l) l.Replace(vbTab, "|")))
    End Sub

    <Fact>
    Public Sub V2RandomCommentVideoAndCommentedVideoPerQuery()
        Dim sIn As String = s_In("v2rq.txt", "Black")
        Dim sOut As String = Path.Combine(sFolder, "v2rq.out.txt")
        SearchYouTube.GetRandomCommentPerQuery(sIn, False, False, False, 0, sOut, sOut & ".comments.txt", sOut & ".ids.txt", sOut & ".urls.txt", New Search)
        ' "Black" matches only "Black cats", so both counts are 1, and the row then gives
        ' aaaaaaaaaaa's date and its count of 3 comments.
        Assert.StartsWith("Black|1|1|aaaaaaaaaaa|2020-01-02T00:00:00Z|3|3|1|1|", File.ReadAllLines(sOut)(1).Replace(vbTab, "|"))
        SearchYouTube.GetYouVideoAndUserInfoForOneMatchToAllSearchesInFile(sIn, False, False, False, 0, sOut & ".2.txt", sOut & ".ids2.txt", sOut & ".urls2.txt", New Search)
        Assert.StartsWith("Black|1|1|aaaaaaaaaaa|", File.ReadAllLines(sOut & ".2.txt")(1).Replace(vbTab, "|"))
        ' "Dogs" matches ccccccccccc and ddddddddddd. Only ddddddddddd has both a comment ("Woof")
        ' and a like, so it is the video reported.
        SearchYouTube.FindVideosWithOneCommentAndOneRating(s_In("v2dogs.txt", "Dogs"), 0, sOut & ".3.txt", New Search)
        Assert.StartsWith("Dogs|2|2|Woof|ddddddddddd|", File.ReadAllLines(sOut & ".3.txt")(1).Replace(vbTab, "|"))
    End Sub

    <Fact>
    Public Sub V2CommenterNetworksPerVideo()
        Dim sIn As String = s_In("v2net.txt", "aaaaaaaaaaa")
        Dim sBase As String = Path.Combine(sFolder, "v2net")
        Dim sInfo As String = ""
        ' Looks up Ann's profile on its own before the network run. The result left in sInfo is
        ' not checked.
        SearchYouTube.GetYouTubeUserInfo("Ann", True, False, Nothing, 0, sInfo, "")
        SearchYouTube.GetAllCommenterNetworks(sIn, 0, sBase, New Search)
        ' The log's last row names the video, the base path, a 1, and the 2 users who commented:
        ' Ann and Bob.
        Assert.Equal("aaaaaaaaaaa|" & sBase & "|1|2", File.ReadAllLines(sBase & "UserCountAndLog.txt").Last().Replace(vbTab, "|"))
        ' Bob and Ann both subscribe to cattv, and each subscriber row starts with user then
        ' subscribed username.
        Assert.Equal({"Bob|cattv", "Ann|cattv"}, File.ReadAllLines(sBase & "1Subscriptions.txt").Skip(1).Select(Function(l) String.Join("|", l.Split(vbTab).Take(2))))
        ' Users 1 and 2 share a subscription, so the Pajek file links them with weight 10.0 and
        ' colour Black.
        Assert.Contains(" 1 2 10.0 ic Black", File.ReadAllLines(sBase & "1SubscriptionsInCommon.net"))
        ' Bob's reply "Agreed" is written with Bob's user URL followed by Ann's, the author of the
        ' parent comment.
        Assert.Contains("users/Bob|http://gdata.youtube.com/feeds/api/users/Ann|Agreed", File.ReadAllText(sBase & "1CommentsAndReplies.txt").Replace(vbTab, "|"))
        ' Ann's location GB becomes the node label "Loc:GB".
        Assert.Contains("Ann|Loc:GB", File.ReadAllLines(sBase & "1Subscriptions.NodeInfo.txt").Select(Function(l) l.Replace(vbTab, "|")))
    End Sub

    <Fact>
    Public Sub V2VideoAndPublisherSummary()
        Dim sCells() As String = Enumerable.Repeat("", 42).ToArray()
        ' A single 42-column row is filled only where the summary reads: video ID, date, age 30,
        ' gender "f", location, relationship status, 100 views and 7 subscribers.
        sCells(0) = "aaaaaaaaaaa" : sCells(1) = "2020-01-01" : sCells(24) = "30" : sCells(27) = "f" : sCells(31) = "Leeds, UK" : sCells(34) = "single" : sCells(38) = "100" : sCells(40) = "7"
        Dim sIn As String = s_In("v2sum.txt", "header", String.Join("|", sCells))
        Dim sOut As String = Path.Combine(sFolder, "v2sum.out.txt")
        ' The reference date 2021-01-01 is 366 days after the 2020-01-01 video date, since 2020 is
        ' a leap year. A publisher aged 30 now was 29 at publication.
        SearchYouTube.SummariseYouTubeInfo(sIn, New Date(2021, 1, 1), sOut, New Search)
        Dim sAll As String = File.ReadAllText(sOut).Replace(vbTab, "|")
        ' "Leeds, UK" is counted under UK, and one value gives the same mean and median of 100.
        For Each sPart As String In {"Male|0|Female|1|Unknown|0", "UK|1", "single|1", "Publisher age at publication|Count" & vbCrLf & "29|1", "366|1", "ViewCount Mean|100|Median|100"}
            Assert.Contains(sPart.Replace(vbCrLf, Environment.NewLine), sAll)
        Next
        ' Subscriber counts go to a separate file named from the output path without its extension
        ' plus "_SubscriberCount.txt".
        Assert.Equal({"7"}, File.ReadAllLines(Path.Combine(sFolder, "v2sum.out_SubscriberCount.txt")))
    End Sub

    <Fact>
    Public Sub V2CommentersListedAndNetworked()
        ' Columns are video, four fillers, text, name and user URI. A comments twice on v1 and
        ' once on v2, while B and C each comment once.
        Dim sIn As String = s_In("v2c.txt", "h", "v1|c|p|u|t|x|A|uA", "v1|c|p|u|t|y|A|uA", "v1|c|p|u|t|z|B|uB", "v2|c|p|u|t|w|A|uA", "v2|c|p|u|t|w|C|uC")
        Dim sOut As String = Path.Combine(sFolder, "v2c.out.txt")
        SearchYouTube.ListCommenterInfo(sIn, 2, sOut & ".byvideo.txt", sOut, sOut & ".net")
        Assert.Equal(5, File.ReadAllLines(sOut & ".byvideo.txt").Length)
        ' One row per commenter, holding a count and that commenter's first comment: A gets 2, B
        ' and C get 1.
        Assert.Equal({"2|v1|c|p|u|t|x|A|uA", "1|v1|c|p|u|t|z|B|uB", "1|v2|c|p|u|t|w|C|uC"}, File.ReadAllLines(sOut).Skip(1).Select(Function(l) l.Replace(vbTab, "|")))
        SearchYouTube.MakeVideoNetworkFromComments(sIn, sOut & ".pervideo.txt", sOut & ".videos.net")
        ' Only uA commented on more than one video, so only uA appears, once for each of v1 and
        ' v2.
        Assert.Equal({"uA|v1", "uA|v2"}, File.ReadAllLines(sOut & ".pervideo.txt").Skip(1).Select(Function(l) l.Replace(vbTab, "|")))
    End Sub

    <Fact>
    Public Sub V2RandomCommentsSummarised()
        Dim sIn As String = s_In("v2rs.txt", "h", "cats|2|5|vid|pub|4|10|2|1|text|Ann|Ann|Lee|2010|2011|Ann TV|GB|40|9|3|2012|uri", "dogs|1|1|vid|pub|0|0|0|0|")
        Dim sOut As String = Path.Combine(sFolder, "v2rs.out.txt")
        SearchYouTube.GetRandomCommentPerQuerySummarise(sIn, sOut, sOut & ".commenters.txt")
        ' The dogs row's counts are all zero, and -1 is written in place of its ratio.
        Assert.Equal({"cats|2|5|4|10|2|1|0.2500", "dogs|1|1|0|0|0|0|-1"}, File.ReadAllLines(sOut).Skip(1).Select(Function(l) l.Replace(vbTab, "|")))
        ' Only the cats row carries commenter details, so the dogs row is absent from the
        ' commenters file.
        Assert.Equal({"cats|2|5|4|10|2|1|4|-1|-1|40|3"}, File.ReadAllLines(sOut & ".commenters.txt").Skip(1).Select(Function(l) l.Replace(vbTab, "|")))
    End Sub

    <Fact>
    Public Sub V2LastLinesOfCommenterFiles()
        Dim sSub As String = Directory.CreateDirectory(Path.Combine(sFolder, "last")).FullName
        File.WriteAllLines(Path.Combine(sSub, "net1Comments.txt"), Enumerable.Range(1, 17).Select(Function(i) "line" & i))
        File.WriteAllLines(Path.Combine(sSub, "net1CommentsAndReplies.txt"), {"other"})
        ' Only files ending in Comments.txt count, so net1CommentsAndReplies.txt contributes
        ' nothing.
        SearchYouTube.ExtractLastNLinesInEachYouTubeCommenterFile(sSub, Path.Combine(sFolder, "last.txt"))
        Dim sLines() As String = File.ReadAllLines(Path.Combine(sFolder, "last.txt"))
        Assert.Equal(15, sLines.Length)
        ' The last 15 of the 17 lines are kept, so the first is line3, prefixed by the file name
        ' without extension.
        Assert.Equal("net1Comments" & vbTab & "line3", sLines(0))
    End Sub

    <Fact>
    Public Sub PagesAreFollowedToTheLastPage()
        ' "D10" pads to 10 digits, making "p" plus 10 digits an 11-character ID, the same length
        ' as the fixture's video IDs.
        Dim sIds() As String = Enumerable.Range(1, 101).Select(Function(i) "p" & i.ToString("D10")).ToArray()
        ' Writes 51 videos, 51 subscriptions and 101 comments, all on sIds(0). Each count is one
        ' more than a multiple of 50, so the last item exists only on a later page.
        File.WriteAllText(Path.Combine(Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT"), "www.googleapis.com", "youtube.json"), ("{'videos': [" &
            String.Join(",", sIds.Take(51).Select(Function(s) "{'id': '" & s & "', 'channelId': 'UCpppppppppppppppppppppp', 'title': 'cat " & s & "', 'publishedAt': '2020-01-02T00:00:00Z'}")) &
            "], 'channels': [{'id': 'UCpppppppppppppppppppppp', 'username': 'pager', 'subscriptions': [" & String.Join(",", sIds.Take(51).Select(Function(s) "{'channelId': 'UC" & s & "'}")) & "]}]," &
            "'comments': [" & String.Join(",", sIds.Select(Function(s) "{'id': '" & s & "', 'videoId': '" & sIds(0) & "', 'authorDisplayName': 'Ann', 'textDisplay': 'hi', 'publishedAt': '2020-01-03T00:00:00Z'}")) & "]}").Replace("'", """"))
        Dim sOut As String = Path.Combine(sFolder, "pages")
        Dim iGot As Integer
        YouTubeV3.SearchForYouTubeVideosQuery("cat", "", "date", False, 500, False, False, False, sOut & ".search.txt", iGot, New Search)
        YouTubeV3.GetYouTubeChannelSubcriptionsForAllIdsInFile(s_In("pch.txt", "ChannelID", "UCpppppppppppppppppppppp"), 0, False, 0, sOut & ".subs.txt", New Search)
        YouTubeV3.GetCommentThreads(s_In("pv.txt", sIds(0)), 0, 1000, False, 0, sOut & ".comments.txt", New Search)
        SearchYouTube.GetSubscriptionsForYouTubeUsers(s_In("pu.txt", "pager"), sOut & ".v2subs.txt", New Search, 0)
        SearchYouTube.GetYouTubeComments(s_In("pv.txt", sIds(0)), False, False, False, False, 0, sOut & ".v2comments.txt", sOut & ".v2info.txt", New Search)
        ' Each output is a header plus every item: 51 + 1 = 52 for videos and subscriptions, and
        ' 101 + 1 = 102 for comments.
        Assert.Equal({52, 52, 102, 52, 102}, {".search.txt", ".subs.txt", ".comments.txt", ".v2subs.txt", ".v2comments.txt"}.Select(Function(s) File.ReadAllLines(sOut & s).Length))
    End Sub

    <Fact>
    Public Sub QueryFileSplitsAlternativesAndSkipsVideosFoundBefore()
        Dim sIn As String = Path.Combine(sFolder, "qf.txt")
        ' Written directly because s_In would turn the pipe into a tab. Text after the tab is not
        ' part of the query.
        File.WriteAllLines(sIn, {"cats|Dogs" & vbTab & "note", "cats"})
        Dim sOut As String = Path.Combine(sFolder, "qf.out.txt")
        Dim iGot As Integer
        YouTubeV3.SearchForYouTubeVideosFile(sIn, "", "date", False, 50, False, False, False, False, sOut, iGot, New Search)
        ' "cats|Dogs" runs as two searches in date order: bbbbbbbbbbb (2021) then aaaaaaaaaaa
        ' (2020), then ddddddddddd then ccccccccccc. The second line "cats" finds only videos
        ' already saved, so it adds nothing.
        Assert.Equal({"bbbbbbbbbbb", "aaaaaaaaaaa", "ddddddddddd", "ccccccccccc"}, File.ReadAllLines(sOut).Skip(1).Select(Function(l) l.Split(vbTab)(1)))
        ' The first column keeps the full query line "cats|Dogs", not the single alternative that
        ' matched.
        Assert.StartsWith("cats|Dogs" & vbTab, File.ReadAllLines(sOut)(1))
        YouTubeV3.SearchForYouTubeVideosFile(sIn, "", "date", False, 50, False, False, False, True, sOut & "2", iGot, New Search)
        ' With the final flag True, repeats are kept: a header, 4 rows, and the 2 "cats" videos
        ' again, for 7 lines.
        Assert.Equal(7, File.ReadAllLines(sOut & "2").Length)
    End Sub

    <Fact>
    Public Sub ChannelValuesShorterThanAnIDAreQueriedFirst()
        Dim sIn As String = s_In("chv.txt", "Channel ID", "cattv", "UCaaaaaaaaaaaaaaaaaaaaaa")
        Dim sOut As String = Path.Combine(sFolder, "chv.out.txt")
        ' Answers the dialog that warns about the short value.
        dlg.Replies.Enqueue("No")
        YouTubeV3.GetYouTubeChannelInfoForAllUsernamesInFile(sIn, 1, False, False, 0, "statistics", sOut, New Search)
        Assert.Contains(dlg.Messages, Function(m) m.Contains("Expecting 24 character channel IDs") AndAlso m.Contains("cattv"))
        ' After "No", cattv is dropped, leaving the header and the UCaaaaaaaaaaaaaaaaaaaaaa row.
        Assert.Equal(2, File.ReadAllLines(sOut).Length)
        ' The True flag treats values as usernames, so cattv resolves to UCaaaaaaaaaaaaaaaaaaaaaa
        ' and its 109 views.
        YouTubeV3.GetYouTubeChannelInfoForAllUsernamesInFile(s_In("chu.txt", "cattv"), 1, True, False, 0, "statistics", sOut & "2", New Search)
        Assert.StartsWith("cattv" & vbTab & "UCaaaaaaaaaaaaaaaaaaaaaa" & vbTab & "109", File.ReadAllLines(sOut & "2")(1))
    End Sub

    <Fact>
    Public Sub CommentsOfSearchResultsKeepTheQueryAndTitle()
        ' The second row's video ID "short" is malformed and yields no comment rows.
        Dim sIn As String = s_In("sr.txt", "Search|VideoID|PublishedAt|ChannelId|ChannelTitle|Title|Description", "cats|aaaaaaaaaaa|2020|UCa|Cat TV|Black cats|d", "cats|short|2020|UCa|Cat TV|Odd|d")
        Dim sOut As String = Path.Combine(sFolder, "sr.out.txt")
        YouTubeV3.GetCommentThreads(sIn, 2, 100, False, 0, sOut, New Search)
        Dim sLines() As String = File.ReadAllLines(sOut)
        ' The search and title cells from the input come before the video ID in the header.
        Assert.StartsWith("Search" & vbTab & "Title" & vbTab & "VideoID", sLines(0))
        Assert.Equal(4, sLines.Length)
        ' Each of aaaaaaaaaaa's 3 comments carries the search "cats" and the title "Black cats"
        ' taken from the input row.
        Assert.True(sLines.Skip(1).All(Function(l) l.StartsWith("cats" & vbTab & "Black cats" & vbTab & "aaaaaaaaaaa")))
    End Sub

    <Fact>
    Public Sub CommenterGendersForEachFileOfAFolder()
        Dim sSub As String = Directory.CreateDirectory(Path.Combine(sFolder, "gf")).FullName
        File.WriteAllLines(Path.Combine(sSub, "a.txt"), {"Video" & vbTab & "Name", "aaaaaaaaaaa" & vbTab & "Ann"})
        File.WriteAllLines(Path.Combine(sSub, "b.txt"), {"Video" & vbTab & "Name", "bbbbbbbbbbb" & vbTab & "John"})
        ' With the folder flag True, every file in a.txt's folder is processed. m.txt and f.txt
        ' live in the parent folder and are not processed.
        YouTubeV3.GenderVideosByCommenters(Path.Combine(sSub, "a.txt"), 1, 0, s_In("m.txt", "john"), s_In("f.txt", "ann"), True, Path.Combine(sFolder, "unused.txt"), New Search)
        Assert.Equal("aaaaaaaaaaa|1|0|0|1|1.0000", File.ReadAllLines(Path.Combine(sSub, "a.GenVids.txt"))(1).Replace(vbTab, "|"))
        Assert.Equal("bbbbbbbbbbb|0|1|0|1|0.0000", File.ReadAllLines(Path.Combine(sSub, "b.GenVids.txt"))(1).Replace(vbTab, "|"))
        ' Each file gets its own .GenVids.txt, and the single output path is never written.
        Assert.False(File.Exists(Path.Combine(sFolder, "unused.txt")))
    End Sub

End Class
