' Loads author, publication and author–publication link tables into position-indexed arrays,
' gathers result files from year subfolders of a Scopus API folder, and turns tab-separated career
' trajectory files into per-year summary statistics. CareerTrajectoriesSelectAndCalculate runs the
' main pipeline: it selects authors, loads publication IDs with NLCS scores from each subfolder,
' computes and saves trajectories, then derives a plain stats file and a researcher-normalised
' stats file from the saved trajectories. The trajectory readers find their columns by heading
' text (AuthsGeomean, MNLCS, Pubs) and take the year from the first four characters of each
' heading, so the nth column of each group is treated as the same year. Most arrays are filled
' from index 1 and leave element 0 unused. Lookups into the ID arrays go through
' i_GetTriePositionForInt64, and the positions it returns double as indexes into the parallel
' per-ID arrays.
Partial Module WoSandScopus
    ' Careers file processing functions

    Private Sub CareersAuthorScopusLinkFileRead(ByRef sConnectionFile As String, ByRef iAuthorID() As Long, ByRef iAuthorIDLessPtr() As Integer, ByRef iAuthorIDMorePtr() As Integer, ByRef iAuthorIDCount As Integer, ByRef iScopusID() As Long, ByRef iScopusIDLessPtr() As Integer, ByRef iScopusIDMorePtr() As Integer, ByRef iScopusIDYear() As Integer, ByRef iScopusIDCount As Integer, ByRef iAAlinkAuthorPos() As Integer, ByRef iAAlinkScopusPos() As Integer, ByRef iAAlinkYear() As Integer, ByRef iAAlinkCount As Integer)
        ' Read the connections between Author ID and scopus ID from authorScopusIdLink.txt and convert into int pointers, mapping the authors and scopus ids on to the triestructure for these 

        Dim sReader As New System.IO.StreamReader(sConnectionFile)
        Dim s As String = sReader.ReadLine
        Dim iPos As Integer, iAuthorIDPos As Integer
        Dim sData() As String
        Dim lKey As Long
        ' Skips the heading line. An empty file leaves s as Nothing, so the loop never runs.
        If Not s Is Nothing Then s = sReader.ReadLine
        While Not s Is Nothing
            sData = s.Split(vbTab)
            ' Lines with fewer than two tab-separated columns are ignored silently, and Val turns
            ' a non-numeric ID into 0.
            If UBound(sData) >= 1 Then
                lKey = Val(sData(0))
                ' Column 0 is the author ID and column 1 the publication ID. Each is looked up in
                ' its own ID arrays, with final argument 0 for authors and -1 for publications,
                ' and the returned positions then index the parallel arrays.
                iAuthorIDPos = i_GetTriePositionForInt64(lKey, iAuthorID, iAuthorIDLessPtr, iAuthorIDMorePtr, iAuthorIDCount, 0)
                lKey = Val(sData(1))
                iPos = i_GetTriePositionForInt64(lKey, iScopusID, iScopusIDLessPtr, iScopusIDMorePtr, iScopusIDCount, -1)
                ' A link is kept only when both positions are positive. Links are stored from
                ' index 1, so after the loop iAAlinkCount is also the last used index.
                If iAuthorIDPos > 0 AndAlso iPos > 0 Then
                    iAAlinkCount += 1
                    iAAlinkAuthorPos(iAAlinkCount) = iAuthorIDPos
                    iAAlinkScopusPos(iAAlinkCount) = iPos
                    ' The link's year is copied from the publication's year, so
                    ' CareersScopusFileRead must have filled iScopusIDYear for these positions
                    ' before this runs.
                    iAAlinkYear(iAAlinkCount) = iScopusIDYear(iPos)
                Else
                    ' An unmatched pair drops only this line. The message box is modal, and
                    ' reading resumes with the next line once it is dismissed.
                    MsgBox("Can't find authorID/scopusID error at line" & vbCrLf & s)
                End If
            End If
            s = sReader.ReadLine ' NOW HAVE SOME DATA
        End While
        sReader.Close()

        ' The sort covers entries 1..iAAlinkCount, matching the 1-based filling above. The year
        ' and publication-position arrays are passed along with the author positions.
        Call QuickSortIntegersWith2Integers(iAAlinkAuthorPos, iAAlinkYear, iAAlinkScopusPos, 1, iAAlinkCount) ' sort by pos, then by year)

    End Sub

    ''' <summary>
    ''' Fills the per-publication year and four field codes at the position
    ''' i_GetTriePositionForInt64 returns for each publication ID. These are the same positions the
    ''' link reader later resolves, which is how a link obtains its year.
    ''' </summary>
    Private Sub CareersScopusFileRead(ByRef sScopusFile As String, _
                                      ByRef iScopusID() As Long, _
                                      ByRef iScopusIDLessPtr() As Integer, _
                                      ByRef iScopusIDMorePtr() As Integer, _
                                      ByRef iScopusYear() As Integer, _
                                      ByRef iScopusFieldIDs(,) As Integer, _
                                      ByRef iScopusIDCount As Integer)
        ' Read scopus file and map yearcode, fieldcodes on to the trie structure used for looking up scopusid
        Dim sReader As New System.IO.StreamReader(sScopusFile)
        Dim s As String = sReader.ReadLine
        Dim iPos As Integer
        Dim sData() As String
        Dim lKey As Long
        If Not s Is Nothing Then s = sReader.ReadLine
        While Not s Is Nothing
            sData = s.Split(vbTab)
            ' A line needs at least six columns (ID, year, then four field codes); shorter lines
            ' are dropped.
            If UBound(sData) >= 5 Then
                lKey = Val(sData(0))
                iPos = i_GetTriePositionForInt64(lKey, iScopusID, iScopusIDLessPtr, iScopusIDMorePtr, iScopusIDCount, 0)
                iScopusYear(iPos) = Val(sData(1))
                ' The four field codes go into rows 0..3 of iScopusFieldIDs at the publication's
                ' column, so that array needs at least four rows and as many columns as the ID
                ' arrays.
                iScopusFieldIDs(0, iPos) = Val(sData(2))
                iScopusFieldIDs(1, iPos) = Val(sData(3))
                iScopusFieldIDs(2, iPos) = Val(sData(4))
                iScopusFieldIDs(3, iPos) = Val(sData(5))
            End If
            s = sReader.ReadLine ' NOW HAVE SOME DATA
        End While
        sReader.Close()
    End Sub

    ''' <summary>
    ''' Fills each author's count, first name, country and gender at the position returned with
    ''' final argument 0. The link reader makes the same call, so both agree on positions for the
    ''' same ID.
    ''' </summary>
    Private Sub CareersAuthorFileRead(ByRef sAuthorFile As String, _
                                      ByRef iAuthorID() As Long, _
                                      ByRef iAuthorIDLessPtr() As Integer, _
                                      ByRef iAuthorIDMorePtr() As Integer, _
                                      ByRef iAuthorIDScopusIdCount() As Integer, _
                                      ByRef iAuthorIDCount As Integer, _
                                      ByRef iAuthorGender() As Integer, _
                                      ByRef sAuthorFirstName() As String, _
                                      ByRef sAuthorCountry() As String)
        ' Read author file and map first name, country code and gender on to the trie structure used for looking up authorid
        Dim sReader As New System.IO.StreamReader(sAuthorFile)
        Dim s As String = sReader.ReadLine
        Dim iPos As Integer
        Dim sData() As String
        Dim lKey As Long
        If Not s Is Nothing Then s = sReader.ReadLine
        While Not s Is Nothing
            sData = s.Split(vbTab)
            ' Expected columns are ID, count, first name and country, with an optional fifth
            ' gender column.
            If UBound(sData) >= 3 Then
                lKey = Val(sData(0))
                iPos = i_GetTriePositionForInt64(lKey, iAuthorID, iAuthorIDLessPtr, iAuthorIDMorePtr, iAuthorIDCount, 0)
                iAuthorIDScopusIdCount(iPos) = Val(sData(1))
                sAuthorFirstName(iPos) = sData(2)
                sAuthorCountry(iPos) = sData(3)
                If UBound(sData) >= 4 Then
                    ' F becomes 1 and M becomes -1. Any other value, or a missing fifth column,
                    ' leaves the element untouched, which is 0 in a freshly allocated array.
                    Select Case sData(4)
                        Case "F"
                            iAuthorGender(iPos) = 1
                        Case "M"
                            iAuthorGender(iPos) = -1
                    End Select
                End If
            End If
            s = sReader.ReadLine ' NOW HAVE SOME DATA
        End While
        sReader.Close()
    End Sub

    ''' <summary>
    ''' Copies every file matching the field-prefixed ScopusResults pattern from the year subfolders
    ''' into one flat target folder, showing progress in the form's title.
    ''' </summary>
    Public Sub ScopusApiCopyFilesMatchingCodesToNewFolder(ByRef sScopusApiFolder As String, _
                                       ByVal sFieldIdArray() As String, _
                                       ByVal iFirstYear As Integer, _
                                       ByVal iLastYear As Integer, _
                                       ByRef sTargetFolder As String, _
                                       ByRef frmSearch As Search)

        Dim sFileList() As String
        Dim iYear As Integer, iFieldCount As Integer, iFileCount As Integer
        Dim sSubFolderList() As String
        Dim sTargetFilePath As String

        ' ScopusApiSubSubFoldersList supplies the folders for the year range, and each folder it
        ' returns is searched for every field prefix.
        ScopusApiSubSubFoldersList(sScopusApiFolder, iFirstYear, iLastYear, sSubFolderList)

        For iYear = 0 To UBound(sSubFolderList)
            For iFieldCount = 0 To UBound(sFieldIdArray)
                ' The field ID acts as a filename prefix before the wildcard. A folder with no
                ' match gives a zero-length array, so the inner loop runs from 0 to -1 and does
                ' nothing.
                sFileList = System.IO.Directory.GetFiles(sSubFolderList(iYear), sFieldIdArray(iFieldCount) & "*ScopusResults.txt")
                For iFileCount = 0 To UBound(sFileList)
                    ' Only the file name is kept, so files with the same name in different year
                    ' folders map to one target, and the later copy replaces the earlier one.
                    sTargetFilePath = sTargetFolder & "\" & s_FileNameOfFile(sFileList(iFileCount))
                    frmSearch.Text = sFileList(iFileCount) & "\" & sTargetFilePath
                    ' DoEvents lets the form repaint its title between copies.
                    Application.DoEvents()
                    ' The message only warns. Once it is dismissed, Copy runs with overwrite True
                    ' and replaces the existing file.
                    If System.IO.File.Exists(sTargetFilePath) Then MsgBox("About to overwrite file " & sTargetFilePath)
                    System.IO.File.Copy(sFileList(iFileCount), sTargetFilePath, True)
                Next
            Next
        Next

    End Sub
    ''' <summary>
    ''' Runs the same folder and prefix search as the copy routine, but collects the matching paths
    ''' into sFileList instead of copying them.
    ''' </summary>
    Public Sub ScopusApiGetListOfMatchingFiles(ByRef sScopusApiFolder As String, _
                                       ByVal sFieldIdArray() As String, _
                                       ByVal iFirstYear As Integer, _
                                       ByVal iLastYear As Integer, _
                                       ByRef sFileList() As String)

        Dim sWorkingFileList() As String
        Dim iYear As Integer, iFieldCount As Integer, iFileCount As Integer
        Dim sSubFolderList() As String
        Dim sWorkingList() As String, iNextListPos As Integer

        ScopusApiSubSubFoldersList(sScopusApiFolder, iFirstYear, iLastYear, sSubFolderList)
        ' The working buffer has one slot per year per field plus slot 0, and it is filled from
        ' index 1. For example, years 2000 to 2002 with 4 fields give 12 usable slots.
        ReDim sWorkingList((iLastYear - iFirstYear + 1) * (UBound(sFieldIdArray) + 1))

        For iYear = 0 To UBound(sSubFolderList)
            For iFieldCount = 0 To UBound(sFieldIdArray)
                sWorkingFileList = System.IO.Directory.GetFiles(sSubFolderList(iYear), sFieldIdArray(iFieldCount) & "*ScopusResults.txt")
                For iFileCount = 0 To UBound(sWorkingFileList)
                    iNextListPos += 1
                    sWorkingList(iNextListPos) = sWorkingFileList(iFileCount)
                Next
            Next
        Next
        ' No matches returns Nothing rather than an empty array, so callers must test for Nothing
        ' before using UBound.
        If iNextListPos = 0 Then
            sFileList = Nothing
        Else
            ' Shifts the 1-based working entries into a 0-based result of exactly iNextListPos
            ' elements.
            ReDim sFileList(iNextListPos - 1)
            For iFileCount = 1 To iNextListPos
                sFileList(iFileCount - 1) = sWorkingList(iFileCount)
            Next
        End If


    End Sub

    ''' <summary>
    ''' Has no field filter: every ScopusResults file in each year folder of the range is listed.
    ''' </summary>
    Public Sub ScopusApiGetListOfAllFiles(ByRef sScopusApiFolder As String, _
                                        ByVal iFirstYear As Integer, _
                                        ByVal iLastYear As Integer, _
                                        ByRef sFileList() As String)

        ' Get list of alll the scopus returnd data file names for the fields and years indicated
        Dim sSubFolderList() As String
        Dim sWorkingFileList() As String
        Dim iYear As Integer, iCount As Integer
        Dim sWorkingList() As String, iNextListPos As Integer

        ScopusApiSubSubFoldersList(sScopusApiFolder, iFirstYear, iLastYear, sSubFolderList)
        ' The buffer allows 340 files per year in the range and is filled from index 1.
        ReDim sWorkingList((iLastYear - iFirstYear + 1) * 340)

        For iYear = 0 To UBound(sSubFolderList)
            sWorkingFileList = System.IO.Directory.GetFiles(sSubFolderList(iYear), "*ScopusResults.txt")
            For iCount = 0 To UBound(sWorkingFileList)
                iNextListPos += 1
                sWorkingList(iNextListPos) = sWorkingFileList(iCount)
            Next
        Next
        ' An empty result is returned as Nothing, as in the matching-files variant.
        If iNextListPos = 0 Then
            sFileList = Nothing
        Else
            ReDim sFileList(iNextListPos - 1)
            For iCount = 1 To iNextListPos
                sFileList(iCount - 1) = sWorkingList(iCount)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs the full pipeline in order: author selection, publication loading, trajectory
    ''' calculation, then two stats passes over the saved trajectory file.
    ''' </summary>
    Public Sub CareerTrajectoriesSelectAndCalculate(ByRef sAuthorFile As String, _
                                             ByRef sScopusApiFolder As String, _
                                             ByRef sCountry As String, _
                                             ByVal bOnlyThisCountry As Boolean, _
                                             ByVal iFirstYear As Integer, _
                                             ByVal iLastYearMin As Integer, _
                                             ByVal bLastYearIsExact As Boolean, _
                                             ByVal iPublicationCountMin As Integer, _
                                             ByVal iAuthorsPerPaperMax As Integer, _
                                             ByRef sSaveFile As String, _
                                             ByRef frmSearch As Search)
        ' Selector and calculation routine
        Dim iSELECTIONmax As Integer = 10000000
        ' An array declared with upper bound iSELECTIONmax holds iSELECTIONmax + 1 elements, about
        ' ten million each. These arrays and iSelectedAuthorCount are handed to
        ' CareersSelectAuthors.
        Dim lSelectedAuthorIDs(iSELECTIONmax) As Long, iSelectedAuthorID(iSELECTIONmax) As Integer, iSelectedGender(iSELECTIONmax) As Integer
        Dim iSelectedAuthorCount As Integer
        Dim sSelectedFirstname(iSELECTIONmax) As String, sSelectedCountry(iSELECTIONmax) As String

        frmSearch.Text = "Selecting authors from " & sAuthorFile
        Application.DoEvents()

        ' The selection is also written to a file named from sSaveFile with its extension chopped
        ' and _selected.txt appended.
        Call CareersSelectAuthors(sAuthorFile, sCountry, bOnlyThisCountry, iFirstYear, iLastYearMin, bLastYearIsExact, iPublicationCountMin, iAuthorsPerPaperMax, lSelectedAuthorIDs, iSelectedAuthorID, iSelectedGender, iSelectedAuthorCount, sSelectedFirstname, sSelectedCountry, iSELECTIONmax, s_ChopFileNameExtension(sSaveFile) & "_selected.txt")
        ' File with selected authorIDs, Gender, first name, country 
        If iSelectedAuthorCount < 1 Then Exit Sub
        ' The -1 defaults are applied only after selection. CareersSelectAuthors therefore
        ' receives the raw -1 values, while the trajectory calculation gets 1996 and 2016.
        If iFirstYear = -1 Then iFirstYear = 1996
        If iLastYearMin = -1 Then iLastYearMin = 2016
        ' PASS 2 reading 340 files of interesting publication Ids (2-4 seconds per file) and storing selected fields
        Dim iPUBmax As Integer = 100000000
        ' Each of these arrays holds iPUBmax + 1 elements, about one hundred million. The ID
        ' array, its two pointer arrays and fNlcs share positions, and iPubCount is passed through
        ' every load.
        Dim lPublicationID(iPUBmax) As Long, iScopusIDLessPtr(iPUBmax) As Integer, iScopusIDMorePtr(iPUBmax) As Integer
        Dim fNlcs(iPUBmax) As Double
        Dim iPubCount As Integer

        frmSearch.Text = "Reading matching Ids " & sAuthorFile
        Application.DoEvents()
        Call ScopusApiLoadPublicationIdsAndNlcs(sScopusApiFolder, lPublicationID, iScopusIDLessPtr, iScopusIDMorePtr, iPubCount, fNlcs, iPUBmax, frmSearch)
        ' take all the publication NLCS and publicationAuthorID links from the 340 or so files, create pub/authors paper records and save for selected authors only
        Call CareersCalculateAndSaveTrajectories(sScopusApiFolder, iFirstYear, iLastYearMin, lSelectedAuthorIDs, iSelectedAuthorID, iSelectedGender, iSelectedAuthorCount, sSelectedFirstname, sSelectedCountry, lPublicationID, iScopusIDLessPtr, iScopusIDMorePtr, iPubCount, fNlcs, sSaveFile, frmSearch)


        ' Both stats passes read the trajectory file written by the call above. Their output names
        ' come from sSaveFile with the extension chopped and Stats.txt or ResarcherNormStats.txt
        ' appended.
        Call CareersAverageTrajectoriesStats(sSaveFile, s_ChopFileNameExtension(sSaveFile) & "Stats.txt")

        Call CareersAverageTrajectoriesStatsNormalisedByAuthorCareers(sSaveFile, s_ChopFileNameExtension(sSaveFile) & "ResarcherNormStats.txt")

    End Sub

    Public Sub CareersAverageTrajectoriesSelectAndStats(ByRef sCareersTrajectoryFile As String, _
                                            ByVal iMinPublications As Integer, _
                                            ByVal iMaxPublications As Integer, _
                                            ByRef sMaleNamesFile As String, _
                                            ByRef sFemaleNamesFile As String, _
                                            ByRef sStatsFile As String)
        ' Select only authors with a particular number of Publications, attempt to deduce gender and call average trajectory stats routine

        Dim sSelectedAuthorFile As String = sCareersTrajectoryFile & "_temp.txt"
        Dim sData() As String, sHeading() As String
        Dim bSatisfiesConditions As Boolean
        Dim iLineCountPubs As Integer

        Dim sReader As New System.IO.StreamReader(sCareersTrajectoryFile)
        ' Selected rows go to a temporary file named by appending _temp.txt to the full input
        ' name, and it is deleted once stats are computed.
        Dim sWriter As New System.IO.StreamWriter(sSelectedAuthorFile)


        Dim s As String = sReader.ReadLine
        ' The heading is copied unchanged so the stats routine can find its columns in the
        ' temporary file. The split heading is also used here to locate the Pubs columns.
        sWriter.WriteLine(s)
        sHeading = s.Split(vbTab)

        s = sReader.ReadLine ' NOW HAVE SOME DATA
        While Not s Is Nothing
            sData = s.Split(vbTab)
            ' Rows with fewer than five columns are dropped.
            If UBound(sData) >= 4 Then
                iLineCountPubs = i_CareersTrajectoryLineCountPublications(sData, sHeading)
                ' iMaxPublications = -1 means no upper bound. With min 5 and max 10, a row
                ' totalling 12 publications is excluded; with max -1 it is kept.
                If iLineCountPubs >= iMinPublications AndAlso (iMaxPublications = -1 OrElse Not iLineCountPubs > iMaxPublications) Then bSatisfiesConditions = True Else bSatisfiesConditions = False
                If bSatisfiesConditions Then sWriter.WriteLine(s)
            End If
            s = sReader.ReadLine ' NOW HAVE SOME DATA
        End While
        sReader.Close()
        sWriter.Close()

        ' now calculate average trajectories stats on this file- overwriting ...
        Application.DoEvents()
        ' The stats are appended to sStatsFile, because CareersAverageTrajectoriesStats opens its
        ' writer in append mode.
        Call CareersAverageTrajectoriesStats(sSelectedAuthorFile, sStatsFile)

        System.IO.File.Delete(sSelectedAuthorFile)

        ' also split file into male and female authors and calculate the male/female stats separately
        If sMaleNamesFile <> "" Then
            ' The gender split reads the original trajectory file, not the filtered temporary one.
            ' The publication filter is applied afterwards inside the recursive calls.
            Dim sMaleAuthorFile As String = s_ChopFileNameExtension(sCareersTrajectoryFile) & "Male.txt"
            Dim sFemaleAuthorFile As String = s_ChopFileNameExtension(sCareersTrajectoryFile) & "Female.txt"
            ' Passing False means an existing male file stops the split, so earlier split files
            ' are reused as they are.
            Call CareersAverageTrajectoriesSplitByGender(sCareersTrajectoryFile, sFemaleNamesFile, sMaleNamesFile, sFemaleAuthorFile, sMaleAuthorFile, False)
            ' The recursive calls pass empty name files, so they do not split again and recursion
            ' stops after one level. Their stats go to sStatsFile with the extension replaced by
            ' Female.txt or Male.txt.
            Call CareersAverageTrajectoriesSelectAndStats(sFemaleAuthorFile, iMinPublications, iMaxPublications, "", "", s_ChopFileNameExtension(sStatsFile) & "Female.txt")
            Call CareersAverageTrajectoriesSelectAndStats(sMaleAuthorFile, iMinPublications, iMaxPublications, "", "", s_ChopFileNameExtension(sStatsFile) & "Male.txt")
        End If


    End Sub

    ''' <summary>
    ''' Sums every column whose heading contains Pubs; for example, headings 2000Pubs and 2001Pubs
    ''' holding 2 and 3 give 5. The loop stops at the shorter of row and heading, so a short row
    ''' cannot run past either array.
    ''' </summary>
    Private Function i_CareersTrajectoryLineCountPublications(ByRef sData() As String, ByRef sHeading() As String) As Integer
        ' Count the total number of publications for line in a careers trajectory file
        Dim iPos As Integer, iPubCount As Integer
        For iPos = 0 To Math.Min(UBound(sData), UBound(sHeading))
            If sHeading(iPos).IndexOf("Pubs") >= 0 Then iPubCount += Val(sData(iPos))
        Next
        Return iPubCount
    End Function


    ''' <summary>
    ''' Routes each trajectory row to a male file or a female file by looking up its second column
    ''' as a forename.
    ''' </summary>
    Public Sub CareersAverageTrajectoriesSplitByGender(ByRef sCareersTrajectoryFile As String, _
                                                   ByRef sFemaleNamesFile As String, _
                                                   ByRef sMaleNamesFile As String, _
                                                   ByRef sCareersTrajectoryFemaleFile As String, _
                                                   ByRef sCareersTrajectoryMaleFile As String, _
                                                   ByVal bOverwriteIfExists As Boolean)
        ' Read in female and male forenames, create and sort arrys for each, check to see which the individual forename in careersTrajectoryFile appears in
        ' write out female and male comparison files

        ' Does not overwrite if the male file exists
        If Not bOverwriteIfExists AndAlso System.IO.File.Exists(sCareersTrajectoryMaleFile) Then Exit Sub

        Dim sMaleNamesList(), sFemaleNamesList() As String, sSearchName As String
        Dim sData() As String, iFemaleCount As Integer, iMaleCount As Integer

        ' Both name lists are read and sorted once. The lookups below search positions 1 to the
        ' returned counts, and a positive result means the name was found.
        Call ReadAndSortTextFileLcTrim(sFemaleNamesFile, sFemaleNamesList, iFemaleCount)
        Call ReadAndSortTextFileLcTrim(sMaleNamesFile, sMaleNamesList, iMaleCount)

        Dim sReader As New System.IO.StreamReader(sCareersTrajectoryFile)
        Dim s As String = sReader.ReadLine
        Dim sWriterMale As New System.IO.StreamWriter(sCareersTrajectoryMaleFile)
        Dim sWriterFemale As New System.IO.StreamWriter(sCareersTrajectoryFemaleFile)
        ' Both output files start with the input heading so the stats readers can find their
        ' columns.
        sWriterMale.WriteLine(s)
        sWriterFemale.WriteLine(s)

        s = sReader.ReadLine
        While Not s Is Nothing
            sData = s.Split(vbTab)
            If UBound(sData) >= 3 Then
                ' Column 1 is the forename and is lowercased before lookup. Names of two
                ' characters or fewer are skipped, as are rows with fewer than four columns.
                sSearchName = sData(1).ToLower
                If sSearchName.Length > 2 Then
                    ' The male list is checked first, so a name in both lists goes to the male
                    ' file. A name in neither list is written to neither file.
                    If i_FindStringPositionInSortedArray(sSearchName, sMaleNamesList, 1, iMaleCount) > 0 Then
                        ' Found the forename in the male file!
                        sWriterMale.WriteLine(s)
                    ElseIf i_FindStringPositionInSortedArray(sSearchName, sFemaleNamesList, 1, iFemaleCount) > 0 Then
                        ' Found the forename in the female file!
                        sWriterFemale.WriteLine(s)
                    End If

                End If
            End If
            s = sReader.ReadLine
        End While
        sWriterMale.Close()
        sWriterFemale.Close()
        sReader.Close()

    End Sub

    ''' <summary>
    ''' Produces the same per-year statistics as CareersAverageTrajectoriesStats, plus a column in
    ''' which each MNLCS is taken relative to that researcher's own publication-weighted mean.
    ''' </summary>
    Public Sub CareersAverageTrajectoriesStatsNormalisedByAuthorCareers(ByRef sCareersTrajectoryFile As String, _
                                            ByRef sStatsFile As String)

        ' Rows are filled from index 1 up to iTrajectoryCount, so the row dimension only needs to
        ' be at least the number of data lines.
        Dim iFileLineCount As Integer = i_CountLinesInFile(sCareersTrajectoryFile, False)

        Application.DoEvents()
        Dim sData() As String
        Dim iTrajectoryCount As Integer
        Dim iGeomeanStart As Integer
        Dim iNotionalPublicationPosition As Integer, iNotionalPublicationStart As Integer
        Dim iPublicationPosition As Integer, iPublicationStart As Integer, iPublicationEnd As Integer
        Dim sHeading() As String
        Dim iPos As Integer, iLine As Integer
        Dim iPubs(,) As Integer, fNlcs(,) As Double, fGeomean(,) As Double, fNlcsNormalised(,) As Double
        Dim iPublicationYearStartArray() As Integer
        Dim sReader As New System.IO.StreamReader(sCareersTrajectoryFile)
        ' Read in and initalise the various arrays  --- ITERATIONS
        Dim sLine As String = sReader.ReadLine
        sHeading = sLine.Split(vbTab)

        ' Despite their names, iPublicationStart..iNotionalPublicationPosition span the
        ' AuthsGeomean columns, iGeomeanStart..iPublicationPosition the MNLCS columns, and
        ' iNotionalPublicationStart..iPublicationEnd the Pubs columns. Each start keeps the first
        ' match and each end the last. Because of the ElseIf order, a heading matched as
        ' AuthsGeomean is never counted as MNLCS or Pubs.
        For iPos = 0 To UBound(sHeading)
            If sHeading(iPos).IndexOf("AuthsGeomean") > 0 Then
                iNotionalPublicationPosition = iPos
                If iPublicationStart = 0 Then iPublicationStart = iPos
            ElseIf sHeading(iPos).IndexOf("MNLCS") > 0 Then
                iPublicationPosition = iPos
                If iGeomeanStart = 0 Then iGeomeanStart = iPos
            ElseIf sHeading(iPos).IndexOf("Pubs") >= 0 Then
                iPublicationEnd = iPos
                If iNotionalPublicationStart = 0 Then iNotionalPublicationStart = iPos
            End If
        Next
        ' The column dimension is the width of the Pubs span. The AuthsGeomean and MNLCS columns
        ' are stored at the same offsets, so the nth column of each group stands for the same
        ' year.
        ReDim iPubs(iFileLineCount, iPublicationEnd - iNotionalPublicationStart)
        ReDim fNlcs(iFileLineCount, iPublicationEnd - iNotionalPublicationStart)
        ReDim fGeomean(iFileLineCount, iPublicationEnd - iNotionalPublicationStart)
        ReDim fNlcsNormalised(iFileLineCount, iPublicationEnd - iNotionalPublicationStart)

        sLine = sReader.ReadLine
        While Not sLine Is Nothing
            sData = sLine.Split(vbTab)
            ' A row is used only if it reaches the last Pubs column. Shorter rows are skipped and
            ' do not advance iTrajectoryCount.
            If UBound(sData) >= iPublicationEnd Then
                iTrajectoryCount += 1
                For iPos = iPublicationStart To iNotionalPublicationPosition
                    fGeomean(iTrajectoryCount, iPos - iPublicationStart) = Val(sData(iPos))
                Next
                For iPos = iGeomeanStart To iPublicationPosition
                    fNlcs(iTrajectoryCount, iPos - iGeomeanStart) = Val(sData(iPos))
                Next
                For iPos = iNotionalPublicationStart To iPublicationEnd
                    iPubs(iTrajectoryCount, iPos - iNotionalPublicationStart) = Val(sData(iPos))
                Next
            End If
            sLine = sReader.ReadLine
        End While
        sReader.Close()

        ReDim iPublicationYearStartArray(iPublicationEnd - iNotionalPublicationStart)
        For iPos = 0 To UBound(iPublicationYearStartArray)
            iPublicationYearStartArray(iPos) = Val(sHeading(iPublicationStart + iPos).Substring(0, 4))
        Next
        ' also normalise NLCS by the authors mean score
        Dim fNlcsAverage As Double, iPubCount As Integer
        ' Each researcher's mean is weighted by publications. For example, 2 papers at 1.5 and 1
        ' at 0.6 give (3.0 + 0.6) / 3 = 1.2, so those years become 0.3 and -0.6. Years without
        ' papers get the -999 missing marker in fNlcsNormalised.
        For iLine = 1 To iTrajectoryCount
            fNlcsAverage = 0
            iPubCount = 0
            ' The weighted mean and the normalisation both loop over the width of the AuthsGeomean
            ' span, using the same offsets into iPubs and fNlcs.
            For iPos = 0 To iNotionalPublicationPosition - iPublicationStart
                If iPubs(iLine, iPos) > 0 Then
                    fNlcsAverage += iPubs(iLine, iPos) * fNlcs(iLine, iPos)
                    iPubCount += iPubs(iLine, iPos)
                End If
            Next
            For iPos = 0 To iNotionalPublicationPosition - iPublicationStart
                If iPubs(iLine, iPos) > 0 Then
                    ' This branch runs only when the year has papers, so iPubCount is positive and
                    ' the division cannot be by zero. A researcher with no papers at all gets -999
                    ' in every year.
                    fNlcsNormalised(iLine, iPos) = fNlcs(iLine, iPos) - fNlcsAverage / iPubCount
                Else
                    fNlcsNormalised(iLine, iPos) = -999
                End If
            Next

        Next

        ' The file is opened in append mode, so each run adds a heading line and a block of year
        ' rows after anything already in sStatsFile.
        Dim sWriter As New System.IO.StreamWriter(sStatsFile, True)
        Dim fMean As Double, fSD As Double, fL95 As Double, fU95 As Double, fSkew As Double, fExcessKurtosis As Double
        sWriter.WriteLine("Year" & vbTab & "MeanPublications" & vbTab & "GeomeanAuthors" & vbTab & "L95" & vbTab & "U95" & vbTab & "MNLCS" & vbTab & "L95" & vbTab & "U95" & vbTab & "MNLCS-ResearcherAv" & vbTab & "L95" & vbTab & "U95" & vbTab & "SampleSize" & vbTab & "SkewMNLCS" & vbTab & "ExcessKurtosisMNLCS")
        For iPos = iPublicationStart To iNotionalPublicationPosition
            ' The year label is the first four characters of each AuthsGeomean heading, so those
            ' headings must be at least four characters long.
            sWriter.Write(sHeading(iPos).Substring(0, 4))
            ' Mean publications for the year over rows 1..iTrajectoryCount, with -999 passed as
            ' the missing-value marker.
            sWriter.Write(vbTab & Format(f_SampleMeanByCol(iPubs, iPos - iPublicationStart, 1, iTrajectoryCount, -999), "0.0000"))

            ' Each ConfidenceIntervalForCol call overwrites the shared output variables, so each
            ' mean and interval must be written before the next call.
            Call ConfidenceIntervalForCol(fGeomean, iPos - iPublicationStart, iTrajectoryCount, -999, fMean, fSD, fL95, fU95, fSkew, fExcessKurtosis)
            sWriter.Write(vbTab & Format(fMean, "0.0000") & vbTab & Format(fL95, "0.0000") & vbTab & Format(fU95, "0.0000"))
            Call ConfidenceIntervalForCol(fNlcs, iPos - iPublicationStart, iTrajectoryCount, -999, fMean, fSD, fL95, fU95, fSkew, fExcessKurtosis)
            sWriter.Write(vbTab & Format(fMean, "0.0000") & vbTab & Format(fL95, "0.0000") & vbTab & Format(fU95, "0.0000"))
            Call ConfidenceIntervalForCol(fNlcsNormalised, iPos - iPublicationStart, iTrajectoryCount, -999, fMean, fSD, fL95, fU95, fSkew, fExcessKurtosis)
            sWriter.Write(vbTab & Format(fMean, "0.0000") & vbTab & Format(fL95, "0.0000") & vbTab & Format(fU95, "0.0000"))
            ' The sample size is counted on the raw fNlcs column. The skew and kurtosis written
            ' here are those left by the last call, so they come from fNlcsNormalised.
            sWriter.WriteLine(vbTab & i_SampleSizeByCol(fNlcs, iPos - iPublicationStart, 1, iTrajectoryCount, -999) & vbTab & Format(fSkew, "0.0000") & vbTab & Format(fExcessKurtosis, "0.0000"))

        Next
        sWriter.Close()



    End Sub

    ''' <summary>
    ''' Reads a trajectory file into arrays and appends one row of statistics per year to
    ''' sStatsFile.
    ''' </summary>
    Public Sub CareersAverageTrajectoriesStats(ByRef sCareersTrajectoryFile As String, _
                                             ByRef sStatsFile As String)
        ' Calculate average trajectory stats from a trajectory file for every year.  also calculate average generated for every col
        Dim iFileLineCount As Integer = i_CountLinesInFile(sCareersTrajectoryFile, False)
        Application.DoEvents()
        Dim sData() As String
        Dim iTrajectoryCount As Integer
        Dim iGeomeanStart As Integer
        Dim iNotionalPublicationPosition As Integer, iNotionalPublicationStart As Integer
        Dim iPublicationPosition As Integer, iPublicationStart As Integer, iPublicationEnd As Integer
        Dim sHeading() As String
        Dim iPos As Integer
        Dim iPubs(,) As Integer, fNlcs(,) As Double, fGeomean(,) As Double
        Dim sReader As New System.IO.StreamReader(sCareersTrajectoryFile)
        ' Read in and initalise the various arrays  --- ITERATIONS
        Dim sLine As String = sReader.ReadLine
        sHeading = sLine.Split(vbTab)
        ' Column groups are located exactly as in the researcher-normalised routine, with the same
        ' mapping of variables to AuthsGeomean, MNLCS and Pubs spans.
        For iPos = 0 To UBound(sHeading)
            If sHeading(iPos).IndexOf("AuthsGeomean") > 0 Then
                iNotionalPublicationPosition = iPos
                If iPublicationStart = 0 Then iPublicationStart = iPos
            ElseIf sHeading(iPos).IndexOf("MNLCS") > 0 Then
                iPublicationPosition = iPos
                If iGeomeanStart = 0 Then iGeomeanStart = iPos
            ElseIf sHeading(iPos).IndexOf("Pubs") >= 0 Then
                iPublicationEnd = iPos
                If iNotionalPublicationStart = 0 Then iNotionalPublicationStart = iPos
            End If
        Next
        ReDim iPubs(iFileLineCount, iPublicationEnd - iNotionalPublicationStart)
        ReDim fNlcs(iFileLineCount, iPublicationEnd - iNotionalPublicationStart)
        ReDim fGeomean(iFileLineCount, iPublicationEnd - iNotionalPublicationStart)
        sLine = sReader.ReadLine
        While Not sLine Is Nothing
            sData = sLine.Split(vbTab)
            ' As in the normalised routine, rows that do not reach the last Pubs column are
            ' skipped.
            If UBound(sData) >= iPublicationEnd Then
                iTrajectoryCount += 1
                For iPos = iPublicationStart To iNotionalPublicationPosition
                    fGeomean(iTrajectoryCount, iPos - iPublicationStart) = Val(sData(iPos))
                Next
                For iPos = iGeomeanStart To iPublicationPosition
                    fNlcs(iTrajectoryCount, iPos - iGeomeanStart) = Val(sData(iPos))
                Next
                For iPos = iNotionalPublicationStart To iPublicationEnd
                    iPubs(iTrajectoryCount, iPos - iNotionalPublicationStart) = Val(sData(iPos))
                Next
            End If
            sLine = sReader.ReadLine
        End While
        sReader.Close()

        ' Now create the stats file if possible and calculate stats for each col
        Dim sWriter As New System.IO.StreamWriter(sStatsFile, True)
        Dim fMean As Double, fSD As Double, fL95 As Double, fU95 As Double, fSkew As Double, fExcessKurtosis As Double
        sWriter.WriteLine("Year" & vbTab & "MeanPublications" & vbTab & "GeomeanAuthors" & vbTab & "L95" & vbTab & "U95" & vbTab & "MNLCS" & vbTab & "L95" & vbTab & "U95" & vbTab & "SampleSize" & vbTab & "SkewMNLCS" & vbTab & "ExcessKurtosisMNLCS")
        For iPos = iPublicationStart To iNotionalPublicationPosition
            sWriter.Write(sHeading(iPos).Substring(0, 4))
            sWriter.Write(vbTab & Format(f_SampleMeanByCol(iPubs, iPos - iPublicationStart, 1, iTrajectoryCount, -999), "0.0000"))
            Call ConfidenceIntervalForCol(fGeomean, iPos - iPublicationStart, iTrajectoryCount, -999, fMean, fSD, fL95, fU95, fSkew, fExcessKurtosis)
            sWriter.Write(vbTab & Format(fMean, "0.0000") & vbTab & Format(fL95, "0.0000") & vbTab & Format(fU95, "0.0000"))
            ' The fNlcs call comes last, so the skew and kurtosis on this row describe MNLCS.
            Call ConfidenceIntervalForCol(fNlcs, iPos - iPublicationStart, iTrajectoryCount, -999, fMean, fSD, fL95, fU95, fSkew, fExcessKurtosis)
            sWriter.Write(vbTab & Format(fMean, "0.0000") & vbTab & Format(fL95, "0.0000") & vbTab & Format(fU95, "0.0000"))
            sWriter.WriteLine(vbTab & i_SampleSizeByCol(fNlcs, iPos - iPublicationStart, 1, iTrajectoryCount, -999) & vbTab & Format(fSkew, "0.0000") & vbTab & Format(fExcessKurtosis, "0.0000"))

        Next
        sWriter.Close()


    End Sub

    ''' <summary>
    ''' Passes publicationNlcs.txt from each immediate subfolder to ScopusApiLoadsNlcs, using the
    ''' same arrays and the same count variable for every folder.
    ''' </summary>
    Private Sub ScopusApiLoadPublicationIdsAndNlcs(ByRef sScopusApiFolder As String, _
                                        ByRef iScopusID() As Long, _
                                        ByRef iScopusIDLessPtr() As Integer, _
                                        ByRef iScopusIDMorePtr() As Integer, _
                                        ByRef iScopusIDCount As Integer, _
                                        ByRef fNlcs() As Double, _
                                        ByRef iScopusIdMax As Integer, _
                                        ByRef frmSearch As Search)
        ' Read in the publicationNlcs.txt file of each subfolder
        Dim sSubFolders() As String
        Dim iCount As Integer, sFileName As String
        ' Get a list of subfolders
        sSubFolders = System.IO.Directory.GetDirectories(sScopusApiFolder)
        ' With no subfolders nothing is loaded, and the count is left as it was passed in.
        If UBound(sSubFolders) < 0 Then Exit Sub
        For iCount = 0 To UBound(sSubFolders)
            sFileName = sSubFolders(iCount) & "\publicationNlcs.txt"
            frmSearch.Text = "Reading " & sFileName
            Application.DoEvents()
            ' Subfolders without the file are skipped without a message.
            If System.IO.File.Exists(sFileName) Then Call ScopusApiLoadsNlcs(sFileName, iScopusID, iScopusIDLessPtr, iScopusIDMorePtr, iScopusIDCount, fNlcs, iScopusIdMax)
        Next

    End Sub

End Module
