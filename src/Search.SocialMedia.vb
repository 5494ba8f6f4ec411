' Adds a Social media menu whose handlers collect files, folders, columns, counts and yes/no
' answers through dialogs and pass them to jobs of twitterMonitor, Tumblr, Flickr and DailyMotion,
' then report through FrFinished. AddSocialMediaMenu must run first: assigning the WithEvents
' fields is what connects each Handles clause, and that method also hangs the menu on mnuMainMenu.
' Every handler that picks a file or folder stops when the dialog returns an empty path, before
' any job starts. Numbers typed into boxes pass through Val, so blank or non-numeric text becomes
' 0. One item only opens a window without waiting for it.
Partial Public Class Search

    ''' <summary>
    ''' Each item is a WithEvents field, so its Handles clause attaches when AddSocialMediaMenu
    ''' assigns it. Before that, the fields are Nothing.
    ''' </summary>
    Friend WithEvents mnuSocialMedia As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSmTwitterMonitor As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSmTwitterTimelines As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSmRandomTweets As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSmTweetsById As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSmTwitterWindow As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSmConvertPosts As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSmConvertBibliometric As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSmMergeCowords As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSmTumblrTags As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSmTumblrPics As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSmFlickrInfo As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSmFlickrSearch As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSmFlickrSummary As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSmDailyMotionLists As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSmDailyMotionInfo As System.Windows.Forms.MenuItem

    ''' <summary>
    ''' Builds the menu of this part's jobs and adds it to the main menu.
    ''' </summary>
    Private Sub AddSocialMediaMenu()
        ' The ampersand makes m the access key of the top-level menu, and the captions are the
        ' only description of each job the user sees.
        mnuSocialMedia = New System.Windows.Forms.MenuItem("Social &media")
        mnuSmTwitterMonitor = New System.Windows.Forms.MenuItem("Twitter: monitor searches from a list of queries...")
        mnuSmTwitterTimelines = New System.Windows.Forms.MenuItem("Twitter: download the timelines of a list of users...")
        mnuSmRandomTweets = New System.Windows.Forms.MenuItem("Twitter: download random tweets in a language...")
        mnuSmTweetsById = New System.Windows.Forms.MenuItem("Twitter: download tweets by their IDs or URLs (API v2)...")
        mnuSmTwitterWindow = New System.Windows.Forms.MenuItem("Twitter: sign-in and search window...")
        mnuSmConvertPosts = New System.Windows.Forms.MenuItem("Convert Twitter, Tumblr or YouTube files in a folder to the co-word format...")
        mnuSmConvertBibliometric = New System.Windows.Forms.MenuItem("Convert bibliometric files in a folder to the co-word format or to Mallet...")
        mnuSmMergeCowords = New System.Windows.Forms.MenuItem("Merge the pairs of co-word files of two folders...")
        mnuSmTumblrTags = New System.Windows.Forms.MenuItem("Tumblr: download the posts for a list of tags...")
        mnuSmTumblrPics = New System.Windows.Forms.MenuItem("Tumblr: download the pictures of the photo posts in a results file...")
        mnuSmFlickrInfo = New System.Windows.Forms.MenuItem("Flickr: details of the photos in a list of IDs...")
        mnuSmFlickrSearch = New System.Windows.Forms.MenuItem("Flickr: search photos for a list of queries...")
        mnuSmFlickrSummary = New System.Windows.Forms.MenuItem("Flickr: summarise the random photo statistics of a search...")
        mnuSmDailyMotionLists = New System.Windows.Forms.MenuItem("DailyMotion: list the videos of channels or groups...")
        mnuSmDailyMotionInfo = New System.Windows.Forms.MenuItem("DailyMotion: details of the videos in a list of IDs...")
        ' The array order is the on-screen order, with the Twitter items first and the DailyMotion
        ' items last.
        mnuSocialMedia.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {mnuSmTwitterMonitor, mnuSmTwitterTimelines, mnuSmRandomTweets, mnuSmTweetsById, mnuSmTwitterWindow, mnuSmConvertPosts, mnuSmConvertBibliometric, mnuSmMergeCowords, mnuSmTumblrTags, mnuSmTumblrPics, mnuSmFlickrInfo, mnuSmFlickrSearch, mnuSmFlickrSummary, mnuSmDailyMotionLists, mnuSmDailyMotionInfo})
        ' mnuMainMenu must exist before this runs, and running the method twice would add a second
        ' Social media menu.
        mnuMainMenu.MenuItems.Add(mnuSocialMedia)
    End Sub

    Private Sub mnuSmTwitterMonitor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSmTwitterMonitor.Click
        Dim sList As String = s_FrOpen("List of Twitter queries to monitor (one a line)")
        If sList = "" Then Exit Sub
        Dim sSave As String = s_FrSave("File to add the tweets to", "tweets.txt")
        If sSave = "" Then Exit Sub
        ' Yes asks for a single pass, while No leaves the job monitoring. FrFinished is shown only
        ' once the call returns.
        Dim bOnce As Boolean = b_FrYes("Search once only? (No = keep monitoring)")
        ' Pages default to 10, and a blank answer becomes 0 through Val. The False argument is
        ' fixed for this menu.
        Dim iPages As Integer = CInt(Val(InputBox("Most pages of tweets to get for a first search", "Twitter", "10")))
        twitterMonitor.MonitorURLsUTF8(sList, sSave, bOnce, iPages, False, Me)
        FrFinished("Twitter monitoring finished: " & sSave)
    End Sub

    Private Sub mnuSmTwitterTimelines_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSmTwitterTimelines.Click
        Dim sList As String = s_FrOpen("List of Twitter user names, or a tweets file")
        If sList = "" Then Exit Sub
        ' The default date is one month before now in yyyy-MM-dd form. AddMonths keeps the day
        ' where it can and otherwise moves to the last day of the shorter month.
        Dim sFrom As String = InputBox("Tweets from this date", "Twitter timelines", Format(Now.AddMonths(-1), "yyyy-MM-dd"))
        ' IsDate rejects both a cancelled box and text that is not a date, so CDate below gets a
        ' convertible value. Both follow the current culture's date rules.
        If Not IsDate(sFrom) Then Exit Sub
        Dim sSave As String = s_FrSave("File to add the tweets to", "timelines.txt")
        If sSave = "" Then Exit Sub
        twitterMonitor.DownloadTimelinesUTF8(sList, CDate(sFrom), sSave, False, Me)
        FrFinished("Timelines saved in " & sSave)
    End Sub

    Private Sub mnuSmRandomTweets_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSmRandomTweets.Click
        Dim sSave As String = s_FrSave("File to add the random tweets to", "randomtweets.txt")
        If sSave = "" Then Exit Sub
        ' The language code is only checked for being non-empty, and en is the default.
        Dim sLanguage As String = InputBox("Language code of the tweets", "Random tweets", "en")
        If sLanguage = "" Then Exit Sub
        twitterMonitor.DownloadRandomTweets(sSave, sLanguage, Me)
        FrFinished("Random tweets saved in " & sSave)
    End Sub

    Private Sub mnuSmTweetsById_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSmTweetsById.Click
        Dim sIn As String = s_FrOpen("List of tweet IDs or tweet URLs (one a line)")
        If sIn = "" Then Exit Sub
        ' The prompt tells the user that the tweets go to a file named from this one plus
        ' Json.txt. The final message builds that name the same way, so the two must change
        ' together.
        Dim sOut As String = s_FrSave("File name for the tweets (they go in <name>Json.txt; this file stays empty)", "tweets.txt")
        If sOut = "" Then Exit Sub
        twitterMonitor.GetTweet2UrlsById(sIn, sOut)
        FrFinished("Tweets saved in " & s_ChopFileNameExtension(sOut) & "Json.txt")
    End Sub

    Private Sub mnuSmTwitterWindow_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSmTwitterWindow.Click
        ' Show opens the window modelessly, so the handler returns at once without a finishing
        ' message.
        Dim frmTwitter As New OauthTwitterTest
        frmTwitter.Show()
    End Sub

    Private Sub mnuSmConvertPosts_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSmConvertPosts.Click
        Dim sFolder As String = s_FrFolder("Folder of Twitter, Tumblr or YouTube files")
        If sFolder = "" Then Exit Sub
        Dim sPattern As String = InputBox("Files to convert (pattern of names)", "Convert", "*.txt")
        If sPattern = "" Then Exit Sub
        Dim sTarget As String = s_FrFolder("Folder for the converted files")
        If sTarget = "" Then Exit Sub
        Dim frmOptions As New frmMozdehConversionOptions
        ' The options dialog is modal and its result is not checked. Its fields are read below
        ' however it was closed, and then it is disposed.
        frmOptions.ShowDialog()
        ' This question comes after the options dialog closes, so its answer is separate from the
        ' dialog's settings.
        Dim bHTML As Boolean = b_FrYes("Remove HTML from the texts?")
        With frmOptions
            ' The dialog's column boxes count from 1, so each is reduced by 1, and a blank box
            ' becomes -1. When the year filter is unchecked, both year bounds are passed as 0 and
            ' the year boxes are ignored.
            twitterMonitor.ConvertTwitterOrTumblrOrYouTubeFilesToMozdehFormatUTF8(sFolder, sPattern, .txtLabelsToExtract.Text, .txtTweetersToExtract.Text,
                CInt(Val(.txtTweetNameCol.Text)) - 1, CInt(Val(.txtTweetLabelCol.Text)) - 1, CInt(Val(.txtAuthorCol.Text)) - 1, CInt(Val(.txtTweetTextCol.Text)) - 1,
                CInt(Val(.txtTweetDateCol.Text)) - 1, CInt(Val(.txtTweetRetweetCol.Text)) - 1, CInt(Val(.txtExtraInfoCol1.Text)) - 1, CInt(Val(.txtExtraInfoCol2.Text)) - 1,
                sTarget, .optFilterIdenticalTweetsFromSameTweeter.Checked, .optFilterIdenticalTweets.Checked, .chkTruncateQueriesAtFirstAmpersand.Checked,
                .chkRemoveHashtags.Checked, .chkRemoveAtNames.Checked, .chkRemoveLinks.Checked, .chkIgnoreTweetsWithDifferentLabel.Checked,
                If(.chkFilterByYear.Checked, CInt(Val(.txtFirstYear.Text)), 0), If(.chkFilterByYear.Checked, CInt(Val(.txtLastYear.Text)), 0), bHTML, Me)
        End With
        frmOptions.Dispose()
        FrFinished("Converted files saved in " & sTarget)
    End Sub

    Private Sub mnuSmConvertBibliometric_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSmConvertBibliometric.Click
        Dim sFolder As String = s_FrFolder("Folder of bibliometric files (tab-separated)")
        If sFolder = "" Then Exit Sub
        Dim bMallet As Boolean = b_FrYes("Convert to a Mallet file? (No = co-word format)")
        Dim sTextCols As String = InputBox("Text columns, separated by commas", "Convert", "2,3")
        Dim sNonEmpty As String = InputBox("Text columns that must not be empty, separated by commas", "Convert", "")
        Dim iLabelCol As Integer = i_FrCol("Label column")
        Dim iCopyrightCol As Integer = i_FrCol("Abstract column to cut at its copyright statement (0 = none)", "0")
        If bMallet Then
            Dim iIDCol As Integer = i_FrCol("ID column")
            Dim iTitleCol As Integer = i_FrCol("Title column", "2")
            Dim sOut As String = s_FrSave("Mallet file", "mallet.txt")
            If sOut = "" Then Exit Sub
            twitterMonitor.ConvertBibliometricDataToMallet(sFolder, iIDCol, iLabelCol, sTextCols, sNonEmpty, iCopyrightCol, iTitleCol, sOut, Me)
            FrFinished("Mallet file saved: " & sOut)
        Else
            Dim sLabel As String = InputBox("Label of the items", "Convert", "")
            Dim iURLCol As Integer = i_FrCol("URL (ID) column")
            Dim iAuthorCol As Integer = i_FrCol("Author column")
            Dim iDateCol As Integer = i_FrCol("Date column")
            Dim iCitedByCol As Integer = i_FrCol("Cited-by column")
            ' The date level defaults to 0, which aggregates to years, and the value is passed as
            ' typed.
            Dim iLevel As Integer = CInt(Val(InputBox("Dates: 0 = aggregate to year, 1 = to month, 2 = keep as they are", "Convert", "0")))
            Dim sTarget As String = s_FrFolder("Folder for the converted files")
            If sTarget = "" Then Exit Sub
            Dim bSameAuthor As Boolean = b_FrYes("Remove duplicate texts from the same author?")
            Dim bAll As Boolean = b_FrYes("Remove all duplicate texts?")
            Dim bHTML As Boolean = b_FrYes("Remove HTML from the texts?")
            twitterMonitor.ConvertBibliometricFilesToMozdehFormatUTF8(sFolder, sLabel, iURLCol - 1, iLabelCol - 1, iAuthorCol - 1, sTextCols, sNonEmpty, iDateCol - 1, iCitedByCol - 1, iLevel,
                sTarget, bSameAuthor, bAll, False, False, False, False, iCopyrightCol, bHTML, Me)
            FrFinished("Converted files saved in " & sTarget)
        End If
    End Sub

    Private Sub mnuSmMergeCowords_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSmMergeCowords.Click
        Dim sFolder1 As String = s_FrFolder("First folder of co-word files")
        If sFolder1 = "" Then Exit Sub
        ' Each folder's match and value columns are asked for right after that folder is chosen,
        ' so cancelling the second folder ends the job after the first folder's answers.
        Dim iMatch1 As Integer = i_FrCol("First folder: column to match on")
        Dim iMin1 As Integer = i_FrCol("First folder: value column", "2")
        Dim sFolder2 As String = s_FrFolder("Second folder of co-word files")
        If sFolder2 = "" Then Exit Sub
        Dim iMatch2 As Integer = i_FrCol("Second folder: column to match on")
        Dim iMin2 As Integer = i_FrCol("Second folder: value column", "2")
        Dim bPositive As Boolean = b_FrYes("Save only rows whose smaller value is positive?")
        ' No output folder is asked for here, and the final message names none either.
        twitterMonitor.MergePairsOfFilesMozdehCowords(sFolder1, iMatch1, iMin1, sFolder2, iMatch2, iMin2, bPositive, Me)
        FrFinished("Merged co-word files saved")
    End Sub

    Private Sub mnuSmTumblrTags_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSmTumblrTags.Click
        Dim sTags As String = s_FrOpen("List of Tumblr tags (one a line, no spaces)")
        If sTags = "" Then Exit Sub
        ' At most this many pages are requested per tag. The default is 5, and a blank answer
        ' becomes 0.
        Dim iPages As Integer = CInt(Val(InputBox("Most pages of posts to get per tag", "Tumblr", "5")))
        Dim sSave As String = s_FrSave("File to add the posts to", "tumblr.txt")
        If sSave = "" Then Exit Sub
        Tumblr.SearchTumblrTags(sTags, iPages, sSave, Me)
        FrFinished("Tumblr posts saved in " & sSave)
    End Sub

    Private Sub mnuSmTumblrPics_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSmTumblrPics.Click
        Dim sPosts As String = s_FrOpen("Tumblr posts file")
        If sPosts = "" Then Exit Sub
        ' The column defaults are 4 for the post URL and 5 for the post type, and both are passed
        ' as typed.
        Dim iURLCol As Integer = i_FrCol("Post URL column", "4")
        Dim iTypeCol As Integer = i_FrCol("Post type column", "5")
        Dim sSave As String = s_FrSave("List of the pictures", "tumblrpics.txt")
        If sSave = "" Then Exit Sub
        ' The returned count is the number reported in the message.
        Dim iPics As Integer = Tumblr.i_DownloadTumblrPics(sPosts, iURLCol, iTypeCol, sSave, Me)
        FrFinished(iPics & " pictures listed in " & sSave)
    End Sub

    Private Sub mnuSmFlickrInfo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSmFlickrInfo.Click
        Dim sList As String = s_FrOpen("List of Flickr photo IDs (first column)")
        If sList = "" Then Exit Sub
        ' No output path is asked for, and the message tells the user to look beside the list
        ' file.
        Flickr.GetFlickrPhotoInfo(sList, Me)
        FrFinished("Photo details saved beside " & sList)
    End Sub

    Private Sub mnuSmFlickrSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSmFlickrSearch.Click
        Dim sList As String = s_FrOpen("List of Flickr queries (first column)")
        If sList = "" Then Exit Sub
        ' Yes also asks the search to save the details of one random photo per query.
        Dim bRandom As Boolean = b_FrYes("Also save the details of one random photo per search?")
        Flickr.SearchForFlickrPhotos(sList, bRandom, Me)
        FrFinished("Photo lists saved beside " & sList)
    End Sub

    Private Sub mnuSmFlickrSummary_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSmFlickrSummary.Click
        ' The prompts name the _searchInfo.txt and _photoList.txt files, and both are passed to
        ' the summary job along with the summary path.
        Dim sInfo As String = s_FrOpen("Flickr search information file (_searchInfo.txt)")
        If sInfo = "" Then Exit Sub
        Dim sPhotos As String = s_FrOpen("Flickr photo list file (_photoList.txt)")
        If sPhotos = "" Then Exit Sub
        Dim sSummary As String = s_FrSave("Summary file", "summary.txt")
        If sSummary = "" Then Exit Sub
        Flickr.FlickrSummariseRandomPhotoStats(sInfo, sPhotos, sSummary)
        FrFinished("Summary saved in " & sSummary)
    End Sub

    Private Sub mnuSmDailyMotionLists_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSmDailyMotionLists.Click
        Dim sNames As String = s_FrOpen("List of DailyMotion channel or group names (first column)")
        If sNames = "" Then Exit Sub
        ' Val and CInt turn the answer into a whole number. A blank or cancelled box gives 0,
        ' which the range check below rejects, and 1.6 rounds to 2, which chooses groups.
        Dim iType As Integer = CInt(Val(InputBox("1 = channels, 2 = groups", "DailyMotion", "1")))
        If iType < 1 OrElse iType > 2 Then Exit Sub
        Dim sSave As String = s_FrSave("File for the video IDs", "dailymotionvideos.txt")
        If sSave = "" Then Exit Sub
        DailyMotion.ListVideosInDailyMotionChannelsOrGroups(sNames, iType, sSave, Me)
        FrFinished("Video IDs saved in " & sSave)
    End Sub

    Private Sub mnuSmDailyMotionInfo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSmDailyMotionInfo.Click
        Dim sIDs As String = s_FrOpen("List of DailyMotion video IDs")
        If sIDs = "" Then Exit Sub
        Dim sSave As String = s_FrSave("File for the video details", "dailymotioninfo.txt")
        If sSave = "" Then Exit Sub
        DailyMotion.DownloadDailyMotionVideoInfo(sIDs, sSave, Me)
        FrFinished("Video details saved in " & sSave)
    End Sub

End Class
