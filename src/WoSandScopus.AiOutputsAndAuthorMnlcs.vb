' Loads tab-separated AI result files (accuracy, MAD and time variants) into arrays indexed by
' dataset, method and year. It also builds a per-year file of author article counts and MNLCS from
' Scopus API folders. Method and dataset names become array positions through
' i_GetTriePositionForString over shared ByRef lists. SetupRutraFileOrder puts the 34 unit names,
' four panels and "All" into the dataset list, so they are there before ReadScopusAiOutputFile
' adds names from a file. s_RefUoaOrPanel supplies the names both for that seeding and for parsing
' Rutra dataset cells, so the two always agree. The yearly Scopus routines read one year's NLCS
' records, merge its ScopusResults files, sort authors by article count and write AuthorMnlcs.txt.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.FileIO
Imports System.Math
Imports VB = Microsoft.VisualBasic

Partial Module WoSandScopus

    ''' <summary>
    ''' Seeds the dataset lookup lists in a fixed order: units 1 to 34, then panels A to D, then
    ''' "All" (the name for code "0"). The arrays and count are ByRef, so the caller's lists grow in
    ''' place. The returned position is discarded, because only the insertion matters here.
    ''' </summary>
    Private Sub SetupRutraFileOrder(ByRef sDataset() As String, ByRef iDatasetLessPtr() As Integer, ByRef iDatasetMorePtr() As Integer, ByRef iDatasetCount As Integer)

        Dim iRaeNumber As Integer
        Dim sValue As String
        Dim bMatch As Boolean

        'Initialise tree by adding the UoA datasets in order (after using panels A to D)
        For iRaeNumber = 1 To 34
            sValue = s_RefUoaOrPanel(CStr(iRaeNumber))
            ' bMatch is cleared before every lookup, here and in ReadScopusAiOutputFile, so each
            ' search starts from false.
            bMatch = False
            i_GetTriePositionForString(sValue, sDataset, iDatasetLessPtr, iDatasetMorePtr, iDatasetCount, bMatch)
        Next
        sValue = s_RefUoaOrPanel("A")
        bMatch = False
        i_GetTriePositionForString(sValue, sDataset, iDatasetLessPtr, iDatasetMorePtr, iDatasetCount, bMatch)
        sValue = s_RefUoaOrPanel("B")
        bMatch = False
        i_GetTriePositionForString(sValue, sDataset, iDatasetLessPtr, iDatasetMorePtr, iDatasetCount, bMatch)
        sValue = s_RefUoaOrPanel("C")
        bMatch = False
        i_GetTriePositionForString(sValue, sDataset, iDatasetLessPtr, iDatasetMorePtr, iDatasetCount, bMatch)
        sValue = s_RefUoaOrPanel("D")
        bMatch = False
        i_GetTriePositionForString(sValue, sDataset, iDatasetLessPtr, iDatasetMorePtr, iDatasetCount, bMatch)
        sValue = s_RefUoaOrPanel("0")
        bMatch = False
        i_GetTriePositionForString(sValue, sDataset, iDatasetLessPtr, iDatasetMorePtr, iDatasetCount, bMatch)

    End Sub

    ''' <summary>
    ''' Reads one result file and stores each row's value in the array chosen by the type from
    ''' s_PythonScopusAiAccuracyFiletype, at (dataset, method, year). The lookup lists can grow
    ''' while reading, so the caller must size every result array for all methods, datasets and year
    ''' offsets the files can hold. sFeatures, sTrainSize and b2014to2020Found are returned ByRef.
    ''' </summary>
    Private Sub ReadScopusAiOutputFile(ByRef sFile As String, ByVal iTrainFeaturesSet As Integer, ByVal bIsRutra As Boolean, ByVal iYearZero As Integer, ByVal iYearMax As Integer,
                                       ByRef sMethod() As String, ByRef iMethodLessPtr() As Integer, ByRef iMethodMorePtr() As Integer, ByRef iMethodCount As Integer,
                                       ByRef sDataset() As String, ByRef iDatasetLessPtr() As Integer, ByRef iDatasetMorePtr() As Integer, ByRef iDatasetCount As Integer,
                                       ByRef fAccuracy(,,) As Double, ByRef fAccuracySd(,,) As Double, ByRef fAccuracyL95(,,) As Double, ByRef fAccuracyU95(,,) As Double, ByRef fAccuracyL(,,) As Double, ByRef fAccuracyU(,,) As Double,
                                       ByRef fMad(,,) As Double, ByRef fMadSd(,,) As Double, ByRef fMadL95(,,) As Double, ByRef fMadU95(,,) As Double, ByRef fMadL(,,) As Double, ByRef fMadU(,,) As Double, ByRef fTime(,,) As Double,
                                       ByRef fDatasetBaselineAcc(,) As Double, ByRef fDatasetBaselineMad(,) As Double, ByRef iDatasetArticles(,) As Integer,
                                       ByRef sTrainSize As String, ByRef sFeatures As String, ByRef b2014to2020Found As Boolean)

        Dim iAfterLen As Integer
        Dim iTrainSizeIndex As Integer
        Dim iColIdx4, iDatasetColIdx, iColIdx3 As Integer
        Dim iYear As Integer
        Dim sYear As String
        Dim sLine As String
        Dim sData() As String
        Dim sDatasetName As String
        Dim iMethodIdx, iDatasetIdx As Integer
        Dim fValue As Double
        Dim sBaselineFile As String = ""
        Dim sType As String = ""
        Dim bMatch As Boolean

        iAfterLen = 5
        ' The value column is 4 plus the feature set, so set 2 reads column 6. Time files move
        ' both that column and the dataset column one place left, e.g. to 5 and 3.
        iTrainSizeIndex = 4 + iTrainFeaturesSet
        iColIdx4 = 4
        iDatasetColIdx = 4
        iColIdx3 = 3
        ' A file name containing "o.txt" anywhere but at the start appends "o" to every method
        ' name. Those rows then fill separate method slots from the same methods read from other
        ' files.
        If sFile.IndexOf("o.txt") > 0 Then sBaselineFile = "o"
        sType = s_PythonScopusAiAccuracyFiletype(sFile)
        If sType = "time" Then
            iDatasetColIdx = iColIdx3
            iTrainSizeIndex -= 1
        End If
        If Not bIsRutra Then
            'Calculate year from filename
            sYear = "20" & sFile.Substring(sFile.LastIndexOf(" 20") + 3, 2)
            iYear = Val(sYear) - iYearZero
        End If

        Dim objReader As New System.IO.StreamReader(sFile)

        ' The first line supplies sFeatures and is never loaded. The second line supplies
        ' sTrainSize and is then also processed by the loop as the first data row.
        sLine = objReader.ReadLine
        sData = sLine.Split(vbTab)
        sFeatures = sData(iTrainSizeIndex)

        sLine = objReader.ReadLine
        sData = sLine.Split(vbTab)
        sTrainSize = sData(iTrainSizeIndex)

        Do Until sLine Is Nothing

            ' Any later line starting with "Method" is a repeated header; it is skipped but still
            ' advances the reader.
            If sLine.IndexOf("Method") = 0 Then
                'Do not load into array
            Else
                sData = sLine.Split(vbTab)
                ' Rutra rows take both year and dataset from the line itself. Other files use the
                ' year from the file name and the dataset cell minus its last five characters, so
                ' that cell needs at least five characters.
                If bIsRutra Then
                    'Calculate year from the file name in the line
                    sYear = "20" & sLine.Substring(sLine.LastIndexOf("-20") + 3, 2)
                    iYear = Val(sYear) - iYearZero
                    If sLine.LastIndexOf("-2014-18") > 0 Then iYear = 2021 - iYearZero
                    If sLine.LastIndexOf("-2014-20") > 0 Then
                        iYear = 2022 - iYearZero
                        b2014to2020Found = True
                    End If
                    ' Prefix variants are stripped, the text before the first hyphen is kept as
                    ' the unit code, and s_RefUoaOrPanel maps it. For example,
                    ' "Q_Outputs3ScopusDoiOrTitle-11-x" gives "11", then "11:Computer Science and
                    ' Informatics". The cell must still contain a hyphen after stripping, or
                    ' Substring throws. Unrecognised codes all become "Unknown" and share one
                    ' slot.
                    sDatasetName = sData(iDatasetColIdx).Replace("TextQ_Outputs3ScopusDoiOrTitle", "Q_Outputs3ScopusDoiOrTitle")
                    sDatasetName = sDatasetName.Replace("Q_Outputs3ScopusDoiOrTitle-", "")
                    sDatasetName = sDatasetName.Replace("Q_Outputs3ScopusDoiOrTitleNoScore0Pages-", "")
                    sDatasetName = sDatasetName.Substring(0, sDatasetName.IndexOf("-"))
                    sDatasetName = s_RefUoaOrPanel(sDatasetName)
                Else
                    'No need to convert Rutra number to RAE number
                    sDatasetName = sData(iDatasetColIdx).Substring(0, sData(iDatasetColIdx).Length - iAfterLen)
                    'Do not need to sort in UoA number order, as was default for Rutra
                End If

                'Find method and dataset position in arrays
                bMatch = False
                ' The method key is column 0 plus the optional "o" suffix. The returned positions
                ' index every array written below, and the ByRef counts let both lists grow here.
                iMethodIdx = i_GetTriePositionForString(sData(0) & sBaselineFile, sMethod, iMethodLessPtr, iMethodMorePtr, iMethodCount, bMatch)
                bMatch = False
                iDatasetIdx = i_GetTriePositionForString(sDatasetName, sDataset, iDatasetLessPtr, iDatasetMorePtr, iDatasetCount, bMatch)

                'Only the accuracy file should contain the baseline accuracy scores
                If sType = "mad" Then
                    ' Column 3 is used as a baseline only in mad and accuracy files. Zero or
                    ' non-numeric values (Val gives 0) are ignored, and a later row for the same
                    ' dataset and year overwrites an earlier baseline.
                    fValue = Val(sData(3))
                    If fValue > 0 Then
                        fDatasetBaselineMad(iDatasetIdx, iYear) = fValue
                    End If
                ElseIf sType = "time" Then
                    'Do not use column 3 as the baseline, at least not yet - this column contains the baseline loop count
                    fValue = 0
                ElseIf sType = "accuracy" Then
                    fValue = Val(sData(3))
                    If fValue > 0 Then
                        fDatasetBaselineAcc(iDatasetIdx, iYear) = fValue
                    End If
                End If

                ' Column 1 is stored as the article count for every data row of any type, so the
                ' last file read sets it for each dataset and year.
                iDatasetArticles(iDatasetIdx, iYear) = Val(sData(1))

                'Load data into arrays
                Select Case sType
                    Case "accuracy"
                        fAccuracy(iDatasetIdx, iMethodIdx, iYear) = Val(sData(iTrainSizeIndex))
                    Case "accuracy sd"
                        fAccuracySd(iDatasetIdx, iMethodIdx, iYear) = Val(sData(iTrainSizeIndex))
                    Case "accuracy least"
                        fAccuracyL(iDatasetIdx, iMethodIdx, iYear) = Val(sData(iTrainSizeIndex))
                    Case "accuracy least95"
                        fAccuracyL95(iDatasetIdx, iMethodIdx, iYear) = Val(sData(iTrainSizeIndex))
                    Case "accuracy most"
                        fAccuracyU(iDatasetIdx, iMethodIdx, iYear) = Val(sData(iTrainSizeIndex))
                    Case "accuracy most95"
                        fAccuracyU95(iDatasetIdx, iMethodIdx, iYear) = Val(sData(iTrainSizeIndex))
                    Case "time"
                        fTime(iDatasetIdx, iMethodIdx, iYear) = Val(sData(iColIdx4))
                    Case "mad"
                        fMad(iDatasetIdx, iMethodIdx, iYear) = Val(sData(iTrainSizeIndex))
                    Case "mad sd"
                        fMadSd(iDatasetIdx, iMethodIdx, iYear) = Val(sData(iTrainSizeIndex))
                    Case "mad least"
                        fMadL(iDatasetIdx, iMethodIdx, iYear) = Val(sData(iTrainSizeIndex))
                    Case "mad least95"
                        fMadL95(iDatasetIdx, iMethodIdx, iYear) = Val(sData(iTrainSizeIndex))
                    Case "mad most"
                        fMadU(iDatasetIdx, iMethodIdx, iYear) = Val(sData(iTrainSizeIndex))
                    Case "mad most95"
                        fMadU95(iDatasetIdx, iMethodIdx, iYear) = Val(sData(iTrainSizeIndex))
                End Select

            End If

            'Read all the types of data from each line
            sLine = objReader.ReadLine

        Loop

        objReader.Close()

    End Sub

    ''' <summary>
    ''' Matches the code as an exact string, so "01" or "a" gives "Unknown". Each unit name carries
    ''' its number and a colon, which keeps the names distinct as lookup keys.
    ''' </summary>
    Function s_RefUoaOrPanel(ByRef sNumber As String) As String

        'Translates a RAE/REF unit of assessment number or panel letter to its name

        Select Case sNumber
            'Specific panels or UoAs
            Case "0"
                s_RefUoaOrPanel = "All"
            Case "1"
                s_RefUoaOrPanel = "1:Clinical Medicine"
            Case "2"
                s_RefUoaOrPanel = "2:Public Health, Health Services and Primary Care"
            Case "3"
                s_RefUoaOrPanel = "3:Allied Health Professions, Dentistry, Nursing and Pharmacy"
            Case "4"
                s_RefUoaOrPanel = "4:Psychology, Psychiatry and Neuroscience"
            Case "5"
                s_RefUoaOrPanel = "5:Biological Sciences"
            Case "6"
                s_RefUoaOrPanel = "6:Agriculture, Food and Veterinary Sciences"
            Case "7"
                s_RefUoaOrPanel = "7:Earth Systems and Environmental Sciences"
            Case "8"
                s_RefUoaOrPanel = "8:Chemistry"
            Case "9"
                s_RefUoaOrPanel = "9:Physics"
            Case "10"
                s_RefUoaOrPanel = "10:Mathematical Sciences"
            Case "11"
                s_RefUoaOrPanel = "11:Computer Science and Informatics"
            Case "12"
                s_RefUoaOrPanel = "12:Engineering"
            Case "13"
                s_RefUoaOrPanel = "13:Architecture, Built Environment and Planning"
            Case "14"
                s_RefUoaOrPanel = "14:Geography and Environmental Studies"
            Case "15"
                s_RefUoaOrPanel = "15:Archaeology"
            Case "16"
                s_RefUoaOrPanel = "16:Economics and Econometrics"
            Case "17"
                s_RefUoaOrPanel = "17:Business and Management Studies"
            Case "18"
                s_RefUoaOrPanel = "18:Law"
            Case "19"
                s_RefUoaOrPanel = "19:Politics and International Studies"
            Case "20"
                s_RefUoaOrPanel = "20:Social Work and Social Policy"
            Case "21"
                s_RefUoaOrPanel = "21:Sociology"
            Case "22"
                s_RefUoaOrPanel = "22:Anthropology and Development Studies"
            Case "23"
                s_RefUoaOrPanel = "23:Education"
            Case "24"
                s_RefUoaOrPanel = "24:Sport and Exercise Sciences, Leisure and Tourism"
            Case "25"
                s_RefUoaOrPanel = "25:Area Studies"
            Case "26"
                s_RefUoaOrPanel = "26:Modern Languages and Linguistics"
            Case "27"
                s_RefUoaOrPanel = "27:English Language and Literature"
            Case "28"
                s_RefUoaOrPanel = "28:History"
            Case "29"
                s_RefUoaOrPanel = "29:Classics"
            Case "30"
                s_RefUoaOrPanel = "30:Philosophy"
            Case "31"
                s_RefUoaOrPanel = "31:Theology and Religious Studies"
            Case "32"
                s_RefUoaOrPanel = "32:Art and Design: History, Practice and Theory"
            Case "33"
                s_RefUoaOrPanel = "33:Music, Drama, Dance, Performing Arts, Film and Screen Studies"
            Case "34"
                s_RefUoaOrPanel = "34:Communication, Cultural and Media Studies, Library and Information Management"
            Case "A"
                s_RefUoaOrPanel = "Main Panel A"
            Case "B"
                s_RefUoaOrPanel = "Main Panel B"
            Case "C"
                s_RefUoaOrPanel = "Main Panel C"
            Case "D"
                s_RefUoaOrPanel = "Main Panel D"
            Case Else
                s_RefUoaOrPanel = "Unknown"
        End Select

        Exit Function

    End Function

    ''' <summary>
    ''' Runs the per-year routine for every year from igScopusApiFirstYear to igScopusApiLastYear,
    ''' and each year writes its own AuthorMnlcs.txt in that year's folder.
    ''' </summary>
    Public Sub ScopusApiCalculateAuthorMnlcsAndPubsByYear(ByRef sScopusApiFolder As String, ByRef frmSearch As Search)

        'Process each year subfolder into one all years master file

        Dim iYear As Integer

        For iYear = igScopusApiFirstYear To igScopusApiLastYear
            ScopusApiCalculateAuthorMnlcsAndPubsForOneYear(sScopusApiFolder, iYear, frmSearch)
        Next iYear

    End Sub

    ''' <summary>
    ''' lReplace is Static, so it keeps its value across calls. Once the user agrees to overwrite,
    ''' later years overwrite without asking, while answering Yes ends the whole program through
    ''' End.
    ''' </summary>
    Private Sub ScopusApiCalculateAuthorMnlcsAndPubsForOneYear(ByRef sScopusApiFolder As String, ByVal iYear As Integer, ByRef frmSearch As Search)

        'Open Author export file and calculate author MNLCS and MNCS score
        'Open Publication export folder and calculate author publication counts

        Static lReplace As Boolean = False

        Dim sYearFolder As String
        Dim sYearSubFolder As String
        Dim sAuthorMnlcsFile As String
        Dim iMax As Integer
        Dim sID() As String
        Dim iArticles() As Integer
        Dim iArticlesFrac() As Integer
        Dim iTotal As Integer
        Dim fMnlcs() As Single
        Dim iScopusResultMax As Integer
        Dim sID2() As String
        Dim iArticles2() As Integer
        Dim iArticlesFrac2() As Integer
        Dim iScopusTotal As Integer
        Dim iScopusArticles() As Integer
        Dim fMncs2() As Single
        Dim fSumCites2() As Single
        Dim sScopusResultsTxtFiles() As String
        Dim iScopusPtr As Integer
        Dim iScopusIndexes() As Integer
        Dim iScopusIdx As Integer
        Dim streamAuthorMnlcsFile As System.IO.StreamWriter
        Dim iIdx As Integer

        ' An empty folder name ends this year with no file written. Otherwise the year folder must
        ' contain at least one subfolder, and the first one returned is searched for ScopusResults
        ' files.
        sYearFolder = s_ScopusApiYearSubfolder(sScopusApiFolder, iYear)
        LookBusyAgain(sYearFolder, frmSearch, 0, 0)
        If sYearFolder = "" Then
            Exit Sub
        End If
        'Each folder contains just a single sub-sub-folder
        sYearSubFolder = IO.Directory.GetDirectories(sYearFolder, "*")(0)

        sAuthorMnlcsFile = sYearFolder & "\AuthorMnlcs.txt"
        If IO.File.Exists(sAuthorMnlcsFile) And Not lReplace Then
            If MsgBox(sAuthorMnlcsFile & " already exists! Quit instead of overwriting?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                End
            Else
                lReplace = True
            End If
        End If

        ' Each buffer has 10,000,001 slots (0 to iMax), a fixed bound on records per year rather
        ' than a size taken from the data.
        iMax = 10000000
        ReDim sID(iMax)
        ReDim iArticles(iMax)
        ReDim iArticlesFrac(iMax)
        ReDim fMnlcs(iMax)

        'NOTE! The NLCS records are inverted by sub Read_UT_AU_NLCS() 
        ScopusApiReadNlcsReversedAllYears(sScopusApiFolder, iYear, iYear, sID, iArticles, iArticlesFrac, iTotal, iMax, fMnlcs, frmSearch)

        ' The NLCS read passes iYear as both first and last year, so sID to fMnlcs hold this year
        ' only. This second, equally sized set of buffers collects per-author totals from the
        ' results files.
        iScopusResultMax = 10000000
        ReDim sID2(iScopusResultMax)
        ReDim iArticles2(iScopusResultMax)
        ReDim iArticlesFrac2(iScopusResultMax)
        ReDim iScopusArticles(iScopusResultMax)
        ReDim fMncs2(iScopusResultMax)
        ReDim fSumCites2(iScopusResultMax)

        'NOTE! The stored ScopusResults are indexed by using inverted Web of Science author names
        sScopusResultsTxtFiles = IO.Directory.GetFiles(sYearSubFolder, "*ScopusResults.txt")
        For iIdx = 0 To UBound(sScopusResultsTxtFiles)
            ' Every file receives both the NLCS arrays and the accumulating author arrays.
            ' iScopusTotal carries over between files, so authors accumulate across all files of
            ' the year.
            ScopusApiLoadAuthorNlcsAndPubsForOneFile(sScopusResultsTxtFiles(iIdx), sID, iArticles, iArticlesFrac, iTotal, fMnlcs, sID2, iArticles2, iArticlesFrac2, iScopusTotal, iScopusArticles, fMncs2, fSumCites2, iScopusResultMax)

            LookBusyDoingArray(iIdx, sScopusResultsTxtFiles, frmSearch)
        Next iIdx

        ' When no author was found, no output file is written, not even a header.
        If iScopusTotal < 1 Then
            Exit Sub
        End If

        'Put Scopus record pointers (scopus authors array) into startup order
        ReDim iScopusIndexes(iScopusTotal)
        ' Index slots run from 1 to iScopusTotal and slot 0 is unused. The sort reorders only
        ' iScopusIndexes by iScopusArticles, so the data arrays stay in place and are reached
        ' through it.
        For iScopusPtr = 1 To iScopusTotal
            iScopusIndexes(iScopusPtr) = iScopusPtr
        Next iScopusPtr
        QuickSortNumbersViaIndex(iScopusArticles, iScopusIndexes, 1, iScopusTotal)

        'Write author article counts and MNLCS results to file, in descending article count order
        streamAuthorMnlcsFile = New IO.StreamWriter(sAuthorMnlcsFile)
        streamAuthorMnlcsFile.WriteLine("ID" & vbTab & "Articles" & vbTab & "Articles (fractional)" & vbTab & "MNLCS")
        For iScopusPtr = iScopusTotal To 1 Step -1
            iScopusIdx = iScopusIndexes(iScopusPtr)
            ' IDs are stored reversed, so StrReverse restores them. The third column holds fMncs2,
            ' and the fourth is fSumCites2 divided by the article count, e.g. 7.5 over 3 articles
            ' prints 2.500.
            streamAuthorMnlcsFile.WriteLine(StrReverse(sID2(iScopusIdx)) & vbTab & iScopusArticles(iScopusIdx) & vbTab & Format(fMncs2(iScopusIdx), "0.000") & vbTab & Format(fSumCites2(iScopusIdx) / iScopusArticles(iScopusIdx), "0.000"))
        Next iScopusPtr
        streamAuthorMnlcsFile.Close()

    End Sub

    ''' <summary>
    ''' Calls ScopusApiCalculateAuthorMnlcsAndPubsForOneYear for each year in the global range,
    ''' which is the same work as ScopusApiCalculateAuthorMnlcsAndPubsByYear.
    ''' </summary>
    Public Sub ScopusApiCalculateAuthorNameCountryAffilByYear(ByRef sScopusApiFolder As String, ByRef frmSearch As Search)

        'Process each year subfolder into one all years master file

        Dim iYear As Integer

        For iYear = igScopusApiFirstYear To igScopusApiLastYear
            ScopusApiCalculateAuthorMnlcsAndPubsForOneYear(sScopusApiFolder, iYear, frmSearch)
        Next iYear

    End Sub

End Module
