' Keeps a list of monitored items (web pages whose statistic sits between marker HTML strings, or
' "@Bing"/"@YouTube" entries) in parallel 1-based arrays indexed by page number. The list is
' loaded from and saved to a tab-separated text file, and each page's readings go to its own
' tab-separated file in the list's folder. Start Monitoring launches a background thread that runs
' every page, appends point number, date and value to each page file, then sleeps until the next
' scheduled pass; Stop clears the shared thread field that the loop keeps checking. Selecting a
' page loads its file into the 2-D value and date arrays and fills the graph arrays that OnPaint
' draws. A separate menu merges every result file in a folder into one table with a column per
' monitoring point.
Imports System.Threading
Imports System.IO

Public Class MonitorStatsInPages
    Inherits System.Windows.Forms.Form

    'list of pages to monitor
    Private igMaxPagesToMonitor As Integer = 200
    ''' <summary>
    ''' Number of pages in use; pages are numbered from 1, so entry 0 of each per-page array stays
    ''' unused.
    ''' </summary>
    Private igNumberOfPagesToMonitor As Integer
    ''' <summary>
    ''' Second index 1 to 4 holds up to four markers that must be found in order before the
    ''' statistic. For query entries, slot 1 holds the query or channel and slot 2 holds
    ''' "True"/"False" or the info name.
    ''' </summary>
    Private sgPageHTMLBeforeStat(200, 4) As String
    ''' <summary>
    ''' Marker that ends the statistic, searched for after the last matched before-marker.
    ''' </summary>
    Private sgPageHTMLAfterStat(200) As String
    ''' <summary>
    ''' Checked state of the page in the list box, saved as the last field of the page's line in the
    ''' list file.
    ''' </summary>
    Private bgPageMonitor(200) As Boolean
    ''' <summary>
    ''' Also the base name of the page's data file and of its saved HTML copies, which is why new
    ''' names may not contain ':' or '\'.
    ''' </summary>
    Private sgPageName(200) As String
    Private sgPageURLorType(200) As String
    Public sgYahooUserCode As String = "YOUR_YAHOO_APP_ID"
    ''' <summary>
    ''' Passed to BingSearch on every Bing query.
    ''' </summary>
    Public sgBingUserCode As String = "YOUR_BING_APP_ID"

    ''' <summary>
    ''' Folder for saved HTML copies and long result lists; it is the first line of the list file.
    ''' </summary>
    Private sgHTMLFolder As String
    Private sgPageListFilename As String
    ''' <summary>
    ''' Folder of the list file, where each page's "&lt;name&gt;.txt" data file is kept.
    ''' </summary>
    Private sgPageListDataFolder As String
    ''' <summary>
    ''' Pause after each page within one pass; shown in whole seconds in the status bar.
    ''' </summary>
    Private igPauseMillisecs As Int32 = 5000
    ''' <summary>
    ''' Base time for the schedule: the k-th pass after a start is due this many periods later.
    ''' </summary>
    Private dgMonitorStartTime As Date
    Private dgMonitorFrequency As Date
    ''' <summary>
    ''' Highest monitoring point so far, and during a pass the second index at which every page
    ''' stores its reading. Loaders raise it and the monitoring loop advances it.
    ''' </summary>
    Private igCurrentMonitorPoint As Integer
    ''' <summary>
    ''' One timestamp shared by every page in a pass, so all readings of a pass carry the same date.
    ''' </summary>
    Private dgCurrentMonitorDate As Date
    Private igMaxMonitoringPoints As Integer = 10000
    ''' <summary>
    ''' Reading per page (first index) and monitoring point (second index); point 0 is never
    ''' written.
    ''' </summary>
    Private igMonitorValue(200, 10000) As Int32
    Private dgMonitorDate(200, 10000) As Date
    ''' <summary>
    ''' The graph fields below are filled by SetUpGraphs and read by OnPaint and the mouse tooltip;
    ''' label and value arrays use indexes 1 to igGraphDataPoints.
    ''' </summary>
    Private sgGraphTitle As String
    Private sgGraphXLabels() As String
    Private fgGraphYValues() As Double
    Private igGraphDataPoints As Int32
    ''' <summary>
    ''' Graph rectangle bounds in pixels, passed to DrawLineGraph and reused for the mouse hit test.
    ''' </summary>
    Private igGraphMinX As Integer = 120
    Private igGraphMaxX As Integer = 820
    Private igGraphMinY As Integer = 200
    Private igGraphMaxY As Integer = 580
    Private thrgMonitoringThread As Threading.Thread 'the running monitoring loop; Stop clears it, so that loop ends

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        ' Only Yes quits; No and Cancel leave the form open. End terminates the whole application
        ' at once.
        If MsgBox("Are you sure you wish to quit??", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then End

    End Sub

    ''' <summary>
    ''' Only adds the name to the list box; nothing reaches the arrays until Save Changes runs
    ''' RecordChangesFromScreen, which takes the list index plus 1 as the page number.
    ''' </summary>
    Private Sub mnuMonitorNewPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMonitorNewPage.Click
        'this is what we do
        '1) enter an unlikely-to-change name & some details (dependent on the type of extraction) of the new page to be monitored


        Dim sPageName As String
        sPageName = InputBox("Please give a name for your new page - different to previous names", , "New web page")
        ' The name becomes part of file paths, so empty names and names with ':' or '\' are
        ' rejected.
        If sPageName <> "" AndAlso sPageName.IndexOf(":") < 0 AndAlso sPageName.IndexOf("\") < 0 Then
            clbPagesInSet.Items.Add(sPageName, False)
            ' Selecting the new item raises SelectedIndexChanged, which fills the boxes from the
            ' arrays (blank for a page not yet stored).
            clbPagesInSet.SelectedIndex() = clbPagesInSet.Items.Count - 1
            pnlInfo.Visible = True
            Dim sType As String = ""
            ' An empty type selects the default URL and HTML-marker labels.
            SetUpScreenLabels(sType)
            MsgBox("Click the Save Changes button after editing the necessary details")
        Else
            MsgBox("A name must be entered (no characters not allowed in file names)")
        End If


    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' Draws whatever the graph arrays currently hold; SetUpGraphs calls Invalidate to bring
        ' this about after changing them.
        GraphDrawing.DrawLineGraph(e.Graphics, igGraphMinX, igGraphMaxX, igGraphMinY, igGraphMaxY, sgGraphXLabels, fgGraphYValues, igGraphDataPoints, sgGraphTitle)

    End Sub

    ''' <summary>
    ''' Reads "&lt;point&gt;\t&lt;date&gt;\t&lt;value&gt;" lines from the page's data file into the
    ''' arrays at that point. Any exception (no file, bad date, point beyond the array bound) is
    ''' listed with the page name and ends reading that file.
    ''' </summary>
    Private Sub LoadPageMonitoringData(ByVal iPage As Int32)
        Dim sr As StreamReader
        Dim sLine As String
        Dim sBits() As String
        Dim iPoint As Int32
        Try
            ' True asks the reader to detect the encoding from a byte-order mark.
            sr = New StreamReader(sgPageListDataFolder & "\" & sgPageName(iPage) & ".txt", True)
            sLine = sr.ReadLine
            While Not sLine Is Nothing
                If sLine <> "" Then
                    sBits = sLine.Split(vbTab)
                    ' Val reads the leading number, e.g. "12" gives 12, while text such as "abc"
                    ' gives 0, so that line is skipped by the check below.
                    iPoint = Int(Val(sBits(0)))
                    If iPoint > 0 Then
                        ' The point counter is shared by all pages, so after loading it is the
                        ' larger of its previous value and this file's highest point.
                        If iPoint > igCurrentMonitorPoint Then igCurrentMonitorPoint = iPoint
                        dgMonitorDate(iPage, iPoint) = CDate(sBits(1))
                        igMonitorValue(iPage, iPoint) = Val(sBits(2))
                    End If
                End If
                sLine = sr.ReadLine
            End While
            sr.Close()
        Catch ex As Exception
            lstErrorList.Items.Add(sgPageName(iPage) & " " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Loads the page's readings, then copies points 1 to igCurrentMonitorPoint into the graph
    ''' arrays, sets the title and asks for a repaint.
    ''' </summary>
    Private Sub SetUpGraphs(ByVal iPage As Int32)
        Dim iMaxY As Int32
        Dim iMinY As Int32
        Dim iPoint As Int32

        'max and min values
        If igNumberOfPagesToMonitor < 0 Then
            MsgBox("A list of pages must be specified before graphs can be drawn")
            Exit Sub
        End If

        LoadPageMonitoringData(iPage)

        ' iMaxY starts at 0, so the maximum is never below 0.
        For iPoint = 1 To igCurrentMonitorPoint
            If igMonitorValue(iPage, iPoint) > iMaxY Then iMaxY = igMonitorValue(iPage, iPoint)
        Next iPoint
        ' Starting the minimum search at the maximum lets any lower reading replace it.
        iMinY = iMaxY
        For iPoint = 1 To igCurrentMonitorPoint
            If igMonitorValue(iPage, iPoint) < iMinY Then iMinY = igMonitorValue(iPage, iPoint)
        Next iPoint
        ' When every reading is 0, or there are no points at all, the previous graph is kept. For
        ' example readings 0,0,0 exit here, while 5,0 gives min 0 and max 5 and the graph is
        ' drawn.
        If iMinY = iMaxY And iMaxY = 0 Then Exit Sub

        igGraphDataPoints = igCurrentMonitorPoint
        ' Sized to the point count so indexes 1..N are usable; index 0 stays empty.
        ReDim sgGraphXLabels(igCurrentMonitorPoint)
        ReDim fgGraphYValues(igCurrentMonitorPoint)
        sgGraphTitle = "Graph for " & sgPageName(iPage)
        'fill the arrays to hold the x and y labels
        For iPoint = 1 To igCurrentMonitorPoint
            ' Points with no line in this page's file show the default Date and a value of 0.
            sgGraphXLabels(iPoint) = dgMonitorDate(iPage, iPoint).ToString
            fgGraphYValues(iPoint) = igMonitorValue(iPage, iPoint)
        Next iPoint
        Me.Invalidate()

    End Sub

    ''' <summary>
    ''' Writes the HTML folder line, then one line per page with eight tab-separated fields in the
    ''' order LoadPageList reads them: name, URL/type, four before-markers, after-marker, monitor
    ''' flag.
    ''' </summary>
    Private Sub SavePageList(ByRef sFilename As String)
        Dim sw As StreamWriter
        Dim iPage As Int32
        Dim sOutLine As String
        'write: folder name


        If sgHTMLFolder = "" Then
            fbdFolderBrowser.Description = "Create/select folder for saved data"
            ' Cuts at the last slash, e.g. "C:\data\list.text" gives "C:\data".
            fbdFolderBrowser.SelectedPath() = sFilename.Substring(0, sFilename.LastIndexOfAny({"\"c, "/"c}))
            If fbdFolderBrowser.ShowDialog() = Windows.Forms.DialogResult.OK AndAlso fbdFolderBrowser.SelectedPath <> "" Then
                sgHTMLFolder = fbdFolderBrowser.SelectedPath
            Else
                MsgBox("Can't save list without a folder name for entering data!")
                Exit Sub
            End If
        End If
        If sgPageListDataFolder = "" Then
            ' Uses sgPageListFilename, which both callers set to the chosen file before calling
            ' here.
            sgPageListDataFolder = sgPageListFilename.Substring(0, sgPageListFilename.LastIndexOfAny({"\"c, "/"c}))
        End If


        Try
            ' False overwrites any existing file.
            sw = New StreamWriter(sFilename, False)
            sw.WriteLine(sgHTMLFolder)

            For iPage = 1 To igNumberOfPagesToMonitor
                ' The Boolean is written as "True" or "False", which CBool reads back. A field
                ' containing a tab adds columns, and the line then fails the eight-field check on
                ' reload.
                sOutLine = sgPageName(iPage) & vbTab & sgPageURLorType(iPage) & vbTab & sgPageHTMLBeforeStat(iPage, 1) & vbTab & sgPageHTMLBeforeStat(iPage, 2) & vbTab & sgPageHTMLBeforeStat(iPage, 3) & vbTab & sgPageHTMLBeforeStat(iPage, 4) & vbTab & sgPageHTMLAfterStat(iPage) & vbTab & bgPageMonitor(iPage)
                sw.WriteLine(sOutLine)
            Next iPage
            sw.Close()

        Catch ex As Exception
            MsgBox("Error saving page list data file!", MsgBoxStyle.Critical, ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the list from the arrays so list index i corresponds to page i+1; BeginUpdate and
    ''' EndUpdate hold back repainting during the refill.
    ''' </summary>
    Private Sub ShowPageListOnScreen()
        Dim iPage As Int32
        clbPagesInSet.BeginUpdate()
        clbPagesInSet.Items.Clear()
        For iPage = 1 To igNumberOfPagesToMonitor
            clbPagesInSet.Items.Add(sgPageName(iPage), bgPageMonitor(iPage))
        Next iPage
        clbPagesInSet.EndUpdate()
    End Sub

    Private Sub LoadPageList(ByRef sFilename As String)
        Dim sr As StreamReader
        Dim sLine As String
        Dim sBits() As String
        Dim iNewMax As Int32

        ' When the returned count exceeds the current capacity, capacity becomes that count plus
        ' 100, e.g. 250 gives 350.
        iNewMax = i_CountLinesInFile(sFilename, False)
        If iNewMax > igMaxPagesToMonitor Then
            'set the maximum number of pages to be sensibly large
            igMaxPagesToMonitor = iNewMax + 100
            ' Above 1000 pages the point bound drops to 1000 to keep the 2-D arrays smaller, e.g.
            ' a count of 950 gives capacity 1050 and arrays of 1051 by 1001.
            If igMaxPagesToMonitor > 1000 Then igMaxMonitoringPoints = 1000
            'need to recreate the entire page list as a new syze
            Try
                ' ReDim without Preserve discards every stored page and reading; if allocation
                ' fails the list is not loaded.
                ReDim sgPageHTMLBeforeStat(igMaxPagesToMonitor, 4)
                ReDim sgPageHTMLAfterStat(igMaxPagesToMonitor)
                ReDim bgPageMonitor(igMaxPagesToMonitor)
                ReDim sgPageName(igMaxPagesToMonitor)
                ReDim sgPageURLorType(igMaxPagesToMonitor)
                ReDim igMonitorValue(igMaxPagesToMonitor, igMaxMonitoringPoints)
                ReDim dgMonitorDate(igMaxPagesToMonitor, igMaxMonitoringPoints)
            Catch ex As Exception
                MsgBox("Can't create memory for list!" & vbNewLine & ex.Message)
                Exit Sub
            End Try
        End If

        Try
            sr = New StreamReader(sFilename, False)
            sLine = sr.ReadLine
            ' The first line is the HTML folder; the page count is reset only when that line
            ' exists, so an empty file leaves the previous count.
            If Not sLine Is Nothing Then
                sgHTMLFolder = sLine
                igNumberOfPagesToMonitor = 0
                sLine = sr.ReadLine
            End If

            While Not sLine Is Nothing
                If sLine <> "" Then
                    ' The count grows for every non-empty line, even one rejected by the field
                    ' check below, which keeps page numbers matching line order and leaves that
                    ' page's slots as they were.
                    igNumberOfPagesToMonitor += 1
                    sBits = sLine.Split(vbTab)
                    ' UBound 7 means exactly eight fields.
                    If UBound(sBits) = 7 Then
                        sgPageName(igNumberOfPagesToMonitor) = sBits(0)
                        sgPageURLorType(igNumberOfPagesToMonitor) = sBits(1)
                        sgPageHTMLBeforeStat(igNumberOfPagesToMonitor, 1) = sBits(2)
                        sgPageHTMLBeforeStat(igNumberOfPagesToMonitor, 2) = sBits(3)
                        sgPageHTMLBeforeStat(igNumberOfPagesToMonitor, 3) = sBits(4)
                        sgPageHTMLBeforeStat(igNumberOfPagesToMonitor, 4) = sBits(5)
                        sgPageHTMLAfterStat(igNumberOfPagesToMonitor) = sBits(6)
                        bgPageMonitor(igNumberOfPagesToMonitor) = CBool(sBits(7))
                    End If
                End If
                sLine = sr.ReadLine
            End While
            sr.Close()

        Catch ex As Exception
            MsgBox("Error loading page list data file!", MsgBoxStyle.Critical, ex.Message)
        End Try


    End Sub

    Private Sub mnuOpenPageList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOpenPageList.Click
        'read in the available pageses
        ofdOpenFileDialog.Title = "Select a previously-saved page list file"
        ' The "*.text" filter matches the extension offered when saving.
        ofdOpenFileDialog.Filter = "Plain text (*.text)|*.text"
        If ofdOpenFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            If ofdOpenFileDialog.FileName() <> "" Then
                sgPageListFilename = ofdOpenFileDialog.FileName()
                ' e.g. "C:\m\pages.text" gives the data folder "C:\m", where each page's
                ' "<name>.txt" lives.
                sgPageListDataFolder = sgPageListFilename.Substring(0, sgPageListFilename.LastIndexOfAny({"\"c, "/"c}))
                LoadPageList(sgPageListFilename)
                pnlInfo.Visible = True
                ShowPageListOnScreen()
                sbpFileName.Text = sgPageListFilename
            End If
        End If

    End Sub

    ''' <summary>
    ''' Saves the list as it stands in the arrays; unlike Save Changes, it does not first copy the
    ''' on-screen fields of the selected page.
    ''' </summary>
    Private Sub mnuSaveListOfPages_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSaveListOfPages.Click
        sfdSaveFileDialog.Title = "Enter a page list file name"
        sfdSaveFileDialog.Filter = "Plain text (*.text)|*.text"
        sfdSaveFileDialog.FileName = sgPageListFilename
        If sfdSaveFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            If sfdSaveFileDialog.FileName() <> "" Then
                sgPageListFilename = sfdSaveFileDialog.FileName()
                SavePageList(sgPageListFilename)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Ensures there is a list file name, copies the selected page's fields into the arrays, then
    ''' rewrites the whole list file.
    ''' </summary>
    Private Sub cmdSaveChanges_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSaveChanges.Click
        'makes sure the current information is written to the object that is stored

        If sgPageListFilename = "" Then
            sfdSaveFileDialog.Title = "Enter a page list file name"
            sfdSaveFileDialog.Filter = "Plain text (*.text)|*.text"
            sfdSaveFileDialog.FileName = sgPageListFilename
            If sfdSaveFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK AndAlso sfdSaveFileDialog.FileName() <> "" Then
                sgPageListFilename = sfdSaveFileDialog.FileName()
            Else
                MsgBox("List can't be saved without a filename!")
                Exit Sub
            End If
        End If

        'first, update the data
        RecordChangesFromScreen()

        'Next, save the data file
        SavePageList(sgPageListFilename)

    End Sub

    ''' <summary>
    ''' Copies the text boxes into the arrays for the selected page; the page number is the selected
    ''' index plus 1 because list items are in page order.
    ''' </summary>
    Private Sub RecordChangesFromScreen()
        'first, update the data
        Dim iPage As Int32
        Dim i As Int32

        If clbPagesInSet.SelectedIndex < 0 Then
            MsgBox("No currently selected item, can't save!")
            Exit Sub
        End If

        'check that we are not overwriting an existing data set
        iPage = clbPagesInSet.SelectedIndex + 1
        ' A newly added list item sits one past the count, so the count grows to include it.
        If iPage > igNumberOfPagesToMonitor Then igNumberOfPagesToMonitor = iPage
        If igNumberOfPagesToMonitor > igMaxPagesToMonitor Then
            ' Capacity doubles the page count, e.g. count 201 against capacity 200 gives 402.
            igMaxPagesToMonitor = igNumberOfPagesToMonitor * 2
            'ReDim Preserve grows only the last dimension, so each 2-D array is copied into a larger one (its second dimension is unchanged, so a flat copy keeps every row)
            Dim sOldBeforeStat(,) As String = sgPageHTMLBeforeStat
            ReDim sgPageHTMLBeforeStat(igMaxPagesToMonitor, 4)
            Array.Copy(sOldBeforeStat, sgPageHTMLBeforeStat, sOldBeforeStat.Length)
            ReDim Preserve sgPageHTMLAfterStat(igMaxPagesToMonitor)
            ReDim Preserve bgPageMonitor(igMaxPagesToMonitor)
            ReDim Preserve sgPageName(igMaxPagesToMonitor)
            ReDim Preserve sgPageURLorType(igMaxPagesToMonitor)
            Dim iOldMonitorValue(,) As Int32 = igMonitorValue
            ' The second bound is taken from the old array so the number of points per page is
            ' unchanged.
            ReDim igMonitorValue(igMaxPagesToMonitor, UBound(iOldMonitorValue, 2))
            Array.Copy(iOldMonitorValue, igMonitorValue, iOldMonitorValue.Length)
            Dim dOldMonitorDate(,) As Date = dgMonitorDate
            ReDim dgMonitorDate(igMaxPagesToMonitor, UBound(dOldMonitorDate, 2))
            Array.Copy(dOldMonitorDate, dgMonitorDate, dOldMonitorDate.Length)
        End If

        ' The stored name is the list item's text.
        sgPageName(iPage) = clbPagesInSet.SelectedItem.ToString
        sgPageURLorType(iPage) = txtURL.Text
        sgPageHTMLBeforeStat(iPage, 1) = txtHtmlBeforeStat1.Text
        sgPageHTMLBeforeStat(iPage, 2) = txtHtmlBeforeStat2.Text
        sgPageHTMLBeforeStat(iPage, 3) = txtHtmlBeforeStat3.Text
        sgPageHTMLBeforeStat(iPage, 4) = txtHtmlBeforeStat4.Text
        sgPageHTMLAfterStat(iPage) = txtHtmlAfterStat.Text
        ' The flag becomes True only when the selected index is among the checked indices.
        bgPageMonitor(iPage) = False
        For Each i In clbPagesInSet.CheckedIndices
            If i = clbPagesInSet.SelectedIndex Then bgPageMonitor(iPage) = True
        Next i

    End Sub

    ''' <summary>
    ''' Returns the text between the markers, or "" when the page is shorter than 20 characters or
    ''' any required marker is missing. Marker 1 is found first, and each further non-empty marker
    ''' is searched from just past the previous one; markers after the first empty one are ignored.
    ''' For example, with marker 1 "Views:&lt;/b&gt; " and end marker " &lt;/span&gt;",
    ''' "...Views:&lt;/b&gt; 1,234 &lt;/span&gt;" gives "1,234".
    ''' </summary>
    Private Function s_GetSnippetFromPage(ByRef sHTML As String, ByVal iPage As Int32) As String
        Dim x As Int32
        Dim z As Int32
        Dim y As Int32
        z = sHTML.Length
        If z < 20 Then
            s_GetSnippetFromPage = ""
            Exit Function
        End If

        '   Locate statistic
        x = sHTML.IndexOf(sgPageHTMLBeforeStat(iPage, 1))
        If x < 1 Then
            s_GetSnippetFromPage = ""
            Exit Function
        End If
        x += sgPageHTMLBeforeStat(iPage, 1).Length
        If sgPageHTMLBeforeStat(iPage, 2) <> "" Then
            x = sHTML.IndexOf(sgPageHTMLBeforeStat(iPage, 2), x)
            If x < 1 Then
                s_GetSnippetFromPage = ""
                Exit Function
            End If
            x += sgPageHTMLBeforeStat(iPage, 2).Length
            If sgPageHTMLBeforeStat(iPage, 3) <> "" Then
                x = sHTML.IndexOf(sgPageHTMLBeforeStat(iPage, 3), x)
                If x < 1 Then
                    s_GetSnippetFromPage = ""
                    Exit Function
                End If
                x += sgPageHTMLBeforeStat(iPage, 3).Length
                If sgPageHTMLBeforeStat(iPage, 4) <> "" Then
                    x = sHTML.IndexOf(sgPageHTMLBeforeStat(iPage, 4), x)
                    If x < 1 Then
                        s_GetSnippetFromPage = ""
                        Exit Function
                    End If
                    x += sgPageHTMLBeforeStat(iPage, 4).Length
                End If
            End If
        End If
        ' The end marker is searched from the position after the last before-marker, so its first
        ' later occurrence closes the statistic.
        y = sHTML.IndexOf(sgPageHTMLAfterStat(iPage), x)
        If y < 1 Then
            s_GetSnippetFromPage = ""
            Exit Function
        End If
        ' If the end marker directly follows the last before-marker, the length is 0 and the
        ' result is "".
        s_GetSnippetFromPage = sHTML.Substring(x, y - x)

    End Function

    ''' <summary>
    ''' Records the on-screen fields first so unsaved edits are tested, downloads the URL, then
    ''' shows the extracted text in brackets so an empty or space-only result is visible.
    ''' </summary>
    Private Sub cmdTestHTMLExtraction_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTestHTMLExtraction.Click
        Dim iPage As Int32
        If clbPagesInSet.SelectedIndex < 0 Then
            MsgBox("No currently selected item, can't save!")
            Exit Sub
        End If
        RecordChangesFromScreen()
        iPage = clbPagesInSet.SelectedIndex + 1
        WebDownload.Download(sgPageURLorType(iPage))

        ' The page text is read from httpClass.sgHTML after the download call.
        MsgBox("Data extracted was: [" & s_GetSnippetFromPage(httpClass.sgHTML, iPage) & "]")

    End Sub

    ''' <summary>
    ''' Shows the selected page's fields, and draws a graph only for pages already in the arrays,
    ''' e.g. with 5 pages a newly added sixth item gets none.
    ''' </summary>
    Private Sub clbPagesInSet_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles clbPagesInSet.SelectedIndexChanged
        'try calling a function to show the data for the current page on the screen
        ShowPageDataOnScreen(clbPagesInSet.SelectedIndex + 1)
        If clbPagesInSet.SelectedIndex() + 1 <= igNumberOfPagesToMonitor Then SetUpGraphs(clbPagesInSet.SelectedIndex() + 1)
    End Sub

    Private Sub ShowPageDataOnScreen(ByVal iPage As Int32)
        If iPage < 0 Then
            MsgBox("No currently selected page, can't show!")
            Exit Sub
        End If
        'a page added past the arrays has nothing stored yet, like the unused entry 0
        If iPage > igMaxPagesToMonitor Then iPage = 0
        txtURL.Text = sgPageURLorType(iPage)
        txtHtmlBeforeStat1.Text = sgPageHTMLBeforeStat(iPage, 1)
        txtHtmlBeforeStat2.Text = sgPageHTMLBeforeStat(iPage, 2)
        txtHtmlBeforeStat3.Text = sgPageHTMLBeforeStat(iPage, 3)
        txtHtmlBeforeStat4.Text = sgPageHTMLBeforeStat(iPage, 4)
        txtHtmlAfterStat.Text = sgPageHTMLAfterStat(iPage)

    End Sub

    ''' <summary>
    ''' Start is disabled and Stop enabled before asking. The point shown is the highest found in
    ''' the data files, and SetUpMonitoring continues from the next one.
    ''' </summary>
    Private Sub mnuStartMonitoring_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStartMonitoring.Click
        mnuStopMonitoring.Enabled = True
        mnuStartMonitoring.Enabled = False
        Me.Text = "Monitoring...."
        dgMonitorStartTime = Now()
        UpdateLastMonitorPointFromFiles()
        If MsgBox("Starting/continuing monitoring from point " & igCurrentMonitorPoint & " OK?", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.Yes Then
            MsgBox("Stopping the monitoring")
            Exit Sub
        End If
        StartSetUpMonitoringAsThread()
        Application.DoEvents()
        sbpInfo.Text = Format(Now(), "General Date")

    End Sub

    Private Sub StartWaitForUserInputThread()
        Dim ThisThread As Threading.Thread

        ThisThread = New Threading.Thread(AddressOf WaitForUserInput)
        ThisThread.Start()
    End Sub

    Private Sub WaitForUserInput()
        Do
            Application.DoEvents()
        Loop


    End Sub

    ''' <summary>
    ''' The thread is stored in the shared field before it starts, so the loop's identity check
    ''' succeeds from its first test.
    ''' </summary>
    Private Sub StartSetUpMonitoringAsThread()
        Dim ThisThread As Threading.Thread

        ThisThread = New Threading.Thread(AddressOf SetUpMonitoring)
        thrgMonitoringThread = ThisThread
        ThisThread.Start()
    End Sub

    ''' <summary>
    ''' Runs on the background thread: asks for the period in hours, then runs passes until the
    ''' shared field no longer refers to this thread.
    ''' </summary>
    Private Sub SetUpMonitoring()
        Dim dNextStart As Date
        Dim sStartURL As String
        Dim iNewCount As Int32
        Dim iStartCount As Integer
        Dim iPause As Integer
        Dim iHoursDelay As Integer
        Dim iDefaultPageToShow As Integer = 1


        ' One past the highest saved point, so new readings never reuse a point number already in
        ' the files.
        iStartCount = igCurrentMonitorPoint + 1
        dgMonitorStartTime = Now()
        ' Non-numeric input gives Val 0 and is rejected below.
        iHoursDelay = CInt(Val(InputBox("How many hours do you want to wait between monitoring episodes?", , "24")))
        If iHoursDelay < 1 Then
            MsgBox("Sorry, the minimum value is 1 hour")
            Exit Sub
        End If
        igCurrentMonitorPoint = iStartCount
        ' Stop sets the field to Nothing and a later Start replaces it with a new thread; either
        ' ends this loop.
        While thrgMonitoringThread Is Thread.CurrentThread
            'limit the number of error messages on screen
            If lstErrorList.Items.Count > 400 Then lstErrorList.Items.Clear()
            iNewCount = i_MonitorAllPages()
            ' Checked again after the pass so a stop during it skips the report and the sleep.
            If thrgMonitoringThread IsNot Thread.CurrentThread Then Exit While
            'send information about monitored items
            sStartURL = "http://jobs.example/jobrecorder.php?feed=" & zPARSEURL.s_URLEncode(sgPageListFilename) & "&date=" & zPARSEURL.s_URLEncode(Format(Now(), "General Date")) & "&info=monitored%20" & iNewCount.ToString
            WebDownload.Download(sStartURL)
            'New monitor point
            igCurrentMonitorPoint += 1
            ' Due times are fixed relative to the start, so long passes do not push later ones
            ' back. E.g. start 10:00 with iStartCount 6 and 24 hours: after the first pass the
            ' point is 7 and the next pass is due at 10:00 one day later; after the second it is 8
            ' and two days later.
            dNextStart = dgMonitorStartTime.AddHours((igCurrentMonitorPoint - iStartCount) * iHoursDelay)
            sbpNextMonitor.Text = Format(dNextStart, "General Date")
            Me.Text = igCurrentMonitorPoint & " Monitoring - next update " & Format(dNextStart, "General Date")
            ' Remaining time in milliseconds, at least 1 second when a pass overran. CInt throws
            ' an OverflowException for more than Int32 milliseconds, about 596 hours.
            iPause = CInt(dNextStart.Subtract(Now()).TotalMilliseconds)
            If iPause < 1000 Then iPause = 1000
            ' Reloads the selected page's readings into the arrays, or page 1 when nothing is
            ' selected.
            If clbPagesInSet.SelectedIndex >= 0 Then iDefaultPageToShow = clbPagesInSet.SelectedIndex + 1
            LoadPageMonitoringData(iDefaultPageToShow)
            Application.DoEvents()
            ResponsiveSleep(iPause)
        End While

    End Sub

    ''' <summary>
    ''' Resets the point counter, then sets it to the highest first field across every existing page
    ''' data file; pages without a file are skipped and no arrays are filled.
    ''' </summary>
    Private Sub UpdateLastMonitorPointFromFiles()
        'just gets the last monitoring point from any data files in the directory
        Dim iPage As Int32
        Dim sPath As String
        Dim sr As StreamReader
        Dim sLine As String
        Dim iPoint As Int32
        Dim sBits() As String
        igCurrentMonitorPoint = 0

        For iPage = 1 To igNumberOfPagesToMonitor
            sPath = sgPageListDataFolder & "\" & sgPageName(iPage) & ".txt"
            If File.Exists(sPath) Then
                sr = New StreamReader(sPath)
                sLine = sr.ReadLine
                While Not sLine Is Nothing
                    If sLine <> "" Then
                        sBits = sLine.Split(vbTab)
                        iPoint = CInt(Val(sBits(0)))
                        If iPoint > igCurrentMonitorPoint Then
                            igCurrentMonitorPoint = iPoint
                        End If
                    End If
                    sLine = sr.ReadLine
                End While
                sr.Close()
            End If
        Next iPage

    End Sub

    ''' <summary>
    ''' Runs one pass at the current point, choosing a handler per page by its type field, and
    ''' returns how many pages have a reading above 0 at that point. The pause follows every page,
    ''' the last one included.
    ''' </summary>
    Private Function i_MonitorAllPages() As Integer
        Dim iPage As Int32
        Dim iCount As Int32
        Dim sType As String

        prgProgress.Visible = True
        Me.Cursor = Cursors.WaitCursor
        Application.DoEvents()
        prgProgress.Value = 0
        prgProgress.Maximum = igNumberOfPagesToMonitor

        ' One timestamp for the whole pass.
        dgCurrentMonitorDate = Now()

        'run through each place, extract page
        For iPage = 1 To igNumberOfPagesToMonitor
            ' Checked before each page, so a stop takes effect after the current page and its
            ' pause.
            If thrgMonitoringThread IsNot Thread.CurrentThread Then Exit For
            prgProgress.Value = iPage
            Application.DoEvents()
            sType = sgPageURLorType(iPage)
            Select Case sType
                Case "@Bing"
                    MonitorOneBingQuery(iPage)
                Case "@YouTube"
                    MonitorOneYouTubeChannel(iPage)
                ' Any other value, "@Yahoo" included, is treated as a URL.
                Case Else
                    MonitorOneWebPage(iPage)
            End Select
            ' A page whose reading failed keeps whatever that slot already held, 0 for a new
            ' point.
            If igMonitorValue(iPage, igCurrentMonitorPoint) > 0 Then iCount += 1

            Me.Text = "Monitored " & iPage & "/" & igNumberOfPagesToMonitor & " pages..."
            Application.DoEvents()
            Thread.Sleep(igPauseMillisecs)
        Next iPage

        prgProgress.Visible = False
        Me.Cursor = Cursors.Default
        Application.DoEvents()

        sbpMonitors.Text = "Monitors so far = " & igCurrentMonitorPoint
        Return iCount

    End Function

    ''' <summary>
    ''' Downloads the page, extracts the statistic, stores it at the current point, appends a line
    ''' to the page's data file and saves a copy of the HTML.
    ''' </summary>
    Private Sub MonitorOneWebPage(ByVal iPage As Int32)
        'run through every page, extract actual statistic
        'what we know: the stat does NOT need Javascript so we can find it exactly in the webpage
        WebDownload.Download(sgPageURLorType(iPage))
        Dim sStat As String
        sStat = s_GetSnippetFromPage(httpClass.sgHTML, iPage)
        ' With no snippet nothing is stored or written, so the page's data file has no line for
        ' this point.
        If sStat Is Nothing OrElse sStat = "" Then
            lstErrorList.Items.Add(sgPageName(iPage) & " no stat in page")
        Else
            'move on, the stat is there - get it :-)
            If sStat.IndexOf(",") > 0 Then sStat = sStat.Replace(",", "")
            Try
                ' The Try absorbs an overflow when the number exceeds Int32, leaving the slot
                ' unchanged.
                igMonitorValue(iPage, igCurrentMonitorPoint) = Val(sStat)
            Catch ex As Exception
            End Try
            ' A zero reading is still saved, but it is also listed with the snippet, cut to 7
            ' characters plus "..." when longer than 10.
            If igMonitorValue(iPage, igCurrentMonitorPoint) = 0 Then
                If sStat.Length > 10 Then sStat = sStat.Substring(0, 7) & "..."
                lstErrorList.Items.Add(sgPageName(iPage) & " snip=" & sStat)
            End If
            dgMonitorDate(iPage, igCurrentMonitorPoint) = dgCurrentMonitorDate
            Try
                ' True appends; the line has the three-field format that the loaders and the merge
                ' code parse.
                Dim sw As New StreamWriter(sgPageListDataFolder & "\" & sgPageName(iPage) & ".txt", True)
                sw.WriteLine(igCurrentMonitorPoint & vbTab & dgCurrentMonitorDate & vbTab & igMonitorValue(iPage, igCurrentMonitorPoint))
                sw.Close()
                ' E.g. page "Shop" at point 12 becomes "Shop12.html" in the HTML folder,
                ' overwritten if that point is run again.
                Dim sw2 As New StreamWriter(sgHTMLFolder & "\" & sgPageName(iPage) & igCurrentMonitorPoint & ".html")
                sw2.Write(httpClass.sgHTML)
                sw2.Close()
            Catch ex As Exception
                lstErrorList.Items.Add(sgPageName(iPage) & " " & ex.Message)
            End Try


        End If

    End Sub

    ''' <summary>
    ''' Runs the query held in slot 1 through BingSearch, stores element 1 of the returned results
    ''' array as the reading, appends the data line, and writes each returned result (URL, title,
    ''' query, summary) for indexes 1 to iResultCount.
    ''' </summary>
    Private Sub MonitorOneBingQuery(ByVal iPage As Int32)
        Dim iResults(1000) As Int32
        Dim iTotalMatched As Int32
        Dim i As Integer
        Dim bTemp As Boolean = False
        Dim sResultURLs(2000) As String
        Dim sResultTitles(2000) As String
        Dim sSummaries(2000) As String
        Dim sQuery As String
        Dim iResultURLLeftPtr(2000) As Int32
        Dim iResultURLRightPtr(2000) As Int32
        Dim iResultCount As Int32
        Dim j As Integer
        Dim iXMLCount As Int32

        If sgPageHTMLBeforeStat(iPage, 2).ToLower = "true" Then
            bTemp = True
        End If
        sQuery = sgPageHTMLBeforeStat(iPage, 1)
        BingSearch.GetMatchesForAzureBingWebQuery(sQuery, iResults, iTotalMatched, 50, sgBingUserCode, sResultURLs, iResultURLLeftPtr, iResultURLRightPtr, iResultCount, sResultTitles, sSummaries, iXMLCount)
        igMonitorValue(iPage, igCurrentMonitorPoint) = iResults(1)
        If igMonitorValue(iPage, igCurrentMonitorPoint) = 0 Then lstErrorList.Items.Add(sgPageName(iPage) & " 0 results")
        dgMonitorDate(iPage, igCurrentMonitorPoint) = dgCurrentMonitorDate
        Try
            Dim sw As New StreamWriter(sgPageListDataFolder & "\" & sgPageName(iPage) & ".txt", True)
            sw.WriteLine(igCurrentMonitorPoint & vbTab & dgCurrentMonitorDate & vbTab & igMonitorValue(iPage, igCurrentMonitorPoint))
            sw.Close()
            ' E.g. page "Uni" at point 3 writes "Uni3 long results.txt" in the HTML folder.
            Dim sw2 As New StreamWriter(sgHTMLFolder & "\" & sgPageName(iPage) & igCurrentMonitorPoint & " long results.txt")
            For j = 1 To iResultCount
                sw2.WriteLine(sResultURLs(j) & vbTab & sResultTitles(j) & vbTab & sQuery & vbTab & sSummaries(j))
            Next j
            sw2.Close()
        Catch ex As Exception
            lstErrorList.Items.Add(sgPageName(iPage) & " " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Clearing the shared field does not wait for the thread; it stops at its next check, before
    ''' the next page or after the current pass.
    ''' </summary>
    Private Sub mnuStopMonitoring_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStopMonitoring.Click
        mnuStopMonitoring.Enabled = False
        mnuStartMonitoring.Enabled = True
        Me.Text = "NOT CURRENTLY MONITORING"
        thrgMonitoringThread = Nothing

        MsgBox("Monitoring stops after the current page - Start Monitoring continues from the last point saved")

    End Sub

    ''' <summary>
    ''' Maps the mouse X position inside the graph rectangle to the nearest point, rounding half up.
    ''' E.g. 11 points across the 700-pixel width with X 350 pixels in gives 1 + Int(0.5 + 5) = 6.
    ''' </summary>
    Private Sub frmMonitorStatsInPages_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        'used to show the x and y values in a tooltip (must move across screen so as to show values)
        'where graph has no data, show appropriate values
        Dim iCurrentXpoint As Int32
        If igGraphDataPoints = 0 Then Exit Sub
        If Control.MousePosition.X > igGraphMinX AndAlso Control.MousePosition.X < (igGraphMaxX) AndAlso Control.MousePosition.Y > igGraphMinY AndAlso Control.MousePosition.Y < (igGraphMaxY) Then
            'find the x values
            iCurrentXpoint = 1 + Int(0.5 + (Control.MousePosition.X - igGraphMinX) / (igGraphMaxX - igGraphMinX) * (igGraphDataPoints - 1))

            ' Keeps the index within 1 to the point count before reading the graph arrays.
            If iCurrentXpoint > 0 And iCurrentXpoint <= igGraphDataPoints Then
                ttToolTip.SetToolTip(Me, sgGraphXLabels(iCurrentXpoint) & " - " & fgGraphYValues(iCurrentXpoint))
            Else
                ttToolTip.SetToolTip(Me, "Off graph")
            End If


        End If
    End Sub

    Private Sub mnuDeletePage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDeletePage.Click
        If MsgBox("Are you sure you want to remove the page? Save the list afterwards to make the change permanent.", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
            MsgBox("Not done yet")
        End If

    End Sub

    Private Sub mnuNewYahoo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNewYahoo.Click
        'provides a new page object
        Dim sPageName As String
        Dim sPageQuery As String
        Dim bGetAll As Boolean = False
        sPageName = InputBox("Please give a name for your Yahoo query - different to previous names", , "New Yahoo query")
        If sPageName <> "" Then
            If sPageName.IndexOf(":") < 0 AndAlso sPageName.IndexOf("\") < 0 Then
                sPageQuery = InputBox("Enter the Yahoo query (only, not the full URL)", , "linkdomain:research.example -site:university.example")
                If sPageQuery <> "" Then
                    If MsgBox("Do you wish to collect all matching URLs (up to 1000) every time this query is run?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then bGetAll = True
                    clbPagesInSet.Items.Add(sPageName, False)
                    SetUpScreenLabels("@Yahoo")
                    ' Selecting raises SelectedIndexChanged, which fills the boxes from the
                    ' arrays, so the boxes are set only after selection to avoid being
                    ' overwritten.
                    clbPagesInSet.SelectedIndex() = clbPagesInSet.Items.Count - 1
                    txtURL.Text = "@Yahoo"
                    txtHtmlBeforeStat1.Text = sPageQuery
                    If bGetAll = True Then
                        txtHtmlBeforeStat2.Text = "True"
                    Else
                        txtHtmlBeforeStat2.Text = "False"
                    End If
                    pnlInfo.Visible = True
                    MsgBox("Click the Save Changes button after editing the necessary details")
                End If
            End If
        End If
    End Sub
    Private Sub mnuNewYouTube_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNewYouTube.Click
        'provides a new page object
        Dim sPageName As String
        Dim sYouTubeChannel As String
        Dim sYoutubeInfoRequest As String
        sPageName = InputBox("Please give a name for your YouTube query - different to previous names", , "New YouTube query")
        If sPageName <> "" Then
            If sPageName.IndexOf(":") < 0 AndAlso sPageName.IndexOf("\") < 0 Then
                sYouTubeChannel = InputBox("Enter the channel name (only, not the full URL)", , "examplechannel")
                If sYouTubeChannel <> "" Then
                    sYoutubeInfoRequest = InputBox("Enter numerical info to be monitored [select one]", "channel/channel-owner actions/*channel*", "StatisticsSubscriberCount/StatisticsVideoWatchCount/StatisticsViewCount")
                    If sYoutubeInfoRequest <> "" Then
                        clbPagesInSet.Items.Add(sPageName, False)
                        SetUpScreenLabels("@YouTube")
                        ' As in the other new-entry handlers, the boxes are filled after selection
                        ' so the selection event's refill does not overwrite them.
                        clbPagesInSet.SelectedIndex() = clbPagesInSet.Items.Count - 1
                        txtURL.Text = "@YouTube"
                        txtHtmlBeforeStat1.Text = sYouTubeChannel
                        txtHtmlBeforeStat2.Text = sYoutubeInfoRequest
                        pnlInfo.Visible = True
                        MsgBox("Click the Save Changes button after editing the necessary details")
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Relabels the shared text boxes for the entry type; only the labels change or hide, while the
    ''' text boxes stay visible.
    ''' </summary>
    Private Sub SetUpScreenLabels(Optional ByRef sLabelType As String = "")
        lblURLorType.Text = "Type"
        Select Case sLabelType
            Case "@YouTube"
                lblHTMLBeforeStats1.Text = "Channel"
                lblHTMLBeforeStats2.Text = "Info"
                lblHTMLBeforeStats3.Visible = False
                lblHTMLBeforeStats4.Visible = False
                lblHTMLAfterStats.Visible = False
            Case "@Yahoo", "@Bing"
                lblHTMLBeforeStats1.Text = "Query"
                lblHTMLBeforeStats2.Text = "Get all URLs"
                lblHTMLBeforeStats3.Visible = False
                lblHTMLBeforeStats4.Visible = False
                lblHTMLAfterStats.Visible = False
            Case Else
                lblURLorType.Text = "URL"
                lblHTMLBeforeStats1.Text = "HTML Before Statistic 1"
                lblHTMLBeforeStats2.Text = "HTML Before Statistic 2"
                lblHTMLBeforeStats3.Visible = True
                lblHTMLBeforeStats4.Visible = True
                lblHTMLAfterStats.Visible = True
        End Select
    End Sub

    Private Sub frmMonitorStatsInPages_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblInfoAboutNonStandardPage.Top = 16
        lblInfoAboutNonStandardPage.Left = 216
        lblInfoAboutNonStandardPage.Height = 144
        lblInfoAboutNonStandardPage.Width = 400
        ' Whole seconds, e.g. 5000 ms shows 5.
        sbpDelaySeconds.Text = "Delay secs = " & Int(igPauseMillisecs / 1000)
    End Sub

    Private Sub mnuNewBing_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNewBing.Click
        'provides a new page object
        Dim sPageName As String
        Dim sPageQuery As String
        Dim bGetAll As Boolean = False
        sPageName = InputBox("Please give a name for your Bing query - different to previous names", , "New Bing query")
        If sPageName <> "" Then
            If sPageName.IndexOf(":") < 0 AndAlso sPageName.IndexOf("\") < 0 Then
                sPageQuery = InputBox("Enter the Bing query (only, not the full URL)", , "site:research.example")
                If sPageQuery <> "" Then
                    If MsgBox("Do you wish to collect all matching URLs (up to 1000) every time this query is run?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then bGetAll = True
                    clbPagesInSet.Items.Add(sPageName, False)
                    SetUpScreenLabels("@Bing")
                    clbPagesInSet.SelectedIndex() = clbPagesInSet.Items.Count - 1
                    txtURL.Text = "@Bing"
                    txtHtmlBeforeStat1.Text = sPageQuery
                    If bGetAll = True Then
                        txtHtmlBeforeStat2.Text = "True"
                    Else
                        txtHtmlBeforeStat2.Text = "False"
                    End If
                    pnlInfo.Visible = True
                    MsgBox("Click the Save Changes button after editing the necessary details")
                End If
            End If
        End If

    End Sub

    Private Sub mnuChangePause_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuChangePause.Click
        Dim iNewValue As Int32
        ' Non-numeric input gives 0 and, like negative values, is ignored; e.g. 2500 is kept but
        ' shown as 2 seconds.
        iNewValue = CInt(Val(InputBox("How many millisecs to pause between requests?", , igPauseMillisecs.ToString)))
        If iNewValue > 0 Then
            igPauseMillisecs = iNewValue
            sbpDelaySeconds.Text = "Delay secs = " & Int(igPauseMillisecs / 1000)
            MsgBox(igPauseMillisecs & " millisecs set")
        End If

    End Sub

    Private Sub mnuMergeResultsFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMergeResultsFiles.Click
        'purpose: run through a directory structure, entering the name of each file (assumed to be site name) and the set of page hits in the file (ID + hitss)
        'thus get one master file with each page having a row and the data being in columns
        'main use is to monitor and store stat for a set of pages that are related to a field
        fbdFolderBrowser.Description = "Select folder containing results files (all *.txt files will be processed)"
        If fbdFolderBrowser.ShowDialog = Windows.Forms.DialogResult.OK Then
            MergeResultsFiles(fbdFolderBrowser.SelectedPath)
        End If

    End Sub

    ''' <summary>
    ''' Takes every *.txt file except an earlier merged output and finds the overall ID range. It
    ''' writes a header of IDs, then one row per file with its values, then a final row holding the
    ''' first date seen for each ID.
    ''' </summary>
    Private Sub MergeResultsFiles(ByVal sResultsFolder As String)
        Dim saFiles() As String
        Dim sFile As String
        ' Starts high so that SetFirstAndLastID, which takes it ByRef, lowers it to the smallest
        ' ID found.
        Dim iFirstID As Int32 = 1000000
        Dim iLastID As Int32
        Dim i As Int32
        Dim sw As StreamWriter
        Dim iMembers() As Int32
        Dim sDates() As String

        'the combined file of an earlier merge is not a results file
        saFiles = Array.FindAll(Directory.GetFiles(sResultsFolder, "*.txt"), Function(sName) Not Path.GetFileName(sName).Equals("monitoringresults.txt", StringComparison.OrdinalIgnoreCase))
        'Check for, and correct the start and end
        For Each sFile In saFiles
            SetFirstAndLastID(sFile, iFirstID, iLastID)
            ' The largest ID comes from the return value of i_LastID, because SetFirstAndLastID
            ' takes its largest-ID argument ByVal.
            i = i_LastID(sFile)
            If i > iLastID Then iLastID = i
        Next sFile
        'open a new file, with the filename of "MonitoringResults", in the same place as the original
        sw = New StreamWriter(sResultsFolder & "\monitoringresults.txt", False)
        'write the headers for the entire set
        sw.Write("Filename")
        For i = iFirstID To iLastID
            sw.Write(vbTab & i)
        Next i
        sw.WriteLine()

        ' Sized to the largest ID so IDs index the arrays directly; slots below the first ID stay
        ' unused.
        ReDim iMembers(iLastID)
        ReDim sDates(iLastID)
        For Each sFile In saFiles
            'parse the filename for the ASD and output it
            sw.Write(s_ChopFileNameExtension(sFile))
            'load the members
            GetMembersFromFile(sFile, iMembers, sDates)
            'output the members with a tab
            For i = iFirstID To iLastID
                sw.Write(vbTab & iMembers(i))
                ' Reset after writing so a file lacking an ID shows 0 rather than the previous
                ' file's value.
                iMembers(i) = 0
            Next i
            'end the line
            sw.WriteLine()

        Next sFile
        'output the dates at the end
        sw.Write("Date")
        ' Dates are never reset, so each column shows the date from the first file, in directory
        ' order, that contains that ID.
        For i = iFirstID To iLastID
            sw.Write(vbTab & sDates(i))
        Next i
        sw.WriteLine()



        'close afterwards
        sw.Close()

    End Sub

    ''' <summary>
    ''' For each line with exactly three fields, stores the value at the index given by the ID. A
    ''' later line with the same ID overwrites the value, while only the first date is kept.
    ''' </summary>
    Public Sub GetMembersFromFile(ByRef sFileName As String, ByRef iMembers() As Int32, ByRef sDates() As String)
        Dim sr As StreamReader
        Dim sLine As String
        Dim sColumns() As String
        Dim iPos As Int32

        sr = New StreamReader(sFileName)
        sLine = sr.ReadLine
        While Not sLine Is Nothing
            If sLine <> "" Then
                sColumns = sLine.Split(vbTab)
                If UBound(sColumns) = 2 Then
                    iPos = Val(sColumns(0))
                    iMembers(iPos) = Val(sColumns(2))
                    If sDates(iPos) = "" Then sDates(iPos) = sColumns(1)
                End If
            End If
            sLine = sr.ReadLine
        End While
        sr.Close()

    End Sub

    ''' <summary>
    ''' Lowers iSmallestID to the smallest ID found in three-field lines. iLargestID is ByVal, so
    ''' the caller's value is unchanged and the largest ID comes from i_LastID.
    ''' </summary>
    Public Sub SetFirstAndLastID(ByRef sFileName As String, ByRef iSmallestID As Int32, ByVal iLargestID As Int32)
        Dim sr As StreamReader
        Dim sLine As String
        Dim sColumns() As String
        Dim iPos As Int32

        sr = New StreamReader(sFileName)
        sLine = sr.ReadLine
        While Not sLine Is Nothing
            If sLine <> "" Then
                sColumns = sLine.Split(vbTab)
                If UBound(sColumns) = 2 Then
                    iPos = Val(sColumns(0))
                    If iPos > iLargestID Then
                        iLargestID = iPos
                    End If
                    If iPos < iSmallestID Then
                        iSmallestID = iPos
                    End If
                End If
            End If
            sLine = sr.ReadLine
        End While
        sr.Close()
    End Sub

    ''' <summary>
    ''' Returns the largest ID found in three-field lines, or 0 for an empty file or one without
    ''' such lines.
    ''' </summary>
    Public Function i_LastID(ByRef sFileName As String) As Int32
        Dim sr As StreamReader
        Dim sLine As String
        Dim sColumns() As String
        Dim iPos As Int32
        Dim iLargestID As Int32


        sr = New StreamReader(sFileName)
        sLine = sr.ReadLine
        While Not sLine Is Nothing

            If sLine <> "" Then
                sColumns = sLine.Split(vbTab)
                If UBound(sColumns) = 2 Then
                    iPos = Val(sColumns(0))
                    If iPos > iLargestID Then
                        iLargestID = iPos
                    End If
                End If
            End If
            sLine = sr.ReadLine
        End While

        sr.Close()
        Return iLargestID

    End Function

End Class
