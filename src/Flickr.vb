' Drives the Flickr REST API from tab-delimited list files and writes tab-delimited results next
' to them. For photo IDs, the first field of each line is appended to the getInfo URL.
' WebDownload.Download fills the shared httpClass.sgHTML buffer, and s_GetPhotoInfoFromXML
' flattens the reply into 26 columns. For search terms, SaveAllMatchesForFlickrPhotoSearch pages
' through the results, and i_SavePhotosInXML passes each photo tag to b_SaveFlickrPhotoData, which
' drops IDs already stored in the module's trie arrays since the last ReSetPhotoIDs.
' FlickrSummariseRandomPhotoStats later joins a search-info file with a photo list, keeping one
' random photo per query.
Option Strict Off
Option Explicit On

Module Flickr
    'This module uses the xml API to get info about a photo from flickr

    'A Flickr API key is available here to use.
    'http://www.flickr.com/services/api/misc.api_keys.html                 
    Dim sgFlickrBasePhotoInfoURL As String = "http://api.flickr.com/services/rest/?method=flickr.photos.getInfo" & "&api_key=YOUR_FLICKR_API_KEY" & "&photo_id="

    ''' <summary>
    ''' Search prefix sorted by relevance with 500 results per page; the query text goes after
    ''' text=, and this page size is why predicted matches are pages times 500.
    ''' </summary>
    Dim sgFlickrBasePhotoSearchURL As String = "http://api.flickr.com/services/rest/?method=flickr.photos.search" & "&api_key=YOUR_FLICKR_API_KEY" & "&sort=relevance" & "&per_page=500" & "&text="

    ''' <summary>
    ''' Delay after every request and every processed record; it is public so the caller can change
    ''' the pace of all downloads.
    ''' </summary>
    Public igFlickrPauseMillisecs As Integer = 500
    ''' <summary>
    ''' The three arrays are parallel and always handed together to Trie.i_GetTriePositionForString;
    ''' they share the upper bound igPhotoIDMax and hold only the current search's IDs, because
    ''' ReSetPhotoIDs wipes them.
    ''' </summary>
    Dim sgPhotoID() As String 'To track photos saved already
    Dim igPhotoIDLessPtr() As Integer
    Dim igPhotoIDMorePtr() As Integer
    ''' <summary>
    ''' Number of IDs stored; b_SaveFlickrPhotoData treats an unchanged count across a trie call as
    ''' a repeated ID.
    ''' </summary>
    Dim igPhotoIDCount As Integer
    Dim igPhotoIDMax As Integer

    ''' <summary>
    ''' Replaced by every s_GetPhotoInfoFromXML call with that reply's owner username, or Nothing
    ''' when the reply gave none.
    ''' </summary>
    Public sgUserNameFromLastCheckedImageInfo As String = ""

    ''' <summary>
    ''' Starts an empty ID set with upper bound 10000, so each array has 10001 slots;
    ''' SaveAllMatchesForFlickrPhotoSearch calls it once per search, so repeats are only suppressed
    ''' within one query.
    ''' </summary>
    Private Sub ReSetPhotoIDs()
        'Should be called before doing a search to reset trie stuff to find and avoid saving photos already saved
        igPhotoIDMax = 10000
        igPhotoIDCount = 0
        ReDim sgPhotoID(igPhotoIDMax)
        ReDim igPhotoIDLessPtr(igPhotoIDMax)
        ReDim igPhotoIDMorePtr(igPhotoIDMax)
    End Sub

    ''' <summary>
    ''' Reads photo IDs and appends one result row per nonblank line to a file named after the input
    ''' with _photoinfo.txt. The output is opened in append mode, so the heading row is written
    ''' again on every run. Blank lines are skipped and do not count toward progress.
    ''' </summary>
    Public Sub GetFlickrPhotoInfo(ByVal sFlickrPhotoIDListFilename As String, ByRef frmForm As Form)
        'This function gets info from Flickr for each photo on a list in sFlickrPhotoIdListFilename for using Flickr's API
        'Each line should begin with the ID of the image, optionally followed by a tab and other data

        Dim sText As String
        Dim sWords() As String
        Dim lRecordCount As Integer
        Dim lRecordsDone As Integer
        ' The total line count is used only for the progress percentage in the form title.
        lRecordCount = modBasicFileOperations.i_CountLinesInFile(sFlickrPhotoIDListFilename, False)
        Dim swInput As IO.StreamReader = Nothing
        Dim swFile As IO.StreamWriter = Nothing
        Try
            swInput = New IO.StreamReader(sFlickrPhotoIDListFilename)

            'Set up and write a text file for the output data
            swFile = New IO.StreamWriter(modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sFlickrPhotoIDListFilename) & "_photoinfo.txt", True)

            ' The columns after QueryID follow the 26-field order that s_GetPhotoInfoFromXML
            ' returns.
            swFile.WriteLine("QueryID" & vbTab & "Licence" & vbTab & "Rotation" & vbTab & "OriginalFormat" & vbTab & "IsFavorite" & vbTab & "Secret" & vbTab & "OriginalSecret" & vbTab & "Nsid" & vbTab & "Username" & vbTab & "RealName" & vbTab & "Location" & vbTab & "Title" & vbTab & "Description" & vbTab & "Posted" & vbTab & "Taken" & vbTab & "TakenGranularity" & vbTab & "LastUpdate" & vbTab & "PermComment" & vbTab & "PermAddMeta" & vbTab & "CanComment" & vbTab & "CanAddMeta" & vbTab & "Comments" & vbTab & "Notes" & vbTab & "Tags" & vbTab & "URLs" & vbTab & "Media" & vbTab & "Views")
            sText = swInput.ReadLine
            Dim wOut() As String
            Dim sQuery As String

            lRecordsDone = 0

            Do Until sText Is Nothing
                If sText <> "" Then
                    wOut = sText.Split(vbTab)
                    ' Only the first tab-separated field is used. It is space-trimmed and
                    ' URL-encoded for the request, while the untrimmed field is what goes into the
                    ' QueryID column.
                    sQuery = sgFlickrBasePhotoInfoURL & zPARSEURL.s_URLEncode(wOut(0).Trim(" ")) 'Construct the URL to be downloaded
                    SaveFlickrPhotoInfo(sQuery, wOut(0), swFile, frmForm)
                    lRecordsDone += 1
                    ' For the 3rd of 10 lines, the title ends with "3/10 30.0%" because Format
                    ' renders 0.3 with the " 00.0%" pattern.
                    frmForm.Text = wOut(0) & " " & lRecordsDone & "/" & lRecordCount & Format(lRecordsDone / lRecordCount, " 00.0%")


                    Application.DoEvents()
                    ' This pause comes on top of the one inside SaveFlickrPhotoInfo, so each ID
                    ' waits twice igFlickrPauseMillisecs.
                    System.Threading.Thread.Sleep(igFlickrPauseMillisecs)
                End If

                sText = swInput.ReadLine

            Loop
            swInput.Close()

            swFile.Close()
        Catch ex As Exception
            ' An exception while opening the files or inside the loop ends the whole run here;
            ' rows already written are kept because Finally closes the writer.
            MsgBox("Possible file error!" & vbCrLf & ex.Message, , "GetFlickrPhotoInfo")
        Finally
            If swInput IsNot Nothing Then swInput.Close()
            If swFile IsNot Nothing Then swFile.Close()
        End Try
        ' Restores the form's usual title once the run ends, whether it succeeded or failed.
        frmForm.Text = "PelneRel"
    End Sub

    ''' <summary>
    ''' Downloads one getInfo reply and writes it as a row prefixed with sID. The buffer is cleared
    ''' first so that a download that does not fill it is not parsed as the previous photo's XML.
    ''' </summary>
    Public Sub SaveFlickrPhotoInfo(ByRef sSearchURL As String, ByRef sID As String, ByRef swResults As IO.StreamWriter, ByRef frmForm As Form)
        frmForm.Text = "Photo ID: " & sID
        Application.DoEvents()
        httpClass.sgHTML = ""
        WebDownload.Download(sSearchURL)
        Application.DoEvents()
        System.Threading.Thread.Sleep(igFlickrPauseMillisecs)
        GetPhotoInfoFromXML(httpClass.sgHTML, sID, swResults)
    End Sub

    ''' <summary>
    ''' Uses the same download and pause as SaveFlickrPhotoInfo, but returns the 26 tab-separated
    ''' fields instead of writing them and leaves the form title unchanged.
    ''' </summary>
    Public Function s_GetFlickrPhotoInfo(ByRef sSearchURL As String) As String
        'Gets the photo info from Flickr and returns it as a string (tab delimited)
        Application.DoEvents()
        httpClass.sgHTML = ""
        WebDownload.Download(sSearchURL)
        Application.DoEvents()
        System.Threading.Thread.Sleep(igFlickrPauseMillisecs)
        Return s_GetPhotoInfoFromXML(httpClass.sgHTML)
    End Function

    ''' <summary>
    ''' Fetches every result page for one search and writes one photo-list row per new ID. On
    ''' return, iPredictedMaxSearchMatches holds pages times 500 and iPhotosSavedTotal holds the
    ''' rows written. The total is started from the first page's count, so any value the caller
    ''' passed in is replaced.
    ''' </summary>
    Public Sub SaveAllMatchesForFlickrPhotoSearch(ByRef sSearchURL As String, ByRef sQuery As String, ByRef swResults As IO.StreamWriter, ByRef iPredictedMaxSearchMatches As Integer, ByRef iPhotosSavedTotal As Integer, ByRef frmForm As Form)
        'This function gets photo data from Flickr by doing a search
        Dim iPage As Integer
        Dim iMaxPage As Integer
        Dim bPreviousPageBlank As Boolean
        Dim iPhotosSaved As Integer
        On Error GoTo err1

        frmForm.Text = "Flickr search: " & sQuery
        Application.DoEvents()
        httpClass.sgHTML = ""
        ' The ID set is cleared before page 1 is fetched, so removal of repeated IDs starts afresh
        ' for this query.
        ReSetPhotoIDs()
        WebDownload.Download(sSearchURL)
        Application.DoEvents()

        System.Threading.Thread.Sleep(igFlickrPauseMillisecs)
        iPhotosSavedTotal = i_SavePhotosInXML(httpClass.sgHTML, sQuery, swResults)


        ' Reads the pages attribute from the raw reply text. When it is missing, Val gives 0, the
        ' page loop below does not run, and only page 1 is saved. For example, pages="4" gives 4
        ' pages and a prediction of 2000.
        iMaxPage = Val(modBasicFileOperations.s_TextInMiddle(httpClass.sgHTML, " pages=" & Chr(34), Chr(34)))
        iPredictedMaxSearchMatches = iMaxPage * 500

        'This code loops through each page of a photo search and saves the data.
        'When it reaches a page with no new data twice in a row (i.e. at the end of the results) it stops.
        'In extreme cases where people collude to tag with the same names it may stop early 
        'due to the data on double blank pages.
        'However, this is a small risk, as the no more than 500 photos can turn up for a search 
        'on Flickr
        For iPage = 2 To iMaxPage
            frmForm.Text = "Flickr search: " & sQuery & " " & iPage & "/" & iMaxPage & " " & iPhotosSavedTotal & " photos saved"
            Application.DoEvents()
            httpClass.sgHTML = ""
            WebDownload.Download(sSearchURL & "&page=" & iPage)
            Application.DoEvents()
            System.Threading.Thread.Sleep(igFlickrPauseMillisecs)
            iPhotosSaved = i_SavePhotosInXML(httpClass.sgHTML, sQuery, swResults)
            ' A page that adds no new IDs sets the flag, a second such page in a row ends the
            ' search, and any page with new IDs clears the flag. For example, if pages 5 and 6
            ' both add nothing, the search stops after page 6 even when more pages remain.
            If iPhotosSaved = 0 Then
                If bPreviousPageBlank Then Exit Sub
                bPreviousPageBlank = True
            Else
                bPreviousPageBlank = False
            End If
            iPhotosSavedTotal += iPhotosSaved
        Next iPage

        Exit Sub
err1:
        ' Resume Next continues with the statement after the one that failed, so one failed step
        ' does not stop the remaining pages.
        MsgBox("SaveAllMatchesForFlickrPhotoSearch error")
        Resume Next
    End Sub

    ''' <summary>
    ''' Writes the caller's query or ID, a tab, and then the 26 info fields.
    ''' </summary>
    Public Sub GetPhotoInfoFromXML(ByRef sXML As String, ByRef sQuery As String, ByRef swResults As IO.StreamWriter)
        swResults.WriteLine(sQuery & vbTab & s_GetPhotoInfoFromXML(sXML))
    End Sub

    ''' <summary>
    ''' Flattens a getInfo reply into 26 tab-separated fields in the order of
    ''' s_GetPhotoInfoFromXMLheadings. Fields not found stay Nothing and come out as empty text,
    ''' while notes, tags and urls come out as counts of their children, which are 0 when absent.
    ''' </summary>
    Public Function s_GetPhotoInfoFromXML(ByRef sXML As String) As String
        Dim iNode As Integer
        Dim iAttribute As Integer
        Dim xlNodeList As Xml.XmlNodeList
        Dim xmlTNode As Xml.XmlNode
        Dim xmlANode As Xml.XmlNode
        Dim xmlTAttributes As Xml.XmlAttributeCollection
        Dim xmlTAttribute As Xml.XmlAttribute


        Dim sLicense As String
        Dim sRotation As String
        Dim sOriginalFormat As String
        Dim sIsFavorite As String
        Dim sSecret As String
        Dim sOriginalSecret As String

        Dim sNSID As String
        Dim sUsername As String
        Dim sRealname As String
        Dim sLocation As String

        Dim sTitle As String
        Dim sDescription As String

        Dim sPosted As String 'When the photo was posted to Flickr
        Dim sTaken As String 'When it was taken (may be different - could ba a scanned old photo)
        Dim sTakenGranularity As String 'Whether the time of day was recorded, etc
        Dim sLastUpdate As String 'When last updated

        Dim sPubCanComment As String ' Whether comments are allowed by members
        Dim sPubCanAddMeta As String 'Whether changes to meta data are allowed by members
        Dim sOwnerCanComment As String
        Dim sOwnerCanAddMeta As String


        Dim sComments As String 'Whether the owner has turnedcomments on, not how many comments
        Dim iNotes As Integer
        Dim iTags As Integer
        Dim iURLs As Integer
        Dim sMedia As String 'Photo or video
        Dim sViews As String 'Number of views
        Dim xmlDox As New Xml.XmlDocument
        Try
            xmlDox.LoadXml(sXML)

            ' "*" yields every element in document order, so nested elements with a matching name
            ' are read too, and a later match overwrites an earlier one. Element names are
            ' compared lowercased, but attribute names must match exactly.
            xlNodeList = xmlDox.GetElementsByTagName("*")
            For Each xmlTNode In xlNodeList
                Select Case xmlTNode.Name.ToLower
                    Case "photo"
                        xmlTAttributes = xmlTNode.Attributes
                        For Each xmlTAttribute In xmlTAttributes
                            If xmlTAttribute.Name = "isfavorite" Then sIsFavorite = xmlTAttribute.Value
                            If xmlTAttribute.Name = "secret" Then sSecret = xmlTAttribute.Value
                            If xmlTAttribute.Name = "originalsecret" Then sOriginalSecret = xmlTAttribute.Value
                            If xmlTAttribute.Name = "license" Then sLicense = xmlTAttribute.Value
                            If xmlTAttribute.Name = "rotation" Then sRotation = xmlTAttribute.Value
                            If xmlTAttribute.Name = "originalformat" Then sOriginalFormat = xmlTAttribute.Value
                            If xmlTAttribute.Name = "views" Then sViews = xmlTAttribute.Value
                            If xmlTAttribute.Name = "media" Then sMedia = xmlTAttribute.Value
                        Next
                    Case "owner"
                        xmlTAttributes = xmlTNode.Attributes
                        For Each xmlTAttribute In xmlTAttributes
                            If xmlTAttribute.Name = "nsid" Then sNSID = xmlTAttribute.Value
                            If xmlTAttribute.Name = "username" Then sUsername = xmlTAttribute.Value
                            If xmlTAttribute.Name = "realname" Then sRealname = xmlTAttribute.Value
                            If xmlTAttribute.Name = "location" Then sLocation = xmlTAttribute.Value
                        Next
                    Case "title"
                        sTitle = twitter.s_CleanTextFromTabCrLf(xmlTNode.InnerText)
                    Case "description"
                        sDescription = twitter.s_CleanTextFromTabCrLf(xmlTNode.InnerText)
                    Case "comments"
                        ' The element's text is stored as is, unlike notes, tags and urls, which
                        ' are only counted.
                        sComments = xmlTNode.InnerText
                    Case "dates"
                        xmlTAttributes = xmlTNode.Attributes
                        For Each xmlTAttribute In xmlTAttributes
                            If xmlTAttribute.Name = "posted" Then sPosted = xmlTAttribute.Value
                            If xmlTAttribute.Name = "taken" Then sTaken = xmlTAttribute.Value
                            If xmlTAttribute.Name = "takengranularity" Then sTakenGranularity = xmlTAttribute.Value
                            If xmlTAttribute.Name = "lastupdate" Then sLastUpdate = xmlTAttribute.Value
                        Next
                    Case "publiceditability"
                        xmlTAttributes = xmlTNode.Attributes
                        For Each xmlTAttribute In xmlTAttributes
                            If xmlTAttribute.Name = "cancomment" Then sPubCanComment = xmlTAttribute.Value
                            If xmlTAttribute.Name = "canaddmeta" Then sPubCanAddMeta = xmlTAttribute.Value
                        Next
                    Case "editability"
                        xmlTAttributes = xmlTNode.Attributes
                        For Each xmlTAttribute In xmlTAttributes
                            If xmlTAttribute.Name = "cancomment" Then sOwnerCanComment = xmlTAttribute.Value
                            If xmlTAttribute.Name = "canaddmeta" Then sOwnerCanAddMeta = xmlTAttribute.Value
                        Next
                    Case "notes"
                        ' Counts child nodes of any kind, so this column is a number rather than
                        ' the note text; tags and urls below work the same way.
                        For Each xmlANode In xmlTNode.ChildNodes
                            iNotes += 1
                        Next
                    Case "tags"
                        For Each xmlANode In xmlTNode.ChildNodes
                            iTags += 1
                        Next
                    Case "urls"
                        For Each xmlANode In xmlTNode.ChildNodes
                            iURLs += 1
                        Next
                End Select
            Next
        Catch ex As Exception

            ' After a parse error, whatever fields were read are still returned, so the caller
            ' gets a row with empty fields and zero counts rather than an exception.
            MsgBox("XML load/parsing error" & vbCrLf & ex.Message, 0, "s_GetPhotoInfoFromXML")
        End Try

        ' Set even after a failure, so it never keeps an earlier photo's username.
        sgUserNameFromLastCheckedImageInfo = sUsername

        Return sLicense & vbTab & sRotation & vbTab & sOriginalFormat & vbTab & sIsFavorite & vbTab & sSecret & vbTab & sOriginalSecret & vbTab & sNSID & vbTab & sUsername & vbTab & sRealname & vbTab & sLocation & vbTab & sTitle & vbTab & sDescription & vbTab & sPosted & vbTab & sTaken & vbTab & sTakenGranularity & vbTab & sLastUpdate & vbTab & sPubCanComment & vbTab & sPubCanAddMeta & vbTab & sOwnerCanComment & vbTab & sOwnerCanAddMeta & vbTab & sComments & vbTab & iNotes & vbTab & iTags & vbTab & iURLs & vbTab & sMedia & vbTab & sViews

    End Function

    ''' <summary>
    ''' Headings for the 26 fields of s_GetPhotoInfoFromXML, without an ID column;
    ''' SearchForFlickrPhotos appends them after its own four columns.
    ''' </summary>
    Public Function s_GetPhotoInfoFromXMLheadings() As String
        s_GetPhotoInfoFromXMLheadings = "Licence" & vbTab & "Rotation" & vbTab & "OriginalFormat" & vbTab & "IsFavorite" & vbTab & "Secret" & vbTab & "OriginalSecret" & vbTab & "Nsid" & vbTab & "Username" & vbTab & "RealName" & vbTab & "Location" & vbTab & "Title" & vbTab & "Description" & vbTab & "Posted" & vbTab & "Taken" & vbTab & "TakenGranularity" & vbTab & "LastUpdate" & vbTab & "PubCanComment" & vbTab & "PubCanAddMeta" & vbTab & "CanComment" & vbTab & "CanAddMeta" & vbTab & "Comments" & vbTab & "Notes" & vbTab & "Tags" & vbTab & "URLs" & vbTab & "Media" & vbTab & "Views"
    End Function

    ''' <summary>
    ''' Scans raw search XML as text instead of parsing it, passes each photo tag to
    ''' b_SaveFlickrPhotoData and returns how many were new. Searching for "&lt;photo " with its
    ''' trailing space skips the enclosing photos element. Each substring runs from "&lt;photo" to
    ''' just before " /&gt;", so it holds all the attributes. A reply shorter than 5 characters,
    ''' such as an empty download, gives 0.
    ''' </summary>
    Public Function i_SavePhotosInXML(ByRef sXML As String, ByRef sQuery As String, ByRef swResults As IO.StreamWriter) As Integer
        Dim iPos As Integer
        Dim iNextPos As Integer
        Dim iSavePhotoCount As Integer

        If sXML.Length < 5 Then Return 0
        Do
            Try
                'Find the next <photo ...> 
                iPos = sXML.IndexOf("<photo ", iNextPos + 1)

                'If we can't find any, then finish
                If iPos < 0 Then Exit Do

                'Look for the end /> of this tag. If we can't finish
                iNextPos = sXML.IndexOf(" />", iPos + 6)
                If iNextPos < 0 Then Exit Do

                ' The next search starts just past the previous " />", so tags are taken in order
                ' and none is visited twice.
                If b_SaveFlickrPhotoData(sXML.Substring(iPos, iNextPos - iPos), sQuery, swResults) Then iSavePhotoCount += 1
            Catch ex As Exception
                ' Any exception ends the scan but still returns the count of rows already written.
                Return iSavePhotoCount
            End Try
        Loop
        Return iSavePhotoCount
    End Function

    ''' <summary>
    ''' Writes one row of ID, cleaned title, owner and query for a photo tag, returning True only
    ''' when the ID was not yet in the current search's set. Each value is found by locating the
    ''' attribute text and adding its length: id=" is 4 characters, and owner=" and title=" are 7.
    ''' </summary>
    Public Function b_SaveFlickrPhotoData(ByVal sPhotoTag As String, ByRef sQuery As String, ByRef swResults As IO.StreamWriter) As Boolean
        Dim iStart As Integer
        Dim iendpos As Integer
        Dim sTitle As String
        Dim sid As String
        Dim sOwner As String
        Dim iPhotoIDPtr As Integer

        'The tag looks like <photo id="..." owner="..." secret="..." server="..." farm="..." title="..." ispublic="1" isfriend="0" isfamily="0"
        Try

            iStart = sPhotoTag.IndexOf("id=" & Chr(34)) + 4
            iendpos = sPhotoTag.IndexOf(Chr(34), iStart)
            If iendpos > 0 Then sid = sPhotoTag.Substring(iStart, iendpos - iStart)

            ' Doubles the capacity before inserting so a free slot always exists; for example,
            ' 10000 becomes 20000 once 10000 IDs are stored. ReDim Preserve keeps the contents of
            ' all three arrays in step.
            If igPhotoIDCount = igPhotoIDMax Then
                igPhotoIDMax = igPhotoIDMax * 2
                ReDim Preserve sgPhotoID(igPhotoIDMax), igPhotoIDLessPtr(igPhotoIDMax), igPhotoIDMorePtr(igPhotoIDMax)
            End If
            ' Remembers the count so that, if it is unchanged after the trie call, the ID is
            ' treated as a repeat and is neither written nor counted.
            iPhotoIDPtr = igPhotoIDCount
            Trie.i_GetTriePositionForString(sid, sgPhotoID, igPhotoIDLessPtr, igPhotoIDMorePtr, igPhotoIDCount, False)
            If igPhotoIDCount = iPhotoIDPtr Then
                Return False
            End If

            iStart = sPhotoTag.IndexOf("owner=" & Chr(34)) + 7
            iendpos = sPhotoTag.IndexOf(Chr(34), iStart)
            If iendpos > 0 Then sOwner = sPhotoTag.Substring(iStart, iendpos - iStart)

            iStart = sPhotoTag.IndexOf("title=" & Chr(34)) + 7
            iendpos = sPhotoTag.IndexOf(Chr(34), iStart)
            If iendpos > 0 Then sTitle = sPhotoTag.Substring(iStart, iendpos - iStart)

            ' The columns match WriteFlickrPhotoDataHeadings. The query comes last because
            ' FlickrSummariseRandomPhotoStats reads it as the text after the final tab.
            swResults.WriteLine(sid & vbTab & twitter.s_CleanTextFromTabCrLf(sTitle) & vbTab & sOwner & vbTab & sQuery)
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function


    ''' <summary>
    ''' Heading row for the rows that b_SaveFlickrPhotoData writes.
    ''' </summary>
    Public Sub WriteFlickrPhotoDataHeadings(ByRef swResults As IO.StreamWriter)
        swResults.WriteLine("ID" & vbTab & "Title" & vbTab & "Owner" & vbTab & "Query")
    End Sub


    ''' <summary>
    ''' Runs one search per nonblank line of the list file, appending photo rows to the
    ''' _photoList.txt file and one summary row per search to the _searchInfo.txt file. Both files
    ''' are opened for appending and get their headings again on every run.
    ''' </summary>
    Public Sub SearchForFlickrPhotos(ByVal sFlickrSearchListFilename As String, ByVal bSaveInfoOnRandomPhoto As Boolean, ByRef frmForm As Form)
        'This function is for analysing data from Flickr where a list of searches is passed
        'and only one sub-page result file is saved per search

        Dim ipredictedmaxsearchresults As Integer '(resamples)
        Dim iTotalResults As Integer 'All results (photos) found (counting downloaded duplicates)
        Dim sSearchResults As System.Text.StringBuilder = New System.Text.StringBuilder(1000)
        Dim iLineCount As Integer
        Dim sWords() As String


        'This fucntion reads Flickr search queries and other info and generates a search results file each query 
        Dim sText As String
        Dim lRecordCount As Integer
        Dim lSearchesDone As Integer
        Dim iTrieSearchCount As Integer

        Dim sQuery As String
        Dim iRandomPhoto As Integer
        Dim sRandomPhotoInfo As String
        lRecordCount = modBasicFileOperations.i_CountLinesInFile(sFlickrSearchListFilename, False)
        On Error GoTo ErrHandler


        Dim swInput As New IO.StreamReader(sFlickrSearchListFilename)

        'Set up and write a text file for the information from Flickr
        Dim swPhotoList As New IO.StreamWriter(modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sFlickrSearchListFilename) & "_photoList.txt", True)
        'Set up and write a text file for the information from Flickr
        Dim swSearchInfo As New IO.StreamWriter(modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sFlickrSearchListFilename) & "_searchInfo.txt", True)


        WriteFlickrPhotoDataHeadings(swPhotoList)
        ' Summary columns are the search text, pages times 500 and rows written, optionally
        ' followed by a random photo's ID and its 26 info fields.
        swSearchInfo.WriteLine("Search" & vbTab & "EstHits" & vbTab & "MatchesGot" & vbTab & "PhotoID" & vbTab & s_GetPhotoInfoFromXMLheadings)

        sText = swInput.ReadLine

        Do Until sText Is Nothing
            If sText <> "" Then
                ' The builder is reused, so it is emptied before each search's row is built.
                If sSearchResults.Length > 0 Then sSearchResults.Remove(0, sSearchResults.Length)
                sWords = sText.Split(vbTab)
                sWords(0) = sWords(0).Trim(" ")
                iLineCount += 1
                sSearchResults.Append(sWords(0) & vbTab)
                ' Only the first field, space-trimmed, is searched and recorded;
                ' ipredictedmaxsearchresults and iTotalResults come back filled for this search.
                SaveAllMatchesForFlickrPhotoSearch(sgFlickrBasePhotoSearchURL & zPARSEURL.s_URLEncode(sWords(0)), sWords(0), swPhotoList, ipredictedmaxsearchresults, iTotalResults, frmForm)
                sSearchResults.Append(ipredictedmaxsearchresults & vbTab & iTotalResults & vbTab)

                ' The ID set still holds this search's IDs because the next search has not reset
                ' it yet. The index runs from 1 to the count: with 3 IDs, Int(Rnd()*3) is 0, 1 or
                ' 2, giving 1 to 3.
                If bSaveInfoOnRandomPhoto And igPhotoIDCount > 0 Then
                    iRandomPhoto = 1 + Int(Rnd() * igPhotoIDCount)
                    sRandomPhotoInfo = s_GetFlickrPhotoInfo(sgFlickrBasePhotoInfoURL & sgPhotoID(iRandomPhoto))
                    sSearchResults.Append(sgPhotoID(iRandomPhoto) & vbTab & sRandomPhotoInfo)
                End If

                ' Without the random-photo option, the row has only its first three columns.
                swSearchInfo.WriteLine(sSearchResults)

                ' For the 2nd of 8 lines, the title starts with "[25.00%]" followed by the search
                ' text.
                frmForm.Text = "[" & Format(iLineCount / lRecordCount, "0.00%") & "] " & sWords(0)


                Application.DoEvents()
                System.Threading.Thread.Sleep(igFlickrPauseMillisecs)
            End If

            sText = swInput.ReadLine

        Loop
        swInput.Close()
        swPhotoList.Close()
        swSearchInfo.Close()


        GoTo endhere
ErrHandler:
        ' Resume Next continues after the failing statement, so processing goes on instead of
        ' stopping.
        MsgBox("SearchForFlickrPhotos error!")
        Resume Next
endhere:
        frmForm.Text = "PelneRel"
    End Sub

    ''' <summary>
    ''' Loads a search-info file into a trie keyed by the text before the first tab, storing the
    ''' rest of the line at the same slot in sSearchData. Lines with no tab, or that start with a
    ''' tab, are skipped, and the heading line is stored under the key Search like any other line.
    ''' The arrays get the line count plus 2 as their upper bound, so every line fits.
    ''' </summary>
    Private Sub FlickrSearchStatsRead(ByVal sSearchInfoFile As String, ByRef sSearch() As String, ByRef sSearchData() As String, ByRef iSearchLessPtr() As Integer, ByRef iSearchMorePtr() As Integer, ByRef iSearchCount As Integer)
        'Fill the arrays 
        Const tab = vbTab
        Dim sLine As String
        Dim iTabPos As Integer
        Dim iPos As Integer

        Dim iMaxRecordCount As Integer = modBasicFileOperations.i_CountLinesInFile(sSearchInfoFile, False) + 2
        ReDim sSearch(iMaxRecordCount), sSearchData(iMaxRecordCount), iSearchLessPtr(iMaxRecordCount), iSearchMorePtr(iMaxRecordCount)
        iSearchCount = 0
        Dim swNewFileIn As New IO.StreamReader(sSearchInfoFile)
        sLine = swNewFileIn.ReadLine
        Do Until sLine Is Nothing
            iTabPos = sLine.IndexOf(tab)
            If iTabPos > 0 Then
                iPos = Trie.i_GetTriePositionForString(sLine.Substring(0, iTabPos), sSearch, iSearchLessPtr, iSearchMorePtr, iSearchCount, False)
                ' If a search appears again and the trie returns its existing slot, the later
                ' line's data replaces the earlier one.
                sSearchData(iPos) = sLine.Substring(iTabPos + 1)
            End If
            sLine = swNewFileIn.ReadLine
        Loop
        swNewFileIn.Close()

    End Sub

    ''' <summary>
    ''' For each query in the photo list, writes one randomly chosen photo row prefixed by that
    ''' query's search-info data. A first pass marks one line per run of equal queries in
    ''' iQueryChallenge with the query's trie slot. A second pass rereads the list and writes only
    ''' the marked lines, and the summary file is overwritten rather than appended.
    ''' </summary>
    Public Sub FlickrSummariseRandomPhotoStats(ByVal sSearchInfoFile As String, ByVal sPhotoListFile As String, ByVal sPictureSummaryFile As String)
        'Chooses a random photo for each query and saves general data + info
        'about the picture selected into a file
        Dim sSearch() As String
        Dim sSearchData() As String
        Dim iSearchLessPtr() As Integer
        Dim iSearchMorePtr() As Integer
        Dim iSearchCount As Integer

        FlickrSearchStatsRead(sSearchInfoFile, sSearch, sSearchData, iSearchLessPtr, iSearchMorePtr, iSearchCount)


        Dim iMaxRecordCount As Integer = modBasicFileOperations.i_CountLinesInFile(sPhotoListFile, False) + 2
        Dim iQueryChallenge() As Integer 'Array of pointers to search array - points to random photos for each
        ReDim iQueryChallenge(iMaxRecordCount)

        Dim swPhotoList As New IO.StreamReader(sPhotoListFile)
        Dim sLine As String
        Dim sQuery As String = ""
        Dim sPhotoQuery As String
        Dim iPtr As Integer
        Dim iPosition As Integer
        Dim iLastPosition As Integer
        Dim iTabPos As Integer
        Dim swPictureSummary As IO.StreamWriter

        'Get pointers to photos randomly
        'Assume the data is saved sequentially for each query
        sLine = swPhotoList.ReadLine
        ' iPosition is the 1-based line number, which matches the indexes the second pass uses.
        ' The query is the text after the last tab, and lines without a tab stay in the current
        ' run. The heading line's Query column forms a one-line run of its own.
        Do Until sLine Is Nothing
            iPosition += 1
            iTabPos = sLine.LastIndexOf(vbTab)
            If iTabPos > 0 Then
                sPhotoQuery = sLine.Substring(iTabPos + 1)
                If sPhotoQuery <> sQuery Then
                    If sQuery <> "" Then
                        iPtr = CInt(iLastPosition + Int(Rnd() * (iPosition - iLastPosition)))
                        iQueryChallenge(iPtr) = Trie.i_GetTriePositionForString(sQuery, sSearch, iSearchLessPtr, iSearchMorePtr, iSearchCount, True)
                        sQuery = sPhotoQuery
                        iLastPosition = iPosition
                    Else
                        sQuery = sPhotoQuery
                        iLastPosition = iPosition
                    End If
                End If
            End If
            sLine = swPhotoList.ReadLine
        Loop
        swPhotoList.Close()
        If sQuery <> "" Then
            iPtr = CInt(iLastPosition + Int(Rnd() * (iPosition + 1 - iLastPosition)))
            iQueryChallenge(iPtr) = Trie.i_GetTriePositionForString(sQuery, sSearch, iSearchLessPtr, iSearchMorePtr, iSearchCount, True)
        End If

        'Save the general data and photo data for each challenged photo
        iPosition = 0
        swPhotoList = New IO.StreamReader(sPhotoListFile)
        swPictureSummary = New IO.StreamWriter(sPictureSummaryFile)
        sLine = swPhotoList.ReadLine
        Do Until sLine Is Nothing
            iPosition += 1
            ' Only positive trie slots are written, so lines that were not chosen, whose entries
            ' stay 0, produce no output.
            If iQueryChallenge(iPosition) > 0 Then swPictureSummary.WriteLine(sSearchData(iQueryChallenge(iPosition)) & vbTab & sLine)
            sLine = swPhotoList.ReadLine
        Loop
        swPhotoList.Close()
        swPictureSummary.Close()


    End Sub


End Module
