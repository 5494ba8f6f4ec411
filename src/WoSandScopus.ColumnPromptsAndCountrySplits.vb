' Asks the user for a tab-separated bibliometric file and the columns to read from it, and splits
' Scopus-style record files by first-author country. GetBibliometricFileAndColumnNumbers picks a
' source type from the file name, presets column indexes from header names or fallback numbers,
' lets the user edit them in an options form and asks whether the file has a header line.
' SplitScopusRecordsByFirstAuthorCountry gathers country names and counts from tab field index 20
' into parallel arrays (names, less/more pointers, frequencies) and marks the frequent ones. It
' then passes the same arrays to SplitScopusRecordsFirstAuthorCountryList, which copies each
' matching record into per-country files. CrossrefParseDoiInfo writes two date values from a JSON
' response as one tab-separated pair.
Option Strict Off
Option Explicit On

Imports System.IO

Partial Module WoSandScopus

    ''' <summary>
    ''' Writes the "date-parts" value of the "published-online" block, a tab, then the "date-parts"
    ''' value of the "published-print" block to swOut, with no line end. The whole response is
    ''' searched for each block, and then only the block text is searched for "date-parts".
    ''' </summary>
    Private Sub CrossrefParseDoiInfo(ByRef sResponseJson As String, ByRef swOut As StreamWriter)
        Dim sDateParts, sTemp, sDate As String

        ' When a block is absent its date variable is never assigned and stays Nothing, which
        ' concatenates as an empty field, so the tab is always written and the column layout
        ' holds.
        sTemp = twitter.s_GetJsonValue(sResponseJson, "published-online", 0, sResponseJson.Length)
        If sTemp <> "" Then
            sDateParts = twitter.s_GetJsonValue(sTemp, "date-parts", 0, sTemp.Length)
        End If

        sTemp = twitter.s_GetJsonValue(sResponseJson, "published-print", 0, sResponseJson.Length)
        If sTemp <> "" Then
            sDate = twitter.s_GetJsonValue(sTemp, "date-parts", 0, sTemp.Length)
        End If
        ' The online date comes first and the print date second, so callers reading this output
        ' must expect that order.
        swOut.Write(sDateParts & vbTab & sDate)
    End Sub

    ''' <summary>
    ''' Fills the ByRef column indexes in three stages: fallback numbers or header matches chosen by
    ''' source type, then the user's edits in frmMendeleyOptionsDialog, then a header-line question.
    ''' Returns early with no column output if the file dialog is not confirmed or the source choice
    ''' is not 1 to 8. Source, DOI and Scopus indexes are not reset at the start, so they keep the
    ''' caller's values unless the chosen case sets them.
    ''' </summary>
    Public Sub GetBibliometricFileAndColumnNumbers(ByVal bRequestQueryCol As Boolean, ByVal bRequestTitleCol As Boolean, ByVal bRequestAuthorCol As Boolean, ByVal bRequestYearCol As Boolean, ByVal bRequestSourceCol As Boolean, ByVal bRequestDoiCol As Boolean, ByVal bRequestScopusCol As Boolean, ByVal bRequestPubMedCol As Boolean, ByVal bRequestMaxResultsPerQuery As Boolean, ByRef bRequestHeaderLine As Boolean, ByRef sSourceFile As String, ByRef ofdOpenFileDialog As OpenFileDialog, ByRef iQueryCol As Integer, ByRef iTitleCol As Integer, ByRef iAuthorCol As Integer, ByRef iYearCol As Integer, ByRef iSourceCol As Integer, ByRef iDoiCol As Integer, ByRef iScopusCol As Integer, ByRef iPubMedCol As Integer, ByRef iMaxResultsPerQuery As Integer, ByRef bIsPoP As Boolean, ByRef bHeaderLine As Boolean)
        Dim iPtrSearch As Integer
        Dim sHeaders, sColumn, sTemp, sChoices, sHeaderMatch, sPossCol As String
        Dim frmOptionsDialog As frmMendeleyOptionsDialog

        ' Cleared first so that only choice 6 (Publish or Perish csv) leaves it True, including on
        ' early exit.
        bIsPoP = False

        ofdOpenFileDialog.Title = "Select tab-separated text file: search[-title-authors-year] or WoS/Scopus/PoP"
        ' Preselects a fixed file in the dialog only when it exists; any exception from the
        ' existence check is ignored, and the dialog still opens.
        Try
            sTemp = "E:\data\Scopus\All Fields 2012\MA Queries\1101 Agricultural and Biological Sciences (miscellaneous) 2012_ScopusResultsDOI 100 rand_5MAqueries_MA.txt"
            If File.Exists(sTemp) Then
                ofdOpenFileDialog.FileName = "E:\data\Scopus\All Fields 2012\MA Queries\1101 Agricultural and Biological Sciences (miscellaneous) 2012_ScopusResultsDOI 100 rand_5MAqueries_MA.txt"
            End If
        Catch ex As Exception
            'no need to report failure to see if file does exist
        End Try
        ' Cancelling the dialog exits before sSourceFile or any column index is assigned.
        If ofdOpenFileDialog.ShowDialog <> Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If
        sSourceFile = ofdOpenFileDialog.FileName
        ' The default answer offered in the source prompt is taken from the file name. For example
        ' "x_MA.txt" offers 4 and "x.csv" offers 6; the csv test runs last, so it wins if both
        ' match. IndexOf > 0 ignores a match at position 0, which a full path does not have.
        sChoices = "3"
        If sSourceFile.IndexOf("_MA.txt") > 0 Then
            sChoices = "4"
        End If
        If sSourceFile.IndexOf(".csv") > 0 Then
            sChoices = "6"
        End If


        ' Base indexes for the query, title, author and year columns, kept unless a case below
        ' finds a replacement.
        iQueryCol = 0
        iTitleCol = 2
        iAuthorCol = 3
        iYearCol = 4

        ' sHeaders is the header summary used for every lookup below, shown in the options form
        ' and shown again in the header-line question.
        iPtrSearch = 0
        sHeaders = s_ColumnHeaders(sSourceFile, iPtrSearch, 13, 150)
        ' Val turns the typed answer into a number, so Cancel, an empty answer or non-numeric text
        ' give 0 and fall to Case Else, which exits. Leading digits count, so "4abc" selects case
        ' 4.
        Select Case Val(InputBox("Where does your data come from?" & vbCrLf &
                                 "1:Web of Science" & vbCrLf &
                                 "2:Scopus(Web or email)" & vbCrLf &
                                 "3:Scopus(API)" & vbCrLf &
                                 "4:Scopus(API) with Microsoft Academic" & vbCrLf &
                                 "5:Microsoft Academic only" & vbCrLf &
                                 "6:Publish or Perish (csv)" & vbCrLf &
                                 "7:Publish or Perish with Microsoft Academic" & vbCrLf &
                                 "8:Author,title,year,source or anything else", ofdOpenFileDialog.FileName, sChoices))

            Case 1 'wos articles
                ' In each case sPossCol is set to a fallback column before the header lookup, and
                ' the index is only replaced when sPossCol is non-empty afterwards, so the
                ' fallback stands for any header the lookup does not overwrite.
                FindHeaderInListOfColumnHeaders(sHeaders, "Source title", sHeaderMatch, sPossCol)
                sPossCol = "2" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "AU", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iAuthorCol = Val(sPossCol)
                sPossCol = "4" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "SO", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iSourceCol = Val(sPossCol)
                sPossCol = "43" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "PY", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iYearCol = Val(sPossCol)
                sPossCol = "9" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "TI", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iTitleCol = Val(sPossCol)
                sPossCol = "54" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "UT", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iScopusCol = Val(sPossCol)
                sPossCol = "29" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "DI", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iDoiCol = Val(sPossCol)
                ' The PubMed column is set to 0 by every case, so a caller's PubMed index never
                ' survives this Select.
                iPubMedCol = 0

            Case 2 'scopus web or email
                sPossCol = "15" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Authors", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iAuthorCol = Val(sPossCol)
                sPossCol = "4" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Source title", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iSourceCol = Val(sPossCol)
                sPossCol = "3" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Year", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iYearCol = Val(sPossCol)
                sPossCol = "2" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Title", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iTitleCol = Val(sPossCol)
                sPossCol = "12" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "DOI", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iDoiCol = Val(sPossCol)
                ' Scopus web or email exports get no Scopus id column here, unlike the API cases
                ' below.
                iScopusCol = 0
                iPubMedCol = 0

            Case 3 'scopus api
                sPossCol = "15" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "AuthorNames", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iAuthorCol = Val(sPossCol)
                sPossCol = "3" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Publication", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iSourceCol = Val(sPossCol)
                sPossCol = "11" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Date", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iYearCol = Val(sPossCol)
                sPossCol = "2" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Title", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iTitleCol = Val(sPossCol)
                sPossCol = "1" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "ScopusId", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iScopusCol = Val(sPossCol)
                sPossCol = "10" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Doi", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iDoiCol = Val(sPossCol)
                iPubMedCol = 0

            Case 4 'scopus api with MA
                sPossCol = "16" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "AuthorNames", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iAuthorCol = Val(sPossCol)
                sPossCol = "4" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Publication", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iSourceCol = Val(sPossCol)
                sPossCol = "12" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Date", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iYearCol = Val(sPossCol)
                sPossCol = "3" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Title", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iTitleCol = Val(sPossCol)
                sPossCol = "2" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "ScopusId", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iScopusCol = Val(sPossCol)
                sPossCol = "11" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Doi", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iDoiCol = Val(sPossCol)
                iPubMedCol = 0

            Case 5 'MA for WoS answers
                sPossCol = "16" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "FullAuthorNa", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iAuthorCol = Val(sPossCol)
                sPossCol = "14" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "JournalFullN", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iSourceCol = Val(sPossCol)
                sPossCol = "8" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Year", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iYearCol = Val(sPossCol)
                sPossCol = "15" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "FullTitle", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iTitleCol = Val(sPossCol)
                sPossCol = "13" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Doi", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iDoiCol = Val(sPossCol)
                iPubMedCol = 0

            Case 6 'pop csv file
                ' The CSV is converted to a temporary tab-separated file beside the source so the
                ' header lookups can work on tab-separated text; the temporary file is deleted at
                ' the end of this case.
                bIsPoP = True
                sColumn = s_ChopFileNameExtension(sSourceFile) & "TsvTemp.txt"
                ConvertCSVtoTabSeparated(sSourceFile, False, sColumn)

                iPtrSearch = 0
                ' sHeaders is replaced by the converted file's headers, so the options form and
                ' the header-line question show these rather than the raw CSV summary.
                sHeaders = s_ColumnHeaders(sColumn, iPtrSearch, 13, 150)
                sPossCol = "2" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Authors", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iAuthorCol = Val(sPossCol)
                sPossCol = "5" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Source", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iSourceCol = Val(sPossCol)
                sPossCol = "4" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Year", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iYearCol = Val(sPossCol)
                sPossCol = "3" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Title", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iTitleCol = Val(sPossCol)
                sPossCol = "12" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "DOI", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iDoiCol = Val(sPossCol)
                iPubMedCol = 0
                iScopusCol = 0
                File.Delete(sColumn)

            ' Unlike case 6, this reads the headers of the selected file directly, with no CSV
            ' conversion and no bIsPoP flag.
            Case 7 'pop csv file with ma
                sPossCol = "3" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Authors", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iAuthorCol = Val(sPossCol)
                sPossCol = "6" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Source", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iSourceCol = Val(sPossCol)
                sPossCol = "5" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Year", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iYearCol = Val(sPossCol)
                sPossCol = "4" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Title", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iTitleCol = Val(sPossCol)
                sPossCol = "13" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "DOI", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iDoiCol = Val(sPossCol)
                iPubMedCol = 0
                iScopusCol = 0

            Case 8 'anything
                sPossCol = "1" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Author", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iAuthorCol = Val(sPossCol)
                sPossCol = "4" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Journal", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iSourceCol = Val(sPossCol)
                sPossCol = "3" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Year", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iYearCol = Val(sPossCol)
                sPossCol = "2" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Title", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iTitleCol = Val(sPossCol)
                ' Fallback 0 for the Scopus id and DOI leaves those columns unset unless a
                ' matching header is found.
                sPossCol = "0" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "ScopusId", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iScopusCol = Val(sPossCol)
                sPossCol = "0" 'default col
                FindHeaderInListOfColumnHeaders(sHeaders, "Doi", sHeaderMatch, sPossCol)
                If sPossCol <> "" Then iDoiCol = Val(sPossCol)
                iPubMedCol = 0
            Case Else : Exit Sub
        End Select

        ' When the header summary lacks the text "2 ", every index except the query column is
        ' reset to 0, so the user sees zeros in the form rather than the case defaults.
        If sHeaders.IndexOf("2 ") < 0 Then
            iTitleCol = 0
            iAuthorCol = 0
            iYearCol = 0
            iSourceCol = 0
            iDoiCol = 0
            iScopusCol = 0
            iPubMedCol = 0
        End If

        ' The form starts with the current indexes; the title field is the only column field that
        ' is shown whatever the request flags say.
        frmOptionsDialog = New frmMendeleyOptionsDialog
        frmOptionsDialog.lblFileColumnsInfo.Text = sHeaders
        frmOptionsDialog.txtQueryCol.Text = iQueryCol
        frmOptionsDialog.txtTitleCol.Text = iTitleCol
        frmOptionsDialog.txtAuthorCol.Text = iAuthorCol
        frmOptionsDialog.txtYearCol.Text = iYearCol
        frmOptionsDialog.txtSourceCol.Text = iSourceCol
        frmOptionsDialog.txtDoiCol.Text = iDoiCol
        frmOptionsDialog.txtScopusCol.Text = iScopusCol
        frmOptionsDialog.txtPubMedCol.Text = iPubMedCol
        ' The maximum results per query always starts at 10, whatever the caller passed.
        frmOptionsDialog.txtMaxResultsPerQuery.Text = "10"

        ' A column that is not requested has its label and box hidden, but its prefilled value is
        ' still read back below.
        If Not bRequestQueryCol Then
            frmOptionsDialog.lblQueryCol.Visible = False
            frmOptionsDialog.txtQueryCol.Visible = False
        End If
        If Not bRequestAuthorCol Then
            frmOptionsDialog.lblAuthorCol.Visible = False
            frmOptionsDialog.txtAuthorCol.Visible = False
        End If
        If Not bRequestYearCol Then
            frmOptionsDialog.lblYearCol.Visible = False
            frmOptionsDialog.txtYearCol.Visible = False
        End If
        If Not bRequestSourceCol Then
            frmOptionsDialog.lblSourceCol.Visible = False
            frmOptionsDialog.txtSourceCol.Visible = False
        End If
        If Not bRequestDoiCol Then
            frmOptionsDialog.lblDoiCol.Visible = False
            frmOptionsDialog.txtDoiCol.Visible = False
        End If
        If Not bRequestScopusCol Then
            frmOptionsDialog.lblScopusCol.Visible = False
            frmOptionsDialog.txtScopusCol.Visible = False
        End If
        If Not bRequestPubMedCol Then
            frmOptionsDialog.lblPubMedCol.Visible = False
            frmOptionsDialog.txtPubMedCol.Visible = False
        End If
        If Not bRequestMaxResultsPerQuery Then
            frmOptionsDialog.lblMaxResultsPerQuery.Visible = False
            frmOptionsDialog.txtMaxResultsPerQuery.Visible = False
        End If

        ' The form's dialog result is not checked, so closing it in any way still applies whatever
        ' its boxes contain.
        frmOptionsDialog.ShowDialog()


        ' Every value is read back with Val, so an empty or non-numeric box gives 0 and "7x" gives
        ' 7.
        iQueryCol = Val(frmOptionsDialog.txtQueryCol.Text)
        iTitleCol = Val(frmOptionsDialog.txtTitleCol.Text)
        iAuthorCol = Val(frmOptionsDialog.txtAuthorCol.Text)
        iYearCol = Val(frmOptionsDialog.txtYearCol.Text)
        iSourceCol = Val(frmOptionsDialog.txtSourceCol.Text)
        iDoiCol = Val(frmOptionsDialog.txtDoiCol.Text)
        iScopusCol = Val(frmOptionsDialog.txtScopusCol.Text)
        iPubMedCol = Val(frmOptionsDialog.txtPubMedCol.Text)
        iMaxResultsPerQuery = Val(frmOptionsDialog.txtMaxResultsPerQuery.Text)

        ' Yes and No set bHeaderLine; Cancel runs End, which stops the whole application rather
        ' than returning to the caller.
        Select Case MsgBox("File contains header line?" & vbCrLf & sHeaders,
                           MsgBoxStyle.YesNoCancel)
            Case MsgBoxResult.Yes
                bHeaderLine = True
            Case MsgBoxResult.No
                bHeaderLine = False
            Case Else : End
        End Select

    End Sub

    ''' <summary>
    ''' Two passes over the .txt files in sScopusFolder: the first lists first-author countries with
    ''' counts, and the second writes each record of a selected country to that country's file. The
    ''' user confirms between the passes.
    ''' </summary>
    Public Sub SplitScopusRecordsByFirstAuthorCountry(ByRef sScopusFolder As String, ByRef bPutInSeparateFolders As Boolean, ByRef frmSearch As Search)
        Dim iMax, iFirstAuthorCountryCount As Integer
        Dim iFirstAuthorCountryLessPtr(), iFirstAuthorCountryMorePtr(), iFirstAuthorCountryFreq(), iCountryCol, iFirstAuthorCountryNamesCount, iFirstAuthorCountriesUsedCount As Integer
        Dim bFirstAuthorCountriesUse() As Boolean
        Dim sFirstAuthorCountries() As String

        ' Initial capacity of the name arrays; ReDim gives each array indexes 0 to iMax, so 1001
        ' slots.
        iMax = 1000 'maximum number of country names

        iFirstAuthorCountriesUsedCount = 0
        ReDim sFirstAuthorCountries(iMax), iFirstAuthorCountryLessPtr(iMax), iFirstAuthorCountryMorePtr(iMax), iFirstAuthorCountryFreq(iMax)
        ' Fixed tab field index (0-based) that holds the first-author country in these records;
        ' both passes use it.
        iCountryCol = 20
        ListFirstAuthorCountriesInScopusRecords(sScopusFolder, iCountryCol, sFirstAuthorCountries, iFirstAuthorCountryLessPtr, iFirstAuthorCountryMorePtr, iFirstAuthorCountryFreq, iFirstAuthorCountryNamesCount, iMax, frmSearch)

        ' Selection flags are sized to the number of names found; slot 0 is never set by the loop,
        ' so it keeps the default False, and records with no country are never written.
        ReDim bFirstAuthorCountriesUse(iFirstAuthorCountryNamesCount)
        For iFirstAuthorCountryCount = 1 To iFirstAuthorCountryNamesCount
            bFirstAuthorCountriesUse(iFirstAuthorCountryCount) = False
            ' A country is selected only with at least 50 articles and a name longer than two
            ' characters. For example, a four-letter name with 49 articles is skipped, one with 50
            ' is used, and a two-letter name with 80 is skipped.
            If iFirstAuthorCountryFreq(iFirstAuthorCountryCount) > 49 Then
                If sFirstAuthorCountries(iFirstAuthorCountryCount).Length > 2 Then
                    bFirstAuthorCountriesUse(iFirstAuthorCountryCount) = True
                    iFirstAuthorCountriesUsedCount += 1
                End If
            End If
        Next

        ' Only Yes goes on to the splitting pass; No and Cancel both stop with no files written.
        If MsgBox(iFirstAuthorCountryNamesCount & " countries found and using " & iFirstAuthorCountriesUsedCount & " with >49 articles. Continue?", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.Yes Then
            Exit Sub
        End If

        SplitScopusRecordsFirstAuthorCountryList(sScopusFolder, bFirstAuthorCountriesUse, iCountryCol, sFirstAuthorCountries, iFirstAuthorCountryLessPtr, iFirstAuthorCountryMorePtr, iFirstAuthorCountryFreq, iFirstAuthorCountryNamesCount, iMax, bPutInSeparateFolders, frmSearch)

    End Sub

    ''' <summary>
    ''' For each .txt file in the folder, the first line is kept as a header and each later line is
    ''' routed by its country field. An output file is opened the first time a selected country
    ''' appears in the current input file, given that header, and then gets every matching line. All
    ''' of an input file's outputs are closed before the next input file, so each input file yields
    ''' its own set of per-country files.
    ''' </summary>
    Private Sub SplitScopusRecordsFirstAuthorCountryList(ByRef sScopusFolder As String, ByRef bFirstAuthorCountryNamesUse() As Boolean, ByVal iCountryCol As Integer, ByRef sFirstAuthorCountryNames() As String, ByRef iFirstAuthorCountryNamesLessPtr() As Integer, ByRef iFirstAuthorCountryNamesMorePtr() As Integer, ByRef iFirstAuthorCountryNamesFreq() As Integer, ByRef iFirstAuthorCountryNamesCount As Integer, ByRef iFirstAuthorCountryNamesMax As Integer, ByRef bPutInSeparateFolders As Boolean, ByRef frmSearch As Search)

        Dim sFiles() As String
        Dim sFirstAuthorCountryNameFolder, sFirstAuthorCountryNamesFileName As String
        Dim swFirstAuthorCountryNamesFile() As StreamWriter
        Dim bFirstAuthorCountryNames() As Boolean
        Dim iFile, iPtr, iCountryNameCountPtr As Integer
        Dim srFileToParse As StreamReader
        Dim sRecordTitle, sReadLine As String
        Dim sReadLineSplit() As String

        ' The file list is taken once, before any output is written, so .txt files created by this
        ' pass in the same folder are not split again in this run.
        sFiles = Directory.GetFiles(sScopusFolder, "*.txt")

        ' One writer and one opened flag per country index, sized to the name count at entry.
        ReDim swFirstAuthorCountryNamesFile(iFirstAuthorCountryNamesCount), bFirstAuthorCountryNames(iFirstAuthorCountryNamesCount)

        For iFile = 0 To UBound(sFiles)
            srFileToParse = New StreamReader(sFiles(iFile))
            ' The form caption shows progress, and DoEvents lets the window repaint during the
            ' long loop.
            frmSearch.Text = iFirstAuthorCountryNamesCount & " countries. Splitting: " & iFile & " " & sFiles(iFile)
            Application.DoEvents()

            ' An empty file gives no header and no records, so the loop below is skipped for it.
            sReadLine = srFileToParse.ReadLine
            If sReadLine IsNot Nothing Then
                sRecordTitle = srFileToParse.ReadLine
            Else
                sRecordTitle = Nothing
            End If
            Do While sRecordTitle IsNot Nothing
                sReadLineSplit = sRecordTitle.Split(CType(vbTab, Char))
                ' Lines with fewer than iCountryCol + 1 fields have no country field and are
                ' dropped.
                If UBound(sReadLineSplit) >= iCountryCol Then
                    ' Only the part before the first "|" is kept, e.g. "A|B" becomes "A". A field
                    ' that starts with "|" is emptied, as in the counting pass.
                    iPtr = sReadLineSplit(iCountryCol).IndexOf("|")
                    'first check for | in country field in which case only use part before break
                    If iPtr = 0 Then
                        sReadLineSplit(iCountryCol) = ""
                    ElseIf iPtr > 0 Then
                        sReadLineSplit(iCountryCol) = sReadLineSplit(iCountryCol).Substring(0, iPtr)
                    End If

                    ' Position 0 stands for "no country"; it is never selected, so lines with an
                    ' empty country field are dropped.
                    iCountryNameCountPtr = 0
                    If sReadLineSplit(iCountryCol) <> "" Then
                        'find position of country name in list of possible country names
                        If iFirstAuthorCountryNamesCount = iFirstAuthorCountryNamesMax Then
                            'double size of array
                            iFirstAuthorCountryNamesMax *= 2
                            ' Doubles capacity when the count has reached it, for example from
                            ' 1000 to 2000, keeping existing entries; only the name and pointer
                            ' arrays grow, not the selection, writer or flag arrays.
                            ReDim Preserve sFirstAuthorCountryNames(iFirstAuthorCountryNamesMax), iFirstAuthorCountryNamesLessPtr(iFirstAuthorCountryNamesMax), iFirstAuthorCountryNamesMorePtr(iFirstAuthorCountryNamesMax), iFirstAuthorCountryNamesFreq(iFirstAuthorCountryNamesMax)
                        End If
                        ' Finds the country's position in the name arrays built by the counting
                        ' pass; the same trimming of the field keeps names consistent with that
                        ' pass.
                        iCountryNameCountPtr = i_GetTriePositionForString(sReadLineSplit(iCountryCol), sFirstAuthorCountryNames, iFirstAuthorCountryNamesLessPtr, iFirstAuthorCountryNamesMorePtr, iFirstAuthorCountryNamesCount, False)
                    End If
                    ' A position above the upper bound of the selection array cannot be a selected
                    ' country and is skipped, which also keeps the writer and flag arrays from
                    ' being indexed past their size.
                    If iCountryNameCountPtr <= UBound(bFirstAuthorCountryNamesUse) Then
                        If bFirstAuthorCountryNamesUse(iCountryNameCountPtr) = True Then
                            'create file for this country and open
                            If bFirstAuthorCountryNames(iCountryNameCountPtr) = False Then
                                'open file

                                If bPutInSeparateFolders Then
                                    ' Each selected country gets its own subfolder of
                                    ' sScopusFolder, named after the country and created if
                                    ' missing.
                                    sFirstAuthorCountryNameFolder = sScopusFolder & "\" & sFirstAuthorCountryNames(iCountryNameCountPtr)
                                    If Not Directory.Exists(sFirstAuthorCountryNameFolder) Then
                                        Directory.CreateDirectory(sFirstAuthorCountryNameFolder)
                                    End If
                                    ' Output names are the input name with its ending removed by
                                    ' s_ChopFileNameExtensionAndWorld, then "FirstAuth", then the
                                    ' country name, then ".txt".
                                    sFirstAuthorCountryNamesFileName = sFirstAuthorCountryNameFolder & "\" & s_FileNameOfFile(s_ChopFileNameExtensionAndWorld(sFiles(iFile))) & "FirstAuth" & sFirstAuthorCountryNames(iCountryNameCountPtr) & ".txt"
                                    swFirstAuthorCountryNamesFile(iCountryNameCountPtr) = New StreamWriter(sFirstAuthorCountryNamesFileName)
                                Else
                                    ' Without separate folders the output is written next to the
                                    ' input file, using the same naming.
                                    swFirstAuthorCountryNamesFile(iCountryNameCountPtr) = New StreamWriter(s_ChopFileNameExtensionAndWorld(sFiles(iFile)) & "FirstAuth" & sFirstAuthorCountryNames(iCountryNameCountPtr) & ".txt")
                                End If
                                ' The input file's first line is written once at the top of each
                                ' output file, before its first record.
                                swFirstAuthorCountryNamesFile(iCountryNameCountPtr).WriteLine(sReadLine)
                                bFirstAuthorCountryNames(iCountryNameCountPtr) = True
                            End If
                            ' Every matching line is copied unchanged, so the country field in the
                            ' output still holds any text after "|".
                            swFirstAuthorCountryNamesFile(iCountryNameCountPtr).WriteLine(sRecordTitle)
                        End If
                    End If
                End If
                ' Reading continues until the end of the file; each loop pass handles one record
                ' line.
                sRecordTitle = srFileToParse.ReadLine
            Loop
            srFileToParse.Close()
            ' Closes only the writers opened for this input file and clears their flags, so the
            ' next input file opens fresh output files rather than appending.
            For iCountryNameCountPtr = 0 To iFirstAuthorCountryNamesCount
                If bFirstAuthorCountryNames(iCountryNameCountPtr) = True Then
                    swFirstAuthorCountryNamesFile(iCountryNameCountPtr).Close()
                    bFirstAuthorCountryNames(iCountryNameCountPtr) = False
                    Application.DoEvents()
                End If
            Next
        Next
    End Sub
End Module
