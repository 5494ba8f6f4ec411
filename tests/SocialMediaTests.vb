' Runs the PelneRel social media download and conversion jobs against fixture records stored under
' the PELNEREL_WEB_ROOT folder, keyed by host and path, and checks the tab-separated, XML and
' picture files the jobs write. Each test follows the same order: it writes the fixture with
' WriteStore, writes its input list with s_InputFile, queues any prompt answers in dlg.Texts, then
' calls one job. Afterwards it checks the files, whose names the jobs derive from the input or
' output file name, and sometimes the last entry of dlg.Messages. The Twitter window tests also
' move the working directory into the test folder for the duration of the clicks.
Imports PelneRel

''' <summary>
''' The social media jobs (Twitter, Tumblr, Flickr, DailyMotion), run against the stand-ins of
''' stubs/hosts/ on a data store that each test writes under PELNEREL_WEB_ROOT/&lt;host&gt;/.
''' </summary>
Public Class SocialMediaTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new class instance for every test, so every test gets its own folder. The "N"
    ''' format gives a GUID with no hyphens, so the folder name is "sm" followed by 32 hex digits.
    ''' </summary>
    Private ReadOnly sFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "sm" & Guid.NewGuid.ToString("N"))).FullName
    ''' <summary>
    ''' Each test queues its prompt answers in dlg.Texts before calling a job, one entry per prompt,
    ''' in the order the prompts come. It reads dlg.Messages.Last to check the message a job
    ''' reported last.
    ''' </summary>
    Private ReadOnly dlg As New DialogAnswers

    ''' <summary>
    ''' xUnit calls this after each test, so the answers and messages of one test end with that
    ''' test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        dlg.Dispose()
    End Sub

    ''' <summary>
    ''' Maps a host-and-path key to a file under the web root. For example,
    ''' "api.dailymotion.com/videos.json" becomes &lt;root&gt;/api.dailymotion.com/videos.json.
    ''' Every single quote is turned into a double quote, which lets fixtures be written as VB
    ''' literals without doubled quotes. This also means fixture text cannot hold an apostrophe.
    ''' </summary>
    Private Shared Sub WriteStore(ByVal sHostAndFile As String, ByVal sText As String)
        Dim sFile As String = Path.Combine(Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT"), sHostAndFile)
        ' Creates the host folder and any deeper folders the key names, such as "post" for
        ' "b1.example/post/1".
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.WriteAllText(sFile, sText.Replace("'", """"))
    End Sub

    ''' <summary>
    ''' Writes one line per argument into the test folder and returns the full path. Jobs that
    ''' derive their output names from this path write those outputs into the same folder.
    ''' </summary>
    Private Function s_InputFile(ByVal sName As String, ByVal ParamArray sLines() As String) As String
        Dim sFile As String = Path.Combine(sFolder, sName)
        File.WriteAllLines(sFile, sLines)
        Return sFile
    End Function

    ''' <summary>
    ''' Three videos: x1 and x2 are in channel "news" and x3 is in "sport". Only x1 and x3 are in
    ''' group "cats". x3 has no views_total or duration.
    ''' </summary>
    Private Const DmVideos As String = "[{'id':'x1','channel':'news','groups':['cats'],'title':'One','views_total':5,'duration':60}," &
        "{'id':'x2','channel':'news','groups':[],'title':'Two','views_total':7,'duration':30},{'id':'x3','channel':'sport','groups':['cats'],'title':'Three'}]"

    <Fact>
    Public Sub ListsTheVideosOfDailyMotionChannelsAndGroups()
        WriteStore("api.dailymotion.com/videos.json", DmVideos)
        Dim sOut As String = Path.Combine(sFolder, "channels.txt")
        ' Mode 1 reads the names as channels, so each video is listed with the channel it was
        ' found under, in fixture order.
        DailyMotion.ListVideosInDailyMotionChannelsOrGroups(s_InputFile("names.txt", "news", "sport"), 1, sOut, New Search)
        Assert.Equal({"x1" & vbTab & "news", "x2" & vbTab & "news", "x3" & vbTab & "sport"}, File.ReadAllLines(sOut))
        ' Mode 2 reads the names as groups, so x2 is left out because its group list is empty. The
        ' same output file is reused, and only two lines are expected, so each call rewrites the
        ' file instead of appending to it.
        DailyMotion.ListVideosInDailyMotionChannelsOrGroups(s_InputFile("groups.txt", "cats"), 2, sOut, New Search)
        Assert.Equal({"x1" & vbTab & "cats", "x3" & vbTab & "cats"}, File.ReadAllLines(sOut))
    End Sub

    <Fact>
    Public Sub SavesTheDetailsOfDailyMotionVideos()
        WriteStore("api.dailymotion.com/videos.json", DmVideos)
        Dim sOut As String = Path.Combine(sFolder, "info.txt")
        ' Asks for one id only, so the file holds a header and the row for x2.
        DailyMotion.DownloadDailyMotionVideoInfo(s_InputFile("ids.txt", "x2"), sOut, New Search)
        Dim sLines() As String = File.ReadAllLines(sOut)
        ' The header's first column is empty, which is the id column of the rows below it.
        Assert.StartsWith(vbTab & "comments_total" & vbTab & "created_time", sLines(0))
        Assert.StartsWith("x2" & vbTab, sLines(1))
        ' In x2's row the title and views_total columns sit next to each other, and duration 30
        ' appears further along.
        Assert.Contains(vbTab & "Two" & vbTab & "7", sLines(1))
        Assert.Contains(vbTab & "30" & vbTab, sLines(1))
    End Sub

    ''' <summary>
    ''' Photo 11 has a full owner and dates. Photos 12 and 13 leave out owner details and dates, and
    ''' 13 has no views. Tags drive the search test: "bus" finds 11 and 12, and "cat" finds 13.
    ''' </summary>
    Private Const FlickrPhotos As String = "[{'id':'11','owner':{'nsid':'u1','username':'ann','realname':'Ann A','location':'York'},'title':'Red bus','description':'A red bus','tags':['bus'],'views':'40','dates':{'posted':'100','taken':'2010-01-01 10:00:00'}}," &
        "{'id':'12','owner':{'nsid':'u2','username':'bob'},'title':'Blue bus','description':'','tags':['bus','blue'],'views':'3'}," &
        "{'id':'13','owner':{'nsid':'u2','username':'bob'},'title':'Cat','description':'','tags':['cat']}]"

    <Fact>
    Public Sub SavesTheDetailsOfFlickrPhotos()
        WriteStore("api.flickr.com/photos.json", FlickrPhotos)
        ' Only the first column of the input line is used as the id, which is why the row starts
        ' with "11" and not with "first".
        Dim sList As String = s_InputFile("ids.txt", "11" & vbTab & "first")
        Flickr.GetFlickrPhotoInfo(sList, New Search)
        ' The output name is the input name plus "_photoinfo", so ids.txt gives ids_photoinfo.txt.
        Dim sLines() As String = File.ReadAllLines(Path.Combine(sFolder, "ids_photoinfo.txt"))
        Assert.StartsWith("QueryID" & vbTab & "Licence", sLines(0))
        Assert.StartsWith("11" & vbTab, sLines(1))
        Assert.Contains(vbTab & "u1" & vbTab & "ann" & vbTab & "Ann A" & vbTab & "York" & vbTab & "Red bus" & vbTab & "A red bus" & vbTab, sLines(1))
        ' The row ends with the media type and the views value ("40") of the fixture.
        Assert.EndsWith(vbTab & "photo" & vbTab & "40", sLines(1))
    End Sub

    <Fact>
    Public Sub SearchesFlickrPhotosAndSummarisesTheRandomPhotos()
        WriteStore("api.flickr.com/photos.json", FlickrPhotos)
        Dim sList As String = s_InputFile("queries.txt", "bus", "cat")
        ' The photo list gets one row per photo found: id, title, owner nsid, then the query.
        Flickr.SearchForFlickrPhotos(sList, True, New Search)
        Dim sPhotos() As String = File.ReadAllLines(Path.Combine(sFolder, "queries_photoList.txt"))
        Assert.Contains("11" & vbTab & "Red bus" & vbTab & "u1" & vbTab & "bus", sPhotos)
        Assert.Contains("13" & vbTab & "Cat" & vbTab & "u2" & vbTab & "cat", sPhotos)
        Dim sInfo() As String = File.ReadAllLines(Path.Combine(sFolder, "queries_searchInfo.txt"))
        ' Row 0 is the header, and rows follow in query order. The third column is the count
        ' found: 2 for "bus" and 1 for "cat". StartsWith leaves the fourth column open, so "1"
        ' matches the start of either bus photo's id. For "cat" the single id 13 must be followed
        ' by a tab.
        Assert.StartsWith("bus" & vbTab & "500" & vbTab & "2" & vbTab & "1", sInfo(1))
        Assert.StartsWith("cat" & vbTab & "500" & vbTab & "1" & vbTab & "13" & vbTab, sInfo(2))
        Dim sSummary As String = Path.Combine(sFolder, "summary.txt")
        ' Takes the two files the search just wrote as input, so it must run after the search.
        ' Only the existence of its output is checked.
        Flickr.FlickrSummariseRandomPhotoStats(Path.Combine(sFolder, "queries_searchInfo.txt"), Path.Combine(sFolder, "queries_photoList.txt"), sSummary)
        Assert.True(File.Exists(sSummary))
    End Sub

    <Fact>
    Public Sub SavesTheTumblrPostsOfEachTag()
        ' Three posts: b1 is tagged cats, b2 is tagged Cats and pets, and b3 is tagged dogs. Their
        ' timestamps rise by one day each.
        WriteStore("api.tumblr.com/posts.json", "[{'blog_name':'b1','id':1,'post_url':'http://b1.example/post/1','type':'text','date':'2014-01-02 10:00:00 GMT','timestamp':1388656800,'format':'html','tags':['cats'],'note_count':2,'title':'Old','body':'first'}," &
            "{'blog_name':'b2','id':2,'post_url':'http://b2.example/post/2','type':'quote','date':'2014-01-03 10:00:00 GMT','timestamp':1388743200,'format':'html','tags':['Cats','pets'],'note_count':0,'text':'Said','source':'me'}," &
            "{'blog_name':'b3','id':3,'post_url':'http://b3.example/post/3','type':'text','date':'2014-01-04 10:00:00 GMT','timestamp':1388829600,'format':'html','tags':['dogs'],'note_count':0,'title':'Dog','body':'woof'}]")
        Dim sSave As String = Path.Combine(sFolder, "tumblr.txt")
        ' One tag is searched, so the output is a header plus the two matching posts. "Cats" on b2
        ' matches the tag "cats", and b3 is left out.
        Tumblr.SearchTumblrTags(s_InputFile("tags.txt", "cats"), 2, sSave, New Search)
        Dim sLines() As String = File.ReadAllLines(sSave)
        Assert.Equal(3, sLines.Length)
        Assert.StartsWith("tag" & vbTab & "blog_name", sLines(0))
        ' b2 comes before b1 because its timestamp (1388743200) is newer than b1's (1388656800).
        ' Every row starts with the searched tag, not the post's own tag spelling.
        Assert.StartsWith("cats" & vbTab & "b2" & vbTab & "2" & vbTab & "http://b2.example/post/2" & vbTab & "quote", sLines(1))
        ' A quote post ends with its text and source columns.
        Assert.EndsWith(vbTab & "Said" & vbTab & "me", sLines(1))
        Assert.StartsWith("cats" & vbTab & "b1" & vbTab & "1" & vbTab, sLines(2))
        ' A text post ends with title and body followed by one more empty column.
        Assert.EndsWith(vbTab & "Old" & vbTab & "first" & vbTab, sLines(2))
    End Sub

    Private Const Tweets As String = "[{'id':101,'created_at':'Mon Jan 06 10:00:00 +0000 2014','text':'cats are great','lang':'en','screen_name':'ann','name':'Ann'}," &
        "{'id':102,'created_at':'Tue Jan 07 10:00:00 +0000 2014','text':'les chats','lang':'fr','screen_name':'bob','name':'Bob'}," &
        "{'id':103,'created_at':'Wed Jan 08 10:00:00 +0000 2014','text':'dogs and cats','lang':'en','screen_name':'bob','name':'Bob'}]"

    <Fact>
    Public Sub SavesRandomTweetsInALanguageAfterSigningIn()
        WriteStore("api.twitter.com/tweets.json", Tweets)
        Dim sSave As String = Path.Combine(sFolder, "random.txt")
        ' One answer is queued for the sign-in prompt.
        dlg.Texts.Enqueue("1234567")
        twitterMonitor.DownloadRandomTweets(sSave, "fr", New Search)
        Dim sLines() As String = File.ReadAllLines(sSave)
        ' Header plus one row: tweet 102 is the only fixture tweet whose lang is "fr".
        Assert.Equal(2, sLines.Length)
        ' The text appears twice. The "null" and "web" columns are not in the fixture record.
        Assert.Equal("fr" & vbTab & "102" & vbTab & "Tue Jan 07 10:00:00 +0000 2014" & vbTab & "les chats" & vbTab & "les chats" & vbTab & "null" & vbTab & "web" & vbTab & "Bob" & vbTab & "bob" & vbTab & "fr", sLines(1))
    End Sub

    <Fact>
    Public Sub SavesTweetsByIdOrStatusUrl()
        WriteStore("api.twitter.com/tweets.json", Tweets)
        Dim sOut As String = Path.Combine(sFolder, "byid.txt")
        dlg.Texts.Enqueue("1234567")
        ' The input mixes a status URL, whose trailing number 101 is taken as the id, and a bare
        ' id 999 that is not in the fixture. The output path gets "Json" added to its base name.
        twitterMonitor.GetTweet2UrlsById(s_InputFile("ids.txt", "https://twitter.com/ann/status/101", "999"), sOut)
        Dim sLines() As String = File.ReadAllLines(Path.Combine(sFolder, "byidJson.txt"))
        Assert.Equal("https://api.twitter.com/2/tweets/101?media.fields=media_key,preview_image_url,type,url", sLines(0))
        Assert.Contains("""text"":""cats are great""", sLines(1))
        Assert.Equal("", sLines(2))
        Assert.Contains("Not Found Error", sLines(4))
    End Sub

    <Fact>
    Public Sub MonitorsATwitterSearchOnce()
        WriteStore("api.twitter.com/tweets.json", Tweets)
        Dim sSave As String = Path.Combine(sFolder, "monitor.txt")
        ' Three "en" answers are queued to cover the language prompts.
        For i As Integer = 1 To 3 : dlg.Texts.Enqueue("en") : Next
        twitterMonitor.MonitorURLsUTF8(s_InputFile("queries.txt", "cats", "@@bob"), sSave, True, 2, False, New Search)
        ' Lists loaded earlier in the same run stay monitored, so only this query's rows are checked.
        Dim sLines() As String = File.ReadAllLines(sSave).Where(Function(s) s.StartsWith("cats")).ToArray
        Assert.Equal(2, sLines.Length)
        ' The query column carries the language and result_type suffix. Tweets come newest first:
        ' 103 (8 Jan) before 101 (6 Jan). 102 is left out because it is French.
        Assert.StartsWith("cats&lang=en&result_type=recent" & vbTab & "103" & vbTab & "Wed Jan 08 10:00:00 +0000 2014" & vbTab & "dogs and cats", sLines(0))
        Assert.Contains(vbTab & "101" & vbTab, sLines(1))
        ' @@name searches that user's tweets, in the language asked for.
        Dim sFromBob() As String = File.ReadAllLines(sSave).Where(Function(s) s.StartsWith("from")).ToArray
        ' Bob has tweets 102 and 103, but only 103 is English, so one row remains.
        Assert.Single(sFromBob)
        Assert.Contains(vbTab & "103" & vbTab, sFromBob(0))
    End Sub

    <Fact>
    Public Sub SavesTheTimelinesOfUsersFromADate()
        WriteStore("api.twitter.com/tweets.json", Tweets)
        Dim sSave As String = Path.Combine(sFolder, "timelines.txt")
        For i As Integer = 1 To 3 : dlg.Texts.Enqueue("en") : Next
        ' The cutoff is 12:00 on 7 Jan. 102 (10:00 that day) falls before it, and so does anything
        ' earlier, leaving a header plus 103.
        twitterMonitor.DownloadTimelinesUTF8(s_InputFile("users.txt", "@bob"), New Date(2014, 1, 7, 12, 0, 0), sSave, False, New Search)
        Dim sLines() As String = File.ReadAllLines(sSave)
        Assert.Equal(2, sLines.Length)
        Assert.Contains(vbTab & "103" & vbTab & "Wed Jan 08 10:00:00 +0000 2014" & vbTab & "dogs and cats", sLines(1))
    End Sub

    <Fact>
    Public Sub ConvertsBibliometricFilesToMallet()
        Dim sIn As String = Directory.CreateDirectory(Path.Combine(sFolder, "in")).FullName
        ' A ten-column template: id, label, title and abstract fill the first four columns,
        ' followed by six filler columns.
        Dim sRow As String = "{0}" & vbTab & "{1}" & vbTab & "{2}" & vbTab & "{3}" & vbTab & "a" & vbTab & "b" & vbTab & "c" & vbTab & "d" & vbTab & "e" & vbTab & "f"
        File.WriteAllLines(Path.Combine(sIn, "wos.txt"), {String.Format(sRow, "ID", "Label", "Title", "Abstract"), String.Format(sRow, "w1", "bio", "Cells", "We  study cells."),
            String.Format(sRow, "w2", "bio", "Genes", "Too short"), "w3" & vbTab & "short row"})
        Dim sOut As String = Path.Combine(sFolder, "mallet.txt")
        twitterMonitor.ConvertBibliometricDataToMallet(sIn, 1, 2, "3,4", "4", 0, 3, sOut, New Search)
        ' Only w1 is written: the header, w2 and the two-column w3 row all produce nothing. Title
        ' and abstract are joined with ". ", and the double space in the abstract is collapsed to
        ' one.
        Assert.Equal({"w1" & vbTab & "bio" & vbTab & "Cells. We study cells."}, File.ReadAllLines(sOut))
    End Sub

    <Fact>
    Public Sub SavesThePicturesOfTumblrPhotoPosts()
        ' A post page with one img whose src points at the media fixture below. The title text is
        ' checked later in the saved HTML copy.
        WriteStore("b1.example/post/1", "<html><head><title>A photo post on a Tumblr blog</title></head><body><div class='photo'><img src='http://media.example/pic1.png' alt='pic'></div></body></html>")
        WriteStore("media.example/pic1.png", "PNGDATA")
        ' Columns 2 and 3 are post_url and type. Only the photo post is fetched, so the text post
        ' gives no picture and the call returns 1.
        Dim sPosts As String = s_InputFile("posts.txt", "tag" & vbTab & "post_url" & vbTab & "type", "cats" & vbTab & "http://b1.example/post/1" & vbTab & "photo", "cats" & vbTab & "http://b2.example/post/2" & vbTab & "text")
        Dim sSave As String = Path.Combine(sFolder, "pics.txt")
        Assert.Equal(1, Tumblr.i_DownloadTumblrPics(sPosts, 2, 3, sSave, New Search))
        Dim sLines() As String = File.ReadAllLines(sSave)
        ' The row is the picture number and picture URL, followed by the whole input row.
        Assert.Equal("1" & vbTab & "http://media.example/pic1.png" & vbTab & "cats" & vbTab & "http://b1.example/post/1" & vbTab & "photo", sLines(1))
        ' The picture and page folders are named after the save file's base name, with _pics and
        ' _html added. Files are numbered from 1.
        Assert.Equal("PNGDATA", File.ReadAllText(Path.Combine(sFolder, "pics_pics", "1.png")))
        Assert.Contains("A photo post", File.ReadAllText(Path.Combine(sFolder, "pics_html", "1.html")))
    End Sub

    <Fact>
    Public Sub SavesThePicturesOfAListOfPostUrls()
        WriteStore("b1.example/post/1", "<html><head><title>A photo post on a Tumblr blog</title></head><body><div class='photo'><img src='http://media.example/pic1.png' alt='pic'></div></body></html>")
        WriteStore("media.example/pic1.png", "PNGDATA")
        Dim sSave As String = Path.Combine(sFolder, "urlpics.txt")
        ' With both column numbers 0, each input line is taken as a post URL with no header row,
        ' and the picture is still found.
        Assert.Equal(1, Tumblr.i_DownloadTumblrPics(s_InputFile("urls.txt", "http://b1.example/post/1"), 0, 0, sSave, New Search))
        Assert.Equal("PNGDATA", File.ReadAllText(Path.Combine(sFolder, "urlpics_pics", "1.png")))
    End Sub

    <Fact>
    Public Sub FetchesEveryPageOfLongDailyMotionAndFlickrListings()
        ' 101 videos in one channel. All 101 must be listed, with v101 last, so the listing goes
        ' past the first page.
        WriteStore("api.dailymotion.com/videos.json", "[" & String.Join(",", Enumerable.Range(1, 101).Select(Function(i) "{'id':'v" & i & "','channel':'big'}")) & "]")
        Dim sOut As String = Path.Combine(sFolder, "big.txt")
        DailyMotion.ListVideosInDailyMotionChannelsOrGroups(s_InputFile("names.txt", "big"), 1, sOut, New Search)
        Dim sVideos() As String = File.ReadAllLines(sOut)
        Assert.Equal(101, sVideos.Length)
        Assert.Equal("v101" & vbTab & "big", sVideos(100))
        WriteStore("api.flickr.com/photos.json", "[" & String.Join(",", Enumerable.Range(1, 501).Select(Function(i) "{'id':'" & i & "','owner':{'nsid':'u'},'title':'tree " & i & "'}")) & "]")
        Flickr.SearchForFlickrPhotos(s_InputFile("trees.txt", "tree"), False, New Search)
        ' 501 photos plus the header row.
        Assert.Equal(501, File.ReadAllLines(Path.Combine(sFolder, "trees_photoList.txt")).Length - 1)
        ' For 501 photos the second column reads 1000, where the two-photo "bus" search read 500.
        Assert.StartsWith("tree" & vbTab & "1000" & vbTab & "501" & vbTab, File.ReadAllLines(Path.Combine(sFolder, "trees_searchInfo.txt"))(1))
    End Sub

    <Fact>
    Public Sub ConvertsTwitterFilesToTheCowordFormatByDay()
        Dim sIn As String = Directory.CreateDirectory(Path.Combine(sFolder, "in")).FullName
        ' The columns are Query, Author, Text and Date, given to the converter as positions 0 to
        ' 3. Alice has two cats tweets on 8 Jan, bob has one on 9 Jan, and the dogs tweet does not
        ' match the "cats" filter.
        File.WriteAllLines(Path.Combine(sIn, "tw.txt"), {"Query" & vbTab & "Author" & vbTab & "Text" & vbTab & "Date",
            "cats" & vbTab & "alice" & vbTab & "I like cats" & vbTab & "Wed Jan 08 10:00:00 +0000 2014",
            "cats" & vbTab & "bob" & vbTab & "<b>Cats</b> rule" & vbTab & "Thu Jan 09 11:00:00 +0000 2014",
            "dogs" & vbTab & "carol" & vbTab & "Dogs" & vbTab & "Thu Jan 09 12:00:00 +0000 2014",
            "cats" & vbTab & "alice" & vbTab & "More cats" & vbTab & "Wed Jan 08 12:00:00 +0000 2014"})
        Dim sOut As String = Directory.CreateDirectory(Path.Combine(sFolder, "out")).FullName
        twitterMonitor.ConvertTwitterOrTumblrOrYouTubeFilesToMozdehFormatUTF8(sIn, "*.txt", "cats", "", 1, 0, 1, 2, 3, -1, -1, -1, sOut,
            False, False, False, False, False, False, False, 0, 0, True, New Search)
        ' Time series files are named year.month.day with no zero padding, one per day.
        Dim sDay8 As String = File.ReadAllText(Path.Combine(sOut, "time series", "2014.1.8.xml"))
        Assert.Contains("I like cats", sDay8)
        Assert.Contains("More cats", sDay8)
        ' HTML tags are stripped from the text, so "<b>Cats</b> rule" is stored as "Cats rule".
        Assert.Contains("Cats rule", File.ReadAllText(Path.Combine(sOut, "time series", "2014.1.9.xml")))
        Assert.DoesNotContain("Dogs", File.ReadAllText(Path.Combine(sOut, "time series", "2014.1.9.xml")))
        ' The index has one line per author, not per tweet: alice's two tweets give one line.
        ' Numbers follow first appearance.
        Assert.Equal({"1" & vbTab & "alice" & vbTab & "60" & vbTab & "cats" & vbTab & "alice", "2" & vbTab & "bob" & vbTab & "60" & vbTab & "cats" & vbTab & "bob"},
            File.ReadAllLines(Path.Combine(sOut, "rssindex.txt")))
        ' The input file is copied into "raw data" in the output folder.
        Assert.True(File.Exists(Path.Combine(sOut, "raw data", "tw.txt")))
    End Sub

    <Fact>
    Public Sub ConvertsBibliometricFilesToTheCowordFormatByYear()
        Dim sIn As String = Directory.CreateDirectory(Path.Combine(sFolder, "bib")).FullName
        ' Column 3 holds the year and column 4 the cites. w2 has an empty title.
        File.WriteAllLines(Path.Combine(sIn, "wos.txt"), {"ID" & vbTab & "Label" & vbTab & "Title" & vbTab & "Year" & vbTab & "Cites" & vbTab & "x",
            "w1" & vbTab & "bio" & vbTab & "Cells divide" & vbTab & "2012" & vbTab & "4" & vbTab & "x", "w2" & vbTab & "bio" & vbTab & "" & vbTab & "2013" & vbTab & "1" & vbTab & "x"})
        Dim sOut As String = Directory.CreateDirectory(Path.Combine(sFolder, "bibout")).FullName
        twitterMonitor.ConvertBibliometricFilesToMozdehFormatUTF8(sIn, "", 0, 1, 0, "3", "3", 3, 4, 0, sOut, False, False, False, False, False, False, 0, False, New Search)
        ' The year 2012 becomes 1 Jan 2012, which names the file and stamps the itemstart line
        ' along with the cites of 4.
        Assert.Equal({"<!--itemstart 1 1 " & twitterMonitor.s_MozdehDateTime(New DateTime(2012, 1, 1)) & "--><--Cites 4-->", "Cells divide"}, File.ReadAllLines(Path.Combine(sOut, "time series", "2012.1.1.xml")))
        ' w2's empty title means no item is written for 2013.
        Assert.False(File.Exists(Path.Combine(sOut, "time series", "2013.1.1.xml")))
        ' The id gets "#" and the item number appended, so w1 becomes w1#1.
        Assert.Equal("1" & vbTab & "w1#1" & vbTab & "60" & vbTab & "bio" & vbTab & "w1#1", File.ReadAllLines(Path.Combine(sOut, "rssindex.txt"))(0))
    End Sub

    <Fact>
    Public Sub ConvertsBibliometricFilesByMonthWithTheAuthorAndTheCitesOfTheLastColumn()
        Dim sIn As String = Directory.CreateDirectory(Path.Combine(sFolder, "bibm")).FullName
        ' The date column uses a US date-time format here.
        File.WriteAllLines(Path.Combine(sIn, "wos.txt"), {"ID" & vbTab & "Label" & vbTab & "Author" & vbTab & "Title" & vbTab & "Date" & vbTab & "Cites",
            "x1" & vbTab & "bio" & vbTab & "Ann" & vbTab & "Cells divide" & vbTab & "05/22/2013 10:39:21 PM" & vbTab & "7"})
        ' The second file's header has a single column, yet its data row is still read in full.
        ' Its date is written as "May 30, 2014".
        File.WriteAllLines(Path.Combine(sIn, "wos2.txt"), {"ID", "x1" & vbTab & "bio" & vbTab & "Bo" & vbTab & "Genes copy" & vbTab & "May 30, 2014" & vbTab & "2"})
        Dim sOut As String = Directory.CreateDirectory(Path.Combine(sFolder, "bibmout")).FullName
        twitterMonitor.ConvertBibliometricFilesToMozdehFormatUTF8(sIn, "", 0, 1, 2, "4", "4", 4, 5, 1, sOut, False, False, False, False, False, False, 0, False, New Search)
        ' In month mode each date is moved to the first of its month: 22 May 2013 goes to 2013.5.1
        ' and 30 May 2014 goes to 2014.5.1.
        Assert.Equal({"<!--itemstart 1 1 " & twitterMonitor.s_MozdehDateTime(New DateTime(2013, 5, 1)) & "--><--Cites 7-->", "Cells divide"}, File.ReadAllLines(Path.Combine(sOut, "time series", "2013.5.1.xml")))
        Assert.Equal({"<!--itemstart 2 2 " & twitterMonitor.s_MozdehDateTime(New DateTime(2014, 5, 1)) & "--><--Cites 2-->", "Genes copy"}, File.ReadAllLines(Path.Combine(sOut, "time series", "2014.5.1.xml")))
        ' Item numbers continue across files. The repeated id x1 becomes x1#1 and x1#2, and the
        ' last column holds the author from column 2.
        Assert.Equal({"1" & vbTab & "x1#1" & vbTab & "60" & vbTab & "bio" & vbTab & "Ann", "2" & vbTab & "x1#2" & vbTab & "60" & vbTab & "bio" & vbTab & "Bo"}, File.ReadAllLines(Path.Combine(sOut, "rssindex.txt")))
    End Sub

    <Fact>
    Public Sub MergesCowordFilesOfTheSameNameKeepingTheSmallerValue()
        Dim sA As String = Directory.CreateDirectory(Path.Combine(sFolder, "a")).FullName
        Dim sB As String = Directory.CreateDirectory(Path.Combine(sFolder, "b")).FullName
        ' Values of the same word are compared across the two w.txt files. fox exists only in b,
        ' so it is left out.
        File.WriteAllLines(Path.Combine(sA, "w.txt"), {"Word" & vbTab & "Z", "cat" & vbTab & "0.4", "dog" & vbTab & "0.5", "eel" & vbTab & "-0.5"})
        File.WriteAllLines(Path.Combine(sB, "w.txt"), {"Word" & vbTab & "Z", "cat" & vbTab & "0.3", "dog" & vbTab & "-0.2", "eel" & vbTab & "-0.2", "fox" & vbTab & "1"})
        twitterMonitor.MergePairsOfFilesMozdehCowords(sA, 1, 2, sB, 1, 2, True, New Search)
        ' cat keeps 0.3, the smaller of 0.4 and 0.3. eel keeps -0.2 over -0.5, so the value closer
        ' to zero wins. dog is dropped: 0.5 and -0.2 have opposite signs. Results are written to
        ' two decimals into a file named with _merged added.
        Assert.Equal({"Word" & vbTab & "Z" & vbTab & "Word" & vbTab & "Z" & vbTab & "Min of 2 values", "cat" & vbTab & "0.4" & vbTab & "cat" & vbTab & "0.3" & vbTab & "0.30",
            "eel" & vbTab & "-0.5" & vbTab & "eel" & vbTab & "-0.2" & vbTab & "-0.20"}, File.ReadAllLines(Path.Combine(sA, "w_merged.txt")))
    End Sub

    ''' <summary>Clicks a button of the Twitter window (iClicks times) with the working folder holding the folder "F:" that its demonstrations write to.</summary>
    Private Sub ClickTwitterButtonInFolderF(ByVal fnButton As Func(Of OauthTwitterTest, System.Windows.Forms.Button), Optional ByVal iClicks As Integer = 1)
        Dim sFolderBefore As String = Environment.CurrentDirectory
        ' Creates the "F:" folder inside the test folder and makes its parent the working
        ' directory. The earlier directory is put back after the clicks.
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(sFolder, "F:")).Parent.FullName
        Using frmTwitter As New OauthTwitterTest
            ' The form is shown first because PerformClick raises Click only for a button that is
            ' visible and enabled.
            frmTwitter.Show()
            For iClick As Integer = 1 To iClicks : fnButton(frmTwitter).PerformClick() : Next
        End Using
        Environment.CurrentDirectory = sFolderBefore
    End Sub

    <Fact>
    Public Sub TheTwitterWindowSavesTheTweetsOfItsDemonstrationSearch()
        ' Only the first record mentions "dalrito", so one record is saved. After two clicks the
        ' file still holds a header and one line, so the second save does not add a duplicate.
        WriteStore("api.twitter.com/tweets.json", "[{'id':7,'created_at':'Mon Jan 06 10:00:00 +0000 2014','text':'dalrito news','screen_name':'ann','name':'Ann'},{'id':8,'text':'other'}]")
        ClickTwitterButtonInFolderF(Function(frmTwitter) frmTwitter.Button4, 2) ' a second click saves the same tweet once again
        Assert.Equal("Saved 1 records", dlg.Messages.Last)
        Dim sLines() As String = File.ReadAllLines(Path.Combine(sFolder, "F:", "twittersearchbearerdemo.txt"))
        Assert.Equal(2, sLines.Length)
        Assert.Contains("dalrito news", sLines(1))
    End Sub

    <Fact>
    Public Sub TheTwitterWindowSavesEachTweetOfAllSearchResultsOnce()
        WriteStore("api.twitter.com/tweets.json", Tweets)
        ' Three answers are queued in prompt order for one click. The last is a search URL with
        ' lang=en.
        For Each sText As String In {"x", "1234567", "https://api.twitter.com/1.1/search/tweets.json?q=cats&lang=en&count=100"} : dlg.Texts.Enqueue(sText) : Next
        ClickTwitterButtonInFolderF(Function(frmTwitter) frmTwitter.Button8)
        ' Two records are saved, matching the two English tweets, 101 and 103.
        Assert.StartsWith("Saved 2 records", dlg.Messages.Last)
        Assert.Equal(3, File.ReadAllLines(Path.Combine(sFolder, "F:", "twitterstreamingsearchbearerdemo.txt")).Length)
    End Sub

    <Fact>
    Public Sub TheTwitterWindowSavesEachTweetOfOneSearchPageOnce()
        WriteStore("api.twitter.com/tweets.json", Tweets)
        For iClick As Integer = 1 To 2
            ' Each of the two clicks asks the same three questions, so two sets of answers are
            ' queued.
            For Each sText As String In {"x", "1234567", "https://api.twitter.com/1.1/search/tweets.json?q=cats&lang=en&count=100"} : dlg.Texts.Enqueue(sText) : Next
        Next
        ClickTwitterButtonInFolderF(Function(frmTwitter) frmTwitter.Button6, 2) ' a second click saves the same page once again
        Assert.StartsWith("Saved 2 records", dlg.Messages.Last)
        Assert.Equal(3, File.ReadAllLines(Path.Combine(sFolder, "F:", "twitterstreamingsearchbearerdemo.txt")).Length)
    End Sub

    <Fact>
    Public Sub TheTwitterWindowReadsTheTweetsOfItsSearchLogAfreshAtEachClick()
        ' The log holds two statuses.
        File.WriteAllText(Path.Combine(Directory.CreateDirectory(Path.Combine(sFolder, "F:")).FullName, "twitterstreamingsearchbearerdemolog.txt"),
                          "{""statuses"":[{""metadata"":{},""id_str"":""5""},{""metadata"":{},""id_str"":""6""}]}")
        Dim frmUsed As OauthTwitterTest = Nothing
        ' Keeps the form so its count can be read after the Using block has disposed it.
        ClickTwitterButtonInFolderF(Function(frmTwitter)
                                        frmUsed = frmTwitter
                                        Return frmTwitter.Button9
                                    End Function, 2)
        ' After two clicks the count is 2, not 4, so each click counts the log anew.
        Assert.Equal(2, frmUsed.igTwitterEntries)
    End Sub

    <Fact>
    Public Sub TheTwitterWindowSavesTheWholeIDOfTweetsWithNineteenDigitIDs()
        ' This id has 19 digits, more than a Double holds exactly (about 16 digits), so the digits
        ' in the output show whether the id kept its full precision.
        WriteStore("api.twitter.com/tweets.json", "[{'id':1234567890123456789,'created_at':'Mon Jan 06 10:00:00 +0000 2014','text':'cats are great','screen_name':'ann','name':'Ann'}]")
        For Each sText As String In {"x", "1234567", "https://api.twitter.com/1.1/search/tweets.json?q=cats&lang=en&count=100"} : dlg.Texts.Enqueue(sText) : Next
        ClickTwitterButtonInFolderF(Function(frmTwitter) frmTwitter.Button8)
        Assert.Contains(vbTab & "1234567890123456789" & vbTab, File.ReadAllLines(Path.Combine(sFolder, "F:", "twitterstreamingsearchbearerdemo.txt"))(1))
    End Sub

    <Fact>
    Public Sub TheConversionOptionsGiveTheColumnsOfTheDataTypeAndDropTheYearsWhenNotFiltering()
        ' Data type index 1 fills the column boxes for that type.
        Using frmOptions As New frmMozdehConversionOptions
            frmOptions.Show()
            frmOptions.cboDataType.SelectedIndex = 1
            frmOptions.txtTweetersToExtract.Text = "ann, bob"
            frmOptions.chkFilterByYear.Checked = False
            frmOptions.txtFirstYear.Text = "2010"
            frmOptions.cmdOK.PerformClick()
            ' The expected column numbers are those of data type 1. The spaces in the tweeter list
            ' are removed. Both year boxes end up "0" although 2010 was typed, because year
            ' filtering is off.
            Assert.Equal({"4", "1", "3", "2", "4", "7", "ann,bob", "0", "0"}, {frmOptions.txtTweetLabelCol.Text, frmOptions.txtAuthorCol.Text, frmOptions.txtTweetDateCol.Text,
                frmOptions.txtTweetTextCol.Text, frmOptions.txtTweetNameCol.Text, frmOptions.txtTweetRetweetCol.Text, frmOptions.txtTweetersToExtract.Text, frmOptions.txtFirstYear.Text, frmOptions.txtLastYear.Text})
        End Using
    End Sub

End Class
