''' <summary>
''' The classic interface's YouTube menu: the Data API v3 jobs (YouTubeV3), the analyses of their
''' files, the commenter reports (YouTubeComments) and the older v2 feed jobs (SearchYouTube). Each
''' handler asks for what its job needs, runs it with this form as frmSearch and says when it has
''' finished. Columns are asked as 1 for the first column and handed on in the count each job uses.
''' </summary>
Partial Public Class Search

    ''' <summary>
    ''' The Click handlers below are attached through Handles clauses on these WithEvents fields, so
    ''' they respond only once AddYouTubeMenu has stored a MenuItem in each field.
    ''' </summary>
    Friend WithEvents mnuYouTube As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' mnuYtV2 is only the container of the older-feed items, and no handler in this class names
    ''' it.
    ''' </summary>
    Friend WithEvents mnuYtV2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuYtSearch As System.Windows.Forms.MenuItem
    Friend WithEvents mnuYtVideoInfo As System.Windows.Forms.MenuItem
    Friend WithEvents mnuYtChannelInfo As System.Windows.Forms.MenuItem
    Friend WithEvents mnuYtSubscriptions As System.Windows.Forms.MenuItem
    Friend WithEvents mnuYtComments As System.Windows.Forms.MenuItem
    Friend WithEvents mnuYtCaptions As System.Windows.Forms.MenuItem
    Friend WithEvents mnuYtReplyNetworks As System.Windows.Forms.MenuItem
    Friend WithEvents mnuYtQueryNames As System.Windows.Forms.MenuItem
    Friend WithEvents mnuYtChannelNames As System.Windows.Forms.MenuItem
    Friend WithEvents mnuYtValidComments As System.Windows.Forms.MenuItem
    Friend WithEvents mnuYtNumberLines As System.Windows.Forms.MenuItem
    Friend WithEvents mnuYtOnePostPerUser As System.Windows.Forms.MenuItem
    Friend WithEvents mnuYtGenderTopic As System.Windows.Forms.MenuItem
    Friend WithEvents mnuYtGenderCommenters As System.Windows.Forms.MenuItem
    Friend WithEvents mnuYtPronouns As System.Windows.Forms.MenuItem
    Friend WithEvents mnuYtCommenterStats As System.Windows.Forms.MenuItem
    Friend WithEvents mnuYtCommenterReports As System.Windows.Forms.MenuItem
    Friend WithEvents mnuYt2Comments As System.Windows.Forms.MenuItem
    Friend WithEvents mnuYt2Search As System.Windows.Forms.MenuItem
    Friend WithEvents mnuYt2CommenterNetworks As System.Windows.Forms.MenuItem
    Friend WithEvents mnuYt2Users As System.Windows.Forms.MenuItem
    Friend WithEvents mnuYt2Subscriptions As System.Windows.Forms.MenuItem
    Friend WithEvents mnuYt2VideoInfo As System.Windows.Forms.MenuItem
    Friend WithEvents mnuYt2RandomComments As System.Windows.Forms.MenuItem
    Friend WithEvents mnuYt2Summaries As System.Windows.Forms.MenuItem

    ''' <summary>
    ''' Builds the menu of this part's jobs and adds it to the main menu.
    ''' </summary>
    Private Sub AddYouTubeMenu()
        ' The ampersand makes Y the access key of the top-level YouTube menu.
        mnuYouTube = New System.Windows.Forms.MenuItem("&YouTube")
        mnuYtSearch = New System.Windows.Forms.MenuItem("Search for videos (one query or a file of queries)...")
        mnuYtVideoInfo = New System.Windows.Forms.MenuItem("Get video details for a file of video IDs...")
        mnuYtChannelInfo = New System.Windows.Forms.MenuItem("Get channel statistics for a file of channel IDs or usernames...")
        mnuYtSubscriptions = New System.Windows.Forms.MenuItem("Get the subscriptions of a file of channels...")
        mnuYtComments = New System.Windows.Forms.MenuItem("Get the comments and replies of a file of videos...")
        mnuYtCaptions = New System.Windows.Forms.MenuItem("Get the closed captions of a file of videos...")
        mnuYtReplyNetworks = New System.Windows.Forms.MenuItem("Make reply networks (Pajek) from a comments file...")
        mnuYtQueryNames = New System.Windows.Forms.MenuItem("Replace the commenters of comment files by their video's search query...")
        mnuYtChannelNames = New System.Windows.Forms.MenuItem("Put the channel of each comment's video in front of the comment...")
        mnuYtValidComments = New System.Windows.Forms.MenuItem("Keep only the comments of listed videos...")
        mnuYtNumberLines = New System.Windows.Forms.MenuItem("Number comment lines by a video ID to number list...")
        mnuYtOnePostPerUser = New System.Windows.Forms.MenuItem("Keep one comment per commenter (files of a folder)...")
        mnuYtGenderTopic = New System.Windows.Forms.MenuItem("Video statistics by category, topic and gender...")
        mnuYtGenderCommenters = New System.Windows.Forms.MenuItem("Gender of the commenters of each video...")
        mnuYtPronouns = New System.Windows.Forms.MenuItem("Pronouns in comments (by video, or a time series)...")
        mnuYtCommenterStats = New System.Windows.Forms.MenuItem("Commenter statistics (a folder, long-term, or summary plus video date and title)...")
        mnuYtCommenterReports = New System.Windows.Forms.MenuItem("Commenter behaviour reports (channels, videos, gaps, bursts)...")
        mnuYtV2 = New System.Windows.Forms.MenuItem("Older YouTube feeds (v2)")
        mnuYt2Comments = New System.Windows.Forms.MenuItem("Get the comments of a file of videos...")
        mnuYt2Search = New System.Windows.Forms.MenuItem("Search for videos for a file of queries...")
        mnuYt2CommenterNetworks = New System.Windows.Forms.MenuItem("Commenter networks for a file of videos...")
        mnuYt2Users = New System.Windows.Forms.MenuItem("Get the profiles of a file of users...")
        mnuYt2Subscriptions = New System.Windows.Forms.MenuItem("Get the subscriptions of a file of users...")
        mnuYt2VideoInfo = New System.Windows.Forms.MenuItem("Get video details for a file of video IDs...")
        mnuYt2RandomComments = New System.Windows.Forms.MenuItem("One random comment, video or commented video for each query of a file...")
        mnuYt2Summaries = New System.Windows.Forms.MenuItem("Summarise v2 files (videos, commenters, video network, random comments, last lines)...")
        mnuYtV2.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {mnuYt2Comments, mnuYt2Search, mnuYt2CommenterNetworks, mnuYt2Users, mnuYt2Subscriptions, mnuYt2VideoInfo, mnuYt2RandomComments, mnuYt2Summaries})
        ' mnuYtV2 is the last element of the array, so the older-feed submenu shows below all
        ' seventeen direct jobs.
        mnuYouTube.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {mnuYtSearch, mnuYtVideoInfo, mnuYtChannelInfo, mnuYtSubscriptions, mnuYtComments, mnuYtCaptions, mnuYtReplyNetworks, mnuYtQueryNames, mnuYtChannelNames, mnuYtValidComments, mnuYtNumberLines, mnuYtOnePostPerUser, mnuYtGenderTopic, mnuYtGenderCommenters, mnuYtPronouns, mnuYtCommenterStats, mnuYtCommenterReports, mnuYtV2})
        ' Add appends, so the menu's position among the top-level menus depends on the order in
        ' which the Add...Menu subs run. mnuMainMenu must already be set, or this line throws
        ' NullReferenceException.
        mnuMainMenu.MenuItems.Add(mnuYouTube)
    End Sub

    ''' <summary>Asks for the YouTube API key while it is still the placeholder; False when none is given.</summary>
    Private Function b_YtKey() As Boolean
        ' The key is asked for only while the stored value still begins with "YOUR_". A key that
        ' is entered replaces the placeholder in the shared field, so later jobs that call this
        ' check use it without asking again, provided the entered key does not itself start with
        ' "YOUR_".
        If sgYouTubeV3BrowserKey.StartsWith("YOUR_") Then sgYouTubeV3BrowserKey = InputBox("YouTube Data API key")
        ' A cancelled or blank InputBox leaves an empty key, which makes this return False, and
        ' each caller then exits before showing any further dialog.
        Return sgYouTubeV3BrowserKey <> ""
    End Function

    Private Function i_YtPause() As Integer
        ' Val and CInt parse the entry as they do elsewhere, so Cancel or a blank entry gives 0.
        ' "250ms" gives 250, and "1.5" gives 2 because CInt rounds halves to even. The function is
        ' called inside argument lists, so its prompt appears at the point where those arguments
        ' are evaluated, which is after the save dialog.
        Return CInt(Val(InputBox("Pause between requests (milliseconds)", , "0")))
    End Function

    Private Sub mnuYtSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuYtSearch.Click
        ' The key check comes first, so without a key the user sees no file or query dialogs at
        ' all.
        If Not b_YtKey() Then Exit Sub
        Dim bOne As Boolean = b_FrYes("Search for one query (Yes) or for each query of a file (No)?")
        ' The same variable holds either the query text or the path of the file of queries. bOne
        ' decides which of the two calls below reads it. Cancelling either dialog yields an empty
        ' string, which the next line catches.
        Dim sQuery As String = If(bOne, InputBox("Query (a|b for two searches)"), s_FrOpen("File of queries, one a line"))
        If sQuery = "" Then Exit Sub
        ' The mode is turned into three flags by exact string comparison. Any entry other than
        ' "2", "3" or "4", including "1", a blank entry or "5", leaves all three False.
        Dim sMode As String = InputBox("Search: 1 = words, 2 = category IDs, 3 = channel IDs, 4 = topic IDs", , "1")
        Dim sLanguage As String = InputBox("Language code (blank for any)")
        Dim sOrder As String = InputBox("Order: date, rating, relevance or viewCount", , "date")
        ' Cancel or a blank entry gives 0 here, because no check guards the value.
        Dim iMax As Integer = CInt(Val(InputBox("Most results per query", , "500")))
        Dim sOut As String = s_FrSave("Save the videos found as", "YouTubeSearch.txt") : If sOut = "" Then Exit Sub
        ' iGot starts at 0 and is reported after the call. It shows a count only if the called
        ' search sets it through its parameter.
        Dim iGot As Integer
        If bOne Then
            ' The JSON question is evaluated as an argument, so it appears after the save dialog
            ' and just before the search starts.
            YouTubeV3.SearchForYouTubeVideosQuery(sQuery, sLanguage, sOrder, b_FrYes("Save the JSON too?"), iMax, sMode = "2", sMode = "3", sMode = "4", sOut, iGot, Me)
        Else
            ' Arguments are evaluated left to right, so the JSON question comes before the
            ' question about repeated videos, and both come after the save dialog.
            YouTubeV3.SearchForYouTubeVideosFile(sQuery, sLanguage, sOrder, b_FrYes("Save the JSON too?"), iMax, sMode = "2", sMode = "3", sMode = "4", b_FrYes("Search each query afresh, keeping videos that earlier queries found (Yes), or leave those out (No)?"), sOut, iGot, Me)
        End If
        FrFinished(iGot & " videos saved in " & sOut)
    End Sub

    Private Sub mnuYtVideoInfo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuYtVideoInfo.Click
        If Not b_YtKey() Then Exit Sub
        Dim sIn As String = s_FrOpen("File of video IDs or URLs") : If sIn = "" Then Exit Sub
        ' The column number is handed on unchanged, so 0 reaches the job meaning the whole line
        ' and 1 meaning the first column.
        Dim iCol As Integer = i_FrCol("Column of the IDs (0 = the whole line)")
        ' The default requests five parts in one comma-separated list. The user can shorten the
        ' list to fetch fewer parts.
        Dim sParts As String = InputBox("Parts to get", , "snippet,contentDetails,statistics,status,topicDetails")
        Dim sOut As String = s_FrSave("Save the video details as", sIn & ".videos.txt") : If sOut = "" Then Exit Sub
        ' The arguments are evaluated in order, so the JSON question comes before the pause
        ' prompt. The literal False is passed as a fixed setting that the user is not asked about.
        YouTubeV3.GetYouTubeVideoInfoForAllIDsInFile(sIn, iCol, b_FrYes("Save the JSON too?"), i_YtPause(), False, sParts, sOut, Me)
        FrFinished("Video details saved in " & sOut)
    End Sub

    Private Sub mnuYtChannelInfo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuYtChannelInfo.Click
        If Not b_YtKey() Then Exit Sub
        Dim sIn As String = s_FrOpen("File of channel IDs or usernames") : If sIn = "" Then Exit Sub
        ' As with video IDs, the column is passed unchanged rather than reduced by one.
        Dim iCol As Integer = i_FrCol("Column of the channels")
        Dim bNames As Boolean = b_FrYes("Are they usernames (Yes) or channel IDs (No)?")
        Dim sOut As String = s_FrSave("Save the channel statistics as", sIn & ".channels.txt") : If sOut = "" Then Exit Sub
        ' The part requested is always "statistics" for this handler, and bNames tells the job how
        ' to read the listed values.
        YouTubeV3.GetYouTubeChannelInfoForAllUsernamesInFile(sIn, iCol, bNames, b_FrYes("Save the JSON too?"), i_YtPause(), "statistics", sOut, Me)
        FrFinished("Channel statistics saved in " & sOut)
    End Sub

    Private Sub mnuYtSubscriptions_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuYtSubscriptions.Click
        If Not b_YtKey() Then Exit Sub
        Dim sIn As String = s_FrOpen("File of channel IDs (first line is a header)") : If sIn = "" Then Exit Sub
        ' Subtracting 1 turns the typed number into a zero-based index for this job, so typing 1
        ' hands on 0 and typing 3 hands on 2.
        Dim iCol As Integer = i_FrCol("Column of the channel IDs") - 1
        Dim sOut As String = s_FrSave("Save the subscriptions as", sIn & ".subscriptions.txt") : If sOut = "" Then Exit Sub
        YouTubeV3.GetYouTubeChannelSubcriptionsForAllIdsInFile(sIn, iCol, b_FrYes("Save the JSON too?"), i_YtPause(), sOut, Me)
        FrFinished("Subscriptions saved in " & sOut)
    End Sub

    Private Sub mnuYtComments_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuYtComments.Click
        If Not b_YtKey() Then Exit Sub
        Dim sIn As String = s_FrOpen("File of video IDs or URLs") : If sIn = "" Then Exit Sub
        ' The column is passed unchanged, so 0 still means the whole line, as the prompt says.
        Dim iCol As Integer = i_FrCol("Column of the IDs (0 = the whole line)")
        ' The default cap is 100000 comments a video. Cancel or a blank entry gives 0.
        Dim iMax As Integer = CInt(Val(InputBox("Most comments per video", , "100000")))
        Dim sOut As String = s_FrSave("Save the comments as", sIn & ".comments.txt") : If sOut = "" Then Exit Sub
        YouTubeV3.GetCommentThreads(sIn, iCol, iMax, b_FrYes("Save the JSON too?"), i_YtPause(), sOut, Me)
        FrFinished("Comments saved in " & sOut)
    End Sub

    Private Sub mnuYtCaptions_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuYtCaptions.Click
        ' Unlike the other Data API jobs in this class, this handler does not call b_YtKey first.
        Dim sIn As String = s_FrOpen("File of video IDs") : If sIn = "" Then Exit Sub
        ' The column is zero-based for this job, so the first column becomes 0.
        Dim iCol As Integer = i_FrCol("Column of the IDs") - 1
        Dim sOut As String = s_FrSave("Save the captions as", sIn & ".captions.txt") : If sOut = "" Then Exit Sub
        ' The first flag comes from the user, the literal False is fixed, and then the pause
        ' prompt appears, in that order, after the save dialog.
        YouTubeV3.GetYouTubeClosedCaptionsAllIDsInFile(sIn, iCol, b_FrYes("Save the raw answers too?"), False, i_YtPause(), sOut, Me)
        FrFinished("Captions saved in " & sOut)
    End Sub

    Private Sub mnuYtReplyNetworks_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuYtReplyNetworks.Click
        Dim sIn As String = s_FrOpen("Comments file (from Get the comments)") : If sIn = "" Then Exit Sub
        Dim iCount As Integer
        ' iCount is filled in only if the called method sets it. The returned name is what decides
        ' the message below.
        Dim sFirst As String = YouTubeV3.s_MakeReplyNetworksFromComments(sIn, iCount)
        ' An empty return is reported as no video having replies. Any other return is shown as the
        ' first network file.
        FrFinished("Reply networks saved beside " & sIn & If(sFirst = "", " (no video has replies)", ", the first: " & sFirst))
    End Sub

    Private Sub mnuYtQueryNames_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuYtQueryNames.Click
        ' An empty array means the user chose no files. Only the array's length is checked.
        Dim sFiles() As String = s_FrOpenMany("Comment file(s)") : If sFiles.Length = 0 Then Exit Sub
        Dim iComVideo As Integer = i_FrCol("Video ID column of the comments")
        ' Both comment columns are handed on as typed, with no subtraction, and the author column
        ' defaults to 7.
        Dim iComAuthor As Integer = i_FrCol("Author URI column of the comments", "7")
        Dim sVid As String = s_FrOpen("Video info file with the search queries") : If sVid = "" Then Exit Sub
        ' The two i_FrCol calls inside the argument list run after the video info file is chosen.
        ' The query column is asked first, then the video ID column, which defaults to 2.
        YouTubeV3.YouTubeConvertCommentIDsToQueryNames(sFiles, iComVideo, iComAuthor, sVid, i_FrCol("Query column of the video info"), i_FrCol("Video ID column of the video info", "2"))
        FrFinished("Comment files rewritten")
    End Sub

    Private Sub mnuYtChannelNames_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuYtChannelNames.Click
        Dim sIn As String = s_FrOpen("Comments file") : If sIn = "" Then Exit Sub
        ' Every column in this handler is reduced by one, so the defaults of 3 and 7 for the
        ' channel columns reach the job as 2 and 6.
        Dim iComVideo As Integer = i_FrCol("Video ID column of the comments") - 1
        Dim sVid As String = s_FrOpen("Video details file (with channel IDs and names)") : If sVid = "" Then Exit Sub
        Dim iVidID As Integer = i_FrCol("Video ID column of the video details") - 1
        Dim iChanID As Integer = i_FrCol("Channel ID column", "3") - 1
        Dim iChanName As Integer = i_FrCol("Channel name column", "7") - 1
        Dim sOut As String = s_FrSave("Save the comments with channels as", sIn & ".channels.txt") : If sOut = "" Then Exit Sub
        YouTubeV3.YouTubeMatchVideoIDsWithChannelNames(sIn, iComVideo, sVid, iVidID, iChanID, iChanName, sOut, Me)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuYtValidComments_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuYtValidComments.Click
        Dim sIDs As String = s_FrOpen("File of video IDs to keep") : If sIDs = "" Then Exit Sub
        Dim sIn As String = s_FrOpen("Comments file") : If sIn = "" Then Exit Sub
        ' Only the kept-comments file is chosen here. The name of the second output follows the
        ' rule given in the prompt.
        Dim sOut As String = s_FrSave("Save the kept comments as (the others go to <file>_bad.txt)", sIn & ".valid.txt") : If sOut = "" Then Exit Sub
        YouTubeV3.SelectOnlyValidComments(sIDs, sIn, sOut)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuYtNumberLines_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuYtNumberLines.Click
        Dim sIn As String = s_FrOpen("Comments file") : If sIn = "" Then Exit Sub
        Dim sNumbers As String = s_FrOpen("File of number, tab, video ID lines") : If sNumbers = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the numbered comments as", sIn & ".numbered.txt") : If sOut = "" Then Exit Sub
        YouTubeV3.NumberLinesInFileBasedOnVideoIDInLine(sIn, sNumbers, sOut)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuYtOnePostPerUser_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuYtOnePostPerUser.Click
        Dim sFolder As String = s_FrFolder("Folder of comment files") : If sFolder = "" Then Exit Sub
        ' This input is not checked, so Cancel passes an empty pattern to the job instead of
        ' ending the handler.
        Dim sEnding As String = InputBox("Pattern of the file names", , "*.txt")
        ' The author column defaults to 6, which is handed on as 5 after the subtraction.
        YouTubeV3.AllowOnlyOnePostFromEachUser(sFolder, sEnding, i_FrCol("Author column", "6") - 1)
        FrFinished("One comment per commenter kept in the files of " & sFolder)
    End Sub

    Private Sub mnuYtGenderTopic_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuYtGenderTopic.Click
        Dim sIn As String = s_FrOpen("Video details file with a gender column") : If sIn = "" Then Exit Sub
        ' All four columns are converted to zero-based indexes. The topics column is given as one
        ' index, with the related topics expected in the next column.
        Dim iGender As Integer = i_FrCol("Gender column (F or M)") - 1
        Dim iViews As Integer = i_FrCol("View count column") - 1
        Dim iTopics As Integer = i_FrCol("Topic IDs column (related topics next to it)") - 1
        Dim iCategory As Integer = i_FrCol("Category column") - 1
        Dim sOut As String = s_FrSave("Save the statistics as", sIn & ".topics.txt") : If sOut = "" Then Exit Sub
        YouTubeV3.YouTubeVideoInfoGenderByChannelTopicAnalysis(sIn, iGender, iViews, iTopics, iCategory, sOut, Me)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuYtGenderCommenters_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuYtGenderCommenters.Click
        Dim sIn As String = s_FrOpen("Comments file") : If sIn = "" Then Exit Sub
        ' The default name column of 6 reaches the job as 5.
        Dim iName As Integer = i_FrCol("Commenter name column", "6") - 1
        Dim iVideo As Integer = i_FrCol("Video ID column") - 1
        Dim sMale As String = s_FrOpen("File of male first names") : If sMale = "" Then Exit Sub
        Dim sFemale As String = s_FrOpen("File of female first names") : If sFemale = "" Then Exit Sub
        ' The folder question is asked before the save dialog, so a cancelled save discards that
        ' answer.
        Dim bAll As Boolean = b_FrYes("Repeat for all files of the comments file's folder?")
        Dim sOut As String = s_FrSave("Save the genders by video as", sIn & ".gender.txt") : If sOut = "" Then Exit Sub
        YouTubeV3.GenderVideosByCommenters(sIn, iName, iVideo, sMale, sFemale, bAll, sOut, Me)
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuYtPronouns_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuYtPronouns.Click
        ' iMin is declared outside the If because both branches read a minimum comment count.
        Dim iMin As Integer
        If b_FrYes("Count pronouns in comment files by video (Yes) or make a time series from a pronouns by video file (No)?") Then
            Dim sFiles() As String = s_FrOpenMany("Comment file(s) (from Get the comments and replies)") : If sFiles.Length = 0 Then Exit Sub
            Dim sVid As String = s_FrOpen("Video search results file (from Search for videos)") : If sVid = "" Then Exit Sub
            iMin = CInt(Val(InputBox("Fewest comments a video needs", , "1")))
            ' sFiles(0) is safe to read here because the length check above has already ruled out
            ' an empty array. The chosen name is a base to which the job adds its own endings, as
            ' the final message's "..." suggests.
            Dim sOut As String = s_FrSave("Base name of the files to save", sFiles(0) & ".pronouns") : If sOut = "" Then Exit Sub
            YouTubeV3.YouTubePronounAnalysis(sFiles, sVid, iMin, sOut, Me)
            FrFinished("Saved as " & sOut & "...")
        Else
            Dim sIn As String = s_FrOpen("Pronouns by video file") : If sIn = "" Then Exit Sub
            iMin = CInt(Val(InputBox("Fewest comments a video needs", , "1")))
            Dim sOut As String = s_FrSave("Save the time series as", sIn & ".series.txt") : If sOut = "" Then Exit Sub
            ' The time-series job takes no form argument, unlike the per-video count in the other
            ' branch.
            YouTubeV3.YouTubePronounsTimeSeriesAnalysis(sIn, iMin, sOut)
            FrFinished("Saved in " & sOut)
        End If
    End Sub

    Private Sub mnuYtCommenterStats_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuYtCommenterStats.Click
        Dim sWay As String = InputBox("1 = commenters of all comment files of a folder, 2 = long-term commenter statistics of a comments file with video dates and channels added (by 3), 3 = add video date, title and channel to a comments file", , "1")
        ' sOut is declared outside the Select so the shared message after it can use it. Every
        ' case either assigns it or exits, so FrFinished never sees it unset.
        Dim sOut As String
        ' Cancel or a blank choice matches none of the three cases and reaches Case Else, which
        ' ends the handler without a message.
        Select Case sWay
            Case "2"
                ' Choice 2 reads a file that choice 3 produces, so choice 3 has to be run first,
                ' and the file has to be sorted by commenter.
                Dim sIn As String = s_FrOpen("Comments file with video dates and channels added (by choice 3), sorted by commenter") : If sIn = "" Then Exit Sub
                sOut = s_FrSave("Save the statistics as", sIn & ".longterm.txt") : If sOut = "" Then Exit Sub
                YouTubeV3.YouTubeCommenterLongTermStats(sIn, sOut, Me)
            Case "3"
                Dim sIn As String = s_FrOpen("Comments file (from Get the comments and replies; video ID in column 3)") : If sIn = "" Then Exit Sub
                Dim sFolder As String = s_FrFolder("Folder of video search results files (from Search for videos, names ending videos.txt)") : If sFolder = "" Then Exit Sub
                sOut = s_FrSave("Save the comments with video dates as", sIn & ".merged.txt") : If sOut = "" Then Exit Sub
                YouTubeV3.YouTubeMergeSummaryVideoDateTitle(sIn, sFolder, sOut, Me)
            Case "1"
                Dim sFolder As String = s_FrFolder("Folder of comment files") : If sFolder = "" Then Exit Sub
                ' The default minimum is 2 comments a commenter. Cancel gives 0.
                Dim iMin As Integer = CInt(Val(InputBox("Fewest comments a commenter needs", , "2")))
                sOut = s_FrSave("Base name of the files to save", sFolder & "\Commenters") : If sOut = "" Then Exit Sub
                YouTubeV3.YouTubeCommenterStats(sFolder, iMin, sOut, Me)
            Case Else
                Exit Sub
        End Select
        FrFinished("Saved as " & sOut)
    End Sub

    Private Sub mnuYtCommenterReports_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuYtCommenterReports.Click
        Dim sComments As String = s_FrFolder("Folder of comment files (from Get the comments and replies, names ending .comments.txt)") : If sComments = "" Then Exit Sub
        Dim sVideos As String = s_FrFolder("Folder of video search results files (from Search for videos, names ending Videos.txt)") : If sVideos = "" Then Exit Sub
        Dim sWay As String = InputBox("Report: 1 = channels and videos per commenter, 2 = comments with their video and commenter, 3 = gaps between comments, 4 = videos per commenter, 5 = channels per commenter, 6 = watch bursts", , "1")
        ' The chosen report number becomes part of the default file name, so choice 3 suggests
        ' "CommenterReport3.txt" inside the comments folder.
        Dim sOut As String = s_FrSave("Save the report as", sComments & "\CommenterReport" & sWay & ".txt") : If sOut = "" Then Exit Sub
        ' A new YouTubeComments object replaces whatever the shared field held before, so each
        ' report starts from freshly loaded folders.
        clsYouTubeComments = New YouTubeComments
        ' Initialise has to run before any Save or Report call, because it is the only step that
        ' is given the two folders and the form.
        clsYouTubeComments.Initialise(sComments, sVideos, Me)
        Select Case sWay
            Case "2" : clsYouTubeComments.SaveCommentListPlusInfo(sOut)
            Case "3" : clsYouTubeComments.SaveGapFrequencyList(sOut)
            Case "4" : clsYouTubeComments.SaveVideoCountFrequencyList(sOut)
            Case "5" : clsYouTubeComments.SaveChannelCountFrequencyList(sOut)
            Case "6" : clsYouTubeComments.SaveWatchBurstFrequencies(sOut)
            ' Any entry other than 2 to 6 produces report 1. For example, "7" saves report 1 under
            ' the suggested name "CommenterReport7.txt".
            Case Else : clsYouTubeComments.ReportChannelsAndVideosPerUser(sOut)
        End Select
        FrFinished("Report saved in " & sOut)
    End Sub

    Private Sub mnuYt2Comments_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuYt2Comments.Click
        Dim sIn As String = s_FrOpen("File of video IDs or URLs") : If sIn = "" Then Exit Sub
        Dim bOldest As Boolean = b_FrYes("Oldest comments first?")
        Dim bMax50 As Boolean = b_FrYes("Only the first 50 comments of each video?")
        Dim bPoster As Boolean = b_FrYes("Get the commenters' profiles too?")
        Dim sOut As String = s_FrSave("Save the comments as", sIn & ".comments.txt") : If sOut = "" Then Exit Sub
        ' Two save dialogs follow one another, and cancelling either one ends the handler before
        ' anything is fetched.
        Dim sInfo As String = s_FrSave("Save the video list as", sIn & ".info.txt") : If sInfo = "" Then Exit Sub
        ' No key check is made for the v2 feeds. The XML question and the pause prompt come after
        ' both save dialogs.
        SearchYouTube.GetYouTubeComments(sIn, bOldest, bMax50, bPoster, b_FrYes("Save the XML too?"), i_YtPause(), sOut, sInfo, Me)
        FrFinished("Comments saved in " & sOut)
    End Sub

    Private Sub mnuYt2Search_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuYt2Search.Click
        Dim sIn As String = s_FrOpen("File of queries, one a line") : If sIn = "" Then Exit Sub
        ' As in the v3 search, only "2" and "3" set a flag. Every other entry searches by words.
        Dim sMode As String = InputBox("Search: 1 = words, 2 = categories, 3 = users' videos", , "1")
        Dim bPoster As Boolean = b_FrYes("Get the posters' profiles too?")
        Dim sIDs As String = s_FrSave("Save the video IDs as", sIn & ".ids.txt") : If sIDs = "" Then Exit Sub
        Dim sInfo As String = s_FrSave("Save the video details as", sIn & ".videos.txt") : If sInfo = "" Then Exit Sub
        SearchYouTube.GetYouTubeVideosForAllSearchesInFile(sIn, sMode = "2", sMode = "3", bPoster, b_FrYes("Save the XML too?"), i_YtPause(), sIDs, sInfo, Me)
        FrFinished("Videos saved in " & sInfo)
    End Sub

    Private Sub mnuYt2CommenterNetworks_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuYt2CommenterNetworks.Click
        Dim sIn As String = s_FrOpen("File of video IDs") : If sIn = "" Then Exit Sub
        ' The job adds its own endings to the base name, which the final "..." in the message
        ' reflects.
        Dim sOut As String = s_FrSave("Base name of the files to save", sIn & ".net") : If sOut = "" Then Exit Sub
        SearchYouTube.GetAllCommenterNetworks(sIn, i_YtPause(), sOut, Me)
        FrFinished("Networks saved as " & sOut & "...")
    End Sub

    Private Sub mnuYt2Users_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuYt2Users.Click
        Dim sIn As String = s_FrOpen("File of user names") : If sIn = "" Then Exit Sub
        ' Subtracting 1 also applies to 0, so the whole-line choice reaches the job as -1 and the
        ' first column reaches it as 0.
        Dim iCol As Integer = i_FrCol("Column of the names (0 = the whole line)") - 1
        Dim sOut As String = s_FrSave("Save the profiles as", sIn & ".users.txt") : If sOut = "" Then Exit Sub
        SearchYouTube.PrintAllYouTubeUsersInfo(sIn, iCol, False, b_FrYes("Save the XML too?"), i_YtPause(), sOut, Me)
        FrFinished("Profiles saved in " & sOut)
    End Sub

    Private Sub mnuYt2Subscriptions_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuYt2Subscriptions.Click
        Dim sIn As String = s_FrOpen("File of user IDs") : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the subscriptions as", sIn & ".subscriptions.txt") : If sOut = "" Then Exit Sub
        ' The pause is the last argument here, but it is still asked for after the save dialog.
        SearchYouTube.GetSubscriptionsForYouTubeUsers(sIn, sOut, Me, i_YtPause())
        FrFinished("Subscriptions saved in " & sOut)
    End Sub

    Private Sub mnuYt2VideoInfo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuYt2VideoInfo.Click
        Dim sIn As String = s_FrOpen("File of video IDs or URLs") : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the video details as", sIn & ".videos.txt") : If sOut = "" Then Exit Sub
        SearchYouTube.GetYouTubeVideoInfoForAllIDsInFile(sIn, b_FrYes("Save the XML too?"), i_YtPause(), sOut, Me)
        FrFinished("Video details saved in " & sOut)
    End Sub

    Private Sub mnuYt2RandomComments_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuYt2RandomComments.Click
        Dim sIn As String = s_FrOpen("File of queries, one a line") : If sIn = "" Then Exit Sub
        Dim sWay As String = InputBox("For each query: 1 = one random comment, 2 = one video and its poster, 3 = one video with one comment and one rating", , "1")
        Dim sOut As String = s_FrSave("Save the results as", sIn & ".random.txt") : If sOut = "" Then Exit Sub
        ' The pause is asked once before the Select, so whichever branch runs uses the same value.
        Dim iPause As Integer = i_YtPause()
        Select Case sWay
            ' The extra outputs are named by appending to the chosen name. For example,
            ' "q.txt.random.txt" also gets "q.txt.random.txt.ids.txt" and
            ' "q.txt.random.txt.urls.txt".
            Case "2" : SearchYouTube.GetYouVideoAndUserInfoForOneMatchToAllSearchesInFile(sIn, False, False, False, iPause, sOut, sOut & ".ids.txt", sOut & ".urls.txt", Me)
            Case "3" : SearchYouTube.FindVideosWithOneCommentAndOneRating(sIn, iPause, sOut, Me)
            ' Any entry other than 2 or 3, including a blank entry, runs the random-comment job.
            ' This job writes four files, all derived from sOut.
            Case Else : SearchYouTube.GetRandomCommentPerQuery(sIn, False, False, False, iPause, sOut, sOut & ".comments.txt", sOut & ".ids.txt", sOut & ".urls.txt", Me)
        End Select
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuYt2Summaries_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuYt2Summaries.Click
        Dim sWay As String = InputBox("1 = summarise a video and poster file of 42 or more columns (1 video ID, 2 published, 25 poster age, 28 gender m/f, 32 location, 35 relationship, 39 views, 40 watches, 41 subscribers), 2 = list commenters, 3 = network of videos sharing commenters, 4 = summarise random comments, 5 = last lines of each commenter file of a folder", , "1")
        ' Only choice 5 asks for a folder. Every other entry, including Cancel on the previous
        ' prompt, asks for a single file.
        Dim sIn As String = If(sWay = "5", s_FrFolder("Folder of commenter files"), s_FrOpen("File to summarise")) : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save as", sIn & ".summary.txt") : If sOut = "" Then Exit Sub
        Select Case sWay
            ' The network size is asked after the save dialog. Cancel or a blank entry gives 0
            ' rather than the default of 100.
            Case "2" : SearchYouTube.ListCommenterInfo(sIn, CInt(Val(InputBox("Commenter network size", , "100"))), sOut & ".byvideo.txt", sOut, sOut & ".net")
            Case "3" : SearchYouTube.MakeVideoNetworkFromComments(sIn, sOut & ".pervideo.txt", sOut)
            Case "4" : SearchYouTube.GetRandomCommentPerQuerySummarise(sIn, sOut, sOut & ".commenters.txt")
            Case "5" : SearchYouTube.ExtractLastNLinesInEachYouTubeCommenterFile(sIn, sOut)
            ' Now passes the current date and time to the summary, so running it twice on the same
            ' file can hand on different values.
            Case Else : SearchYouTube.SummariseYouTubeInfo(sIn, Now, sOut, Me)
        End Select
        FrFinished("Saved in " & sOut)
    End Sub

End Class
