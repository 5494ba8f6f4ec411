Imports PelneRel

''' <summary>
''' The social media jobs (Twitter, Tumblr, Flickr, DailyMotion), run against the stand-ins of
''' stubs/hosts/ on a data store that each test writes under PELNEREL_WEB_ROOT/&lt;host&gt;/.
''' </summary>
Public Class SocialMediaTests
    Implements IDisposable

    Private ReadOnly sFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "sm" & Guid.NewGuid.ToString("N"))).FullName
    Private ReadOnly dlg As New DialogAnswers

    Public Sub Dispose() Implements IDisposable.Dispose
        dlg.Dispose()
    End Sub

    Private Shared Sub WriteStore(ByVal sHostAndFile As String, ByVal sText As String)
        Dim sFile As String = Path.Combine(Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT"), sHostAndFile)
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.WriteAllText(sFile, sText.Replace("'", """"))
    End Sub

    Private Function s_InputFile(ByVal sName As String, ByVal ParamArray sLines() As String) As String
        Dim sFile As String = Path.Combine(sFolder, sName)
        File.WriteAllLines(sFile, sLines)
        Return sFile
    End Function

    Private Const DmVideos As String = "[{'id':'x1','channel':'news','groups':['cats'],'title':'One','views_total':5,'duration':60}," &
        "{'id':'x2','channel':'news','groups':[],'title':'Two','views_total':7,'duration':30},{'id':'x3','channel':'sport','groups':['cats'],'title':'Three'}]"

    <Fact>
    Public Sub ListsTheVideosOfDailyMotionChannelsAndGroups()
        WriteStore("api.dailymotion.com/videos.json", DmVideos)
        Dim sOut As String = Path.Combine(sFolder, "channels.txt")
        DailyMotion.ListVideosInDailyMotionChannelsOrGroups(s_InputFile("names.txt", "news", "sport"), 1, sOut, New Search)
        Assert.Equal({"x1" & vbTab & "news", "x2" & vbTab & "news", "x3" & vbTab & "sport"}, File.ReadAllLines(sOut))
        DailyMotion.ListVideosInDailyMotionChannelsOrGroups(s_InputFile("groups.txt", "cats"), 2, sOut, New Search)
        Assert.Equal({"x1" & vbTab & "cats", "x3" & vbTab & "cats"}, File.ReadAllLines(sOut))
    End Sub

    <Fact>
    Public Sub SavesTheDetailsOfDailyMotionVideos()
        WriteStore("api.dailymotion.com/videos.json", DmVideos)
        Dim sOut As String = Path.Combine(sFolder, "info.txt")
        DailyMotion.DownloadDailyMotionVideoInfo(s_InputFile("ids.txt", "x2"), sOut, New Search)
        Dim sLines() As String = File.ReadAllLines(sOut)
        Assert.StartsWith(vbTab & "comments_total" & vbTab & "created_time", sLines(0))
        Assert.StartsWith("x2" & vbTab, sLines(1))
        Assert.Contains(vbTab & "Two" & vbTab & "7", sLines(1))
        Assert.Contains(vbTab & "30" & vbTab, sLines(1))
    End Sub

    Private Const FlickrPhotos As String = "[{'id':'11','owner':{'nsid':'u1','username':'ann','realname':'Ann A','location':'York'},'title':'Red bus','description':'A red bus','tags':['bus'],'views':'40','dates':{'posted':'100','taken':'2010-01-01 10:00:00'}}," &
        "{'id':'12','owner':{'nsid':'u2','username':'bob'},'title':'Blue bus','description':'','tags':['bus','blue'],'views':'3'}," &
        "{'id':'13','owner':{'nsid':'u2','username':'bob'},'title':'Cat','description':'','tags':['cat']}]"

    <Fact>
    Public Sub SavesTheDetailsOfFlickrPhotos()
        WriteStore("api.flickr.com/photos.json", FlickrPhotos)
        Dim sList As String = s_InputFile("ids.txt", "11" & vbTab & "first")
        Flickr.GetFlickrPhotoInfo(sList, New Search)
        Dim sLines() As String = File.ReadAllLines(Path.Combine(sFolder, "ids_photoinfo.txt"))
        Assert.StartsWith("QueryID" & vbTab & "Licence", sLines(0))
        Assert.StartsWith("11" & vbTab, sLines(1))
        Assert.Contains(vbTab & "u1" & vbTab & "ann" & vbTab & "Ann A" & vbTab & "York" & vbTab & "Red bus" & vbTab & "A red bus" & vbTab, sLines(1))
        Assert.EndsWith(vbTab & "photo" & vbTab & "40", sLines(1))
    End Sub

    <Fact>
    Public Sub SearchesFlickrPhotosAndSummarisesTheRandomPhotos()
        WriteStore("api.flickr.com/photos.json", FlickrPhotos)
        Dim sList As String = s_InputFile("queries.txt", "bus", "cat")
        Flickr.SearchForFlickrPhotos(sList, True, New Search)
        Dim sPhotos() As String = File.ReadAllLines(Path.Combine(sFolder, "queries_photoList.txt"))
        Assert.Contains("11" & vbTab & "Red bus" & vbTab & "u1" & vbTab & "bus", sPhotos)
        Assert.Contains("13" & vbTab & "Cat" & vbTab & "u2" & vbTab & "cat", sPhotos)
        Dim sInfo() As String = File.ReadAllLines(Path.Combine(sFolder, "queries_searchInfo.txt"))
        Assert.StartsWith("bus" & vbTab & "500" & vbTab & "2" & vbTab & "1", sInfo(1))
        Assert.StartsWith("cat" & vbTab & "500" & vbTab & "1" & vbTab & "13" & vbTab, sInfo(2))
        Dim sSummary As String = Path.Combine(sFolder, "summary.txt")
        Flickr.FlickrSummariseRandomPhotoStats(Path.Combine(sFolder, "queries_searchInfo.txt"), Path.Combine(sFolder, "queries_photoList.txt"), sSummary)
        Assert.True(File.Exists(sSummary))
    End Sub

    <Fact>
    Public Sub SavesTheTumblrPostsOfEachTag()
        WriteStore("api.tumblr.com/posts.json", "[{'blog_name':'b1','id':1,'post_url':'http://b1.example/post/1','type':'text','date':'2014-01-02 10:00:00 GMT','timestamp':1388656800,'format':'html','tags':['cats'],'note_count':2,'title':'Old','body':'first'}," &
            "{'blog_name':'b2','id':2,'post_url':'http://b2.example/post/2','type':'quote','date':'2014-01-03 10:00:00 GMT','timestamp':1388743200,'format':'html','tags':['Cats','pets'],'note_count':0,'text':'Said','source':'me'}," &
            "{'blog_name':'b3','id':3,'post_url':'http://b3.example/post/3','type':'text','date':'2014-01-04 10:00:00 GMT','timestamp':1388829600,'format':'html','tags':['dogs'],'note_count':0,'title':'Dog','body':'woof'}]")
        Dim sSave As String = Path.Combine(sFolder, "tumblr.txt")
        Tumblr.SearchTumblrTags(s_InputFile("tags.txt", "cats"), 2, sSave, New Search)
        Dim sLines() As String = File.ReadAllLines(sSave)
        Assert.Equal(3, sLines.Length)
        Assert.StartsWith("tag" & vbTab & "blog_name", sLines(0))
        Assert.StartsWith("cats" & vbTab & "b2" & vbTab & "2" & vbTab & "http://b2.example/post/2" & vbTab & "quote", sLines(1))
        Assert.EndsWith(vbTab & "Said" & vbTab & "me", sLines(1))
        Assert.StartsWith("cats" & vbTab & "b1" & vbTab & "1" & vbTab, sLines(2))
        Assert.EndsWith(vbTab & "Old" & vbTab & "first" & vbTab, sLines(2))
    End Sub

End Class
