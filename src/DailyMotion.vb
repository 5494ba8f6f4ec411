' Uses the DailyMotion public API to build tab-separated lists from text files of IDs, where each
' line's first tab-separated field is the ID. One path pages through each channel's or group's
' video list and writes "videoID<tab>name" lines. The other path fetches fields for each video ID
' and writes one row per video after a header row. Because the listing output starts with the
' video ID, it can be fed straight into the info download. Both paths pause 100 ms between
' requests and report progress in the form's title.
Option Strict On
Option Explicit On
Option Compare Binary

Module DailyMotion

    Private Const sgDmVideoInfoURLStart As String = "https://api.dailymotion.com/video/"
    ''' <summary>
    ''' This field list fixes the nine names that ExtractDmInformationFromJson expects. Any other
    ''' name returned triggers its one-time warning.
    ''' </summary>
    Private Const sgDmVideoInfoURLEnd As String = "?fields=comments_total,created_time,duration,end_time,id,rating,ratings_total,title,views_total"
    Private Const sgDmGroupInfoURLStart As String = "https://api.dailymotion.com/group/"
    ''' <summary>
    ''' The page number is appended to this, and 100 videos per page is the largest page this code
    ''' asks for.
    ''' </summary>
    Private Const sgDmGroupInfoURLEnd As String = "/videos?limit=100&page="
    Private Const sgDmChannelInfoURLStart As String = "https://api.dailymotion.com/channel/"
    Private Const sgDmChannelInfoURLEnd As String = "/videos?limit=100&page="

    Public Sub ListVideosInDailyMotionChannelsOrGroups(ByRef sDailyMotionIDsFile As String, _
                                                       ByVal iListType As Integer, _
                                                       ByRef sDailyMotionVideoInfoFile As String, _
                                                       ByRef frmForm As Form)
        ' The line count is used only for the "n / total" progress text.
        Dim iLineCount As Integer = i_CountLinesInFile(sDailyMotionIDsFile, False)
        Application.DoEvents()

        Dim swUrls As New System.IO.StreamWriter(sDailyMotionVideoInfoFile)
        Dim srUrls As New System.IO.StreamReader(sDailyMotionIDsFile)

        Dim sLine As String = srUrls.ReadLine
        Dim sChannelOrGroupName As String
        Dim iCurrentRecord As Integer

        Do While Not sLine Is Nothing
            If sLine <> "" Then
                ' A tab at position 0 fails the > 0 test, so the whole line, including the tab, is
                ' used as the name.
                If sLine.IndexOf(vbTab) > 0 Then
                    Dim sParts As String() = sLine.Split(CChar(vbTab))
                    sChannelOrGroupName = sParts(0)
                Else
                    sChannelOrGroupName = sLine
                End If

                If sChannelOrGroupName <> "" Then
                    ' All pages for this name are written before the next line of the file is
                    ' read.
                    SaveVideosForChannelOrGroup(sChannelOrGroupName, iListType, swUrls, frmForm)
                End If

                ' Only non-empty lines advance the progress counter.
                iCurrentRecord = iCurrentRecord + 1
                frmForm.Text = CStr(iCurrentRecord) & " / " & CStr(iLineCount) & " " & sChannelOrGroupName
                Application.DoEvents()
                Threading.Thread.Sleep(100)
                Application.DoEvents()

            End If
            sLine = srUrls.ReadLine
        Loop

        srUrls.Close()
        swUrls.Close()
    End Sub

    Private Sub SaveVideosForChannelOrGroup(ByRef sChannelOrGroupName As String, _
                                       ByVal iListType As Integer, _
                                       ByRef swOut As IO.StreamWriter, _
                                       ByRef frmForm As Form)
        Dim sJson As String
        Dim iPageNumber As Integer = 0

        Dim bMoreResults As Boolean = True
        ' The loop keeps requesting the next page until SavePageOfVideosForChannelOrGroup clears
        ' bMoreResults.
        Do While bMoreResults
            iPageNumber = iPageNumber + 1
            ' An iListType other than 1 or 2 leaves sJson as Nothing. The page routine then stops
            ' the loop after this first pass without writing anything.
            Select Case iListType
                Case 1 'Channel
                    sJson = s_GetPageWaitAndTryAgainIfCantGetSimple(sgDmChannelInfoURLStart & sChannelOrGroupName & _
                                                                    sgDmChannelInfoURLEnd & CStr(iPageNumber), 
                                                                    Nothing)
                Case 2 'Group
                    sJson = s_GetPageWaitAndTryAgainIfCantGetSimple(sgDmGroupInfoURLStart & sChannelOrGroupName & _
                                                                    sgDmGroupInfoURLEnd & CStr(iPageNumber),
                                                                    Nothing)
            End Select

            SavePageOfVideosForChannelOrGroup(sJson, sChannelOrGroupName, bMoreResults, swOut)
            frmForm.Text = "Channel/group: " & sChannelOrGroupName & ", page: " & CStr(iPageNumber)
            Application.DoEvents()
            Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop
    End Sub

    ''' <summary>
    ''' Writes one "videoID&lt;tab&gt;name" line per "id":"…" string found in the page, and sets
    ''' bMoreResults to False to end paging.
    ''' </summary>
    Public Sub SavePageOfVideosForChannelOrGroup(ByRef sJson As String, _
                                           ByRef sChannelOrGroupName As String, _
                                           ByRef bMoreResults As Boolean, _
                                           ByRef swOut As IO.StreamWriter)
        'e.g. > response = json.loads(input_data)
        'Eg {"page":1, "limit":100, "total":484, "has_more":true, "list":[
        '  ... {"comments_total":0, "created_time":1520516306, "duration":260, "end_time":0, "id":"x6nn7br", "rating":0.0, "ratings_total":0, "title":"The last Neanderthals in Gibraltar", "views_total":2},
        '       {"comments_total":0, "created_time":1585939201, "duration":188, "end_time":0, "id":"k7XItfQ73wGFbv1KA3f", "rating":0.0, "ratings_total":0, "title":"Seminar - Profi\u00e9gana", "views_total":9], ...

        If sJson Is Nothing OrElse sJson.Length < 30 Then
            ' A missing or very short reply, under 30 characters, is taken as the end of the list.
            bMoreResults = False
            Exit Sub
        End If

        ' This marks the current page as the last one, but its IDs are still written below.
        If sJson.IndexOf("""has_more"":false") > 0 Then bMoreResults = False

        'Get each available record
        Dim iStartVideoTextPosition As Integer
        Dim iEndPosition As Integer
        Dim sVideoID As String
        Dim iVideoRecordCount As Integer

        Const cIDLineStart As String = """id"":"""
        ' The first search starts at offset 1, because iStartVideoTextPosition is 0 here.
        iStartVideoTextPosition = sJson.IndexOf(cIDLineStart, iStartVideoTextPosition + 1)
        Do While iStartVideoTextPosition > 0
            ' This moves past "id":" to the first character of the ID. For example, a match at 100
            ' makes the ID start at 106.
            iStartVideoTextPosition = iStartVideoTextPosition + 6 'length of cIDLineStart 
            iEndPosition = sJson.IndexOf("""", iStartVideoTextPosition + 1)
            If iEndPosition < 0 Then Exit Do 'bad json!

            ' The ID runs up to the next double quote, so with a match at 100, "x6nn7br" spans 106
            ' to 112.
            sVideoID = sJson.Substring(iStartVideoTextPosition, iEndPosition - iStartVideoTextPosition)
            If sVideoID <> "" Then
                swOut.WriteLine(sVideoID & vbTab & sChannelOrGroupName)
                iVideoRecordCount = iVideoRecordCount + 1
            End If
            ' The next search starts at the closing quote of this ID, so the same ID cannot be
            ' matched twice.
            iStartVideoTextPosition = sJson.IndexOf(cIDLineStart, iEndPosition)
        Loop

        ' A page with no IDs also ends the paging, even when has_more was not false.
        If iVideoRecordCount = 0 Then bMoreResults = False 'in case fewer than the 100 available results per page
    End Sub

    Public Sub DownloadDailyMotionVideoInfo(ByRef sDailyMotionIDsFile As String, ByRef sDailyMotionVideoInfoFile As String, _
                                           ByRef frmForm As Form)

        Dim iLineCount As Integer = i_CountLinesInFile(sDailyMotionIDsFile, False)
        Application.DoEvents()

        Dim swUrls As New System.IO.StreamWriter(sDailyMotionVideoInfoFile)
        ' An empty ID makes SaveInfoForDmVideo write the caption row instead of calling the API.
        SaveInfoForDmVideo("", swUrls) 'Captions
        Dim srUrls As New System.IO.StreamReader(sDailyMotionIDsFile)

        Dim sLine As String = srUrls.ReadLine
        Dim sVideoID As String
        Dim iCurrentRecord As Integer

        Do While Not sLine Is Nothing
            If sLine <> "" Then
                If sLine.IndexOf(vbTab) > 0 Then
                    Dim sParts As String() = sLine.Split(CChar(vbTab))
                    sVideoID = sParts(0)
                Else
                    sVideoID = sLine
                End If

                If sVideoID <> "" Then
                    ' Each video costs one API request, followed by the 100 ms pause below.
                    SaveInfoForDmVideo(sVideoID, swUrls)
                End If

                iCurrentRecord = iCurrentRecord + 1
                frmForm.Text = CStr(iCurrentRecord) & " / " & CStr(iLineCount) & " " & sVideoID
                Application.DoEvents()
                Threading.Thread.Sleep(100)
                Application.DoEvents()

            End If
            sLine = srUrls.ReadLine
        Loop

        srUrls.Close()

        swUrls.Close()
    End Sub

    ''' <summary>
    ''' The first column is always the ID as read from the input file; the API's own id value goes
    ''' in the sixth column.
    ''' </summary>
    Private Sub SaveInfoForDmVideo(ByRef sDmID As String, ByRef swOut As IO.StreamWriter)
        If sDmID = "" Then 'Not a proper url link
            ' The caption row begins with an empty cell, so its names line up with the data
            ' columns after the ID.
            swOut.WriteLine(sDmID & vbTab & _
                            "comments_total" & vbTab & _
                            "created_time" & vbTab & _
                            "duration" & vbTab & _
                            "end_time" & vbTab & _
                            "id" & vbTab & _
                            "rating" & vbTab & _
                            "ratings_total" & vbTab & _
                            "title" & vbTab & _
                            "views_total"
                            )
        Else
            Dim sJson As String = s_GetPageWaitAndTryAgainIfCantGetSimple(sgDmVideoInfoURLStart & sDmID & sgDmVideoInfoURLEnd, 
                                                                    Nothing)

            Dim sCommentsTotal As String
            Dim sCreatedTime As String
            Dim sDuration As String
            Dim sEndTime As String
            Dim sID As String
            Dim sRating As String
            Dim sRatingsTotal As String
            Dim sTitle As String
            Dim sViewsTotal As String
            ' Locals that the JSON does not fill stay Nothing and are written as empty cells.
            ExtractDmInformationFromJson(sJson, sCommentsTotal, sCreatedTime, sDuration, sEndTime, sID, sRating, _
                                       sRatingsTotal, sTitle, sViewsTotal)

            swOut.WriteLine(sDmID & vbTab & _
                            sCommentsTotal & vbTab & _
                            sCreatedTime & vbTab & _
                            sDuration & vbTab & _
                            sEndTime & vbTab & _
                            sID & vbTab & _
                            sRating & vbTab & _
                            sRatingsTotal & vbTab & _
                            sTitle & vbTab & _
                            sViewsTotal
                            )
        End If
    End Sub

    ''' <summary>
    ''' Copies each expected name's value into the matching ByRef output. Names that do not appear
    ''' leave their outputs untouched.
    ''' </summary>
    Private Sub ExtractDmInformationFromJson(ByRef sJson As String, _
                       ByRef sCommentsTotal As String, _
                       ByRef sCreatedTime As String, _
                       ByRef sDuration As String, _
                       ByRef sEndTime As String, _
                       ByRef sID As String, _
                       ByRef sRating As String, _
                       ByRef sRatingsTotal As String, _
                       ByRef sTitle As String, _
                       ByRef sViewsTotal As String)
        'Parallel short Json:
        '{"comments_total":0,"created_time":1321114882,"duration":188,"end_time":0,"id":"kQAVP5W6tY3lXNQrHs","rating":0.0,"ratings_total":0,"title":"Bose for Dell Inspiron 13z Beats Audio Dock","views_total":13}

        Static bGiven As Boolean = False

        ' Both arrays hold indexes 0 to 10, and the loop below reads them from index 1 to
        ' iNameValueCount.
        Dim sNames() As String = New String(10) {}
        Dim sValues() As String = New String(10) {}
        Dim iNameValueCount As Integer
        JSON.ExtractAllNameValuePairs(sJson, sNames, sValues, iNameValueCount)

        For i As Integer = 1 To iNameValueCount
            Select Case sNames(i)
                Case "comments_total" : sCommentsTotal = sValues(i)
                Case "created_time" : sCreatedTime = sValues(i)
                Case "duration" : sDuration = sValues(i)
                Case "end_time" : sEndTime = sValues(i)
                Case "id" : sID = sValues(i)
                Case "rating" : sRating = sValues(i)
                Case "ratings_total" : sRatingsTotal = sValues(i)
                ' The title is the only value passed through s_CleanTextFromTabCrLf before it goes
                ' into the tab-separated row.
                Case "title" : sTitle = s_CleanTextFromTabCrLf(sValues(i))
                Case "views_total" : sViewsTotal = sValues(i)

                Case Else
                    If Not bGiven Then
                        MsgBox("Error! Unexpected name in DailyMotion Json! This message will not be shown again" & vbCrLf & _
                                sJson & vbCrLf & sNames(i))
                        bGiven = True
                    End If
            End Select
        Next i

    End Sub

End Module
